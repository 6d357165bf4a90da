' Code-behind for an administrator page that lists the archived versions of one document and
' streams a chosen version to the browser as a download. Page_Init sends anyone without an
' administrator session back to the home page, and Page_Load requires a document name in the
' session before it fills the grid. A grid command posts back a document ID, which
' CommandBtn_Click resolves to a file path before DownloadFiles writes that file to the response.
' Paging reruns the same query through PopulateDatagridArchivio and BindGrid, because the first
' fill happens only on the initial request.
Option Explicit On 

Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationSettings
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web.Security

Public Class FastDocumentArchiveAdminRoom
    Inherits System.Web.UI.Page
    Protected WithEvents DropDownListDocumento As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Shows every archived row whose original document name matches the session value, newest
    ''' first, and is hidden when there are none.
    ''' </summary>
    Protected WithEvents DataGridDocumentiArchiviati As System.Web.UI.WebControls.DataGrid
    Protected WithEvents HyperLinkDocumentiModificati As System.Web.UI.WebControls.HyperLink
    Protected WithEvents HyperLinkInserisciDocumento As System.Web.UI.WebControls.HyperLink
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator

    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents LinkButton1 As System.Web.UI.HtmlControls.HtmlAnchor


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' A missing session key also compares equal to "" here, so a new or expired session is
        ' signed out and redirected before Page_Load can run.
        If Session.Item("AdministratorRoom") = "" Then
            FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(AppSettings("strPathHome") & "default.aspx")
        End If


    End Sub

#Region " Il codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTA: la seguente dichiarazione è richiesta da Progettazione Web Form.
    'Non spostarla o rimuoverla.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' The document name is set by another page. Without it the archive query has nothing to match,
    ''' so the user is sent back to DownloadDocument.aspx first.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice utente necessario per inizializzare la pagina
        'Inserire qui il codice utente necessario per visualizzare la pagina

        If Session.Item("NomeDocumentoOriginale") = "" Then
            'If a document was not selected before...
            Response.Redirect("DownloadDocument.aspx")
        End If

        ' Binding only on the first request leaves postback grid events to work against the
        ' rendered grid; paging rebinds on its own through BindGrid.
        If Not Page.IsPostBack Then

            'Riempimento del Datagrid con documenti
            Call FastPopulateDatagridArchivio()

        End If

    End Sub

    ''' <summary>
    ''' Maps a file extension, including its leading dot, to an icon path with an exact,
    ''' case-sensitive match. For example ".tif" and ".tiff" both give tif.gif, while ".PDF" or
    ''' "pdf" fall through to unknown.gif.
    ''' </summary>
    Function ControllaTipoFile(ByVal TipoFile As String) As String 'STRING

        'Returns the path of the icon that matches the type of the File.
        Select Case TipoFile
            Case ".doc"
                Return ("../APP_Skin/img/DocumentIcons/doc.gif")
            Case ".rtf"
                Return ("../APP_Skin/img/DocumentIcons/rtf.gif")
            Case ".xls"
                Return ("../APP_Skin/img/DocumentIcons/xls.gif")
            Case ".ppt"
                Return ("../APP_Skin/img/DocumentIcons/ppt.gif")
            Case ".pdf"
                Return ("../APP_Skin/img/DocumentIcons/pdf.gif")
            Case ".txt"
                Return ("../APP_Skin/img/DocumentIcons/txt.gif")
            Case ".zip"
                Return ("../APP_Skin/img/DocumentIcons/zip.gif")
            Case ".rar"
                Return ("../APP_Skin/img/DocumentIcons/rar.gif")
            Case ".jpg"
                Return ("../APP_Skin/img/DocumentIcons/jpg.gif")
            Case ".jpeg"
                Return ("../APP_Skin/img/DocumentIcons/jpeg.gif")
            Case ".tiff"
                Return ("../APP_Skin/img/DocumentIcons/tif.gif")
            Case ".tif"
                Return ("../APP_Skin/img/DocumentIcons/tif.gif")
            Case ".png"
                Return ("../APP_Skin/img/DocumentIcons/png.gif")
            Case Else
                Return ("../APP_Skin/img/DocumentIcons/unknown.gif")
        End Select

    End Function

    ''' <summary>
    ''' Returns an Italian hint on how to open the given extension, with the same exact-match rule.
    ''' The four office formats share one message, as do ".zip" and ".rar"; any other value, image
    ''' types included, gets the generic no-information text.
    ''' </summary>
    Function InformazioniTipoFile(ByVal TipoFile As String) As String 'STRING

        'Returns Ad informative string that notifies which type of File it
        'is or how you can Access it.
        Select Case TipoFile
            Case ".txt"
                Return ("Per visualizzare adeguatamente questo tipo di File è necessario un semplice lettore di File testo come Notepad")
            Case ".doc"
                Return ("Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile")
            Case ".rtf"
                Return ("Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile")
            Case ".xls"
                Return ("Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile")
            Case ".ppt"
                Return ("Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile")
            Case ".pdf"
                Return ("Per visualizzare adeguatamente questo tipo di File è necessario Acrobat reader oppure un'altra applicazione compatibile ")
            Case ".zip"
                Return ("I dati contenuti in questo tipo di File sono compressi e devono essere letti attraverso un software come Winzip oppure Winrar (Sistema Operativo Windows) oppure Stuffit (Sistema Operativo Mac) prima di essere utilizzati")
            Case ".rar"
                Return ("I dati contenuti in questo tipo di File sono compressi e devono essere letti attraverso un software come Winzip oppure Winrar (Sistema Operativo Windows) oppure Stuffit (Sistema Operativo Mac) prima di essere utilizzati")
            Case Else
                Return ("Non sono disponibili informazioni circa questo tipo di File")
        End Select


    End Function

    ''' <summary>
    ''' Resolves the ID posted in the command argument to its stored file path and hands both to
    ''' DownloadFiles. CDec throws on a non-numeric argument before any query is sent.
    ''' </summary>
    Sub CommandBtn_Click(ByVal sender As Object, ByVal e As CommandEventArgs)

        Dim conn As IDbConnection = New SqlConnection(AppSettings("strConnessione"))
        Dim parID_Documento As IDataParameter
        Dim comTesto As IDbCommand
        Dim strTesto As String
        strTesto = "SELECT [ArchivioDocumenti].[ID_Documento], [ArchivioDocumenti].[URLArchivioDocumentiLorleNo] FROM [ArchivioDocumenti] WHERE " & _
                        "([ArchivioDocumenti].[ID_Documento] = @ID_Documento)"

        comTesto = New SqlCommand

        comTesto.CommandText = strTesto
        comTesto.Connection = conn

        parID_Documento = New SqlParameter
        parID_Documento.ParameterName = "@ID_Documento"
        ' The value is sent as a decimal parameter, so it must parse as a number. For example "42"
        ' becomes 42D and matches the row whose ID_Documento is 42.
        parID_Documento.Value = CDec(e.CommandArgument)
        parID_Documento.DbType = DbType.Decimal

        comTesto.Parameters.Add(parID_Documento)

        conn.Open()

        Dim ReaderFocus As IDataReader
        ' CloseConnection ties the connection's lifetime to the reader, so closing the reader also
        ' closes the connection.
        ReaderFocus = comTesto.ExecuteReader(CommandBehavior.CloseConnection)

        Dim IdFile As String
        Dim URIFile As String

        ' The ID is a filter on one document, so at most one row is expected. If several came
        ' back, the last one read would supply the values.
        While ReaderFocus.Read()

            IdFile = CStr(ReaderFocus.Item("ID_Documento"))
            URIFile = CStr(ReaderFocus.Item("URLArchivioDocumentiLorleNo"))

        End While
        ReaderFocus.Close()

        Try

            Call DownloadFiles(IdFile, URIFile)

        Catch ex As Exception

            Dim Errore As HandlingError
            Errore = New HandlingError
            Errore.ErrorToHandle(ex)

        Finally

            conn.Close()

        End Try

    End Sub

    ''' <summary>
    ''' URLFile is treated as a server file system path. If the file exists, the response is
    ''' replaced with its raw bytes as an attachment. Otherwise an alert script is registered and
    ''' the page renders as usual.
    ''' </summary>
    Sub DownloadFiles(ByVal IdFile As String, ByVal URLFile As String)

        Try

            Dim PercorsoAssoluto As New FileInfo(URLFile)

            If PercorsoAssoluto.Exists Then

                ' Clears any buffered page output so that only the file bytes and the headers
                ' below reach the client.
                Response.Clear()

                'la Seguente modifica è stata fatta a causa di alcuni problemi di compatibilità
                Response.AddHeader("Content-Disposition", "attachment; filename=" & PercorsoAssoluto.Name.Replace(" ", "%20").Trim("'!@#$%^&*()_+".ToCharArray()))

                ' Content-Length comes from FileInfo, so the browser knows the full size before
                ' the WriteFile below streams it.
                Response.AddHeader("Content-Length", PercorsoAssoluto.Length.ToString())
                Response.ContentType = "application/octet-stream"
                Response.WriteFile(PercorsoAssoluto.FullName)
                Response.End()

            Else

                ' The "codice" key means repeated registrations on one request produce a single
                ' alert.
                RegisterStartupScript("codice", "<script>alert('Il File non è presente');</script>")

            End If


        Catch ex As Exception

            Dim Errore As HandlingError
            Errore = New HandlingError
            Errore.ErrorToHandle(ex)

        Finally

            ' Whenever the file exists on disk, the response is ended here again. This stops page
            ' markup from being appended after the file bytes even when the try block was left
            ' early.
            If File.Exists(URLFile) Then Response.End()

        End Try

    End Sub

    ''' <summary>
    ''' Runs the archive query for the session's document name and binds the result, or hides the
    ''' grid when no rows match. The Fill call sits outside the Try, so only failures during binding
    ''' reach HandlingError.
    ''' </summary>
    Sub FastPopulateDatagridArchivio()

        Dim conn As IDbConnection = New SqlConnection(AppSettings("strConnessione"))
        Dim param As IDataParameter
        Dim comArchivio As IDbCommand
        Dim dsTrova As DataSet
        Dim myda As IDbDataAdapter

        ' Selecting every column lets the grid markup bind any field. Ordering by ID descending
        ' puts the most recently archived version first.
        Dim strArchivio As String = "SELECT [ArchivioDocumenti].* FROM [ArchivioDocumenti] WHERE (" & _
                                    "[ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale) ORDER BY [ArchivioDocumenti].[ID_Documento] DESC"

        comArchivio = New SqlCommand

        comArchivio.CommandText = strArchivio
        comArchivio.Connection = conn

        param = New SqlParameter
        param.ParameterName = "@NomeDocumentoOriginale"
        param.Value = Session.Item("NomeDocumentoOriginale")
        param.DbType = DbType.String

        comArchivio.Parameters.Add(param)

        myda = New SqlDataAdapter
        myda.SelectCommand = comArchivio

        dsTrova = New DataSet

        ' Fill opens and closes the connection itself, which is why conn is never opened
        ' explicitly in this method.
        myda.Fill(dsTrova)


        Try

            If dsTrova.Tables(0).Rows.Count = 0 Then

                DataGridDocumentiArchiviati.Visible = False

            Else

                DataGridDocumentiArchiviati.Visible = True
                DataGridDocumentiArchiviati.DataSource = dsTrova
                DataGridDocumentiArchiviati.DataBind()

            End If

        Catch ex As Exception

            Dim Errore As HandlingError
            Errore = New HandlingError
            Errore.ErrorToHandle(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Same query as FastPopulateDatagridArchivio, but it returns the DataSet without binding it.
    ''' BindGrid uses it for paging, where visibility is already settled.
    ''' </summary>
    Function PopulateDatagridArchivio() As DataSet

        Dim conn As IDbConnection = New SqlConnection(AppSettings("strConnessione"))
        Dim param As IDataParameter
        Dim comArchivio As IDbCommand
        Dim dsTrova As DataSet
        Dim myda As IDbDataAdapter

        Dim strArchivio As String = "SELECT [ArchivioDocumenti].* FROM [ArchivioDocumenti] WHERE (" & _
                                    "[ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale) ORDER BY [ArchivioDocumenti].[ID_Documento] DESC"

        comArchivio = New SqlCommand

        comArchivio.CommandText = strArchivio
        comArchivio.Connection = conn

        param = New SqlParameter
        param.ParameterName = "@NomeDocumentoOriginale"
        param.Value = Session.Item("NomeDocumentoOriginale")
        param.DbType = DbType.String

        comArchivio.Parameters.Add(param)

        myda = New SqlDataAdapter
        myda.SelectCommand = comArchivio

        dsTrova = New DataSet

        myda.Fill(dsTrova)

        Return dsTrova

    End Function

    ''' <summary>
    ''' Paging handler: it stores the requested page index and then rebinds, because on postback the
    ''' grid has no data source of its own.
    ''' </summary>
    Sub MyDataGrid_Page(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs)

        DataGridDocumentiArchiviati.CurrentPageIndex = e.NewPageIndex

        BindGrid()
    End Sub

    ''' <summary>
    ''' Requeries the database on each page change rather than caching the DataSet, so the grid
    ''' reflects rows archived since the first load.
    ''' </summary>
    Sub BindGrid()

        DataGridDocumentiArchiviati.DataSource = PopulateDatagridArchivio()
        DataGridDocumentiArchiviati.DataBind()
    End Sub

End Class
