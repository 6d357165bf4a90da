<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.ModifyPassword" %>
<%@ Register TagPrefix="top" TagName="Header" Src="Header.ascx" %>
<%@ Register TagPrefix="top" TagName="footer" Src="footer.ascx" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Modifica Password</title><link href="Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<top:Header ID="Header1" runat="server" />
<div class="content">
    <h2>Modifica Password</h2>
    <table>
        <tr><td>Password attuale</td><td><asp:TextBox ID="TextBoxPassword" runat="server" TextMode="Password" /></td></tr>
        <tr><td>Nuova Password</td><td><asp:TextBox ID="TextBoxNuovaPassword" runat="server" TextMode="Password" /></td></tr>
        <tr><td>Ripeti la nuova Password</td><td><asp:TextBox ID="TextBoxRipetiPassword" runat="server" TextMode="Password" /></td></tr>
        <tr><td></td><td><asp:Button ID="ButtonModifica" runat="server" Text="Modifica" /></td></tr>
    </table>
    <asp:Label ID="LabelMessaggio" runat="server" CssClass="errore" />
</div>
<top:footer ID="footer1" runat="server" />
</form>
</body>
</html>
