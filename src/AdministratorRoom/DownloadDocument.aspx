<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.DownloadDocumentAdminRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Documenti della Stanza</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Documenti della Stanza" /></h2>
  <p><asp:HyperLink ID="HyperLinkInserisciDocumento" runat="server" NavigateUrl="CreateDocument.aspx" Text="Inserisci un nuovo Documento" /></p>
  <asp:DataGrid ID="DataGridDocumentiAttivi" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10"
      OnItemDataBound="ShowCross" OnPageIndexChanged="MyDataGrid_Page">
    <Columns>
      <asp:TemplateColumn HeaderText="Documento">
        <ItemTemplate>
          <asp:Image ID="ImageTipo" runat="server" ImageUrl='<%# ControllaTipoFile(Eval("EstensioneFileDocumento")) %>' ToolTip='<%# InformazioniTipoFile(Eval("EstensioneFileDocumento")) %>' AlternateText='<%# Eval("EstensioneFileDocumento") %>' />
          <asp:Label ID="Etichetta" runat="server" Text='<%# Eval("NomeDocumentoOriginale") %>' /><%# Eval("EstensioneFileDocumento") %>
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn DataField="NoteDocumento" HeaderText="Note" />
      <asp:BoundColumn DataField="UsernameCreatoreDocumento" HeaderText="Creato da" />
      <asp:BoundColumn DataField="DataUltimaModifica" HeaderText="Ultima modifica" />
      <asp:TemplateColumn>
        <ItemTemplate>
          <asp:LinkButton ID="LinkButtonScarica" runat="server" Text="Scarica" OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("ID_Documento") %>' CausesValidation="False" />
          <asp:LinkButton ID="LinkButtonVersione" runat="server" Text="Nuova versione" OnCommand="CommandBtn_ClickScarica" CommandArgument='<%# Eval("ID_Documento") %>' CausesValidation="False" />
          <asp:LinkButton ID="LinkButton2" runat="server" Text="Versioni archiviate" OnCommand="VaiAdArchivio" CommandArgument='<%# Eval("NomeDocumentoOriginale") %>' CausesValidation="False" />
        </ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:Panel ID="PanelInserimentoDocumenti" runat="server" Visible="False">
    <p>Carica la nuova versione del Documento: il File deve avere lo stesso nome del Documento.</p>
    <p>Note<br /><asp:TextBox ID="TextBoxNote" runat="server" TextMode="MultiLine" Rows="4" Columns="50" /></p>
    <p><input id="MyFile" type="file" runat="server" /></p>
    <asp:Button ID="InserimentoDocumento" runat="server" Text="Inserisci la nuova versione" />
  </asp:Panel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
