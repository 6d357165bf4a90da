<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.AddAdmin" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Nomina il Responsabile</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <asp:Panel ID="Pannello2" runat="server">
    <h2><asp:Label ID="Label1" runat="server" Text="Scegli il nuovo Responsabile della Stanza" /></h2>
    <asp:RadioButtonList ID="radiobuttonlistUtenti" runat="server" />
    <p><asp:Button ID="ButtonInsertAdmin" runat="server" Text="Nomina Responsabile" /></p>
  </asp:Panel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
