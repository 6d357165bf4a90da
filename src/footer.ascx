<%@ Control Language="vb" AutoEventWireup="false" Inherits="LorleNo.footer" %>
<div class="footer">LorleNo - Intranet delle Stanze</div>
