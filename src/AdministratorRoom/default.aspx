<%@ Page Language="vb" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2>Benvenuto nella Stanza <%= Server.HtmlEncode(Convert.ToString(Session("NomeStanzaAdminRoom"))) %></h2>
  <p>Sei l'Amministratore di questa Stanza: dal menu gestisci utenti, news e documenti.</p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
