<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.ListUserUserRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Elenco Utenti</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuUserRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Elenco degli Utenti" /></h2>
  <p><asp:Label ID="Label2" runat="server" Text="Per ogni Utente attivo: ruoli, stato e ultimo accesso." /></p>
  <p><asp:LinkButton ID="Linkbutton1" runat="server" Text="Prima" OnClick="First_Click" Visible="False" />
  <asp:LinkButton ID="Linkbutton2" runat="server" Text="Precedente" OnClick="Prev_Click" Visible="False" />
  <asp:LinkButton ID="Linkbutton3" runat="server" Text="Successiva" OnClick="Next_Click" Visible="False" />
  <asp:LinkButton ID="Linkbutton4" runat="server" Text="Ultima" OnClick="Last_Click" Visible="False" /></p>
  <asp:DataList ID="DataList1" runat="server" Visible="False" OnItemCreated="Item_Created">
    <ItemTemplate>
      <h3><asp:Image ID="UserOnline" runat="server" AlternateText="" /> <%# Eval("Nome") %> <%# Eval("Cognome") %> (<%# Eval("Username") %>)</h3>
      <p><%# Eval("Azienda") %> <%# Eval("RuoloAzienda") %> - Tel. <%# Eval("Telefono") %> Cell. <%# Eval("Cellulare") %></p>
      <p><asp:Label ID="LabelAdminApplication" runat="server" /><asp:Label ID="LabelAdminRoom" runat="server" /><asp:Label ID="LabelUser" runat="server" /></p>
      <p><small><asp:Label ID="LblLastLogin" runat="server" /></small></p>
    </ItemTemplate>
  </asp:DataList>
  <p><asp:LinkButton ID="btnFirst" runat="server" Text="Prima" OnClick="First_Click" Visible="False" />
  <asp:LinkButton ID="btnPrev" runat="server" Text="Precedente" OnClick="Prev_Click" Visible="False" />
  <asp:LinkButton ID="btnNext" runat="server" Text="Successiva" OnClick="Next_Click" Visible="False" />
  <asp:LinkButton ID="btnLast" runat="server" Text="Ultima" OnClick="Last_Click" Visible="False" /></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
