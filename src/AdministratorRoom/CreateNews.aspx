<%@ Page Language="vb" AutoEventWireup="false" ValidateRequest="false" Inherits="LorleNo.CreateNewsAdminRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Nuova News</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2>Scrivi una News</h2>
  <ajax:AjaxPanel ID="Ajaxpanel1" runat="server">
  <div id="PanelFirstNewsVisible" runat="server">
    <p><asp:Label ID="LblinserimentoNews" runat="server" /></p>
    <p>Titolo<br /><asp:TextBox ID="TextBox1" runat="server" Columns="60" MaxLength="200" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="TextBox1" ErrorMessage="Scrivi il titolo" CssClass="errore" /></p>
    <p>Sottotitolo<br /><asp:TextBox ID="TextBox2" runat="server" Columns="60" MaxLength="200" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="TextBox2" ErrorMessage="Scrivi il sottotitolo" CssClass="errore" /></p>
    <p>Testo della News<br /><ftb:FreeTextBox ID="TextBox3" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="TextBox3" ErrorMessage="Scrivi il testo" CssClass="errore" /></p>
    <p>Immagine (facoltativa, max 120 KB e 640x480)<br /><input id="MyFile" type="file" runat="server" /></p>
    <p><asp:CheckBox ID="CheckBox1" runat="server" /></p>
    <asp:Button ID="Button1" runat="server" Text="Anteprima" />
  </div>
  <div id="PanelsecondNewsVisible" runat="server" visible="false">
    <p><asp:Label ID="Label7" runat="server" Visible="False" /></p>
    <p><asp:Label ID="Label4" runat="server" /><br /><asp:Label ID="Label5" runat="server" /><asp:Label ID="Label6" runat="server" /></p>
    <p><asp:Image ID="Image1" runat="server" Visible="False" AlternateText="Immagine della News" /></p>
    <p><asp:Label ID="Label8" runat="server" Visible="False" /></p>
    <asp:Button ID="Button2" runat="server" Text="Salva la News" Visible="False" CausesValidation="False" />
    <asp:Button ID="Button4" runat="server" Text="Modifica" Visible="False" CausesValidation="False" />
    <asp:Button ID="Button3" runat="server" Text="Annulla" Visible="False" CausesValidation="False" />
  </div>
  </ajax:AjaxPanel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
