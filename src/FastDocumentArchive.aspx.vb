Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Security.Principal
Imports System.Web.Security

''' <summary>
''' Lists every archived version of one document and serves the download of a chosen version.
''' </summary>
Public Class FastDocumentArchive
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'La chiamata è richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTA: la seguente dichiarazione è richiesta da Progettazione Web Form.
    'Non spostarla o rimuoverla.
    Private designerPlaceholderDeclaration As System.Object

    'NOTA: il passaggio successivo è richiesto da Progettazione Web Form.
    'Può essere modificato utilizzando l'editor di layout.
    'Non modificarlo nell'editor del codice.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo richiesto da Progettazione Web Form.
        'Non modificarlo con l'editor del codice.
        InitializeComponent()
        '------------------------------------------------------
        'Controllo delle variabili di Sessione
        '------------------------------------------------------
        If Not Session("AdministratorApplication") = "" Then
            'L'utente è correttamente loggato al Sistema
        Else
            ' Runs in Init, before Page_Load, so a visitor with no AdministratorApplication
            ' session value never reaches the database code. Response.Redirect with one argument
            ' ends the current response.
            FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect((ConfigurationSettings.AppSettings("strPathHome") & "default.aspx"))
        End If
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '------------------------------------------------------
        'Lettura Variabili di Sessione
        '------------------------------------------------------
        If Session("NomeDocumentoOriginale") = "" Then
            ' Without a document name in session there is nothing to list, so the request leaves
            ' here and the grid is never queried with an empty name.
            Response.Redirect("CreateDocument.aspx")
        End If
        '------------------------------------------------------
        'Carico la Datagrid
        '------------------------------------------------------

        If Not Page.IsPostBack Then
            'Carico le informazioni in DataGridDocumentiArchiviati
            FastPopulateDatagridArchivio()
        End If
    End Sub
    ''' <summary>
    ''' Matching is exact and case-sensitive, and needs the leading dot. For example ".DOC" or "doc"
    ''' both get unknown.gif. The paths are relative to the folder one level above this page.
    ''' </summary>
    Public Function ControllaTipoFile(ByVal TipoFile As String) As String
        '---------------------------------------------------------------------------
        'Questa procedura si occupa di visualizzare l'immagine corretta in base al TipoFile passato al suo interno
        '---------------------------------------------------------------------------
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
            ' ".tiff" and ".tif" share one icon.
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
    ''' Same matching rules as ControllaTipoFile. The image types have icons but no entry here, so
    ''' they get the generic message from Case Else.
    ''' </summary>
    Public Function InformazioniTipoFile(ByVal TipoFile As String) As String
        '---------------------------------------------------------------------------
        'Questa procedura si occupa di restituire le informazioni corrette in base al TipoFile passato al suo interno
        '---------------------------------------------------------------------------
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
                Return "Non sono disponibili informazioni circa questo tipo di File"
        End Select
    End Function

    ''' <summary>
    ''' Downloads the archived file whose ID arrives as the command argument. It first reads the
    ''' stored path, then hands it to DownloadFiles.
    ''' </summary>
    Sub CommandBtn_Click(ByVal sender As Object, ByVal e As CommandEventArgs)
        '-------------------------------------------------------------
        'Dichiarazione variabili di lavoro
        '-------------------------------------------------------------   
        'Variabili
        Dim IdFile As String
        Dim URLFile As String

        Dim DatabaseConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim SQLQuery As String
        Dim CMD As IDbCommand
        Dim param0 As IDataParameter
        Dim DataReader As IDataReader
        '-------------------------------------------------------------
        'Popolo le variabili
        '-------------------------------------------------------------
        'Definisco lo statement SQL
        SQLQuery = ("SELECT [ArchivioDocumenti].[ID_Documento], [ArchivioDocumenti].[URLArchivioDocumentiLorleNo] FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[ID_Documento] = @ID_Documento)")
        'Definisco il comando SQL
        CMD = New SqlCommand
        'Gli assegno lo statement SQL
        CMD.CommandText = SQLQuery
        'Definisco la connessione che il comando SQL utilizzerà
        CMD.Connection = DatabaseConnection
        'Aggiungo le Parameters al Command Originale
        param0 = New SqlParameter
        param0.ParameterName = "@ID_Documento"
        ' CommandArgument must convert to Decimal. A non-numeric value throws here, before any Try
        ' block in this method.
        param0.Value = CType(e.CommandArgument(), Decimal)
        param0.DbType = DbType.Decimal
        CMD.Parameters.Add(param0)
        'Apro la connessione a Database
        DatabaseConnection.Open()
        'Popolo Datareader
        DataReader = CMD.ExecuteReader(CommandBehavior.CloseConnection)
        ' If several rows match, the values from the last row read are kept. If none match, both
        ' stay Nothing, and FileInfo then throws inside DownloadFiles, where the error is handled.
        While DataReader.Read()
            'Leggo le informazioni che mi interessano
            IdFile = DataReader("ID_Documento")
            URLFile = DataReader("URLArchivioDocumentiLorleNo")
        End While
        'Chiudo il Data Reader
        DataReader.Close()
        ' The reader was opened with CloseConnection, so DataReader.Close has already closed the
        ' connection before this point. The Close in Finally still runs when DownloadFiles throws.
        Try
            'Richiamo la procedura che genera il download dei file
            DownloadFiles(IdFile, URLFile)
        Catch ex As Exception
            Dim MyError As New HandlingError
            MyError.ErrorToHandle(ex)
        Finally
            'Chiudo la connessione a Database
            DatabaseConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' URLFile is used as a file system path on the server, since it goes straight into FileInfo
    ''' and WriteFile. The Finally calls Response.End on every path, so once this runs, nothing else
    ''' in the page lifecycle does.
    ''' </summary>
    Public Sub DownloadFiles(ByVal IdFile As String, ByVal URLFile As String)
        Try
            '------------------------------------------------
            'Oggetti utilizzati per l'utilizzo delle informazioni del File in questione
            ' e per effettuarne il download
            '------------------------------------------------
            Dim myFileInfo As New FileInfo(URLFile)
            '------------------------------------------------
            'Se il file esiste ne effettuo il download
            '------------------------------------------------
            If myFileInfo.Exists Then
                '------------------------------------------------
                'Svuoto il Buffer di Visualizzazione
                '------------------------------------------------
                Response.Clear()
                '------------------------------------------------
                'Inizio Download
                'Aggiungo un Apposito Header di testa
                '------------------------------------------------
                Response.AddHeader("Content-Disposition", "attachment; filename=" + myFileInfo.Name.Replace(" ", "%20").Trim("'!@#$%^&*()_+".ToCharArray()))
                '------------------------------------------------
                'Imposto le info relative alla lunghezza del File
                '------------------------------------------------
                Response.AddHeader("Content-Length", myFileInfo.Length.ToString())
                '------------------------------------------------
                'Specifico il ContectType del Buffer in Output
                '------------------------------------------------
                Response.ContentType = "application/octet-stream"
                '------------------------------------------------
                'Leggo il File e lo scrivo in Output
                '------------------------------------------------
                Response.WriteFile(myFileInfo.FullName)
                '------------------------------------------------
                'Termino il response
                '------------------------------------------------
                Response.End()
            Else
                ' Reached only when the stored path points to no existing file.
                Page.RegisterStartupScript("codice", "<script>alert('Il File non è presente');</script>")
            End If
        Catch ex As Exception
            '--------------------------------------------------
            'Utilizzo della classe per la gestione degli Errori
            '--------------------------------------------------
            Dim MyError As New HandlingError
            MyError.ErrorToHandle(ex)
        Finally
            'Termina l'attuale response.
            Response.End()
        End Try
    End Sub
    ''' <summary>
    ''' Loads the archived versions of the document named in session, highest ID_Documento first.
    ''' With no rows the grid is hidden instead of bound empty, and it stays hidden until a later
    ''' full load finds rows.
    ''' </summary>
    Public Sub FastPopulateDatagridArchivio()
        '------------------------------------------------------
        'Dichiarazione delle variabili e dei parametri
        '------------------------------------------------------

        Dim Adapter As IDbDataAdapter
        Dim ds As DataSet

        Dim DatabaseConnection As IDbConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim SQLQuery As String
        Dim CMD As IDbCommand
        Dim param0 As IDataParameter

        '------------------------------------------------------
        'Dichiarazione dello statement SQL
        '------------------------------------------------------
        SQLQuery = "SELECT [ArchivioDocumenti].* FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale) ORDER BY [ArchivioDocumenti].[ID_Documento] DESC"
        '------------------------------------------------------
        'Dichiarazione del comando SQL
        '------------------------------------------------------
        CMD = New SqlClient.SqlCommand
        '------------------------------------------------------
        'Assegnazione dello comando statement SQL
        '------------------------------------------------------
        CMD.CommandText = SQLQuery
        '------------------------------------------------------
        'Assegnazione della connessione che il comando SQL utilizzerà
        '------------------------------------------------------
        CMD.Connection = DatabaseConnection
        '------------------------------------------------------
        'Aggiunta delle parametrizzazioni dello statement SQL al Command Originale
        '------------------------------------------------------
        param0 = New SqlClient.SqlParameter
        param0.ParameterName = "@NomeDocumentoOriginale"
        ' Page_Load has already checked that this session value is not empty before the first
        ' load.
        param0.Value = Session("NomeDocumentoOriginale")
        param0.DbType = DbType.String
        CMD.Parameters.Add(param0)
        '------------------------------------------------------
        'Creazione e popolamento del dataset
        '------------------------------------------------------
        Adapter = New SqlClient.SqlDataAdapter
        Adapter.SelectCommand = CMD
        ds = New DataSet
        ' Fill opens the closed connection and closes it again, which is why this method never
        ' calls Open or Close.
        Adapter.Fill(ds)
        '------------------------------------------------------
        'Controllo se ci sono record 
        '------------------------------------------------------
        'Visualizzazione di messaggi di errore
        '------------------------------------------------------
        Try
            ' After Fill with a SELECT, Tables(0) exists even when no rows come back, so this
            ' count is 0 rather than an error.
            If ds.Tables(0).Rows.Count = 0 Then
                DataGridDocumentiArchiviati.Visible = False
            Else
                DataGridDocumentiArchiviati.Visible = True
                DataGridDocumentiArchiviati.DataSource = ds
                DataGridDocumentiArchiviati.DataBind()
            End If
        Catch ex As Exception
            '--------------------------------------------------
            'Utilizzo della classe per la gestione degli Errori
            '--------------------------------------------------
            Dim MyError As New HandlingError
            MyError.ErrorToHandle(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same query as FastPopulateDatagridArchivio, but it returns the data without touching grid
    ''' visibility. The two queries must stay identical, or paging will show different rows from the
    ''' first load.
    ''' </summary>
    Public Function PopulateDatagridArchivio() As DataSet
        '------------------------------------------------------
        'Dichiarazione delle variabili e dei parametri
        '------------------------------------------------------

        Dim Adapter As IDbDataAdapter
        Dim ds As DataSet

        Dim DatabaseConnection As IDbConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim SQLQuery As String
        Dim CMD As IDbCommand
        Dim param0 As IDataParameter


        '------------------------------------------------------
        'Dichiarazione dello statement SQL
        '------------------------------------------------------
        SQLQuery = "SELECT [ArchivioDocumenti].* FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale) ORDER BY [ArchivioDocumenti].[ID_Documento] DESC"
        '------------------------------------------------------
        'Dichiarazione del comando SQL
        '------------------------------------------------------
        CMD = New SqlClient.SqlCommand
        '------------------------------------------------------
        'Assegnazione dello comando statement SQL
        '------------------------------------------------------
        CMD.CommandText = SQLQuery
        '------------------------------------------------------
        'Assegnazione della connessione che il comando SQL utilizzerà
        '------------------------------------------------------
        CMD.Connection = DatabaseConnection
        '------------------------------------------------------
        'Aggiunta delle parametrizzazioni dello statement SQL al Command Originale
        '------------------------------------------------------
        param0 = New SqlClient.SqlParameter
        param0.ParameterName = "@NomeDocumentoOriginale"
        param0.Value = Session("NomeDocumentoOriginale")
        param0.DbType = DbType.String
        CMD.Parameters.Add(param0)
        '------------------------------------------------------
        'Creazione e popolamento del dataset
        '------------------------------------------------------
        Adapter = New SqlClient.SqlDataAdapter
        Adapter.SelectCommand = CMD
        ds = New DataSet
        Adapter.Fill(ds)
        Return ds
    End Function

    ''' <summary>
    ''' The grid does not keep its rows across postbacks, so each page change sets the new index and
    ''' then queries again. If the re-query returns fewer rows than the index needs, the DataGrid
    ''' rejects the index when it binds.
    ''' </summary>
    Public Sub MyDataGrid_Page(ByVal sender As Object, ByVal e As DataGridPageChangedEventArgs)
        DataGridDocumentiArchiviati.CurrentPageIndex = e.NewPageIndex
        BindGrid()
    End Sub
    Public Sub BindGrid()
        DataGridDocumentiArchiviati.DataSource = PopulateDatagridArchivio()
        DataGridDocumentiArchiviati.DataBind()
    End Sub

End Class
