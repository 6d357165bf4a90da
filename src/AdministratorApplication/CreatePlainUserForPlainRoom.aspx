<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.CreatePlainUserForPlainRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Utenti della nuova Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2>Aggiungi Utenti alla Stanza</h2>
  <ajax:AjaxPanel ID="Ajaxpanel1" runat="server">
  <p><asp:Label ID="Label2" runat="server" Text="Utente" /><br />
    <asp:DropDownList ID="DropDownListUtente" runat="server" AutoPostBack="True" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="DropDownListUtente" InitialValue="Seleziona un Utente" ErrorMessage="Scegli un Utente" CssClass="errore" /></p>
  <asp:CheckBoxList ID="CheckBoxListPermessiUtente" runat="server" Visible="False">
    <asp:ListItem Value="Eventi">Inserimento Eventi</asp:ListItem>
    <asp:ListItem Value="News">Inserimento News</asp:ListItem>
    <asp:ListItem Value="Documenti">Inserimento Documenti</asp:ListItem>
  </asp:CheckBoxList>
  <p><asp:Button ID="ButtonInsertUser" runat="server" Text="Inserisci l'Utente" Visible="False" /></p>
  </ajax:AjaxPanel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
