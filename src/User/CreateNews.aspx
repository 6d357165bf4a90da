<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.CreateNewsUserRoom" ValidateRequest="false" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Scrivi una News</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuUserRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2>Scrivi una News</h2>
  <div id="PanelFirstNewsVisible" runat="server">
    <p><asp:Label ID="LblinserimentoNews" runat="server" /></p>
    <table>
      <tr><td><asp:Label ID="Label1" runat="server" Text="Titolo" /></td>
        <td><asp:TextBox ID="TextBox1" runat="server" MaxLength="200" Columns="60" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="TextBox1" ErrorMessage="Inserisci il titolo" CssClass="errore" /></td></tr>
      <tr><td><asp:Label ID="Label2" runat="server" Text="Sottotitolo" /></td>
        <td><asp:TextBox ID="TextBox2" runat="server" MaxLength="200" Columns="60" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="TextBox2" ErrorMessage="Inserisci il sottotitolo" CssClass="errore" /></td></tr>
      <tr><td><asp:Label ID="Label3" runat="server" Text="Testo della News" /></td>
        <td><ftb:FreeTextBox ID="TextBox3" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="TextBox3" ErrorMessage="Inserisci il testo" CssClass="errore" /></td></tr>
      <tr><td><asp:Label ID="Label9" runat="server" Text="Immagine (facoltativa, max 120 KB e 640x480)" /></td>
        <td><input id="MyFile" type="file" runat="server" /></td></tr>
    </table>
    <ajax:AjaxPanel ID="Ajaxpanel1" runat="server">
      <asp:CheckBox ID="CheckBox1" runat="server" AutoPostBack="True" />
    </ajax:AjaxPanel>
    <p><asp:Button ID="Button1" runat="server" Text="Anteprima" /></p>
  </div>
  <div id="PanelsecondNewsVisible" runat="server" visible="false">
    <h3><asp:Label ID="Label10" runat="server" Text="Anteprima della News" /></h3>
    <p><asp:Label ID="Label4" runat="server" /></p>
    <p><asp:Label ID="Label5" runat="server" /></p>
    <asp:Label ID="Label6" runat="server" />
    <p><asp:Image ID="Image1" runat="server" Visible="False" AlternateText="" /></p>
    <p><asp:Label ID="Label7" runat="server" Visible="False" /><br />
    <asp:Label ID="Label8" runat="server" Visible="False" /></p>
    <p><asp:Button ID="Button2" runat="server" Text="Salva la News" Visible="False" CausesValidation="False" />
    <asp:Button ID="Button4" runat="server" Text="Modifica" Visible="False" CausesValidation="False" />
    <asp:Button ID="Button3" runat="server" Text="Annulla" Visible="False" CausesValidation="False" /></p>
  </div>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
