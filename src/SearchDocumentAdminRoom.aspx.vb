Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Security
Imports System.Web.UI
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Configuration.ConfigurationSettings
Imports WebControlCaptcha
Imports System.IO
Imports System.Drawing.Image
Imports System.Drawing

''' <summary>
''' Admin-room document page: it searches the room's documents by creator or name, lists them in a
''' paged grid, streams a chosen file to the browser, and replaces an existing document with an
''' uploaded one while keeping each replaced copy as a numbered, read-only archive version. The
''' search query and its terms are kept in ViewState so paging can rerun the same search on later
''' postbacks.
''' </summary>
Public Class SearchDocumentAdminRoom
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Version number of the next archive copy; CountRecord sets it during an upload and returns
    ''' it.
    ''' </summary>
    Private NumeroVersione As Integer

    ''' <summary>
    ''' Guards the page before Load and any event handler run. In VB a missing session value
    ''' compares equal to "", so an absent key and an empty one both sign the user out, drop the
    ''' session and redirect home. Response.Redirect ends the response, so nothing after it runs for
    ''' that request.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il codice richiesto da Progettazione Web Form. Non modificarlo con l'editor del codice.
        InitializeComponent()

        If Session("AdministratorRoom") = "" Then
            FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not Page.IsPostBack Then

        End If
    End Sub

    Protected WithEvents LabelPresentation As System.Web.UI.WebControls.Label

    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents ImageButtonSearch As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ShowResult As System.Web.UI.WebControls.Panel
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Username box for the creator search; its Text is copied into ViewState when a search starts.
    ''' </summary>
    Protected WithEvents TextBoxUsrName As ASB.AutoSuggestBox
    Protected WithEvents TextBoxNomeDocumento As System.Web.UI.WebControls.TextBox
    Protected WithEvents HyperLinkInserisciDocumento As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents PanelInserimentoDocumenti As System.Web.UI.WebControls.Panel
    Protected WithEvents TextBoxNoteDocumento As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxNote As System.Web.UI.WebControls.TextBox
    Protected WithEvents InserimentoDocumento As System.Web.UI.WebControls.Button
    Protected WithEvents MyFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents Etichetta As System.Web.UI.WebControls.Label
    Protected WithEvents DataGridDocumentiAttivi As System.Web.UI.WebControls.DataGrid

    ''' <summary>
    ''' Builds the search text, runs it once to test for hits, and on a hit runs it again through
    ''' PopulateDatagridDocumentiAttivi to bind the grid. The query text and both terms go into
    ''' ViewState first, because AggiungiParametriRicerca and the paging path read them from there,
    ''' not from the text boxes.
    ''' </summary>
    Private Sub ImageButtonSearch_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButtonSearch.Click
        Try

            ' Reset so a query from an earlier search is never reused. If both boxes are empty it
            ' stays "", the command has no text, and the exception raised by Fill goes to the
            ' error handler below.
            ViewState("QueryString") = ""
            ViewState("UsernameCercato") = TextBoxUsrName.Text
            ViewState("TestoCercato") = Trim(TextBoxNomeDocumento.Text)

            Dim cn As IDbConnection
            cn = New SqlConnection(AppSettings("strConnessione"))

            ' Creator search: an exact username match, limited to the current room, newest ID
            ' first.
            If TextBoxUsrName.Text <> "" Then
                ViewState("QueryString") = "SELECT [Documenti].* FROM [Documenti] WHERE  ([Documenti].[UsernameCreatoreDocumento] = @UsernameCreatoreDocumento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento) Order By [Documenti].[ID_Documento] DESC"
            End If

            ' Assigned after the username query, so when both boxes are filled the name search
            ' wins and the username is ignored.
            If TextBoxNomeDocumento.Text <> "" Then
                ' CHARINDEX with a case-insensitive collation gives a substring match whatever the
                ' case: searching "rel" finds "Relazione 2.doc". The search text is trimmed before
                ' it is stored (see above), but the test here is on the raw box text, so a box
                ' holding only spaces still selects this query, with an empty search term.
                ViewState("QueryString") = "DECLARE @Cerca varchar(200);SET @Cerca = @TestoCercato;SELECT [Documenti].* FROM [Documenti] WHERE CHARINDEX( @Cerca, NomeDocumentoOriginale COLLATE SQL_Latin1_General_CP1_CI_AS) <> 0 AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento) Order By  [Documenti].[ID_Documento] DESC"
            End If

            Dim cmdAll As IDbCommand
            cmdAll = New SqlCommand
            cmdAll.CommandText = CStr(ViewState("QueryString"))
            cmdAll.Connection = cn
            AggiungiParametriRicerca(cmdAll)

            Dim adapter As IDbDataAdapter
            adapter = New SqlDataAdapter
            adapter.SelectCommand = cmdAll

            Dim ds As DataSet
            ds = New DataSet
            adapter.Fill(ds)

            ' Zero rows shows an alert and hides the result panel. The grid is bound only when
            ' there are hits, so an empty search leaves the old grid contents in place.
            If ds.Tables(0).Rows.Count = 0 Then
                Me.Page.RegisterStartupScript("codice", "<script>alert('La ricerca non ha prodotto risultato');</script>")
                ShowResult.Visible = False
            Else
                PopulateDatagridDocumentiAttivi()
                ShowResult.Visible = True
            End If

        Catch ex As Exception
            Dim ErrHandling As New HandlingError()
            ErrHandling.ErrorToHandle(ex)

        End Try

    End Sub

    Private Sub AggiungiParametriRicerca(ByVal cmdRicerca As IDbCommand)

        Dim aParameter1 As IDataParameter
        aParameter1 = New SqlParameter
        aParameter1.ParameterName = "@UsernameCreatoreDocumento"
        ' Convert.ToString turns a missing ViewState entry into "", so the parameter never gets a
        ' null value.
        aParameter1.Value = Convert.ToString(ViewState("UsernameCercato"))
        aParameter1.DbType = DbType.String
        cmdRicerca.Parameters.Add(aParameter1)

        Dim aParameter2 As IDataParameter
        aParameter2 = New SqlParameter
        aParameter2.ParameterName = "@TestoCercato"
        aParameter2.Value = Convert.ToString(ViewState("TestoCercato"))
        aParameter2.DbType = DbType.String
        cmdRicerca.Parameters.Add(aParameter2)

        Dim aParameter3 As IDataParameter
        aParameter3 = New SqlParameter
        aParameter3.ParameterName = "@StanzaRelativaAlDocumento"
        aParameter3.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        aParameter3.DbType = DbType.String
        cmdRicerca.Parameters.Add(aParameter3)

    End Sub

    ''' <summary>
    ''' Runs the stored query again and binds the grid. The grid is hidden when no rows come back,
    ''' so it never shows as an empty table.
    ''' </summary>
    Sub PopulateDatagridDocumentiAttivi()

        Dim cn As IDbConnection
        cn = New SqlConnection(AppSettings("strConnessione"))


        Dim cmdAll As IDbCommand
        cmdAll = New SqlCommand
        cmdAll.CommandText = CStr(ViewState("QueryString"))
        cmdAll.Connection = cn
        AggiungiParametriRicerca(cmdAll)

        Dim adapter As IDbDataAdapter
        adapter = New SqlDataAdapter
        adapter.SelectCommand = cmdAll

        Dim ds As DataSet
        ds = New DataSet
        adapter.Fill(ds)
        If ds.Tables(0).Rows.Count = 0 Then
            DataGridDocumentiAttivi.Visible = False
        Else

            DataGridDocumentiAttivi.Visible = True
            DataGridDocumentiAttivi.DataSource = ds
            DataGridDocumentiAttivi.DataBind()
        End If


    End Sub


    ''' <summary>
    ''' Same stored query and parameters as the search, but it returns the DataSet so BindGrid can
    ''' rebind it on a page change. The DataGrid picks the rows for CurrentPageIndex itself.
    ''' </summary>
    Function PopulateDatagridDocumentiAttiviPaging() As DataSet

        Dim cn As IDbConnection
        cn = New SqlConnection(AppSettings("strConnessione"))

        Dim mySQL As String
        mySQL = CStr(ViewState("QueryString"))

        Dim cmdAll As IDbCommand
        cmdAll = New SqlCommand
        cmdAll.CommandText = mySQL
        cmdAll.Connection = cn
        AggiungiParametriRicerca(cmdAll)

        Dim adapter As IDbDataAdapter
        adapter = New SqlDataAdapter
        adapter.SelectCommand = cmdAll

        Dim ds As DataSet
        ds = New DataSet
        adapter.Fill(ds)

        Return ds

    End Function

    ''' <summary>
    ''' Maps a file extension, dot included, to its icon path. Both ".tif" and ".tiff" share
    ''' tif.gif, and any other value, including an empty one, falls to unknown.gif.
    ''' </summary>
    Function ControllaTipoFile(ByVal TipoFile As String) As String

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
    ''' Returns the help text shown for an extension. The four Office formats share one message and
    ''' ".zip" and ".rar" share another. Image types have no case here, so they get the fallback
    ''' text.
    ''' </summary>
    Function InformazioniTipoFile(ByVal TipoFile As String) As String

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

    ''' <summary>
    ''' Download command from the grid. CommandArgument must hold a numeric document ID, because
    ''' CDec throws on anything else, and that exception is raised before any handler here. Both the
    ''' ID and the session room are used in the lookup, so an ID from another room finds no row.
    ''' </summary>
    Public Sub CommandBtn_Click(ByVal sender As Object, ByVal e As CommandEventArgs)

        Dim cn As IDbConnection
        cn = New SqlConnection(AppSettings("strConnessione"))
        Dim cmd As IDbCommand
        Dim dr As IDataReader

        Dim IdFile As String

        Dim strSql As String
        strSql = "SELECT [Documenti].[ID_Documento], [Documenti].[URLDocumentiAttiviLorleNo] FROM [Documenti] WHERE ([Documenti].[ID_Documento] = @ID_Documento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"

        cmd = New SqlCommand
        cmd.CommandText = strSql
        cmd.Connection = cn

        Dim aParameter As IDataParameter
        aParameter = New SqlParameter
        aParameter.ParameterName = "@ID_Documento"
        aParameter.Value = CDec(e.CommandArgument)
        aParameter.DbType = DbType.Decimal
        cmd.Parameters.Add(aParameter)

        Dim aParameterStanza As IDataParameter
        aParameterStanza = New SqlParameter
        aParameterStanza.ParameterName = "@StanzaRelativaAlDocumento"
        aParameterStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        aParameterStanza.DbType = DbType.String
        cmd.Parameters.Add(aParameterStanza)

        cn.Open()
        ' CloseConnection makes dr.Close also close cn. The later cn.Close in Finally is then
        ' harmless, because closing an already closed connection does nothing.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Dim URLFile As String
        ' If several rows matched, the last one read wins. If none matched, both variables stay
        ' Nothing, FileInfo then throws inside DownloadFiles, and that method's own handler
        ' reports it.
        While dr.Read()
            IdFile = CType(dr.Item("ID_Documento"), String)
            URLFile = CType(dr.Item("URLDocumentiAttiviLorleNo"), String)
        End While
        dr.Close()

        Try
            DownloadFiles(IdFile, URLFile)
        Catch ex As Exception
            Dim ErrHandling As New HandlingError()
            ErrHandling.ErrorToHandle(ex)
        Finally
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Streams the stored file as an attachment. The headers are cleared first so only the file's
    ''' headers and bytes are sent. A stored path that does not exist gets an alert instead of a
    ''' download.
    ''' </summary>
    Public Sub DownloadFiles(ByVal IdFile As String, ByVal URLFile As String)

        Try

            Dim objFile As New FileInfo(URLFile)

            If objFile.Exists Then
                Response.Clear()
                Response.ClearHeaders()
                Response.ClearContent()

                ' Spaces become %20, then the listed punctuation is trimmed from both ends of the
                ' name only: "'My File.pdf" becomes "My%20File.pdf". The same characters inside
                ' the name are kept.
                Response.AddHeader("Content-Disposition", "attachment; filename=" & objFile.Name.Replace(" ", "%20").Trim("'!@#$%^&*()_+".ToCharArray()))
                ' Content-Length comes from the file's size on disk, so the browser can show
                ' progress and knows where the file ends.
                Response.AddHeader("Content-Length", objFile.Length.ToString())
                Response.ContentType = "application/octet-stream"
                Response.WriteFile(objFile.FullName)
                Response.End()

            Else
                Me.Page.RegisterStartupScript("codice", "<script>alert('Il File non è presente');</script>")
            End If

        Catch ex As Exception
            Dim ErrHandling As New HandlingError()
            ErrHandling.ErrorToHandle(ex)

        Finally
            ' Ends the response whenever the file exists, so the page markup is never written
            ' after the file bytes, even when an error was handled above.
            If File.Exists(URLFile) Then Response.End()
        End Try


    End Sub

    ''' <summary>
    ''' Runs for each grid row as it is bound. Header, footer and pager rows are skipped because
    ''' they do not contain the Etichetta and LinkButton2 controls. The archive link shows only when
    ''' the row's document already has more than one archived version.
    ''' </summary>
    Public Sub ShowCross(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            If CountRecordsArchiviedDocuments(CType(e.Item.FindControl("Etichetta"), Label).Text) = False Then
                CType(e.Item.FindControl("LinkButton2"), LinkButton).Visible = False
            Else
                CType(e.Item.FindControl("LinkButton2"), LinkButton).Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts the archive rows whose original name equals Item, across all rooms because there is
    ''' no room filter. One row returns False and more than one returns True. With zero rows neither
    ''' branch runs and the function returns the default False, so a document that was never
    ''' archived also hides the link: 0 → False, 1 → False, 3 → True.
    ''' </summary>
    Public Function CountRecordsArchiviedDocuments(ByVal Item As String) As Boolean

        Dim cn As IDbConnection
        cn = New SqlConnection(AppSettings("strConnessione"))

        Dim mySQL As String
        mySQL = "SELECT [ArchivioDocumenti].[ID_Documento] FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale)"

        Dim cmdAll As IDbCommand
        cmdAll = New SqlCommand
        cmdAll.CommandText = mySQL
        cmdAll.Connection = cn

        Dim aParameter As IDataParameter
        aParameter = New SqlParameter
        aParameter.ParameterName = "@NomeDocumentoOriginale"
        aParameter.Value = Item
        aParameter.DbType = DbType.String
        cmdAll.Parameters.Add(aParameter)

        Dim adapter As IDbDataAdapter
        adapter = New SqlDataAdapter
        adapter.SelectCommand = cmdAll

        Dim ds As DataSet
        ds = New DataSet
        adapter.Fill(ds)


        If ds.Tables(0).Rows.Count = 1 Then
            Return False
        ElseIf ds.Tables(0).Rows.Count > 1 Then
            Return True
        End If

    End Function


    ''' <summary>
    ''' Prepares a replacement upload for the chosen document: its stored notes go into TextBoxNote,
    ''' the upload panel is shown and the grid is hidden. Unlike the download command, this lookup
    ''' is not run inside the Try.
    ''' </summary>
    Public Sub CommandBtn_ClickScarica(ByVal sender As Object, ByVal e As CommandEventArgs)

        Dim cn As IDbConnection
        cn = New SqlConnection(AppSettings("strConnessione"))

        Dim mySQL As String
        mySQL = "SELECT [Documenti].* FROM [Documenti] WHERE ([Documenti].[ID_Documento] = @ID_Documento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"

        Dim cmdAll As IDbCommand
        cmdAll = New SqlCommand
        cmdAll.CommandText = mySQL
        cmdAll.Connection = cn

        Dim aParameter As IDataParameter
        aParameter = New SqlParameter
        aParameter.ParameterName = "@ID_Documento"
        aParameter.Value = CDec(e.CommandArgument)
        aParameter.DbType = DbType.Decimal
        cmdAll.Parameters.Add(aParameter)

        Dim aParameterStanza As IDataParameter
        aParameterStanza = New SqlParameter
        aParameterStanza.ParameterName = "@StanzaRelativaAlDocumento"
        aParameterStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        aParameterStanza.DbType = DbType.String
        cmdAll.Parameters.Add(aParameterStanza)

        Dim adapter As IDbDataAdapter
        adapter = New SqlDataAdapter
        adapter.SelectCommand = cmdAll

        Dim ds As DataSet
        ds = New DataSet
        adapter.Fill(ds)

        Try

            ' Rows(0) throws when no row matched (wrong ID or another room); the handler catches
            ' it and the panel stays hidden.
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            ' HtmlDecode reverses the HtmlEncode applied when the notes were saved in
            ' UpdateDatabase, so the user edits plain text and not entities.
            TextBoxNote.Text = Server.HtmlDecode(dr("NoteDocumento").ToString)
            PanelInserimentoDocumenti.Visible = True
            DataGridDocumentiAttivi.Visible = False

        Catch ex As Exception
            Dim ErrHandling As New HandlingError()
            ErrHandling.ErrorToHandle(ex)

        Finally
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Passes the document's original name to FastDocumentArchive.aspx through the session, then
    ''' redirects there.
    ''' </summary>
    Sub VaiAdArchivio(ByVal sender As Object, ByVal e As CommandEventArgs)

        Session("NomeDocumentoOriginale") = CType(e.CommandArgument, String)
        Response.Redirect("FastDocumentArchive.aspx")

    End Sub

    ''' <summary>
    ''' Accepts an upload only when its name without the extension matches a document already in
    ''' this room. A new name cannot create a new document here; it gets the "use the original name"
    ''' alert instead. GetFileNameWithoutExtension drops any client path the browser sends, so
    ''' "C:\docs\Report.doc" is checked as "Report".
    ''' </summary>
    Private Sub InserimentoDocumento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InserimentoDocumento.Click

        Dim cn As IDbConnection
        cn = New SqlConnection(AppSettings("strConnessione"))
        Dim cmd As IDbCommand
        Dim dr As IDataReader

        Dim NomeDocumento As String

        Dim strSql As String
        strSql = "SELECT [Documenti].[NomeDocumento] FROM [Documenti] WHERE (([Documenti].[NomeDocumento] = @NomeDocumento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento))"
        cmd = New SqlCommand
        cmd.CommandText = strSql
        cmd.Connection = cn

        Dim aParameter As IDataParameter
        aParameter = New SqlParameter
        aParameter.ParameterName = "@NomeDocumento"
        aParameter.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        aParameter.DbType = DbType.String
        cmd.Parameters.Add(aParameter)

        Dim aParameterStanza As IDataParameter
        aParameterStanza = New SqlParameter
        aParameterStanza.ParameterName = "@StanzaRelativaAlDocumento"
        aParameterStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        aParameterStanza.DbType = DbType.String
        cmd.Parameters.Add(aParameterStanza)

        cn.Open()
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While dr.Read()
                NomeDocumento = CType(dr.Item("NomeDocumento"), String)
            End While

            ' A name that was never assigned is Nothing, which VB treats as equal to "", so "no
            ' matching row" takes the alert branch.
            If NomeDocumento <> "" Then
                InsertFileCartellaDocumentiAttivi()
            Else
                Me.Page.RegisterStartupScript("codice", "<script>alert('Hai modificato il nome del Documento" & "\n" & " Inseriscilo ancora con il nome originale che è ricordato nella pagina presente')</script>")
            End If

        Catch ex As Exception
            Dim ErrHandling As New HandlingError()
            ErrHandling.ErrorToHandle(ex)

        Finally
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Works out the next version number. It starts at 1 and adds one for each archive row with the
    ''' same original name, so two earlier versions give 3. Like CountRecordsArchiviedDocuments, it
    ''' does not filter by room. The room of the last row read is kept in ViewState.
    ''' </summary>
    Function CountRecord() As Integer

        Dim cn As IDbConnection
        cn = New SqlConnection(AppSettings("strConnessione"))
        Dim cmd As IDbCommand
        Dim dr As IDataReader

        Dim strSql As String
        strSql = "SELECT [ArchivioDocumenti].[NomeDocumentoArchiviato], [ArchivioDocumenti].[NomeDocumentoOriginale], [ArchivioDocumenti].[StanzaRelativaAlDocumento]  FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale]  = @NomeDocumentoOriginale)"
        cmd = New SqlCommand
        cmd.CommandText = strSql
        cmd.Connection = cn

        Dim aParameter As IDataParameter
        aParameter = New SqlParameter
        aParameter.ParameterName = "@NomeDocumentoOriginale"
        aParameter.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        aParameter.DbType = DbType.String
        cmd.Parameters.Add(aParameter)

        cn.Open()
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        NumeroVersione = 1

        While dr.Read()
            NumeroVersione = NumeroVersione + 1
            ViewState("StanzaRelativaAlDocumento") = dr.Item("StanzaRelativaAlDocumento")
        End While

        CountRecord = NumeroVersione
        cn.Close()

    End Function


    ''' <summary>
    ''' Replacement sequence: save the upload over the active copy, copy it to the archive under a
    ''' version prefix, make that copy read-only, then update the database. The ViewState values set
    ''' here are read later in this same request by InsertCartellaArchivio, so they must be stored
    ''' before UpdateDatabase runs. The folder settings are joined directly to the file name, so
    ''' they must end with a path separator.
    ''' </summary>
    Sub InsertFileCartellaDocumentiAttivi()

        Try
            Dim NomeFileDaAggiungereAArchivio As String = System.IO.Path.GetFileName(MyFile.PostedFile.FileName)
            ' CountRecord runs before anything is written, so the number counts only the older
            ' versions. Example: uploading "Report.doc" with two archived versions gives "Versione
            ' 3 Report.doc".
            Dim NomeFileDaArchiviare As String = "Versione " & CountRecord().ToString & " " & NomeFileDaAggiungereAArchivio
            ViewState("NomeDocumentoOriginale") = NomeFileDaAggiungereAArchivio
            ViewState("NomeFileDaArchiviare") = NomeFileDaArchiviare

            'salva il documento nella cartella dei documenti attivi
            MyFile.PostedFile.SaveAs(AppSettings("strConnessioneDocumentiAttivi") & NomeFileDaAggiungereAArchivio)

            'Copia il documento da archiviare nella cartella Archivio
            System.IO.File.Copy(AppSettings("strConnessioneDocumentiAttivi") & NomeFileDaAggiungereAArchivio, AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare)
            ' Read-only keeps the archived version from being changed in place. File.Copy without
            ' an overwrite flag throws if that versioned name already exists in the archive
            ' folder, and any failure in this method skips the database update.
            System.IO.File.SetAttributes(AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare, FileAttributes.ReadOnly)

            UpdateDatabase(AppSettings("strConnessioneDocumentiAttivi") & NomeFileDaAggiungereAArchivio, AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare)

        Catch ex As Exception
            Dim ErrHandling As New HandlingError()
            ErrHandling.ErrorToHandle(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Updates the active document row found by name and session room with the new notes, both file
    ''' paths, the current user as last reviewer and the time of the change. After the UPDATE
    ''' succeeds it calls InsertCartellaArchivio to record the new version. If the UPDATE throws,
    ''' the archive row is not written, but an UPDATE that touches no rows still goes on to the
    ''' insert.
    ''' </summary>
    Public Sub UpdateDatabase(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)
        'Update nella tabella Documenti
        Dim cn As IDbConnection
        cn = New SqlConnection(AppSettings("strConnessione"))

        Dim strSql As String
        strSql = "UPDATE [Documenti] SET [NoteDocumento]=@NoteDocumento, [URLDocumentiAttiviLorleNo]=@URLDocumentiAttiviLorleNo, [URLArchivioDocumentiLorleNo]=@URLArchivioDocumentiLorleNo, [UsernameUltimoRevisore]=@UsernameUltimoRevisore, [DataUltimaModifica]=@DataUltimaModifica WHERE ([Documenti].[NomeDocumento] = @NomeDocumento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"

        Dim cmd As IDbCommand
        cmd = New SqlCommand
        cmd.CommandText = strSql
        cmd.Connection = cn

        Dim aParameter1 As IDataParameter
        aParameter1 = New SqlParameter
        aParameter1.ParameterName = "@NomeDocumento"
        aParameter1.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        aParameter1.DbType = DbType.String
        cmd.Parameters.Add(aParameter1)

        Dim aParameter2 As IDataParameter
        aParameter2 = New SqlParameter
        aParameter2.ParameterName = "@NoteDocumento"
        ' Encoding the notes before storing them is why CommandBtn_ClickScarica decodes them again
        ' for editing. The trim is applied after encoding.
        aParameter2.Value = Trim(Server.HtmlEncode(TextBoxNote.Text))
        aParameter2.DbType = DbType.String
        cmd.Parameters.Add(aParameter2)

        Dim aParameter3 As IDataParameter
        aParameter3 = New SqlParameter
        aParameter3.ParameterName = "@URLDocumentiAttiviLorleNo"
        aParameter3.Value = URLDocumentiAttivi
        aParameter3.DbType = DbType.String
        cmd.Parameters.Add(aParameter3)

        Dim aParameter4 As IDataParameter
        aParameter4 = New SqlParameter
        aParameter4.ParameterName = "@URLArchivioDocumentiLorleNo"
        aParameter4.Value = URLDocumentiArchivio
        aParameter4.DbType = DbType.String
        cmd.Parameters.Add(aParameter4)

        Dim aParameter5 As IDataParameter
        aParameter5 = New SqlParameter
        aParameter5.ParameterName = "@UsernameUltimoRevisore"
        ' Comes from the forms-authentication identity, not from the admin-room session key
        ' checked in Page_Init.
        aParameter5.Value = User.Identity.Name
        aParameter5.DbType = DbType.String
        cmd.Parameters.Add(aParameter5)

        Dim aParameter7 As IDataParameter
        aParameter7 = New SqlParameter
        aParameter7.ParameterName = "@DataUltimaModifica"
        aParameter7.Value = Date.Now
        aParameter7.DbType = DbType.DateTime
        cmd.Parameters.Add(aParameter7)

        Dim aParameterStanza As IDataParameter
        aParameterStanza = New SqlParameter
        aParameterStanza.ParameterName = "@StanzaRelativaAlDocumento"
        aParameterStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        aParameterStanza.DbType = DbType.String
        cmd.Parameters.Add(aParameterStanza)

        Dim commandResult As Integer = 0

        cn.Open()

        Try
            cmd.ExecuteNonQuery()
            InsertCartellaArchivio(URLDocumentiAttivi, URLDocumentiArchivio)

        Catch exs As Exception
            Dim ErrHandling As New HandlingError()
            ErrHandling.ErrorToHandle(exs)

        Finally
            cn.Close()

        End Try
    End Sub


    ''' <summary>
    ''' Adds the archive row for the version just copied. Its name is the versioned file name
    ''' without the extension, so "Versione 3 Report.doc" is stored as "Versione 3 Report", which
    ''' keeps later CountRecord counts in step. The two path parameters are rebuilt from ViewState
    ''' and AppSettings, giving the same values passed in as arguments. On success it alerts the
    ''' user and sends the top frame back to SearchDocument.aspx.
    ''' </summary>
    Public Sub InsertCartellaArchivio(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)
        'Insert nella tabella ArchivioDocumenti
        Dim cn As IDbConnection
        cn = New SqlConnection(AppSettings("strConnessione"))

        Dim strSql As String
        strSql = "INSERT INTO [ArchivioDocumenti] ([NomeDocumentoArchiviato], [NomeDocumentoOriginale], [EstensioneFileDocumento], [StanzaRelativaAlDocumento], [URLDocumentiAttiviLorleNo], [URLArchivioDocumentiLorleNo], [UsernameCreatoreDocumento], [IPAddressCreatoreDocumento], [DataCreazione]) VALUES (@NomeDocumentoArchiviato, @NomeDocumentoOriginale, @EstensioneFileDocumento, @StanzaRelativaAlDocumento, @URLDocumentiAttiviLorleNo, @URLArchivioDocumentiLorleNo, @UsernameCreatoreDocumento, @IPAddressCreatoreDocumento, @DataCreazione)"

        Dim cmd As IDbCommand
        cmd = New SqlCommand
        cmd.CommandText = strSql
        cmd.Connection = cn

        Dim aParameter1 As IDataParameter
        aParameter1 = New SqlParameter
        aParameter1.ParameterName = "@NomeDocumentoArchiviato"
        aParameter1.Value = System.IO.Path.GetFileNameWithoutExtension(CType(ViewState("NomeFileDaArchiviare"), String))
        aParameter1.DbType = DbType.String
        cmd.Parameters.Add(aParameter1)

        Dim aParameter2 As IDataParameter
        aParameter2 = New SqlParameter
        aParameter2.ParameterName = "@NomeDocumentoOriginale"
        aParameter2.Value = System.IO.Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        aParameter2.DbType = DbType.String
        cmd.Parameters.Add(aParameter2)

        Dim aParameter3 As IDataParameter
        aParameter3 = New SqlParameter
        aParameter3.ParameterName = "@EstensioneFileDocumento"
        ' The extension includes the dot, such as ".doc", which is the form ControllaTipoFile and
        ' InformazioniTipoFile match on.
        aParameter3.Value = System.IO.Path.GetExtension(System.IO.Path.GetFileName(MyFile.PostedFile.FileName))
        aParameter3.DbType = DbType.String
        cmd.Parameters.Add(aParameter3)

        Dim aParameter4 As IDataParameter
        aParameter4 = New SqlParameter
        aParameter4.ParameterName = "@StanzaRelativaAlDocumento"
        aParameter4.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        aParameter4.DbType = DbType.String
        cmd.Parameters.Add(aParameter4)

        Dim aParameter6 As IDataParameter
        aParameter6 = New SqlParameter
        aParameter6.ParameterName = "@URLDocumentiAttiviLorleNo"
        aParameter6.Value = AppSettings("strConnessioneDocumentiAttivi") + CStr(ViewState("NomeDocumentoOriginale"))
        aParameter6.DbType = DbType.String
        cmd.Parameters.Add(aParameter6)

        Dim aParameter5 As IDataParameter
        aParameter5 = New SqlParameter
        aParameter5.ParameterName = "@URLArchivioDocumentiLorleNo"
        aParameter5.Value = AppSettings("strConnessioneArchivioDocumenti") + CStr(ViewState("NomeFileDaArchiviare"))
        aParameter5.DbType = DbType.String
        cmd.Parameters.Add(aParameter5)

        Dim aParameter7 As IDataParameter
        aParameter7 = New SqlParameter
        aParameter7.ParameterName = "@UsernameCreatoreDocumento"
        aParameter7.Value = User.Identity.Name
        aParameter7.DbType = DbType.String
        cmd.Parameters.Add(aParameter7)

        Dim aParameter8 As IDataParameter
        aParameter8 = New SqlParameter
        aParameter8.ParameterName = "@IPAddressCreatoreDocumento"
        ' Records the address the request came from, as seen by the server.
        aParameter8.Value = Context.Request.UserHostAddress.ToString
        aParameter8.DbType = DbType.String
        cmd.Parameters.Add(aParameter8)

        Dim aParameter9 As IDataParameter
        aParameter9 = New SqlParameter
        aParameter9.ParameterName = "@DataCreazione"
        aParameter9.Value = Date.Now
        aParameter9.DbType = DbType.DateTime
        cmd.Parameters.Add(aParameter9)

        cn.Open()

        Try

            cmd.ExecuteNonQuery()

            Me.Page.RegisterStartupScript("codice", "<script>alert('Il Documento modificato è stato inserito');top.location.href = ""SearchDocument.aspx"";</script>")

        Catch ex As Exception

            Dim ErrHandling As New HandlingError()
            ErrHandling.ErrorToHandle(ex)

        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Paging handler: it sets the new page index before rebinding, so the DataGrid shows that
    ''' slice of the reloaded result.
    ''' </summary>
    Sub MyDataGrid_Page(ByVal sender As Object, ByVal e As DataGridPageChangedEventArgs)
        DataGridDocumentiAttivi.CurrentPageIndex = e.NewPageIndex
        BindGrid()
    End Sub

    ''' <summary>
    ''' Runs the stored query again instead of keeping the result between postbacks, so each page
    ''' change reads the current rows from the database.
    ''' </summary>
    Sub BindGrid()
        DataGridDocumentiAttivi.DataSource = PopulateDatagridDocumentiAttiviPaging()
        DataGridDocumentiAttivi.DataBind()
    End Sub

    ''' <summary>
    ''' Goes back to the general search page without keeping any of this page's search state.
    ''' </summary>
    Private Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        Response.Redirect("SearchDocument.aspx")
    End Sub
End Class
