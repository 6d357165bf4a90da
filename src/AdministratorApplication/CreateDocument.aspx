<%@ Page Language="vb" AutoEventWireup="false" Inherits="LorleNo.Document" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - Inserisci un Documento</title><link href="../Stili.css" rel="stylesheet" /></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<uc:Header ID="Header1" runat="server" />
<table class="layout"><tr>
<td class="menu"><uc:MainMenuAdministratorApplication ID="MainMenu1" runat="server" /></td>
<td class="content">
  <h2><asp:Label ID="LabelPresentazione" runat="server" Text="Inserisci un Documento in una Stanza" /></h2>
  <p><asp:Label ID="LabelStanza" runat="server" Text="Stanza" />
  <asp:DropDownList ID="DropdownlistStanze" runat="server" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidatorStanze" runat="server" ControlToValidate="DropdownlistStanze" InitialValue="Seleziona una Stanza" ErrorMessage="Scegli una Stanza" CssClass="errore" /></p>
  <p><asp:Label ID="LabelInserimentoDocumento" runat="server" Text="Documento (max 10 MB)" /><br />
  <input id="MyFile" type="file" runat="server" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="MyFile" ErrorMessage="Scegli un File" CssClass="errore" /></p>
  <p><asp:Label ID="LabelNote" runat="server" Text="Note" /><br />
  <asp:TextBox ID="TextBoxNoteDocumento" runat="server" TextMode="MultiLine" Rows="3" Columns="60" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="TextBoxNoteDocumento" ErrorMessage="Inserisci una nota" CssClass="errore" /></p>
  <asp:TextBox ID="TextBoxNote" runat="server" Visible="False" />
  <asp:Button ID="ButtonInserimentoDocumento" runat="server" Text="Inserisci il Documento" />
  <ajax:AjaxPanel ID="AjaxPanel1" runat="server">
    <p><asp:Label ID="LabelWarningDatagrid" runat="server" Text="Non sono ancora presenti Documenti" /></p>
    <asp:DataGrid ID="DataGridDocumentiAttivi" runat="server" AutoGenerateColumns="False">
      <Columns>
        <asp:TemplateColumn HeaderText="Documento">
          <ItemTemplate>
            <asp:Image ID="ImageTipo" runat="server" ImageUrl='<%# ControllaTipoFile(Eval("EstensioneFileDocumento").ToString()) %>' ToolTip='<%# InformazioniTipoFile(Eval("EstensioneFileDocumento").ToString()) %>' />
            <asp:LinkButton ID="LinkButtonScarica" runat="server" Text='<%# Eval("NomeDocumento") %>' OnCommand="CommandBtn_Click" CommandArgument='<%# Eval("ID_Documento") %>' CausesValidation="False" />
            <asp:LinkButton ID="LinkButton2" runat="server" Text="Versioni archiviate" OnCommand="VaiAdArchivio" CommandArgument='<%# Eval("NomeDocumentoOriginale") %>' CausesValidation="False" />
          </ItemTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
  </ajax:AjaxPanel>
  <p><asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="default.aspx" Text="Torna alla Home" /></p>
</td></tr></table>
<uc:footer ID="footer1" runat="server" />
</form>
</body>
</html>
