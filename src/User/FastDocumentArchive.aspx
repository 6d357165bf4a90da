<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.FastDocumentArchiveUserRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Archivio del Documento</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuUserRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Versioni archiviate del Documento" /></h2>
  <asp:DataGrid ID="DataGridDocumentiArchiviati" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" OnPageIndexChanged="MyDataGrid_Page">
    <Columns>
      <asp:TemplateColumn HeaderText="Versione">
        <ItemTemplate>
          <asp:Image ID="ImageTipo" runat="server" ImageUrl='<%# ControllaTipoFile(Eval("EstensioneFileDocumento")) %>' AlternateText='<%# Eval("EstensioneFileDocumento") %>' ToolTip='<%# InformazioniTipoFile(Eval("EstensioneFileDocumento")) %>' />
          <%# Eval("NomeDocumentoArchiviato") %><%# Eval("EstensioneFileDocumento") %>
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn DataField="UsernameCreatoreDocumento" HeaderText="Inserita da" />
      <asp:BoundColumn DataField="DataCreazione" HeaderText="Data" />
      <asp:TemplateColumn>
        <ItemTemplate>
          <asp:LinkButton ID="LinkButtonScarica" runat="server" Text="Scarica" OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("ID_Documento") %>' />
        </ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <p><asp:HyperLink ID="HyperLinkDocumentiModificati" runat="server" NavigateUrl="DownloadDocument.aspx" Text="Torna ai Documenti della Stanza" /> |
  <asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="SearchDocument.aspx" Text="Cerca i Documenti" /> |
  <asp:HyperLink ID="HyperLinkInserisciDocumento" runat="server" NavigateUrl="CreateDocument.aspx" Text="Inserisci un Documento" /> |
  <a id="LinkButton1" runat="server" href="default.aspx">Home della Stanza</a></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
