<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.ListUserAdminRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Elenco Utenti</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Gli Utenti di LorleNo" /></h2>
  <p><asp:LinkButton ID="btnFirst" runat="server" Text="Prima" OnClick="First_Click" />
    <asp:LinkButton ID="btnPrev" runat="server" Text="Precedente" OnClick="Prev_Click" />
    <asp:LinkButton ID="btnNext" runat="server" Text="Successiva" OnClick="Next_Click" />
    <asp:LinkButton ID="btnLast" runat="server" Text="Ultima" OnClick="Last_Click" /></p>
  <asp:DataList ID="DataList1" runat="server" OnItemCreated="Item_Created">
    <ItemTemplate>
      <h3><asp:Image ID="UserOnline" runat="server" AlternateText="Stato" /> <%# Eval("Nome") %> <%# Eval("Cognome") %> (<%# Eval("Username") %>)</h3>
      <p><%# Eval("Azienda") %> <%# Eval("RuoloAzienda") %> &middot; Tel. <%# Eval("Telefono") %> &middot; Cell. <%# Eval("Cellulare") %><br />
        <asp:Label ID="LabelAdminApplication" runat="server" />
        <asp:Label ID="LabelAdminRoom" runat="server" />
        <asp:Label ID="LabelUser" runat="server" />
        <asp:Label ID="LblLastLogin" runat="server" /><br />
        <asp:LinkButton ID="LinkButtonDelete" runat="server" Text="Cancella l'Utente da LorleNo" PostBackUrl='<%# "ListUser.aspx?IDUtenteToDelete=" & Server.UrlEncode(Eval("Username")) %>' OnClientClick="return confirm('Sei sicuro di voler procedere?');" /></p>
    </ItemTemplate>
  </asp:DataList>
  <p><asp:LinkButton ID="Linkbutton1" runat="server" Text="Prima" OnClick="First_Click" />
    <asp:LinkButton ID="Linkbutton2" runat="server" Text="Precedente" OnClick="Prev_Click" />
    <asp:LinkButton ID="Linkbutton3" runat="server" Text="Successiva" OnClick="Next_Click" />
    <asp:LinkButton ID="Linkbutton4" runat="server" Text="Ultima" OnClick="Last_Click" /></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
