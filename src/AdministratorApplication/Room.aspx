<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.Room" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Amministratori e Utenti di una Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Scegli la Stanza e il Ruolo da gestire" /></h2>
  <table>
    <tr><td><asp:Label ID="LabelStanza" runat="server" Text="Stanza" /></td><td><asp:DropDownList ID="DropDownListStanze" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorStanze" runat="server" ControlToValidate="DropDownListStanze" InitialValue="Seleziona una Stanza" ErrorMessage="Scegli una Stanza" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelRuoloUtente" runat="server" Text="Ruolo" /></td><td>
      <asp:DropDownList ID="DropDownListRuoloStanza" runat="server">
        <asp:ListItem Value="AdministratorRoom">Amministratore della Stanza</asp:ListItem>
        <asp:ListItem Value="User">Utenti della Stanza</asp:ListItem>
      </asp:DropDownList>
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorRuoloApplicazione" runat="server" ControlToValidate="DropDownListRuoloStanza" ErrorMessage="Scegli un Ruolo" CssClass="errore" /></td></tr>
    <tr><td></td><td><asp:Button ID="Button1" runat="server" Text="Gestisci" /></td></tr>
  </table>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
