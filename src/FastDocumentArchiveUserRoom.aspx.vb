' Lists the archived documents recorded under the original document name held in session, and
' sends a chosen one to the browser as a download. Page_Init signs out and sends users with an
' empty or missing room value back to the home page. Page_Load redirects when no original document
' name is in session, and fills the grid only on the first request. A download command carries a
' document ID: CommandBtn_Click looks up the stored file path for that ID and the session name,
' then DownloadFiles streams the file. Paging sets the new page index and re-queries through
' BindGrid and PopulateDatagridArchivio.
Imports System.IO
Imports System.Data
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web.UI.Page
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.MobileControls
Imports FreeTextBoxControls
Imports System.Web.Security
Imports System.Web.RegularExpressions
Imports System.Math

''' <summary>
''' Every query here is filtered by Session("NomeDocumentoOriginale"), so the page only shows and
''' serves rows for the current original document.
''' </summary>
Public Class FastDocumentArchiveUserRoom
    Inherits System.Web.UI.Page
    Protected WithEvents DropDownListDocumento As System.Web.UI.WebControls.DropDownList

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents DataGridDocumentiArchiviati As System.Web.UI.WebControls.DataGrid
    Protected WithEvents HyperLinkDocumentiModificati As System.Web.UI.WebControls.HyperLink
    Protected WithEvents HyperLinkInserisciDocumento As System.Web.UI.WebControls.HyperLink
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator

    'DICHIARAZIONE SEGNAPOSTO RICHIESTA DA PROGETTAZIONE WEB FORM
    Private designerPlaceholderDeclaration As System.Object

    'HANDLER DELL'INIT DELLA PAGINA
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: richiesto da Progettazione Web Form
        InitializeComponent()

        'CONTROLLO DELLA PRESENZA NELLA SESSIONE DELLA STRINGA INDICANTE LA DIRECTORY UTENTE
        If Session("UserRoom") = "" Then
            ' Signing out, then clearing and abandoning the session, drops both the auth cookie
            ' and the session data before the redirect. Response.Redirect also ends the current
            ' request.
            FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents LinkButton1 As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
#End Region


    'ROUTINE DI CARICAMENTO DELLA PAGINA
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'CONTROLLO SULLA PRESENZA DEL DOCUMENTO ORIGINALE NELLA SESSIONE
        If Session("NomeDocumentoOriginale") = "" Then
            ' Redirect ends the request, so the grid query below never runs without a document
            ' name.
            Response.Redirect("DownloadDocument.aspx")
        End If

        ' Postbacks keep the grid from view state. Paging rebinds through BindGrid instead.
        If Not Page.IsPostBack Then
            'CARICAMENTO DEI DOCUMENTI ARCHIVIATI
            FastPopulateDatagridArchivio()
        End If

    End Sub


    ''' <summary>
    ''' Maps a lower-case extension, dot included, to an icon path. The match is exact and
    ''' case-sensitive, so ".PDF" or "pdf" get the unknown icon. ".tiff" and ".tif" share one icon.
    ''' </summary>
    Public Function ControllaTipoFile(ByVal TipoFile As String) As String
        Select Case TipoFile
            Case ".doc"
                Return "../APP_Skin/img/DocumentIcons/doc.gif"
            Case ".rtf"
                Return "../APP_Skin/img/DocumentIcons/rtf.gif"
            Case ".xls"
                Return "../APP_Skin/img/DocumentIcons/xls.gif"
            Case ".ppt"
                Return "../APP_Skin/img/DocumentIcons/ppt.gif"
            Case ".pdf"
                Return "../APP_Skin/img/DocumentIcons/pdf.gif"
            Case ".txt"
                Return "../APP_Skin/img/DocumentIcons/txt.gif"
            Case ".zip"
                Return "../APP_Skin/img/DocumentIcons/zip.gif"
            Case ".rar"
                Return "../APP_Skin/img/DocumentIcons/rar.gif"
            Case ".jpg"
                Return "../APP_Skin/img/DocumentIcons/jpg.gif"
            Case ".jpeg"
                Return "../APP_Skin/img/DocumentIcons/jpeg.gif"
            Case ".tiff"
                Return "../APP_Skin/img/DocumentIcons/tif.gif"
            Case ".tif"
                Return "../APP_Skin/img/DocumentIcons/tif.gif"
            Case ".png"
                Return "../APP_Skin/img/DocumentIcons/png.gif"
            Case Else
                Return "../APP_Skin/img/DocumentIcons/unknown.gif"
        End Select
    End Function


    ''' <summary>
    ''' Gives a help text for an extension by the same exact, case-sensitive match. Image extensions
    ''' have no entry here and fall to the generic message.
    ''' </summary>
    Public Function InformazioniTipoFile(ByVal TipoFile As String) As String
        Select Case TipoFile
            Case ".txt"
                Return "Per visualizzare adeguatamente questo tipo di File è necessario un semplice lettore di File testo come Notepad"
            Case ".doc"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
            Case ".rtf"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
            Case ".xls"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
            Case ".ppt"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
            Case ".pdf"
                Return "Per visualizzare adeguatamente questo tipo di File è necessario Acrobat reader oppure un'altra applicazione compatibile "
            Case ".zip"
                Return "I dati contenuti in questo tipo di File sono compressi e devono essere letti attraverso un software come Winzip oppure Winrar (Sistema Operativo Windows) oppure Stuffit (Sistema Operativo Mac) prima di essere utilizzati"
            Case ".rar"
                Return "I dati contenuti in questo tipo di File sono compressi e devono essere letti attraverso un software come Winzip oppure Winrar (Sistema Operativo Windows) oppure Stuffit (Sistema Operativo Mac) prima di essere utilizzati"

            Case Else
                Return "Non sono disponibili informazioni circa questo tipo di File"
        End Select

    End Function


    'FUNZIONE PER IL DOWNLOAD DEL FILE
    Sub CommandBtn_Click(ByVal sender As Object, ByVal e As CommandEventArgs)

        '// LOGICA PER STABILIRE IL FILE DA SCARICARE
        Dim sqlConn As New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' Matching on both the ID and the session's document name means a posted ID only resolves
        ' to a row that belongs to the current original document.
        Dim strSQL As String = "SELECT [ArchivioDocumenti].[ID_Documento], [ArchivioDocumenti].[URLArchivioDocumentiLorleNo] FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[ID_Documento] = @ID_Documento) AND ([ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale)"
        Dim objCmdSelect As System.Data.IDbCommand = New SqlCommand(strSQL)
        objCmdSelect.Connection = sqlConn

        Dim pID_Documento As IDataParameter = New SqlParameter
        pID_Documento.ParameterName = "@ID_Documento"
        ' The command argument is the document ID. A non-numeric value throws here, before the Try
        ' further down.
        pID_Documento.Value = CType(e.CommandArgument, Decimal)
        pID_Documento.DbType = DbType.Decimal
        objCmdSelect.Parameters.Add(pID_Documento)

        Dim pNomeDocumentoOriginale As IDataParameter = New SqlParameter
        pNomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        pNomeDocumentoOriginale.Value = Session("NomeDocumentoOriginale")
        pNomeDocumentoOriginale.DbType = DbType.String
        objCmdSelect.Parameters.Add(pNomeDocumentoOriginale)

        sqlConn.Open()
        ' CloseConnection makes objDR.Close also close sqlConn.
        Dim objDR As IDataReader = objCmdSelect.ExecuteReader(CommandBehavior.CloseConnection)

        Dim strIdFile As String
        Dim strURLFile As String
        ' If several rows matched, the last one read wins. If none matched, both variables stay
        ' Nothing. DownloadFiles then fails on the FileInfo call and handles the error there.
        While objDR.Read()
            strIdFile = CType(objDR("ID_Documento"), String)
            strURLFile = CType(objDR("URLArchivioDocumentiLorleNo"), String)
        End While
        objDR.Close()
        '// FINE DELLA DETERMINAZIONE DEL FILE DA SCARICARE
        Try
            '//CHIAMATA ALLA FUNZIONE PER IL DOWNLOAD DI UN FILE
            DownloadFiles(strIdFile, strURLFile)
        Catch ex As Exception
            Dim err As New HandlingError
            err.ErrorToHandle(ex)
        Finally
            ' The reader has already closed the connection, so this Close has no further effect.
            sqlConn.Close()
        End Try

    End Sub

    Sub DownloadFiles(ByVal IdFile As String, ByVal URLFile As String)
        'CODICE PER IL DOWNLOAD
        Try

            ' URLFile is a server file-system path taken from the database, not a web URL.
            Dim SelectedFile As System.IO.FileInfo = New System.IO.FileInfo(URLFile)
            If SelectedFile.Exists Then
                Response.Clear()
                ' Spaces become %20, then Trim strips the listed punctuation only from the ends of
                ' the name. For example, "(my file).pdf" becomes "(my%20file).pdf" and then
                ' "my%20file).pdf".
                Response.AddHeader("Content-Disposition", "attachment; filename=" & SelectedFile.Name.Replace(" ", "%20").Trim("'!@#$%^&*()_+".ToCharArray))
                ' The length comes from the file on disk, so the browser knows the download size
                ' before the bytes arrive.
                Response.AddHeader("Content-Length", SelectedFile.Length.ToString())
                Response.ContentType = "application/octet-stream"
                Response.WriteFile(SelectedFile.FullName)

                ' Ending the response keeps the page's own markup from being appended after the
                ' file bytes.
                Response.End()
            Else
                ' When the file is absent, the page renders normally and shows an alert on load.
                Page.RegisterStartupScript("codice", "<script>alert('Il File non è presente');</script>")
            End If

        Catch ex As Exception
            Dim err As New HandlingError
            err.ErrorToHandle(ex)
        Finally
            ' File.Exists on Nothing returns False, so this only ends the response when a real
            ' file was being sent.
            If File.Exists(URLFile) Then Response.End()
        End Try
    End Sub


    ''' <summary>
    ''' Used on first load. Unlike PopulateDatagridArchivio, it hides the grid when there are no
    ''' rows. The adapter opens and closes the connection itself during Fill.
    ''' </summary>
    Public Sub FastPopulateDatagridArchivio()
        Dim sqlConn As New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim strSQL As String = "SELECT [ArchivioDocumenti].* FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale) ORDER BY [ArchivioDocumenti].[ID_Documento] DESC"

        Dim objCmdSelect As System.Data.IDbCommand = New SqlCommand(strSQL)
        objCmdSelect.Connection = sqlConn

        Dim pNomeDocumentoOriginale As IDataParameter = New SqlParameter
        pNomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        pNomeDocumentoOriginale.Value = Session("NomeDocumentoOriginale")
        pNomeDocumentoOriginale.DbType = DbType.String
        objCmdSelect.Parameters.Add(pNomeDocumentoOriginale)

        Dim objDA As System.Data.IDbDataAdapter = New SqlDataAdapter()
        objDA.SelectCommand = objCmdSelect
        Dim objDS As New DataSet
        objDA.Fill(objDS)

        Try
            ' Tables(0) is present even when nothing matches, because the SELECT still returns an
            ' empty result set.
            If objDS.Tables(0).Rows.Count = 0 Then
                Me.DataGridDocumentiArchiviati.Visible = False
            Else
                Me.DataGridDocumentiArchiviati.Visible = True
                Me.DataGridDocumentiArchiviati.DataSource = objDS
                Me.DataGridDocumentiArchiviati.DataBind()
            End If
        Catch ex As Exception
            Dim err As New HandlingError
            err.ErrorToHandle(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the same query as FastPopulateDatagridArchivio but only returns the DataSet, with no
    ''' visibility change. BindGrid uses it on each page change.
    ''' </summary>
    Public Function PopulateDatagridArchivio() As DataSet
        Dim sqlConn As New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim strSQL As String = "SELECT [ArchivioDocumenti].* FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale) ORDER BY [ArchivioDocumenti].[ID_Documento] DESC"

        Dim objCmdSelect As System.Data.IDbCommand = New SqlCommand(strSQL)
        objCmdSelect.Connection = sqlConn

        Dim pNomeDocumentoOriginale As IDataParameter = New SqlParameter
        pNomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        pNomeDocumentoOriginale.Value = Session("NomeDocumentoOriginale")
        pNomeDocumentoOriginale.DbType = DbType.String
        objCmdSelect.Parameters.Add(pNomeDocumentoOriginale)

        Dim objDA As System.Data.IDbDataAdapter = New SqlDataAdapter()
        objDA.SelectCommand = objCmdSelect
        Dim objDS As New DataSet
        objDA.Fill(objDS)

        Return objDS
    End Function


    ''' <summary>
    ''' The new index must be set before rebinding, so that the DataGrid slices the freshly queried
    ''' rows to the requested page.
    ''' </summary>
    Sub MyDataGrid_Page(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs)
        Me.DataGridDocumentiArchiviati.CurrentPageIndex = e.NewPageIndex
        BindGrid()
    End Sub

    ''' <summary>
    ''' Re-queries the database on every call, because the DataSet is not kept between requests.
    ''' </summary>
    Public Sub BindGrid()
        Me.DataGridDocumentiArchiviati.DataSource = PopulateDatagridArchivio()
        Me.DataGridDocumentiArchiviati.DataBind()
    End Sub

End Class
