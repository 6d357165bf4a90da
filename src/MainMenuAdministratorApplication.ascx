<%@ Control Language="vb" AutoEventWireup="false" Inherits="LorleNo.MainMenuAdministratorApplication" %>
<div class="mainmenu">
    <asp:HyperLink ID="Hyperlink1" runat="server" NavigateUrl="~/AdministratorApplication/default.aspx"><asp:Image ID="Image1" runat="server" ImageUrl="~/images/home.svg" AlternateText="" /> Home</asp:HyperLink>
    <asp:HyperLink ID="LinkGestioneNews" runat="server" NavigateUrl="~/AdministratorApplication/CreateNews.aspx">News</asp:HyperLink>
    <asp:HyperLink ID="LinkGestioneEventi" runat="server" NavigateUrl="~/AdministratorApplication/CreateEvents.aspx">Eventi</asp:HyperLink>
    <asp:HyperLink ID="LinkArchivioDocumenti" runat="server" NavigateUrl="~/AdministratorApplication/CreateDocument.aspx">Documenti</asp:HyperLink>
    <asp:HyperLink ID="LinkGestioneMailingList" runat="server" NavigateUrl="~/AdministratorApplication/CreateMailingList.aspx">Mailing List</asp:HyperLink>
    <asp:HyperLink ID="LinkGestioneStanze" runat="server" NavigateUrl="~/AdministratorApplication/ListRoom.aspx">Elenco Stanze</asp:HyperLink>
    <a href="CreateRoom.aspx">Crea una Stanza</a>
    <a href="RenameRoom.aspx">Rinomina una Stanza</a>
    <a href="Room.aspx">Amministratori e Utenti di una Stanza</a>
    <a href="CreatePlainUserForRoom.aspx">Aggiungi Utenti a una Stanza</a>
    <asp:HyperLink ID="HyperLinkGestioneUtenti" runat="server" NavigateUrl="~/AdministratorApplication/ListUser.aspx">Elenco Utenti</asp:HyperLink>
    <asp:HyperLink ID="Hyperlink2" runat="server" NavigateUrl="~/AdministratorApplication/CreateUsers.aspx"><asp:Image ID="Image2" runat="server" ImageUrl="~/images/utente.svg" AlternateText="" /> Crea un Utente</asp:HyperLink>
    <a href="ModifyUser.aspx">Modifica un Utente</a>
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
