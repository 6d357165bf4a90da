<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.ModifyUser" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Modifica un Utente</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Modifica un Utente" /></h2>
  <p>Utente<br /><asp:DropDownList ID="DropDownListUtente" runat="server" AutoPostBack="True" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="DropDownListUtente" InitialValue="Seleziona un Utente" ErrorMessage="Scegli un Utente" CssClass="errore" /></p>
  <table>
    <tr><td><asp:Label ID="LabelNome" runat="server" Text="Nome" /></td><td><asp:TextBox ID="TextBoxNome" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorNome" runat="server" ControlToValidate="TextBoxNome" ErrorMessage="Inserisci il Nome" CssClass="errore" />
      <asp:RegularExpressionValidator ID="RegularExpressionValidatorNome" runat="server" ControlToValidate="TextBoxNome" ValidationExpression="[^0-9<>]+" ErrorMessage="Nome non valido" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelCognome" runat="server" Text="Cognome" /></td><td><asp:TextBox ID="TextBoxCognome" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorCognome" runat="server" ControlToValidate="TextBoxCognome" ErrorMessage="Inserisci il Cognome" CssClass="errore" />
      <asp:RegularExpressionValidator ID="RegularexpressionvalidatorCognome" runat="server" ControlToValidate="TextBoxCognome" ValidationExpression="[^0-9<>]+" ErrorMessage="Cognome non valido" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelUsername" runat="server" Text="Username (e-mail)" /></td><td><asp:TextBox ID="TextBoxUsername" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorUsername" runat="server" ControlToValidate="TextBoxUsername" ErrorMessage="Inserisci l'e-mail" CssClass="errore" />
      <asp:RegularExpressionValidator ID="RegularExpressionValidatorUsername" runat="server" ControlToValidate="TextBoxUsername" ValidationExpression="\s*[\w.+'-]+@[\w-]+(\.[\w-]+)+\s*" ErrorMessage="E-mail non valida" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelTelefono" runat="server" Text="Telefono" /></td><td><asp:TextBox ID="TextBoxTelefono" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorTelefono" runat="server" ControlToValidate="TextBoxTelefono" ErrorMessage="Inserisci il Telefono" CssClass="errore" />
      <asp:RegularExpressionValidator ID="RegularExpressionValidatorTelefono" runat="server" ControlToValidate="TextBoxTelefono" ValidationExpression="[0-9+ /.-]{5,20}" ErrorMessage="Telefono non valido" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelCellulare" runat="server" Text="Cellulare" /></td><td><asp:TextBox ID="TextBoxCellulare" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorCellulare" runat="server" ControlToValidate="TextBoxCellulare" ErrorMessage="Inserisci il Cellulare" CssClass="errore" />
      <asp:RegularExpressionValidator ID="RegularExpressionValidatorSecondoTelefono" runat="server" ControlToValidate="TextBoxCellulare" ValidationExpression="[0-9+ /.-]{5,20}" ErrorMessage="Cellulare non valido" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelAziendadiRiferimento" runat="server" Text="Azienda" /></td><td><asp:TextBox ID="TextBoxAzienda" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorAzienda" runat="server" ControlToValidate="TextBoxAzienda" ErrorMessage="Inserisci l'Azienda" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelRuoloAziendaRiferimento" runat="server" Text="Ruolo in Azienda" /></td><td><asp:TextBox ID="TextBoxRuoloAzienda" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorRuoloAzienda" runat="server" ControlToValidate="TextBoxRuoloAzienda" ErrorMessage="Inserisci il Ruolo" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelNote" runat="server" Text="Note" /></td><td><asp:TextBox ID="TextBoxNote" runat="server" TextMode="MultiLine" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorNote" runat="server" ControlToValidate="TextBoxNote" ErrorMessage="Inserisci le Note" CssClass="errore" /></td></tr>
    <tr><td></td><td><asp:Button ID="ButtonModificaUtente" runat="server" Text="Salva le modifiche" /></td></tr>
  </table>
  <p><asp:Label ID="Label2" runat="server" Text="Se cambi l'Username, l'Utente ricever&agrave; una mail; la Password non cambia." /></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
