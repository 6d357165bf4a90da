<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.InsertMailingListFinal" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Iscrizione alla mailing list</title><link href="Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<div class="content">
<h2>Iscrizione alla mailing list</h2>
<p>Conferma dell'iscrizione alla mailing list LorleNo. <a href="default.aspx">Torna alla pagina iniziale</a></p>
</div>
</form>
</body>
</html>
