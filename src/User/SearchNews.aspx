<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.SearchNewsUserRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Cerca le News</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuUserRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="LabelPresentation" runat="server" Text="Cerca le News della Stanza" /></h2>
  <p><asp:Label ID="Label5" runat="server" Text="Compila uno dei campi: il testo vale più del titolo, il titolo più dell'autore." /></p>
  <table>
    <tr><td><asp:Label ID="Label1" runat="server" Text="Autore" /></td>
      <td><asb:AutoSuggestBox ID="TextBoxUsrName" runat="server" DataPage="~/Get_Username.aspx" DataType="Username" Columns="40" /></td></tr>
    <tr><td><asp:Label ID="LabelTitolo" runat="server" Text="Il titolo inizia con" /></td>
      <td><asp:TextBox ID="TextBoxTitolo" runat="server" Columns="40" /></td></tr>
    <tr><td><asp:Label ID="Label3" runat="server" Text="Il testo contiene" /></td>
      <td><asp:TextBox ID="TextBoxNotizia" runat="server" Columns="40" /></td></tr>
    <tr><td></td><td><asp:ImageButton ID="ImageButtonSearch" runat="server" ImageUrl="~/images/cerca.svg" AlternateText="Cerca" ToolTip="Cerca" />
      <asp:ImageButton ID="ImageButton1" runat="server" ImageUrl="~/images/annulla.svg" AlternateText="Nuova ricerca" ToolTip="Nuova ricerca" /></td></tr>
  </table>
  <asp:DataList ID="DataList2" runat="server" Visible="False">
    <ItemTemplate>
      <h3><%# Eval("Titolo") %></h3>
      <p><i><%# Eval("SottoTitolo") %></i><br /><small><%# Eval("DataInserimento") %> - <%# Eval("Autore") %></small></p>
      <asp:Image ID="ImageNews" runat="server" ImageUrl='<%# Eval("LinkImmagine") %>' AlternateText="" />
      <div><%# Server.HtmlDecode(Eval("Notizia").ToString()) %></div>
      <asp:LinkButton ID="LinkButtonChiudi" runat="server" Text="Chiudi" OnCommand="CommandBtn_Close" />
    </ItemTemplate>
  </asp:DataList>
  <asp:Panel ID="ShowResult" runat="server" Visible="False">
    <h3><asp:Label ID="Label4" runat="server" Text="News trovate" /></h3>
    <p><asp:LinkButton ID="Linkbutton1" runat="server" Text="Prima" OnClick="First_Click" Visible="False" />
    <asp:LinkButton ID="Linkbutton2" runat="server" Text="Precedente" OnClick="Prev_Click" Visible="False" />
    <asp:LinkButton ID="Linkbutton3" runat="server" Text="Successiva" OnClick="Next_Click" Visible="False" />
    <asp:LinkButton ID="Linkbutton4" runat="server" Text="Ultima" OnClick="Last_Click" Visible="False" /></p>
    <asp:DataList ID="DataList1" runat="server">
      <ItemTemplate>
        <p><b><%# Eval("Titolo") %></b> - <%# Eval("SottoTitolo") %><br />
        <small><%# Eval("DataInserimento") %> - <%# Eval("Autore") %></small>
        <asp:LinkButton ID="LinkButtonApri" runat="server" Text="Leggi" OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("IDNews") %>' /></p>
      </ItemTemplate>
    </asp:DataList>
    <p><asp:LinkButton ID="btnFirst" runat="server" Text="Prima" OnClick="First_Click" Visible="False" />
    <asp:LinkButton ID="btnPrev" runat="server" Text="Precedente" OnClick="Prev_Click" Visible="False" />
    <asp:LinkButton ID="btnNext" runat="server" Text="Successiva" OnClick="Next_Click" Visible="False" />
    <asp:LinkButton ID="btnLast" runat="server" Text="Ultima" OnClick="Last_Click" Visible="False" /></p>
  </asp:Panel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
