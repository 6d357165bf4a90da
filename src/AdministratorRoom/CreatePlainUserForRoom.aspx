<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.CreatePlainUserForRoomAdminRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Aggiungi un Utente alla Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label2" runat="server" Text="Aggiungi alla Stanza un Utente di LorleNo" /></h2>
  <ajax:AjaxPanel ID="Ajaxpanel1" runat="server">
    <p>Utente<br /><asp:DropDownList ID="DropDownListUtente" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorUtente" runat="server" ControlToValidate="DropDownListUtente" InitialValue="Seleziona un Utente" ErrorMessage="Scegli un Utente" CssClass="errore" /></p>
    <p>Permessi nella Stanza<br />
      <asp:CheckBoxList ID="CheckBoxListPermessiUtente" runat="server">
        <asp:ListItem Value="Eventi">Inserimento Eventi</asp:ListItem>
        <asp:ListItem Value="News">Inserimento News</asp:ListItem>
        <asp:ListItem Value="Documenti">Inserimento Documenti</asp:ListItem>
      </asp:CheckBoxList></p>
    <asp:Button ID="ButtonInsertUser" runat="server" Text="Inserisci l'Utente nella Stanza" />
  </ajax:AjaxPanel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
