<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.RenameRoomAdminRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Modifica la Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Descrizione e Messaggio di benvenuto della Stanza" /></h2>
  <p><asp:Label ID="LabelDescrizioneStanza" runat="server" Text="Descrizione della Stanza" /><br />
    <asp:TextBox ID="TextBoxDescrizioneStanza" runat="server" TextMode="MultiLine" Rows="4" Columns="60" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidatorDescrizioneStanza" runat="server" ControlToValidate="TextBoxDescrizioneStanza" ErrorMessage="Scrivi la descrizione" CssClass="errore" /></p>
  <p><asp:Label ID="LabelMessaggioBenvenuto" runat="server" Text="Messaggio di benvenuto" /><br />
    <asp:TextBox ID="TextBoxMessaggioBenvenuto" runat="server" TextMode="MultiLine" Rows="4" Columns="60" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidatorBenvenuto" runat="server" ControlToValidate="TextBoxMessaggioBenvenuto" ErrorMessage="Scrivi il messaggio di benvenuto" CssClass="errore" /></p>
  <asp:Button ID="Button1" runat="server" Text="Salva le modifiche" />
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
