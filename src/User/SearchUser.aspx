<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.SearchUserUserRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Cerca gli Utenti</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuUserRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="LabelPresentation" runat="server" Text="Cerca gli Utenti" /></h2>
  <p><asp:Label ID="Label4" runat="server" Text="Compila uno dei campi: l'azienda vale più del cognome, il cognome più dello username." /></p>
  <table>
    <tr><td><asp:Label ID="Label1" runat="server" Text="Username" /></td>
      <td><asb:AutoSuggestBox ID="TextBoxUsrName" runat="server" DataPage="~/Get_Username.aspx" DataType="Username" Columns="40" /></td></tr>
    <tr><td><asp:Label ID="Label2" runat="server" Text="Cognome" /></td>
      <td><asp:TextBox ID="TextBoxCognome" runat="server" Columns="40" /></td></tr>
    <tr><td><asp:Label ID="Label3" runat="server" Text="L'azienda contiene" /></td>
      <td><asp:TextBox ID="TextBoxAzienda" runat="server" Columns="40" /></td></tr>
    <tr><td></td><td><asp:ImageButton ID="ImageButtonSearch" runat="server" ImageUrl="~/images/cerca.svg" AlternateText="Cerca" ToolTip="Cerca" />
      <asp:ImageButton ID="ImageButton1" runat="server" ImageUrl="~/images/annulla.svg" AlternateText="Nuova ricerca" ToolTip="Nuova ricerca" /></td></tr>
  </table>
  <asp:Panel ID="ShowResult" runat="server" Visible="False">
    <h3><asp:Label ID="Label5" runat="server" Text="Utenti trovati" /></h3>
    <p><asp:LinkButton ID="Linkbutton1" runat="server" Text="Prima" OnClick="First_Click" Visible="False" />
    <asp:LinkButton ID="Linkbutton2" runat="server" Text="Precedente" OnClick="Prev_Click" Visible="False" />
    <asp:LinkButton ID="Linkbutton3" runat="server" Text="Successiva" OnClick="Next_Click" Visible="False" />
    <asp:LinkButton ID="Linkbutton4" runat="server" Text="Ultima" OnClick="Last_Click" Visible="False" /></p>
    <asp:DataList ID="DataList1" runat="server" OnItemCreated="Item_Created">
      <ItemTemplate>
        <h3><asp:Image ID="UserOnline" runat="server" AlternateText="" /> <%# Eval("Nome") %> <%# Eval("Cognome") %> (<%# Eval("Username") %>)</h3>
        <p><%# Eval("Azienda") %> <%# Eval("RuoloAzienda") %> - Tel. <%# Eval("Telefono") %> Cell. <%# Eval("Cellulare") %></p>
        <p><asp:Label ID="LabelAdminApplication" runat="server" /><asp:Label ID="LabelAdminRoom" runat="server" /><asp:Label ID="LabelUser" runat="server" /></p>
        <p><small><asp:Label ID="LblLastLogin" runat="server" /></small>
        <asp:LinkButton ID="LinkButtonChiudi" runat="server" Text="Chiudi" OnCommand="CommandBtn_Close" /></p>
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
