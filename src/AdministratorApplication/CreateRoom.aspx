<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.CreateRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Crea una Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2>Crea una Stanza</h2>
  <asp:Panel ID="Pannello1" runat="server">
    <p>Una Stanza ha un nome, una descrizione, un messaggio di benvenuto, un Responsabile e i suoi Utenti.
      Il Responsabile pu&ograve; essere un Utente gi&agrave; presente o un nuovo Utente.</p>
    <asp:Button ID="Button1" runat="server" Text="Inizia" CausesValidation="False" />
  </asp:Panel>
  <asp:Panel ID="Pannello2" runat="server" Visible="False">
  <table>
    <tr><td><asp:Label ID="LabelNomeStanza" runat="server" Text="Nome della Stanza" /></td><td><asp:TextBox ID="TextBoxNomeStanza" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorNome" runat="server" ControlToValidate="TextBoxNomeStanza" ErrorMessage="Inserisci il nome" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelDescrizioneStanza" runat="server" Text="Descrizione" /></td><td><asp:TextBox ID="TextBoxDescrizioneStanza" runat="server" TextMode="MultiLine" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorDescrizioneStanza" runat="server" ControlToValidate="TextBoxDescrizioneStanza" ErrorMessage="Inserisci la descrizione" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelMessaggioBenvenuto" runat="server" Text="Messaggio di benvenuto" /></td><td><asp:TextBox ID="TextBoxMessaggioBenvenuto" runat="server" TextMode="MultiLine" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorBenvenuto" runat="server" ControlToValidate="TextBoxMessaggioBenvenuto" ErrorMessage="Inserisci il benvenuto" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelResponsabile" runat="server" Text="Responsabile" /></td><td><asp:DropDownList ID="DropDownListResponsabileDellaStanza" runat="server" AutoPostBack="True" /></td></tr>
    <tr><td><asp:Label ID="LabelUtenti" runat="server" Text="Utenti" /></td><td><asp:Label ID="LabelUtentiDaSelezionare" runat="server" Text="Scegli gli Utenti della Stanza" />
      <asp:CheckBoxList ID="CheckBoxListUtenti" runat="server" /></td></tr>
    <tr><td></td><td><asp:Button ID="ButtonCreaStanza" runat="server" Text="Avanti" />
      <asp:Button ID="ButtonCancellazioneModulo" runat="server" Text="Annulla" CausesValidation="False" /></td></tr>
  </table>
  </asp:Panel>
  <asp:Panel ID="PanelTestoControllo" runat="server" Visible="False">
    <p>Il nome &egrave; libero. Crea la Stanza con il Responsabile scelto, oppure crea un nuovo Utente come Responsabile.</p>
    <asp:Button ID="ButtonCreazioneDefinitiva" runat="server" Text="Crea la Stanza" />
    <asp:Button ID="ButtonCreaNuoviUtenti" runat="server" Text="Crea un nuovo Responsabile" />
    <asp:Button ID="Button2" runat="server" Text="Modifica i dati" CausesValidation="False" />
  </asp:Panel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
