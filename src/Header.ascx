<%@ Control Language="vb" AutoEventWireup="false" Inherits="LorleNo.Header" %>
<div class="header">
    <span class="logo">LorleNo</span>
    <asp:ImageButton ID="ImageButton2" runat="server" AlternateText="Home" ToolTip="Home" ImageUrl="~/images/home.svg" CausesValidation="False" />
    <asp:DropDownList ID="DropDownList1" runat="server" AutoPostBack="True" />
    <asp:ImageButton ID="ImageButton1" runat="server" AlternateText="Esci" ToolTip="Esci" ImageUrl="~/images/esci.svg" CausesValidation="False" />
</div>
