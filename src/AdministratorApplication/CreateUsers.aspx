<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.User" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Crea un Utente</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="LabelPresentazione" runat="server" Text="Crea un nuovo Utente" /></h2>
  <asp:Panel ID="ShowContent" runat="server">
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
    <tr><td><asp:Label ID="LabelStanza" runat="server" Text="Stanza" /></td><td><asp:DropDownList ID="DropDownListStanze" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorStanze" runat="server" ControlToValidate="DropDownListStanze" InitialValue="Seleziona una Stanza" ErrorMessage="Scegli una Stanza" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelRuoloUtente" runat="server" Text="Ruolo nella Stanza" /></td><td>
      <asp:DropDownList ID="DropDownListRuoloStanza" runat="server" AutoPostBack="True">
        <asp:ListItem Value="">Seleziona un Ruolo</asp:ListItem>
        <asp:ListItem Value="User">Utente</asp:ListItem>
        <asp:ListItem Value="AdministratorRoom">Amministratore della Stanza</asp:ListItem>
      </asp:DropDownList>
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorRuoloApplicazione" runat="server" ControlToValidate="DropDownListRuoloStanza" ErrorMessage="Scegli un Ruolo" CssClass="errore" /></td></tr>
    <tr><td>Permessi</td><td><asp:CheckBoxList ID="CheckBoxListPermessiUtente" runat="server">
        <asp:ListItem Value="Eventi">Inserimento Eventi</asp:ListItem>
        <asp:ListItem Value="News">Inserimento News</asp:ListItem>
        <asp:ListItem Value="Documenti">Inserimento Documenti</asp:ListItem>
      </asp:CheckBoxList></td></tr>
    <tr><td></td><td><asp:CheckBox ID="CheckBoxMailListPubblica" runat="server" Text="Iscrivi anche alla Mailing List pubblica" /></td></tr>
    <tr><td></td><td><asp:CheckBox ID="Consenso" runat="server" Text="Consenso al trattamento dei dati" />
      <asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/ContrattoInserimentoUtente.aspx" Target="_blank">Leggi l'informativa</asp:HyperLink>
      <asp:CustomValidator ID="CustomValidator1" runat="server" ErrorMessage="Serve il consenso" CssClass="errore" /></td></tr>
    <tr><td></td><td><asp:Button ID="ButtonInserimentoUtente" runat="server" Text="Avanti" />
      <asp:Button ID="Button2" runat="server" Text="Annulla" CausesValidation="False" /></td></tr>
  </table>
  </asp:Panel>
  <asp:Panel ID="PanelTestoControllo" runat="server" Visible="False">
    <p>Confermi l'inserimento dell'Utente? Gli verr&agrave; inviata una mail con Username e Password.</p>
    <asp:Button ID="ButtonInserimentoDefinitivo" runat="server" Text="Conferma" />
    <asp:Button ID="Button1" runat="server" Text="Modifica i dati" CausesValidation="False" />
  </asp:Panel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
