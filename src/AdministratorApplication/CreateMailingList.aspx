<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.MailingList" ValidateRequest="false" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Mailing List</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2>Invia una Mail</h2>
  <p><asp:Label ID="Label1" runat="server" Text="A chi inviare" /><br />
  <asp:DropDownList ID="DropDownList1" runat="server" AutoPostBack="True">
    <asp:ListItem Value="">Scegli i destinatari</asp:ListItem>
    <asp:ListItem>Invia una Mail alla Mailing List Pubblica</asp:ListItem>
    <asp:ListItem>Invia una Mail alla Mailing List della Intranet</asp:ListItem>
    <asp:ListItem>Invia una Mail a tutti gli utenti dell'Applicazione</asp:ListItem>
    <asp:ListItem>Seleziona una Stanza ed invia una Mail</asp:ListItem>
  </asp:DropDownList>
  <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="DropDownList1" ErrorMessage="Scegli i destinatari" CssClass="errore" />
  <asp:DropDownList ID="DropDownListStanze" runat="server" AutoPostBack="True" Visible="False" />
  <asp:RequiredFieldValidator ID="Requiredfieldvalidator4" runat="server" ControlToValidate="DropDownListStanze" InitialValue="Seleziona una Stanza" ErrorMessage="Scegli una Stanza" CssClass="errore" Visible="False" /></p>
  <p><asp:Label ID="Label2" runat="server" Text="Oggetto" /><br />
  <asp:TextBox ID="TextBoxTitolo" runat="server" Columns="60" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="TextBoxTitolo" ErrorMessage="Inserisci l'oggetto" CssClass="errore" /></p>
  <p><asp:Label ID="Label3" runat="server" Text="Messaggio" /><br />
  <ftb:FreeTextBox ID="TextBoxMail1" runat="server" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="TextBoxMail1" ErrorMessage="Scrivi il messaggio" CssClass="errore" /></p>
  <asp:Button ID="Button1" runat="server" Text="Invia" />
  <asp:Button ID="Button2" runat="server" Text="Annulla" CausesValidation="False" />
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
