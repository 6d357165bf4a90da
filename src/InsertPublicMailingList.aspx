<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.InsertPublicMailingList" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Iscrizione alla mailing list</title><link href="Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<div class="content">
<h2><asp:Label ID="Label1" runat="server">Iscrizione alla mailing list LorleNo</asp:Label></h2>
<asp:Panel ID="PanelTestoInserimento" runat="server">
    <p><asp:Label ID="LabelPresentazione" runat="server">Compila i campi: riceverai una mail con il link per confermare l'iscrizione.</asp:Label></p>
    <table>
        <tr><td><asp:Label ID="LabelNome" runat="server">Nome</asp:Label></td><td><asp:TextBox ID="TextBoxNome" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidatorNome" runat="server" ControlToValidate="TextBoxNome" Display="Dynamic" CssClass="errore" ErrorMessage="Scrivi il nome" />
            <asp:RegularExpressionValidator ID="RegularExpressionValidatorNome" runat="server" ControlToValidate="TextBoxNome" Display="Dynamic" CssClass="errore" ErrorMessage="Solo lettere" ValidationExpression="[^0-9<>@]+" /></td></tr>
        <tr><td><asp:Label ID="LabelCognome" runat="server">Cognome</asp:Label></td><td><asp:TextBox ID="TextBoxCognome" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidatorCognome" runat="server" ControlToValidate="TextBoxCognome" Display="Dynamic" CssClass="errore" ErrorMessage="Scrivi il cognome" />
            <asp:RegularExpressionValidator ID="RegularexpressionvalidatorCognome" runat="server" ControlToValidate="TextBoxCognome" Display="Dynamic" CssClass="errore" ErrorMessage="Solo lettere" ValidationExpression="[^0-9<>@]+" /></td></tr>
        <tr><td><asp:Label ID="LabelTelefono" runat="server">Telefono</asp:Label></td><td><asp:TextBox ID="TextBoxTelefono" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidatorTelefono" runat="server" ControlToValidate="TextBoxTelefono" Display="Dynamic" CssClass="errore" ErrorMessage="Scrivi il telefono" />
            <asp:RegularExpressionValidator ID="RegularExpressionValidatorTelefono" runat="server" ControlToValidate="TextBoxTelefono" Display="Dynamic" CssClass="errore" ErrorMessage="Solo cifre" ValidationExpression="[0-9 +/.-]{5,20}" /></td></tr>
        <tr><td><asp:Label ID="LabelCellulare" runat="server">Cellulare</asp:Label></td><td><asp:TextBox ID="TextBoxCellulare" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidatorCellulare" runat="server" ControlToValidate="TextBoxCellulare" Display="Dynamic" CssClass="errore" ErrorMessage="Scrivi il cellulare" />
            <asp:RegularExpressionValidator ID="RegularExpressionValidatorSecondoTelefono" runat="server" ControlToValidate="TextBoxCellulare" Display="Dynamic" CssClass="errore" ErrorMessage="Solo cifre" ValidationExpression="[0-9 +/.-]{5,20}" /></td></tr>
        <tr><td><asp:Label ID="LabelAziendadiRiferimento" runat="server">Azienda</asp:Label></td><td><asp:TextBox ID="TextBoxAzienda" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidatorAzienda" runat="server" ControlToValidate="TextBoxAzienda" Display="Dynamic" CssClass="errore" ErrorMessage="Scrivi l'azienda" /></td></tr>
        <tr><td><asp:Label ID="LabelRuoloAziendaRiferimento" runat="server">Ruolo in azienda</asp:Label></td><td><asp:TextBox ID="TextBoxRuoloAzienda" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidatorRuoloAzienda" runat="server" ControlToValidate="TextBoxRuoloAzienda" Display="Dynamic" CssClass="errore" ErrorMessage="Scrivi il ruolo" /></td></tr>
        <tr><td><asp:Label ID="LabelUsername" runat="server">E-mail</asp:Label></td><td><asp:TextBox ID="TextBoxUsername" runat="server" Columns="40" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidatorUsername" runat="server" ControlToValidate="TextBoxUsername" Display="Dynamic" CssClass="errore" ErrorMessage="Scrivi l'indirizzo e-mail" />
            <asp:RegularExpressionValidator ID="RegularExpressionValidatorUsername" runat="server" ControlToValidate="TextBoxUsername" Display="Dynamic" CssClass="errore" ErrorMessage="Indirizzo e-mail non valido" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" /></td></tr>
        <tr><td>Codice di controllo</td><td><div id="CaptchaControl1ID" runat="server">Ricopia il codice: <cc1:CaptchaControl ID="CaptchaControl1" runat="server" /></div>
            <asp:Label ID="Label2" runat="server" CssClass="errore" Visible="False">Il codice di controllo non &egrave; corretto: riprova.</asp:Label></td></tr>
        <tr><td></td><td><asp:CheckBox ID="Consenso" runat="server" Text="Acconsento al trattamento dei dati" />
            (<asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="ContrattoInserimentoUtente.aspx" Target="_blank">leggi l'informativa</asp:HyperLink>)
            <asp:CustomValidator ID="CustomValidator1" runat="server" Display="Dynamic" CssClass="errore" ErrorMessage="Serve il consenso al trattamento dei dati" /></td></tr>
        <tr><td></td><td><asp:Button ID="ButtonInserimentoUtente" runat="server" Text="Avanti" /></td></tr>
    </table>
</asp:Panel>
<asp:Panel ID="PanelTestoControllo" runat="server" Visible="False">
    <p>Conferma l'iscrizione (riceverai una mail con il link per completarla), oppure torna a modificare i dati.</p>
    <asp:Button ID="ButtonInserimentoDefinitivo" runat="server" Text="Conferma l'iscrizione" />
    <asp:Button ID="ButtonModifica" runat="server" Text="Modifica i dati" CausesValidation="False" />
    <asp:Button ID="ButtonCancellazione" runat="server" Text="Annulla" CausesValidation="False" />
</asp:Panel>
<p><a href="default.aspx">Torna alla pagina iniziale</a></p>
</div>
</form>
</body>
</html>
