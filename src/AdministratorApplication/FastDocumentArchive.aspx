<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.FastDocumentArchive" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Archivio del Documento</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="Label1" runat="server" Text="Versioni archiviate del Documento" /></h2>
  <asp:DropDownList ID="DropDownListDocumento" runat="server" Visible="False" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="DropDownListDocumento" Visible="False" />
  <asp:DataGrid ID="DataGridDocumentiArchiviati" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" OnPageIndexChanged="MyDataGrid_Page">
    <Columns>
      <asp:TemplateColumn HeaderText="Versione">
        <ItemTemplate>
          <asp:Image ID="ImageTipo" runat="server" ImageUrl='<%# ControllaTipoFile(Eval("EstensioneFileDocumento").ToString()) %>' ToolTip='<%# InformazioniTipoFile(Eval("EstensioneFileDocumento").ToString()) %>' />
          <%# Eval("NomeDocumentoArchiviato") %>
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn DataField="StanzaRelativaAlDocumento" HeaderText="Stanza" />
      <asp:BoundColumn DataField="UsernameCreatoreDocumento" HeaderText="Autore" />
      <asp:BoundColumn DataField="DataCreazione" HeaderText="Data" />
      <asp:TemplateColumn>
        <ItemTemplate>
          <asp:LinkButton ID="LinkButtonScarica" runat="server" Text="Scarica" OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("ID_Documento") %>' />
        </ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <p><asp:HyperLink ID="HyperLinkInserisciDocumento" runat="server" NavigateUrl="CreateDocument.aspx" Text="Inserisci un Documento" />
  <asp:HyperLink ID="HyperLinkDocumentiModificati" runat="server" Visible="False" />
  <asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="default.aspx" Text="Torna alla Home" />
  <a id="LinkButton1" runat="server" visible="false"></a></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
