<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.SearchDocumentUserRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Cerca i Documenti</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuUserRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="LabelPresentation" runat="server" Text="Cerca i Documenti della Stanza" /></h2>
  <p><asp:Label ID="Label4" runat="server" Text="Compila uno dei due campi: se li compili entrambi vale il nome." /></p>
  <table>
    <tr><td><asp:Label ID="Label1" runat="server" Text="Inserito dall'Utente" /></td>
      <td><asb:AutoSuggestBox ID="TextBoxUsrName" runat="server" DataPage="~/Get_Username.aspx" DataType="Username" Columns="40" /></td></tr>
    <tr><td><asp:Label ID="Label2" runat="server" Text="Il nome contiene" /></td>
      <td><asp:TextBox ID="TextBoxNomeDocumento" runat="server" Columns="40" /></td></tr>
    <tr><td></td><td><asp:ImageButton ID="ImageButtonSearch" runat="server" ImageUrl="~/images/cerca.svg" AlternateText="Cerca" ToolTip="Cerca" />
      <asp:ImageButton ID="ImageButton1" runat="server" ImageUrl="~/images/annulla.svg" AlternateText="Nuova ricerca" ToolTip="Nuova ricerca" /></td></tr>
  </table>
  <asp:Panel ID="ShowResult" runat="server" Visible="False">
    <h3><asp:Label ID="Label5" runat="server" Text="Documenti trovati" /></h3>
    <asp:DataGrid ID="DataGridDocumentiAttivi" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10"
        OnItemDataBound="ShowCross" OnPageIndexChanged="MyDataGrid_Page">
      <Columns>
        <asp:TemplateColumn HeaderText="Documento">
          <ItemTemplate>
            <asp:Image ID="ImageTipo" runat="server" ImageUrl='<%# ControllaTipoFile(Eval("EstensioneFileDocumento")) %>' AlternateText='<%# Eval("EstensioneFileDocumento") %>' ToolTip='<%# InformazioniTipoFile(Eval("EstensioneFileDocumento")) %>' />
            <asp:Label ID="Etichetta" runat="server" Text='<%# Eval("NomeDocumentoOriginale") %>' /><%# Eval("EstensioneFileDocumento") %>
          </ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="NoteDocumento" HeaderText="Note" />
        <asp:BoundColumn DataField="UsernameCreatoreDocumento" HeaderText="Inserito da" />
        <asp:BoundColumn DataField="DataUltimaModifica" HeaderText="Ultima modifica" />
        <asp:TemplateColumn>
          <ItemTemplate>
            <asp:LinkButton ID="LinkButtonScarica" runat="server" Text="Scarica" OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("ID_Documento") %>' />
            <asp:LinkButton ID="LinkButtonVersione" runat="server" Text="Nuova versione" OnCommand="CommandBtn_ClickScarica" CommandArgument='<%# Eval("ID_Documento") %>' />
            <asp:LinkButton ID="LinkButton2" runat="server" Text="Archivio" OnCommand="VaiAdArchivio" CommandArgument='<%# Eval("NomeDocumentoOriginale") %>' />
          </ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
    <asp:Panel ID="PanelInserimentoDocumenti" runat="server" Visible="False">
      <h3>Nuova versione del Documento</h3>
      <p>Scegli il File con lo stesso nome del Documento.</p>
      <p><input id="MyFile" type="file" runat="server" /></p>
      <p>Note<br /><asp:TextBox ID="TextBoxNote" runat="server" TextMode="MultiLine" Rows="4" Columns="50" /></p>
      <p><asp:Button ID="InserimentoDocumento" runat="server" Text="Inserisci la nuova versione" /></p>
    </asp:Panel>
  </asp:Panel>
  <p><asp:HyperLink ID="HyperLinkInserisciDocumento" runat="server" NavigateUrl="CreateDocument.aspx" Text="Inserisci un nuovo Documento" /></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
