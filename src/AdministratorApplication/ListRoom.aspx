<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.ListRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Elenco Stanze</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Le Stanze di LorleNo" /></h2>
  <p><asp:Label ID="LabelCountUser" runat="server" /></p>
  <p><asp:LinkButton ID="btnFirst" runat="server" Text="Prima" OnClick="First_Click" CausesValidation="False" />
    <asp:LinkButton ID="btnPrev" runat="server" Text="Precedente" OnClick="Prev_Click" CausesValidation="False" />
    <asp:LinkButton ID="btnNext" runat="server" Text="Successiva" OnClick="Next_Click" CausesValidation="False" />
    <asp:LinkButton ID="btnLast" runat="server" Text="Ultima" OnClick="Last_Click" CausesValidation="False" /></p>
  <asp:DataList ID="DataList1" runat="server">
    <ItemTemplate>
      <h3><%# Eval("NomeStanza") %></h3>
      <p><%# Eval("DescrizioneStanza") %><br />
        <i><%# Eval("MessaggioBenvenutoStanza") %></i><br />
        Responsabile: <%# Eval("UsernameResponsabileStanza") %><br />
        Utenti:<br /><%# ListUserRoom(Eval("NomeStanza")) %><br />
        <asp:LinkButton ID="LinkButtonDelete" runat="server" Text="Cancella la Stanza" CausesValidation="False" PostBackUrl='<%# "ListRoom.aspx?IDRoomToDelete=" & Eval("IDStanza") & "&NomeStanza=" & Server.UrlEncode(Eval("NomeStanza")) %>' OnClientClick="return confirm('Sei sicuro di voler procedere?');" /></p>
    </ItemTemplate>
  </asp:DataList>
  <p><asp:LinkButton ID="Linkbutton1" runat="server" Text="Prima" OnClick="First_Click" CausesValidation="False" />
    <asp:LinkButton ID="Linkbutton2" runat="server" Text="Precedente" OnClick="Prev_Click" CausesValidation="False" />
    <asp:LinkButton ID="Linkbutton3" runat="server" Text="Successiva" OnClick="Next_Click" CausesValidation="False" />
    <asp:LinkButton ID="Linkbutton4" runat="server" Text="Ultima" OnClick="Last_Click" CausesValidation="False" /></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
