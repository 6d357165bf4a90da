<%@ Control Language="vb" AutoEventWireup="false" Inherits="LorleNo.MainMenuUserRoom" %>
<div class="mainmenu">
    <asp:HyperLink ID="Hyperlink1" runat="server" NavigateUrl="~/User/default.aspx"><asp:Image ID="Image1" runat="server" ImageUrl="~/images/home.svg" AlternateText="" /> Home della Stanza</asp:HyperLink>
    <asp:Panel ID="MiniAlert" runat="server" Visible="False">
        <asp:Label ID="Label1" runat="server" Text="Puoi inserire:" />
        <asp:HyperLink ID="Hyperlink2" runat="server" NavigateUrl="~/User/CreateEvents.aspx" Visible="False">Eventi</asp:HyperLink>
        <asp:HyperLink ID="Hyperlink3" runat="server" NavigateUrl="~/User/CreateNews.aspx" Visible="False">News</asp:HyperLink>
        <asp:HyperLink ID="Hyperlink4" runat="server" NavigateUrl="~/User/CreateDocument.aspx" Visible="False">Documenti</asp:HyperLink>
    </asp:Panel>
    <asp:HyperLink ID="LinkGestioneNews" runat="server" NavigateUrl="~/User/SearchNews.aspx">Cerca le News</asp:HyperLink>
    <asp:HyperLink ID="LinkArchivioDocumenti" runat="server" NavigateUrl="~/User/DownloadDocument.aspx">Elenco Documenti</asp:HyperLink>
    <a href="SearchDocument.aspx">Cerca i Documenti</a>
    <asp:HyperLink ID="LinkGestioneStanze" runat="server" NavigateUrl="~/User/ListRoom.aspx">Elenco Stanze</asp:HyperLink>
    <a href="ListUser.aspx">Elenco Utenti</a>
    <asp:HyperLink ID="Hyperlink5" runat="server" NavigateUrl="~/User/SearchUser.aspx"><asp:Image ID="Image2" runat="server" ImageUrl="~/images/utente.svg" AlternateText="" /> Cerca gli Utenti</asp:HyperLink>
    <asp:HyperLink ID="LinkModificaPassword" runat="server" NavigateUrl="~/ModifyPassword.aspx">Modifica Password</asp:HyperLink>
<ajax:AjaxPanel ID="Ajaxpanel1" runat="server">
    <tip:TipScript ID="TipScript1" runat="server" />
    <asp:Calendar ID="CalendarioEventoSpeciale" runat="server" OnDayRender="Calendar1_DayRender" OnVisibleMonthChanged="SelectedDayFixed" Width="210px" />
    <asp:LinkButton ID="LinkButtonGenereEvento" runat="server" Text="Visualizza gli Eventi Privati" CausesValidation="False" />
    <asp:Image ID="Legenda" runat="server" ImageUrl="~/images/legenda.svg" AlternateText="Verde: eventi pubblici - Rosso: eventi privati" />
</ajax:AjaxPanel>
<ajax:AjaxPanel ID="Ajaxpanel2" runat="server">
    <asp:DataGrid ID="DataGridEvento" runat="server" AutoGenerateColumns="False" Visible="False">
        <Columns>
            <asp:BoundColumn DataField="TitoloEvento" HeaderText="Evento" />
            <asp:BoundColumn DataField="DescrizioneEvento" HeaderText="Descrizione" />
            <asp:BoundColumn DataField="OraInizioEvento" HeaderText="Inizio" />
            <asp:BoundColumn DataField="OraFineEvento" HeaderText="Fine" />
            <asp:BoundColumn DataField="Stanza" HeaderText="Stanza" />
        </Columns>
    </asp:DataGrid>
    <asp:LinkButton ID="LinkButtonSwitch" runat="server" Text="Chiudi l'elenco" Visible="False" CausesValidation="False" />
</ajax:AjaxPanel>
<asp:LinkButton ID="LinkButton1" runat="server" Visible="False" />
</div>
