<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.CreateNews" ValidateRequest="false" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Scrivi una News</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2>Scrivi una News</h2>
  <div id="PanelFirstNewsVisible" runat="server">
    <p><asp:Label ID="Label1" runat="server" Text="Titolo" /><br />
    <asp:TextBox ID="TextBox1" runat="server" Columns="60" MaxLength="200" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="TextBox1" ErrorMessage="Inserisci il titolo" CssClass="errore" /></p>
    <p><asp:Label ID="Label2" runat="server" Text="Sottotitolo" /><br />
    <asp:TextBox ID="TextBox2" runat="server" Columns="60" MaxLength="200" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="TextBox2" ErrorMessage="Inserisci il sottotitolo" CssClass="errore" /></p>
    <p><asp:Label ID="Label3" runat="server" Text="Testo della News" /><br />
    <ftb:FreeTextBox ID="TextBox3" runat="server" />
    <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="TextBox3" ErrorMessage="Inserisci il testo" CssClass="errore" /></p>
    <ajax:AjaxPanel ID="Ajaxpanel1" runat="server">
      <p><asp:Label ID="Label9" runat="server" Text="Dove pubblicare la News" /></p>
      <asp:RadioButtonList ID="RadioButtonList1" runat="server" AutoPostBack="True">
        <asp:ListItem Value="OneRoom">In una Stanza</asp:ListItem>
        <asp:ListItem Value="AllRoom">In tutta la Intranet</asp:ListItem>
        <asp:ListItem Value="Pubblic">Nella Sezione Pubblica</asp:ListItem>
      </asp:RadioButtonList>
      <p><asp:DropDownList ID="DropDownListStanze" runat="server" AutoPostBack="True" Visible="False" /></p>
      <p><asp:CheckBox ID="CheckBox1" runat="server" AutoPostBack="True" Visible="False" />
      <asp:CheckBox ID="CheckBox2" runat="server" AutoPostBack="True" Visible="False" />
      <asp:CheckBox ID="CheckBox3" runat="server" AutoPostBack="True" Visible="False" /></p>
    </ajax:AjaxPanel>
    <p><asp:Label ID="Label10" runat="server" Text="Immagine (facoltativa, max 120 KB e 640x480)" /><br />
    <input id="MyFile" type="file" runat="server" /></p>
    <asp:Button ID="Button1" runat="server" Text="Anteprima" />
  </div>
  <div id="PanelsecondNewsVisible" runat="server" visible="false">
    <p><asp:Label ID="Label4" runat="server" /><br /><asp:Label ID="Label5" runat="server" /></p>
    <asp:Image ID="Image1" runat="server" Visible="False" AlternateText="" />
    <asp:Label ID="Label6" runat="server" />
    <p><asp:Label ID="Label7" runat="server" Visible="False" /><br /><asp:Label ID="Label8" runat="server" Visible="False" /></p>
    <asp:Button ID="Button2" runat="server" Text="Salva la News" Visible="False" CausesValidation="False" />
    <asp:Button ID="Button4" runat="server" Text="Modifica" Visible="False" CausesValidation="False" />
    <asp:Button ID="Button3" runat="server" Text="Annulla" Visible="False" CausesValidation="False" />
  </div>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
