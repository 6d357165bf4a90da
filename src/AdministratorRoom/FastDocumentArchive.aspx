<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.FastDocumentArchiveAdminRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Versioni archiviate</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Versioni archiviate del Documento" /></h2>
  <asp:DataGrid ID="DataGridDocumentiArchiviati" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10"
      OnPageIndexChanged="MyDataGrid_Page">
    <Columns>
      <asp:TemplateColumn HeaderText="Versione">
        <ItemTemplate>
          <asp:Image ID="ImageTipo" runat="server" ImageUrl='<%# ControllaTipoFile(Eval("EstensioneFileDocumento")) %>' ToolTip='<%# InformazioniTipoFile(Eval("EstensioneFileDocumento")) %>' AlternateText='<%# Eval("EstensioneFileDocumento") %>' />
          <%# Eval("NomeDocumentoArchiviato") %><%# Eval("EstensioneFileDocumento") %>
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn DataField="UsernameCreatoreDocumento" HeaderText="Inserito da" />
      <asp:BoundColumn DataField="DataCreazione" HeaderText="Data" />
      <asp:TemplateColumn>
        <ItemTemplate>
          <asp:LinkButton ID="LinkButtonScarica" runat="server" Text="Scarica" OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("ID_Documento") %>' />
        </ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <p><a id="LinkButton1" runat="server" href="DownloadDocument.aspx">Torna ai Documenti della Stanza</a> &middot;
    <asp:HyperLink ID="HyperLinkInserisciDocumento" runat="server" NavigateUrl="CreateDocument.aspx" Text="Inserisci un nuovo Documento" /></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
