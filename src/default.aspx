<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.Login" %>
<%@ Register TagPrefix="top" TagName="Header" Src="Header.ascx" %>
<%@ Register TagPrefix="top" TagName="footer" Src="footer.ascx" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo</title><link href="Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<asp:Panel ID="PanelHome" runat="server">
    <top:Header ID="Header1" runat="server" />
    <div class="layout content">
        <h2><asp:Label ID="LabelWelcome" runat="server" /></h2>
        <p>Scegli dal menu in alto la Stanza in cui entrare.</p>
        <p><a href="ModifyPassword.aspx">Modifica la tua Password</a></p>
    </div>
</asp:Panel>
<asp:Panel ID="PanelLogin" runat="server" CssClass="content">
    <h2>LorleNo - Accesso</h2>
    <table>
        <tr><td>Username</td><td><asp:TextBox ID="TextBoxUsername" runat="server" /></td></tr>
        <tr><td>Password</td><td><asp:TextBox ID="TextBoxPassword" runat="server" TextMode="Password" /></td></tr>
        <tr><td></td><td><asp:Button ID="ButtonLogin" runat="server" Text="Entra" /></td></tr>
    </table>
    <asp:Label ID="LabelErrore" runat="server" CssClass="errore" />
    <ul>
        <li><a href="PubblicNews.aspx">News pubbliche</a></li>
        <li><a href="InsertPublicMailingList.aspx">Iscriviti alla mailing list</a></li>
        <li><a href="RemoveMailingList.aspx">Cancellati dalla mailing list</a></li>
    </ul>
</asp:Panel>
<top:footer ID="footer1" runat="server" />
</form>
</body>
</html>
