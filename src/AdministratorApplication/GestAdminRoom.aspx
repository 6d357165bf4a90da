<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.GestAdminRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Responsabile della Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Il Responsabile della Stanza" /></h2>
  <asp:DataList ID="DataList1" runat="server" OnItemCreated="Item_Created">
    <ItemTemplate>
      <h3><asp:Image ID="UserOnline" runat="server" AlternateText="Stato" /> <%# Eval("Nome") %> <%# Eval("Cognome") %> (<%# Eval("Username") %>)</h3>
      <p><%# Eval("Azienda") %> <%# Eval("RuoloAzienda") %> &middot; Tel. <%# Eval("Telefono") %> &middot; Cell. <%# Eval("Cellulare") %><br />
        <asp:Label ID="LabelAdminApplication" runat="server" />
        <asp:Label ID="LabelAdminRoom" runat="server" />
        <asp:Label ID="LabelUser" runat="server" /><br />
        <asp:LinkButton ID="LinkButtonDelete" runat="server" Text="Revoca il ruolo di Responsabile e nominane un altro" PostBackUrl='<%# "GestAdminRoom.aspx?IDUtenteToDelete=" & Server.UrlEncode(Eval("Username")) %>' OnClientClick="return confirm('Sei sicuro di voler procedere?');" /></p>
    </ItemTemplate>
  </asp:DataList>
  <p><asp:Label ID="LblLastLogin" runat="server" /></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
