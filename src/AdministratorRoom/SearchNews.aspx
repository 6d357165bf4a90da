<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.SearchNewsAdminRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Cerca News</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="LabelPresentation" runat="server" Text="Cerca le News della Stanza" /></h2>
  <table>
    <tr><td><asp:Label ID="Label1" runat="server" Text="Autore" /></td>
      <td><asb:AutoSuggestBox ID="TextBoxUsrName" runat="server" DataPage="~/Get_Username.aspx" DataType="Username" Columns="40" /></td></tr>
    <tr><td><asp:Label ID="LabelTitolo" runat="server" Text="Titolo che inizia con" /></td>
      <td><asp:TextBox ID="TextBoxTitolo" runat="server" Columns="40" /></td></tr>
    <tr><td><asp:Label ID="Label3" runat="server" Text="Testo che contiene" /></td>
      <td><asp:TextBox ID="TextBoxNotizia" runat="server" Columns="40" /></td></tr>
    <tr><td></td><td><asp:ImageButton ID="ImageButtonSearch" runat="server" ImageUrl="~/images/cerca.svg" AlternateText="Cerca" ToolTip="Cerca" />
      <asp:ImageButton ID="ImageButton1" runat="server" ImageUrl="~/images/annulla.svg" AlternateText="Nuova ricerca" ToolTip="Nuova ricerca" /></td></tr>
  </table>
  <asp:DataList ID="DataList2" runat="server" Visible="False">
    <ItemTemplate>
      <h3><%# Eval("Titolo") %></h3>
      <p><i><%# Eval("SottoTitolo") %></i></p>
      <div><%# Server.HtmlDecode(Eval("Notizia")) %></div>
      <p><asp:Image ID="ImageNews" runat="server" ImageUrl='<%# Eval("LinkImmagine") %>' AlternateText="" /></p>
      <p>Autore: <%# Eval("Autore") %>, <%# Eval("DataInserimento") %>
        <asp:LinkButton ID="LinkButtonChiudi" runat="server" Text="Chiudi" OnCommand="CommandBtn_Close" /></p>
    </ItemTemplate>
  </asp:DataList>
  <asp:Image ID="Image1" runat="server" Visible="False" />
  <asp:Panel ID="ShowResult" runat="server" Visible="False">
    <p><asp:LinkButton ID="btnFirst" runat="server" Text="Prima" OnClick="First_Click" />
      <asp:LinkButton ID="btnPrev" runat="server" Text="Precedente" OnClick="Prev_Click" />
      <asp:LinkButton ID="btnNext" runat="server" Text="Successiva" OnClick="Next_Click" />
      <asp:LinkButton ID="btnLast" runat="server" Text="Ultima" OnClick="Last_Click" /></p>
    <asp:DataList ID="DataList1" runat="server">
      <ItemTemplate>
        <p><b><%# Eval("Titolo") %></b> - <%# Eval("SottoTitolo") %><br />
          di <%# Eval("Autore") %>, <%# Eval("DataInserimento") %>
          <asp:LinkButton ID="LinkButtonLeggi" runat="server" Text="Leggi" OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("IDNews") %>' />
          <asp:LinkButton ID="LinkButtonDelete" runat="server" Text="Elimina" PostBackUrl='<%# "SearchNews.aspx?IDNewsToDelete=" & Eval("IDNews") %>' OnClientClick="return confirm('Sei sicuro di voler procedere?');" /></p>
      </ItemTemplate>
    </asp:DataList>
    <p><asp:LinkButton ID="Linkbutton1" runat="server" Text="Prima" OnClick="First_Click" />
      <asp:LinkButton ID="Linkbutton2" runat="server" Text="Precedente" OnClick="Prev_Click" />
      <asp:LinkButton ID="Linkbutton3" runat="server" Text="Successiva" OnClick="Next_Click" />
      <asp:LinkButton ID="Linkbutton4" runat="server" Text="Ultima" OnClick="Last_Click" /></p>
  </asp:Panel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
