<%@ Control Language="vb" AutoEventWireup="false" Inherits="LorleNo.MainMenuAdministratorRoom" %>
<div class="mainmenu">
    <asp:HyperLink ID="Hyperlink1" runat="server" NavigateUrl="~/AdministratorRoom/default.aspx"><asp:Image ID="Image1" runat="server" ImageUrl="~/images/home.svg" AlternateText="" /> Home della Stanza</asp:HyperLink>
    <asp:HyperLink ID="LinkGestioneNews" runat="server" NavigateUrl="~/AdministratorRoom/CreateNews.aspx">Scrivi una News</asp:HyperLink>
    <a href="SearchNews.aspx">Cerca le News</a>
    <asp:HyperLink ID="LinkArchivioDocumenti" runat="server" NavigateUrl="~/AdministratorRoom/DownloadDocument.aspx">Elenco Documenti</asp:HyperLink>
    <a href="SearchDocument.aspx">Cerca i Documenti</a>
    <asp:HyperLink ID="LinkGestioneStanze" runat="server" NavigateUrl="~/AdministratorRoom/ListRoom.aspx">Elenco Stanze</asp:HyperLink>
    <a href="RenameRoom.aspx">Descrizione della Stanza</a>
    <asp:HyperLink ID="HyperLinkGestioneUtenti" runat="server" NavigateUrl="~/AdministratorRoom/GestUserRoom.aspx">Permessi degli Utenti</asp:HyperLink>
    <a href="CreatePlainUserForRoom.aspx">Aggiungi Utenti alla Stanza</a>
    <a href="ListUser.aspx">Elenco Utenti</a>
    <asp:HyperLink ID="Hyperlink2" runat="server" NavigateUrl="~/AdministratorRoom/SearchUser.aspx"><asp:Image ID="Image2" runat="server" ImageUrl="~/images/utente.svg" AlternateText="" /> Cerca gli Utenti</asp:HyperLink>
    <a href="ModifyUser.aspx">Modifica un Utente</a>
    <asp:HyperLink ID="LinkGestioneEventi" runat="server" Visible="False" />
    <asp:HyperLink ID="LinkGestioneMailingList" runat="server" Visible="False" />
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
