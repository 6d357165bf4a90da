<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.GestUserRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Utenti della Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Image ID="Image1" runat="server" ImageUrl="~/images/utente.svg" AlternateText="" /> <asp:Label ID="Label1" runat="server" Text="Permessi degli Utenti della Stanza" /></h2>
  <p>Utente<br /><asp:DropDownList ID="DropDownListUtente" runat="server" AutoPostBack="True" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="DropDownListUtente" InitialValue="Seleziona un Utente" ErrorMessage="Scegli un Utente" CssClass="errore" /></p>
  <p>Permessi nella Stanza<br />
    <asp:CheckBoxList ID="CheckBoxListPermessiUtente" runat="server" Enabled="False">
      <asp:ListItem Value="Eventi">Inserimento Eventi</asp:ListItem>
      <asp:ListItem Value="News">Inserimento News</asp:ListItem>
      <asp:ListItem Value="Documenti">Inserimento Documenti</asp:ListItem>
    </asp:CheckBoxList></p>
  <p><asp:LinkButton ID="LinkButton2" runat="server" Text="Salva i permessi" /> &middot;
    <asp:LinkButton ID="LinkButton1" runat="server" Text="Togli l'Utente dalla Stanza" /></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
