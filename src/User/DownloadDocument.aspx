<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.DownloadDocumentUserRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Documenti della Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuUserRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Documenti della Stanza" /></h2>
  <p><asp:HyperLink ID="HyperLinkInserisciDocumento" runat="server" NavigateUrl="CreateDocument.aspx" Text="Inserisci un nuovo Documento" /></p>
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
          <asp:LinkButton ID="LinkButtonScarica" runat="server" Text="Scarica" OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("ID_Documento") %>' CausesValidation="False" />
          <asp:LinkButton ID="LinkButtonVersione" runat="server" Text="Nuova versione" OnCommand="CommandBtn_ClickScarica" CommandArgument='<%# Eval("ID_Documento") %>' CausesValidation="False" />
          <asp:LinkButton ID="LinkButton2" runat="server" Text="Archivio" OnCommand="VaiAdArchivio" CommandArgument='<%# Eval("NomeDocumentoOriginale") %>' CausesValidation="False" />
        </ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:Panel ID="PanelInserimentoDocumenti" runat="server" Visible="False">
    <h3>Nuova versione del Documento</h3>
    <p>Scegli il File con lo stesso nome del Documento.</p>
    <table>
      <tr><td>File</td><td><input id="MyFile" type="file" runat="server" /></td></tr>
      <tr><td>Note</td><td><asp:TextBox ID="TextBoxNote" runat="server" TextMode="MultiLine" Rows="4" Columns="50" /></td></tr>
    </table>
    <p><asp:Button ID="InserimentoDocumento" runat="server" Text="Inserisci la nuova versione" /></p>
  </asp:Panel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
