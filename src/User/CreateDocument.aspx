<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.CreateDocumentUserRoom" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Inserisci un Documento</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuUserRoom ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="LabelPresentazione" runat="server" Text="Inserisci un Documento nella Stanza" /></h2>
  <table>
    <tr><td><asp:Label ID="LabelInserimentoDocumento" runat="server" Text="File (max 10 MB)" /></td>
      <td><input id="MyFile" type="file" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="MyFile" ErrorMessage="Scegli il File" CssClass="errore" /></td></tr>
    <tr><td><asp:Label ID="LabelNote" runat="server" Text="Note" /></td>
      <td><asp:TextBox ID="TextBoxNoteDocumento" runat="server" TextMode="MultiLine" Rows="4" Columns="50" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="TextBoxNoteDocumento" ErrorMessage="Inserisci le note" CssClass="errore" />
      <asp:TextBox ID="TextBoxNote" runat="server" Visible="False" /></td></tr>
    <tr><td><asp:Label ID="LabelStanza" runat="server" Text="Stanza" /></td>
      <td><asp:DropDownList ID="DropdownlistStanze" runat="server" />
      <asp:RequiredFieldValidator ID="RequiredFieldValidatorStanze" runat="server" ControlToValidate="DropdownlistStanze" ErrorMessage="Manca la Stanza" CssClass="errore" /></td></tr>
  </table>
  <p><asp:Button ID="ButtonInserimentoDocumento" runat="server" Text="Inserisci il Documento" /></p>
  <ajax:AjaxPanel ID="AjaxPanel1" runat="server">
    <p><asp:Label ID="LabelWarningDatagrid" runat="server" Visible="False" Text="Non sono ancora presenti Documenti nella Stanza" />
    <asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="DownloadDocument.aspx" Text="Vai ai Documenti della Stanza" /></p>
    <asp:DataGrid ID="DataGridDocumentiAttivi" runat="server" AutoGenerateColumns="False">
      <Columns>
        <asp:TemplateColumn HeaderText="Documento">
          <ItemTemplate>
            <asp:Image ID="ImageTipo" runat="server" ImageUrl='<%# ControllaTipoFile(Eval("EstensioneFileDocumento").ToString()) %>' ToolTip='<%# InformazioniTipoFile(Eval("EstensioneFileDocumento").ToString()) %>' />
            <asp:LinkButton ID="LinkButtonScarica" runat="server" Text='<%# Eval("NomeDocumento") %>' OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("ID_Documento") %>' CausesValidation="False" />
          </ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
  </ajax:AjaxPanel>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
