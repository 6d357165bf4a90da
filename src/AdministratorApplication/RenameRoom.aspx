<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.RenameRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Rinomina una Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Rinomina una Stanza" /></h2>
  <table>
    <tr><td><asp:Label ID="LabelStanza" runat="server" Text="Stanza" /></td><td><asp:DropDownList ID="DropDownListStanze" runat="server" AutoPostBack="True" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorStanze" runat="server" ControlToValidate="DropDownListStanze" InitialValue="Seleziona una Stanza" ErrorMessage="Scegli una Stanza" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="Label2" runat="server" Text="Nuovo nome" /></td><td><asp:TextBox ID="TextBoxNuovoNomeStanza" runat="server" Enabled="False" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="TextBoxNuovoNomeStanza" ErrorMessage="Inserisci il nuovo nome" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelDescrizioneStanza" runat="server" Text="Descrizione" /></td><td><asp:TextBox ID="TextBoxDescrizioneStanza" runat="server" TextMode="MultiLine" Enabled="False" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorDescrizioneStanza" runat="server" ControlToValidate="TextBoxDescrizioneStanza" ErrorMessage="Inserisci la descrizione" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelMessaggioBenvenuto" runat="server" Text="Messaggio di benvenuto" /></td><td><asp:TextBox ID="TextBoxMessaggioBenvenuto" runat="server" TextMode="MultiLine" Enabled="False" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorBenvenuto" runat="server" ControlToValidate="TextBoxMessaggioBenvenuto" ErrorMessage="Inserisci il benvenuto" CssClass="errore" /></td></tr>
    <tr><td></td><td><asp:Button ID="Button1" runat="server" Text="Salva" Enabled="False" /></td></tr>
  </table>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
