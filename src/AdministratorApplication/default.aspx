<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo._defaultAdministratorApplication" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Amministrazione</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="LabelWelcome" runat="server" /></h2>
  <h3>News attive</h3>
  <p><asp:Label ID="notizie" runat="server" /></p>
  <asp:DataList ID="DataList1" runat="server" Visible="False">
    <ItemTemplate>
      <p><b><%# Eval("Titolo") %></b> - <%# Eval("SottoTitolo") %><br />
      <small><%# Eval("DataInserimento") %> - <%# Eval("Autore") %> <%# Eval("Stanza") %></small>
      <asp:LinkButton ID="LinkButtonApri" runat="server" Text="Leggi" OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("IDNews") %>' /></p>
    </ItemTemplate>
  </asp:DataList>
  <% If CInt(ViewState("CountItems")) > 3 Then %>
  <p>Pagine:
  <% For i As Integer = 0 To (CInt(ViewState("CountItems")) - 1) \ 3 %>
    <a href="default.aspx?Page=<%= i %>"><%= i + 1 %></a>
  <% Next %></p>
  <% End If %>
  <asp:DataList ID="DataList2" runat="server" Visible="False">
    <ItemTemplate>
      <h3><%# Eval("Titolo") %></h3>
      <p><i><%# Eval("SottoTitolo") %></i><br /><small><%# Eval("DataInserimento") %> - <%# Eval("Autore") %></small></p>
      <asp:Image ID="Image1" runat="server" ImageUrl='<%# Eval("LinkImmagine") %>' AlternateText="" />
      <div><%# Server.HtmlDecode(Eval("Notizia").ToString()) %></div>
      <asp:LinkButton ID="LinkButtonChiudi" runat="server" Text="Chiudi" OnCommand="CommandBtn_Close" />
    </ItemTemplate>
  </asp:DataList>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
