<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.PubblicNewsToShow" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - News pubbliche</title><link href="Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<div class="content">
<h2><asp:Label ID="Label1" runat="server">News pubbliche</asp:Label></h2>
<ajax:AjaxPanel ID="Ajaxpanel1" runat="server">
    <p><asp:Label ID="LblCountNews" runat="server" /></p>
    <p>
        <asp:LinkButton ID="btnFirst" runat="server" OnClick="First_Click" Visible="False">&lt;&lt; Prima</asp:LinkButton>
        <asp:LinkButton ID="btnPrev" runat="server" OnClick="Prev_Click" Visible="False">&lt; Precedente</asp:LinkButton>
        <asp:LinkButton ID="btnNext" runat="server" OnClick="Next_Click" Visible="False">Successiva &gt;</asp:LinkButton>
        <asp:LinkButton ID="btnLast" runat="server" OnClick="Last_Click" Visible="False">Ultima &gt;&gt;</asp:LinkButton>
    </p>
    <asp:DataList ID="DataList2" runat="server" Width="100%">
        <ItemTemplate>
            <h3><%# DataBinder.Eval(Container.DataItem, "Titolo") %></h3>
            <h4><%# DataBinder.Eval(Container.DataItem, "SottoTitolo") %></h4>
            <p><i><%# DataBinder.Eval(Container.DataItem, "DataInserimento", "{0:dd/MM/yyyy HH:mm}") %> - <%# DataBinder.Eval(Container.DataItem, "Autore") %></i></p>
            <asp:Image ID="ImageNews" runat="server" ImageUrl='<%# DataBinder.Eval(Container.DataItem, "LinkImmagine") %>' />
            <div><%# Server.HtmlDecode(Eval("Notizia").ToString()) %></div>
            <asp:LinkButton ID="LinkButtonChiudi" runat="server" OnCommand="CommandBtn_Close">Chiudi la News</asp:LinkButton>
            <hr />
        </ItemTemplate>
    </asp:DataList>
    <asp:DataList ID="DataList1" runat="server" Width="100%">
        <ItemTemplate>
            <b><%# DataBinder.Eval(Container.DataItem, "Titolo") %></b><br />
            <%# DataBinder.Eval(Container.DataItem, "SottoTitolo") %><br />
            <i><%# DataBinder.Eval(Container.DataItem, "DataInserimento", "{0:dd/MM/yyyy}") %> - <%# DataBinder.Eval(Container.DataItem, "Autore") %></i>
            <asp:LinkButton ID="LinkButtonApri" runat="server" OnCommand="CommandBtn_Click" CommandArgument='<%# DataBinder.Eval(Container.DataItem, "IDNews") %>'>Leggi</asp:LinkButton>
            <hr />
        </ItemTemplate>
    </asp:DataList>
    <p>
        <asp:LinkButton ID="Linkbutton1" runat="server" OnClick="First_Click" Visible="False">&lt;&lt; Prima</asp:LinkButton>
        <asp:LinkButton ID="Linkbutton2" runat="server" OnClick="Prev_Click" Visible="False">&lt; Precedente</asp:LinkButton>
        <asp:LinkButton ID="Linkbutton3" runat="server" OnClick="Next_Click" Visible="False">Successiva &gt;</asp:LinkButton>
        <asp:LinkButton ID="Linkbutton4" runat="server" OnClick="Last_Click" Visible="False">Ultima &gt;&gt;</asp:LinkButton>
        <asp:LinkButton ID="Linkbutton5" runat="server" Visible="False" />
        <asp:LinkButton ID="Linkbutton6" runat="server" Visible="False" />
        <asp:Image ID="Image1" runat="server" Visible="False" />
    </p>
</ajax:AjaxPanel>
<p><a href="PubblicNews.aspx">Torna alle News pubbliche</a></p>
</div>
</form>
</body>
</html>
