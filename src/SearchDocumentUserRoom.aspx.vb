Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail
Imports ASB
Imports System.Web.Security


''' <summary>
''' Lets a user of the current room search its documents, download the active copy and upload a
''' revised version. The revised file is kept both as the active file and as a numbered, read-only
''' archive copy. A search stores its SQL text and search value in ViewState, so
''' PopulateDatagridDocumentiAttivi and the paging handler can rerun the same query on later
''' postbacks. Every query is tied to the room name in Session("NomeStanzaUserRoom") through
''' AggiungiParametroStanza. An upload runs as a chain: InserimentoDocumento_Click checks the name,
''' InsertFileCartellaDocumentiAttivi writes the files, then UpdateDatabase updates the Documenti
''' row and calls InsertCartellaArchivio to add the archive row. These steps share the posted file
''' in MyFile and names placed in ViewState, so they must run in that order within one request.
''' </summary>
Public Class SearchDocumentUserRoom
    Inherits System.Web.UI.Page

    Protected WithEvents LabelPresentation As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents ImageButtonSearch As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ShowResult As System.Web.UI.WebControls.Panel
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Auto-suggest text box whose text, when not empty, filters the search by the username of the
    ''' document's creator.
    ''' </summary>
    Protected WithEvents TextBoxUsrName As ASB.AutoSuggestBox
    ''' <summary>
    ''' Part of a document name; when filled it takes priority over the username filter, because its
    ''' branch runs second and overwrites the stored query.
    ''' </summary>
    Protected WithEvents TextBoxNomeDocumento As System.Web.UI.WebControls.TextBox
    Protected WithEvents HyperLinkInserisciDocumento As System.Web.UI.WebControls.HyperLink
    ''' <summary>
    ''' Link shown per grid row only when the archive holds more than one version of that document;
    ''' ShowCross sets its visibility.
    ''' </summary>
    Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Upload panel, hidden until CommandBtn_ClickScarica loads a document's notes into it.
    ''' </summary>
    Protected WithEvents PanelInserimentoDocumenti As System.Web.UI.WebControls.Panel
    Protected WithEvents TextBoxNoteDocumento As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Notes edited before upload; UpdateDatabase saves them HTML-encoded and
    ''' CommandBtn_ClickScarica decodes them back for display.
    ''' </summary>
    Protected WithEvents TextBoxNote As System.Web.UI.WebControls.TextBox
    Protected WithEvents InserimentoDocumento As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Posted file read by several upload methods; its name without extension must equal an
    ''' existing NomeDocumento in the room.
    ''' </summary>
    Protected WithEvents MyFile As System.Web.UI.HtmlControls.HtmlInputFile
    ''' <summary>
    ''' Grid label that holds a row's original document name, read by ShowCross to count archived
    ''' versions.
    ''' </summary>
    Protected WithEvents Etichetta As System.Web.UI.WebControls.Label
    Protected WithEvents DataGridDocumentiAttivi As System.Web.UI.WebControls.DataGrid

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Version counter kept at class level; CountRecord resets it to 1 on each call before
    ''' counting.
    ''' </summary>
    Dim i As Integer
    'Ricerca uno o più documenti archiviati facendo riferimento al nome del Documento

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs before Load, so a request without a room in the session is turned away before any
    ''' handler touches the database.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' A missing session value also counts as empty, because VB compares Nothing as equal to
        ' "".
        If Session("UserRoom") = "" Then
            'L'utente non è passato dal form di identificazione 
            'Authenticated, distruggiamo la sessione corrente e 
            'lo facciamo tornare alla pagina Default.aspx.
            FormsAuthentication.SignOut()
            ' Clearing and then abandoning the session drops every stored value, so no stale room
            ' name can carry over into a new login.
            Session.Clear()
            Session.Abandon()
            ' Response.Redirect ends the current response, so the rest of the page lifecycle does
            ' not run for an unauthenticated request.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Nothing is loaded on the first visit; the grid stays empty until a search fills it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice utente necessario per inizializzare la pagina
        If Not Page.IsPostBack Then

        End If
    End Sub

    ''' <summary>
    ''' Builds the search from whichever box is filled, saves it in ViewState for reuse, runs it
    ''' once to check for results, and then lets PopulateDatagridDocumentiAttivi bind the grid.
    ''' </summary>
    Private Sub ImageButtonSearch_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButtonSearch.Click
        Try
            ' Resets the stored query first, so a search with both boxes empty cannot reuse an
            ' earlier query; the empty command text then makes Fill throw, and the Catch handles
            ' that.
            ViewState.Item("QueryString") = ""

            Dim objConnessione As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
            Dim objComando As IDbCommand
            If TextBoxUsrName.Text <> "" Then
                ' The search value is kept apart from the SQL text and is always sent as a
                ' parameter, not pasted into the query.
                ViewState.Item("ParametroRicerca") = TextBoxUsrName.Text
                ' Exact match on the creator's username within the current room, newest documents
                ' first by descending ID.
                ViewState.Item("QueryString") = _
                    "SELECT [Documenti].* FROM [Documenti] WHERE " & _
                    " ([Documenti].[UsernameCreatoreDocumento] = @ParametroRicerca) AND " & _
                    "([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento) Order By [Documenti].[ID_Documento] DESC"
            End If
            If TextBoxNomeDocumento.Text <> "" Then
                ' Trim removes spaces around the typed name, so " bil " searches for "bil".
                ViewState.Item("ParametroRicerca") = Trim(TextBoxNomeDocumento.Text)
                ' CHARINDEX returns 0 when the text is absent, so any non-zero value means a
                ' substring match; the case-insensitive collation lets "bil" match "Bilancio" in
                ' the same room.
                ViewState.Item("QueryString") = "DECLARE @Cerca varchar(200);" & _
                "SET @Cerca = @ParametroRicerca;" & _
                           "SELECT [Documenti].* FROM [Documenti] WHERE " & _
                     "CHARINDEX( @Cerca, NomeDocumentoOriginale COLLATE SQL_Latin1_General_CP1_CI_AS) <> 0 " & _
                           "AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento) Order By  [Documenti].[ID_Documento] DESC"
            End If
            objComando = New SqlCommand
            objComando.CommandText = ViewState("QueryString")
            objComando.Connection = objConnessione
            ' Adds both @ParametroRicerca and @StanzaRelativaAlDocumento, which every stored query
            ' expects.
            AggiungiParametriRicerca(objComando)
            'Definisco il commandObject di tipo comando
            Dim DaComando As IDbDataAdapter
            DaComando = New SqlDataAdapter
            DaComando.SelectCommand = objComando
            Dim DtsDati As DataSet
            DtsDati = New DataSet
            ' The DataAdapter opens and closes the connection itself during Fill, so no explicit
            ' Open is needed here.
            DaComando.Fill(DtsDati)
            ' This first fill only decides which message to show; the grid is bound by a second,
            ' identical query in PopulateDatagridDocumentiAttivi.
            If DtsDati.Tables(0).Rows.Count() <> 0 Then
                PopulateDatagridDocumentiAttivi()
                ShowResult.Visible = True
            Else
                ' The key "codice" is shared by every alert on this page; only one script per key
                ' is registered in a request.
                Page.RegisterStartupScript("codice", "<script>alert('" & "La ricerca non ha prodotto risultato" & "');</script>")
                ShowResult.Visible = False
            End If
        Catch ex As Exception
            Dim errore As New HandlingError
            errore.ErrorToHandle(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reruns the query saved in ViewState with the saved search value, so a paging postback shows
    ''' the same search the user started.
    ''' </summary>
    Public Sub PopulateDatagridDocumentiAttivi()
        Dim stQuery As String
        ' Depends on ImageButtonSearch_Click having stored a query earlier; the text is empty
        ' otherwise.
        stQuery = ViewState.Item("QueryString")
        Dim objConnessione As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objComando As IDbCommand
        objComando = New SqlCommand
        objComando.CommandText = stQuery
        objComando.Connection = objConnessione
        AggiungiParametriRicerca(objComando)
        'Definisco il commandObject di tipo comando
        Dim DaComando As IDbDataAdapter
        DaComando = New SqlDataAdapter
        DaComando.SelectCommand = objComando
        Dim DtsDati As DataSet
        DtsDati = New DataSet
        ' Fill opens and closes the connection on its own.
        DaComando.Fill(DtsDati)
        ' An empty result hides the grid instead of binding an empty table.
        If DtsDati.Tables(0).Rows.Count() = 0 Then
            DataGridDocumentiAttivi.Visible = False
        Else
            DataGridDocumentiAttivi.Visible = True
            DataGridDocumentiAttivi.DataSource = DtsDati
            DataGridDocumentiAttivi.DataBind()
        End If
    End Sub

    'Aggiunge al comando i parametri della ricerca memorizzati
    Private Sub AggiungiParametriRicerca(ByVal objComando As IDbCommand)
        ' Reads the search value back from ViewState, so callers must have stored it first;
        ' Convert.ToString turns a missing value into an empty string, not Nothing.
        Dim CollectSQLParametricRicerca As IDataParameter
        CollectSQLParametricRicerca = New SqlParameter
        CollectSQLParametricRicerca.ParameterName = "@ParametroRicerca"
        CollectSQLParametricRicerca.Value = Convert.ToString(ViewState("ParametroRicerca"))
        CollectSQLParametricRicerca.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParametricRicerca)

        ' The room parameter is appended every time, so each search stays inside the user's
        ' current room.
        AggiungiParametroStanza(objComando)
    End Sub

    'Aggiunge al comando il parametro della stanza corrente
    Private Sub AggiungiParametroStanza(ByVal objComando As IDbCommand)
        ' Shared by every query on this page that must be limited to the room chosen at login.
        Dim CollectSQLParametricStanza As IDataParameter
        CollectSQLParametricStanza = New SqlParameter
        CollectSQLParametricStanza.ParameterName = "@StanzaRelativaAlDocumento"
        ' The room name comes from the session, not from the page, so the user cannot change which
        ' room is queried.
        CollectSQLParametricStanza.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        CollectSQLParametricStanza.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParametricStanza)
    End Sub
    '*****************************************************************************
    'Nome Sub: PopulateDatagridDocumentiAttiviPaging
    'Descrizione: Effettua la query all'interno della tabella documenti 
    'selezionando tutti i documenti della stanza corrente
    '(il paging, MyDataGrid_Page, rilega la ricerca con PopulateDatagridDocumentiAttivi)
    'INPUT: Nessuno
    'OUTPUT: DtsDati
    '***************************************************************************** 
    Public Function PopulateDatagridDocumentiAttiviPaging() As DataSet
        ' Lists every document of the current room, newest first, with no search filter, and
        ' returns the filled DataSet to the caller without binding anything.
        Dim strSQL As String = "SELECT [Documenti].* " & _
        "FROM [Documenti] WHERE ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento) Order By [Documenti].[ID_Documento] DESC"
        Dim objConnessione As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objComando As IDbCommand
        Dim CollectSQLParametricDocument As IDataParameter
        'Definisco il commandObject di tipo comando
        objComando = New SqlCommand
        objComando.CommandText = strSQL
        objComando.Connection = objConnessione

        CollectSQLParametricDocument = New SqlParameter
        CollectSQLParametricDocument.ParameterName = "@StanzaRelativaAlDocumento"
        ' Builds the same room parameter as AggiungiParametroStanza.
        CollectSQLParametricDocument.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        CollectSQLParametricDocument.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParametricDocument)

        Dim DaComando As IDbDataAdapter
        DaComando = New SqlDataAdapter
        DaComando.SelectCommand = objComando
        Dim DtsDati As DataSet
        DtsDati = New DataSet
        DaComando.Fill(DtsDati)
        Return DtsDati
    End Function

    ''' <summary>
    ''' Maps a file extension, including its leading dot, to an icon path; for example ".pdf" gives
    ''' pdf.gif, and any extension not listed gives unknown.gif.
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

            ' ".tiff" and ".tif" share one icon, so both spellings show tif.gif.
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
    ''' Returns an Italian hint about the software needed to open a file of the given extension;
    ''' .doc, .rtf, .xls and .ppt share one text, as do .zip and .rar, and other extensions get a
    ''' generic message.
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

    ''' <summary>
    ''' Looks up the stored path of the chosen document in the current room and streams that file to
    ''' the browser through DownloadFiles.
    ''' </summary>
    Public Sub CommandBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        'Per conoscere quale modulo è stato selezionato nel DataGrid

        Dim objConn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objComando As IDbCommand
        Dim Output As IDataReader
        Dim CollectSQLParametric1 As IDataParameter ' Creo il primo parametro per fare la WhereClause
        ' The room condition stops a document ID from another room returning a path, even if it is
        ' posted back.
        Dim QueryString As String = _
        "SELECT [Documenti].[ID_Documento], [Documenti].[URLDocumentiAttiviLorleNo] FROM [Documenti] WHERE ([Documenti].[ID_Documento] = @ID_Documento) " & _
        "AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"
        Dim IDDocumento As String ' Dichiara questa variabile.....
        Dim URLFileCaught As String
        'Definisco il commandObject di tipo comando
        objComando = New SqlCommand
        objComando.CommandText = QueryString
        objComando.Connection = objConn

        CollectSQLParametric1 = New SqlParameter
        CollectSQLParametric1.ParameterName = "@ID_Documento"
        ' CDec throws when the command argument is not numeric, and this happens before the Try
        ' below, so that error is not handled here.
        CollectSQLParametric1.Value = CDec(e.CommandArgument)
        CollectSQLParametric1.DbType = DbType.Decimal
        objComando.Parameters.Add(CollectSQLParametric1)
        AggiungiParametroStanza(objComando)
        '**********************************************
        'Riempie il loop sull'oggetto di input e receiver
        '**********************************************
        objConn.Open() ' Apre
        ' CloseConnection ties the connection to the reader, so closing the reader also closes the
        ' connection.
        Output = objComando.ExecuteReader(CommandBehavior.CloseConnection) ' Esegue

        ' At most one row is expected; if none matches, both values stay Nothing and
        ' DownloadFiles's own Catch handles the error that follows.
        While Output.Read
            IDDocumento = Output("ID_Documento")
            URLFileCaught = Output("URLDocumentiAttiviLorleNo")
        End While
        Output.Close()
        Try
            ' Response.End inside DownloadFiles stops the request once the file has been sent.
            DownloadFiles(IDDocumento, URLFileCaught)
        Catch ex As Exception
            Dim errore As New HandlingError
            errore.ErrorToHandle(ex)
        Finally
            objConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sends the file at the given server path as an attachment; if no such file exists, an alert
    ''' is shown instead. IdFile is not read here.
    ''' </summary>
    Public Sub DownloadFiles(ByVal IdFile As String, ByVal URLFile As String)
        Try
            ' URLFile is a full server path stored in the database, not a web URL.
            Dim fi As FileInfo = New FileInfo(URLFile)

            ' A file that is missing on disk produces an alert, not an exception.
            If (fi.Exists) Then
                ' Everything already buffered is cleared, so only the file bytes and the new
                ' headers reach the browser.
                Response.Clear()
                Response.ClearHeaders()
                Response.ClearContent()

                ' Spaces become %20 and the listed characters are trimmed only from the ends of
                ' the name; for example "_Piano lavori.pdf" is sent as "Piano%20lavori.pdf".
                Response.AddHeader("Content-Disposition", "attachment; filename=" & fi.Name.Replace(" ", "%20").Trim("'!@#$%^&*()_+".ToCharArray)) ' Aggiunge un header: con tutte queste istruzioni
                ' Content-Length taken from FileInfo lets the browser show download progress and
                ' know when the file ends.
                Response.AddHeader("Content-Length", fi.Length.ToString)

                ' A generic binary type makes the browser save the file rather than try to display
                ' it.
                Response.ContentType = "application/octet-stream"
                Response.WriteFile(fi.FullName) ' Scrive il file sul Frontend
                ' Stops page rendering, so no HTML markup is added after the file bytes.
                Response.End()
            Else
                ' Uses the same "codice" key as the other alerts on this page.
                Page.RegisterStartupScript("codice", "<script>alert('" & "Il File non è presente" & "');</script>")


            End If
        Catch ex As Exception
            Dim errore As New HandlingError
            errore.ErrorToHandle(ex)
        Finally
            ' Also ends the response whenever the file exists, so the page markup is never added
            ' after a file that was being sent.
            If File.Exists(URLFile) Then Response.End()
        End Try
    End Sub
    'Rimpiazza un bottone da Attivo a Disattivo in base alla presenza di record archiviati
    Public Sub ShowCross(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        ' Only data rows are handled; header, footer and pager rows have no Etichetta or
        ' LinkButton2 controls.
        If e.Item.ItemType() = ListItemType.Item Or e.Item.ItemType() = ListItemType.AlternatingItem Then
            ' The label's text is the original document name; the link stays visible only when the
            ' archive holds two or more rows for it. With one row, or none, it is hidden.
            If CountRecordsArchiviedDocuments(CType(e.Item.FindControl("Etichetta"), Label).Text) = False Then
                CType(e.Item.FindControl("LinkButton2"), LinkButton).Visible = False
            Else
                CType(e.Item.FindControl("LinkButton2"), LinkButton).Visible = True
            End If
        End If
    End Sub

    'La seguente funzione serve per contare i records archiviati mostrando o meno il bottone che porta al documento originale
    Public Function CountRecordsArchiviedDocuments(ByVal Item As String) As Boolean
        ' Counts archive rows that share an original document name and reports whether there are
        ' more than one.
        Dim objConn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objComando As IDbCommand
        Dim CollectSQLParametric1 As IDataParameter ' Creo il primo parametro per fare la WhereClause
        ' Matches on the name alone, with no room condition, so rows from every room with the same
        ' original name are counted.
        Dim QueryString As String = _
        "SELECT [ArchivioDocumenti].[ID_Documento] FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale] = @NomeDocumentoOriginale)"
        'Definisco il commandObject di tipo comando
        objComando = New SqlCommand
        objComando.CommandText = QueryString
        objComando.Connection = objConn

        CollectSQLParametric1 = New SqlParameter
        CollectSQLParametric1.ParameterName = "@NomeDocumentoOriginale"
        CollectSQLParametric1.Value = Item
        CollectSQLParametric1.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParametric1)
        '**********************************************
        'Riempie il loop sull'oggetto di input e receiver
        Dim DaComando As IDbDataAdapter ' Creo un tipo dbDataAdapter
        DaComando = New SqlDataAdapter
        DaComando.SelectCommand = objComando ' Esegue la Query del tipo objComando
        Dim DtsDati As DataSet ' Dichiaro questo Tipo di Dato=Gestisce tutti i dati che vengono messi..
        DtsDati = New DataSet
        ' The adapter opens and closes the connection around the query.
        DaComando.Fill(DtsDati)
        '**********************************************
        If DtsDati.Tables(0).Rows.Count() = 1 Then
            ' One row gives False; with zero rows neither branch runs and the function keeps its
            ' default value, False.
            CountRecordsArchiviedDocuments = False
        ElseIf DtsDati.Tables(0).Rows.Count() > 1 Then
            ' Two or more rows give True, for example three archived versions.
            CountRecordsArchiviedDocuments = True
        End If
        ' Returns the value held in the function's own name, set by the branches above.
        Return CountRecordsArchiviedDocuments
    End Function

    ''' <summary>
    ''' Loads the chosen document's notes into the upload panel and switches the page from the grid
    ''' to the upload form.
    ''' </summary>
    Public Sub CommandBtn_ClickScarica(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        'Connessione al Database con Gestione della recordset

        Dim objConn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objComando As IDbCommand
        Dim CollectSQLParametric1 As IDataParameter
        ' Limited to the current room, so the ID from the grid only resolves within that room.
        Dim QueryString As String = "SELECT [Documenti].* FROM [Documenti] " & _
        "WHERE ([Documenti].[ID_Documento] = @ID_Documento) " & _
        "AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"
        objComando = New SqlCommand
        objComando.CommandText = QueryString
        objComando.Connection = objConn

        CollectSQLParametric1 = New SqlParameter
        CollectSQLParametric1.ParameterName = "@ID_Documento"
        ' CDec runs before the Try, so a non-numeric argument is not caught here.
        CollectSQLParametric1.Value = CDec(e.CommandArgument)
        CollectSQLParametric1.DbType = DbType.Decimal
        objComando.Parameters.Add(CollectSQLParametric1)
        AggiungiParametroStanza(objComando)

        Dim DaComando As IDbDataAdapter ' Dichiara un DataAdapter
        DaComando = New SqlDataAdapter()
        DaComando.SelectCommand = objComando
        Dim DtsDati As DataSet
        DtsDati = New DataSet 'Gestione dei dati Ricevuti
        ' Fill opens and closes the connection itself.
        DaComando.Fill(DtsDati)  'Riempimento della dichiarazione sopra
        Try

            Dim DaRighe As DataRow
            ' Rows(0) throws when no document matched, and the Catch reports that instead of
            ' showing the panel.
            DaRighe = DtsDati.Tables(0).Rows(0)
            ' HtmlDecode reverses the HtmlEncode used when UpdateDatabase stored the notes, so the
            ' user edits plain text.
            TextBoxNote.Text = Server.HtmlDecode(DaRighe("NoteDocumento").ToString)
            ' The panel and the grid are toggled together, so only one of them is on screen at a
            ' time.
            PanelInserimentoDocumenti.Visible = True
            DataGridDocumentiAttivi.Visible = False
        Catch ex As Exception
            Dim errore As New HandlingError
            errore.ErrorToHandle(ex)
        Finally
            objConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Passes the chosen original document name to FastDocumentArchive.aspx through the session and
    ''' moves there.
    ''' </summary>
    Public Sub VaiAdArchivio(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' The command argument carries the original name, which the archive page reads from
        ' Session("NomeDocumentoOriginale").
        Session("NomeDocumentoOriginale") = CStr(e.CommandArgument)
        Response.Redirect("FastDocumentArchive.aspx")
    End Sub

    ''' <summary>
    ''' Accepts an upload only when the posted file's name, without extension, matches an existing
    ''' document of the current room; otherwise an alert asks for the original name.
    ''' </summary>
    Private Sub InserimentoDocumento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InserimentoDocumento.Click
        ' Gestisce l'Inserimento nella cartella attiva dei documenti
        Dim objConn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objComando As IDbCommand
        Dim Output As IDataReader
        Dim CollectSQLParametric1 As IDataParameter ' Creo il primo parametro per fare la WhereClause
        ' Checks for the name inside the current room only.
        Dim QueryString As String = _
        "SELECT [Documenti].[NomeDocumento] FROM [Documenti] WHERE (([Documenti].[NomeDocumento] = @NomeDocumento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento))"
        Dim NomeDocumento As String ' Dichiara questa variabile.....
        'Definisco il commandObject di tipo comando
        objComando = New SqlCommand
        objComando.CommandText = QueryString
        objComando.Connection = objConn

        CollectSQLParametric1 = New SqlParameter
        CollectSQLParametric1.ParameterName = "@NomeDocumento"
        ' GetFileNameWithoutExtension drops any client path and the extension, so
        ' "C:\docs\Verbale.doc" is looked up as "Verbale".
        CollectSQLParametric1.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        CollectSQLParametric1.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParametric1)
        AggiungiParametroStanza(objComando)
        '**********************************************
        'Riempie il loop sull'oggetto di input e receiver
        '**********************************************
        objConn.Open() ' Apre
        ' CloseConnection makes the connection close together with the reader.
        Output = objComando.ExecuteReader(CommandBehavior.CloseConnection) ' Esegue
        Try
            ' The loop keeps the last name read; with no match NomeDocumento stays Nothing.
            While Output.Read
                NomeDocumento = Output("NomeDocumento") ' Legge come output l'input in ingresso da CollectSQLParametric1
            End While
            ' VB compares Nothing as equal to "", so "no match" takes the alert branch.
            If NomeDocumento <> "" Then
                'La Sub che segue è dichiarata pubblica e possiamo parlare di un metodo di una Classe
                InsertFileCartellaDocumentiAttivi()
            Else
                ' The "\n" inside the JavaScript string breaks the alert text across two lines.
                Page.RegisterStartupScript("codice", "<script>alert('" & "Hai modificato il nome del Documento" & "\n" & " Inseriscilo ancora con il nome originale che è ricordato nella pagina presente" & "')</script>")

            End If
        Catch ex As Exception
            Dim errore As New HandlingError
            errore.ErrorToHandle(ex)
        Finally
            objConn.Close()
        End Try

    End Sub

    'Serve per il conteggio dei record contenuti nell'archivio all'ingresso nella pagina
    Public Function CountRecord() As Integer
        ' Returns the next version number for the posted file: one more than the number of archive
        ' rows with the same original name.
        Dim objConn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objComando As IDbCommand
        Dim dtrCount As IDataReader
        Dim CollectSQLParametric1 As IDataParameter ' Creo il primo parametro per fare la WhereClause
        ' Matches the original name across all rooms, so versions of a same-named file in other
        ' rooms also raise the count.
        Dim QueryString As String = _
        "SELECT [ArchivioDocumenti].[NomeDocumentoArchiviato], [ArchivioDocumenti].[NomeDocumentoOriginale], [ArchivioDocumenti].[StanzaRelativaAlDocumento] " & _
        " FROM [ArchivioDocumenti] WHERE ([ArchivioDocumenti].[NomeDocumentoOriginale]  = @NomeDocumentoOriginale)"
        objComando = New SqlCommand
        objComando.CommandText = QueryString
        objComando.Connection = objConn

        CollectSQLParametric1 = New SqlParameter
        CollectSQLParametric1.ParameterName = "@NomeDocumentoOriginale"
        ' Uses the posted name without extension, the same form InsertCartellaArchivio stores as
        ' NomeDocumentoOriginale.
        CollectSQLParametric1.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        CollectSQLParametric1.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParametric1)
        '****************************************
        'Riempie il loop....
        '****************************************
        objConn.Open()
        'Utilizzo il Reader qui perchè non ho bisogno di Filtri
        dtrCount = objComando.ExecuteReader(CommandBehavior.CloseConnection)
        ' Starting at 1 makes the result one more than the row count; for example two archived
        ' rows give 3.
        i = 1
        While dtrCount.Read
            ' One increment per archive row found.
            i = i + 1
            ' Keeps the room of the last row read in ViewState for the rest of the request.
            ViewState("StanzaRelativaAlDocumento") = dtrCount("StanzaRelativaAlDocumento")
        End While
        ' Assigning to the function name sets the return value.
        CountRecord = i
        objConn.Close()
    End Function
    'Serve a Caricare un documento attivo e inserirlo adeguatamente nell'Archivio stampando in output il numero di Versione "x"
    Public Sub InsertFileCartellaDocumentiAttivi()
        ' Saves the upload as the active file, copies it to the archive under a version prefix,
        ' and then records both paths in the database.
        Try
            'Calcola il numero di Cicli
            Dim NomeOriginaleDelDocumento As String = Path.GetFileName(MyFile.PostedFile.FileName)
            ' For example, with two earlier archive rows, "Verbale.doc" is archived as "Versione 3
            ' Verbale.doc".
            Dim NomeFileDaArchiviare As String = "Versione " & CountRecord().ToString & " " & NomeOriginaleDelDocumento
            ' Both names go into ViewState because InsertCartellaArchivio reads them later in the
            ' same request to rebuild the stored paths.
            ViewState("NomeDocumentoOriginale") = NomeOriginaleDelDocumento 'Predispone un nome originale del Documento nella cartella Documenti Attivi
            ViewState("NomeFileDaArchiviare") = NomeFileDaArchiviare 'Predispone un nome del documento nell'Archivio nel formato corretto
            ' The folder setting is joined directly to the file name, so it must end with a path
            ' separator.
            MyFile.PostedFile.SaveAs(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & NomeOriginaleDelDocumento)
            'Gestisce la Copy filecaught path completo Cartella documenti attivi Nome del file
            'La differenza tra DocumentiAttivi e DocumentiArchiviati è il prefisso Versione "X"
            File.Copy(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & NomeOriginaleDelDocumento, ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare)
            ' Read-only marks each archived version so the archive copy cannot later be
            ' overwritten in place.
            File.SetAttributes(ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare, FileAttributes.ReadOnly)
            ' Receives the full active and archive paths, the same ones used for the files just
            ' written.
            UpdateDatabase(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & NomeOriginaleDelDocumento, ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & NomeFileDaArchiviare)
        Catch ex As Exception
            Dim errore As New HandlingError
            errore.ErrorToHandle(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the room's Documenti row named like the posted file with new notes, file paths, last
    ''' reviser and time, and then adds the archive row.
    ''' </summary>
    Public Sub UpdateDatabase(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)
        Dim objConn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objComando As IDbCommand
        'Parametri da caricare nel database per la modifica del record a Documenti
        Dim CollectSQLParameterDataUltimaAcquisizione As IDataParameter
        Dim CollectSQLParameterNomeDocumento As IDataParameter
        Dim CollectSQLParameterNoteDocumento As IDataParameter
        Dim CollectSQLParameterURLDocumentiAttivi As IDataParameter
        Dim CollectSQLParameterURLDocumentiArchivio As IDataParameter
        Dim CollectSQLParameterUsernameUltimoRevisore As IDataParameter
        ' Both the name and the room must match, so only that room's copy of the document changes.
        Dim QueryString As String = _
             "UPDATE [Documenti] SET [NoteDocumento]=@NoteDocumento, " & _
             "[URLDocumentiAttiviLorleNo]=@URLDocumentiAttiviLorleNo, " & _
             "[URLArchivioDocumentiLorleNo]=@URLArchivioDocumentiLorleNo, " & _
             "[UsernameUltimoRevisore]=@UsernameUltimoRevisore, [DataUltimaModifica]=@DataUltimaModifica WHERE ([Documenti].[NomeDocumento] = @NomeDocumento) AND ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"
        'Crea la Connessione
        objComando = New SqlCommand
        objComando.CommandText = QueryString
        objComando.Connection = objConn

        CollectSQLParameterNomeDocumento = New SqlParameter
        CollectSQLParameterNomeDocumento.ParameterName = "@NomeDocumento"
        ' The posted name without extension is the key, the same one InserimentoDocumento_Click
        ' checked.
        CollectSQLParameterNomeDocumento.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        CollectSQLParameterNomeDocumento.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterNomeDocumento)
        AggiungiParametroStanza(objComando)

        CollectSQLParameterNoteDocumento = New SqlParameter
        CollectSQLParameterNoteDocumento.ParameterName = "@NoteDocumento"
        ' Notes are HTML-encoded before saving and trimmed afterwards; CommandBtn_ClickScarica
        ' decodes them for editing.
        CollectSQLParameterNoteDocumento.Value = Trim(Server.HtmlEncode(TextBoxNote.Text))
        CollectSQLParameterNoteDocumento.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterNoteDocumento)

        CollectSQLParameterURLDocumentiAttivi = New SqlParameter
        CollectSQLParameterURLDocumentiAttivi.ParameterName = "@URLDocumentiAttiviLorleNo"
        CollectSQLParameterURLDocumentiAttivi.Value = URLDocumentiAttivi
        CollectSQLParameterURLDocumentiAttivi.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterURLDocumentiAttivi)

        CollectSQLParameterURLDocumentiArchivio = New SqlParameter
        CollectSQLParameterURLDocumentiArchivio.ParameterName = "@URLArchivioDocumentiLorleNo"
        CollectSQLParameterURLDocumentiArchivio.Value = URLDocumentiArchivio
        CollectSQLParameterURLDocumentiArchivio.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterURLDocumentiArchivio)

        'Popola l'Username dell'ultimo revisore con l'utente collegato
        CollectSQLParameterUsernameUltimoRevisore = New SqlParameter
        CollectSQLParameterUsernameUltimoRevisore.ParameterName = "@UsernameUltimoRevisore"
        ' The authenticated user's name from forms authentication is recorded as the reviser.
        CollectSQLParameterUsernameUltimoRevisore.Value = Me.User.Identity.Name
        CollectSQLParameterUsernameUltimoRevisore.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterUsernameUltimoRevisore)

        'Manda la query parametrica DataUltimaModifica
        CollectSQLParameterDataUltimaAcquisizione = New SqlParameter
        CollectSQLParameterDataUltimaAcquisizione.ParameterName = "@DataUltimaModifica"
        ' Server local time, not the client's.
        CollectSQLParameterDataUltimaAcquisizione.Value = DateTime.Now()
        CollectSQLParameterDataUltimaAcquisizione.DbType = DbType.DateTime
        objComando.Parameters.Add(CollectSQLParameterDataUltimaAcquisizione)
        Dim registro As Integer = Nothing
        ' The connection is opened before the Try, so an open failure is not handled here.
        objConn.Open()
        Try
            ' The archive insert runs only if this update did not throw.
            objComando.ExecuteNonQuery() 'Esegue il comando
            'L'insert invece viene allocato all'interno della seguente SUB
            InsertCartellaArchivio(URLDocumentiAttivi, URLDocumentiArchivio) 'Per Cartella Archivi.........
        Catch ex As Exception
            Dim errore As New HandlingError
            errore.ErrorToHandle(ex)
        Finally
            objConn.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Inserts one archive row describing the new version: the names, extension, room, both file
    ''' paths, creator, client IP and time; then tells the user and returns the top window to
    ''' SearchDocument.aspx.
    ''' </summary>
    Public Sub InsertCartellaArchivio(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)
        Dim objConn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objComando As IDbCommand
        ' Parametri da caricare nel database per l'inserimento nell'archivio
        Dim CollectSQLParameterDataCreazione As IDataParameter
        Dim CollectSQLParameterEstensioneFileDocumento As IDataParameter
        Dim CollectSQLParameterNomeDocumentoArchiviato As IDataParameter
        Dim CollectSQLParameterNomeDocumentoOriginale As IDataParameter
        Dim CollectSQLParameterStanzaRelativaAlDocumento As IDataParameter
        Dim CollectSQLParameterIPAddressCreatoreDocumento As IDataParameter
        Dim CollectSQLParameterURLDocumentiAttivi As IDataParameter
        Dim CollectSQLParameterURLDocumentiArchivio As IDataParameter
        Dim CollectSQLParameterUsernameCreatoreDocumento As IDataParameter
        ' The room comes from the session, as in every other query on this page.
        Dim QueryString As String = _
             "INSERT INTO [ArchivioDocumenti] ([NomeDocumentoArchiviato], " & _
             "[NomeDocumentoOriginale], [EstensioneFileDocumento]," & _
             " [StanzaRelativaAlDocumento], [URLDocumentiAttiviLorleNo]," & _
             " [URLArchivioDocumentiLorleNo], [UsernameCreatoreDocumento]," & _
             " [IPAddressCreatoreDocumento], [DataCreazione]) " & _
             "VALUES (@NomeDocumentoArchiviato, @NomeDocumentoOriginale, " & _
             "@EstensioneFileDocumento, @StanzaRelativaAlDocumento, @URLDocumentiAttiviLorleNo," & _
             " @URLArchivioDocumentiLorleNo, @UsernameCreatoreDocumento, @IPAddressCreatoreDocumento, @DataCreazione)"
        objComando = New SqlCommand
        objComando.CommandText = QueryString
        objComando.Connection = objConn
        CollectSQLParameterNomeDocumentoArchiviato = New SqlParameter
        CollectSQLParameterNomeDocumentoArchiviato.ParameterName = "@NomeDocumentoArchiviato"
        ' The archived name is stored without extension, for example "Versione 3 Verbale".
        CollectSQLParameterNomeDocumentoArchiviato.Value = Path.GetFileNameWithoutExtension(ViewState("NomeFileDaArchiviare"))
        CollectSQLParameterNomeDocumentoArchiviato.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterNomeDocumentoArchiviato)

        CollectSQLParameterNomeDocumentoOriginale = New SqlParameter
        CollectSQLParameterNomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        ' The same key CountRecord and CountRecordsArchiviedDocuments search on, so each insert
        ' raises the next version number by one.
        CollectSQLParameterNomeDocumentoOriginale.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        CollectSQLParameterNomeDocumentoOriginale.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterNomeDocumentoOriginale)


        CollectSQLParameterEstensioneFileDocumento = New SqlParameter
        CollectSQLParameterEstensioneFileDocumento.ParameterName = "@EstensioneFileDocumento"
        ' GetExtension keeps the dot, for example ".doc", the form ControllaTipoFile and
        ' InformazioniTipoFile expect.
        CollectSQLParameterEstensioneFileDocumento.Value = Path.GetExtension(Path.GetFileName(MyFile.PostedFile.FileName)) ' Questo Specifica l'estensione del documento caricato
        CollectSQLParameterEstensioneFileDocumento.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterEstensioneFileDocumento)

        CollectSQLParameterStanzaRelativaAlDocumento = New SqlParameter
        CollectSQLParameterStanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        CollectSQLParameterStanzaRelativaAlDocumento.Value() = Convert.ToString(Session("NomeStanzaUserRoom"))
        CollectSQLParameterStanzaRelativaAlDocumento.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterStanzaRelativaAlDocumento)

        CollectSQLParameterURLDocumentiAttivi = New SqlParameter
        CollectSQLParameterURLDocumentiAttivi.ParameterName = "@URLDocumentiAttiviLorleNo"
        ' Rebuilt from the setting and the ViewState name, which gives the same path passed in as
        ' URLDocumentiAttivi.
        CollectSQLParameterURLDocumentiAttivi.Value() = ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") + ViewState("NomeDocumentoOriginale")
        CollectSQLParameterURLDocumentiAttivi.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterURLDocumentiAttivi)

        CollectSQLParameterURLDocumentiArchivio = New SqlParameter
        CollectSQLParameterURLDocumentiArchivio.ParameterName = "@URLArchivioDocumentiLorleNo"
        ' Rebuilt the same way, matching the path the file was copied to.
        CollectSQLParameterURLDocumentiArchivio.Value() = ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") + ViewState("NomeFileDaArchiviare")
        CollectSQLParameterURLDocumentiArchivio.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterURLDocumentiArchivio)

        CollectSQLParameterUsernameCreatoreDocumento = New SqlParameter
        CollectSQLParameterUsernameCreatoreDocumento.ParameterName = "@UsernameCreatoreDocumento"
        'Memorizza il nome dell'Utente che inserisce 
        CollectSQLParameterUsernameCreatoreDocumento.Value = Me.User.Identity.Name
        CollectSQLParameterUsernameCreatoreDocumento.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterUsernameCreatoreDocumento)

        CollectSQLParameterIPAddressCreatoreDocumento = New SqlParameter
        CollectSQLParameterIPAddressCreatoreDocumento.ParameterName = "@IPAddressCreatoreDocumento"
        ' Address of the client as seen by the server for this request.
        CollectSQLParameterIPAddressCreatoreDocumento.Value = Context.Request.UserHostAddress.ToString
        CollectSQLParameterIPAddressCreatoreDocumento.DbType = DbType.String
        objComando.Parameters.Add(CollectSQLParameterIPAddressCreatoreDocumento)

        CollectSQLParameterDataCreazione = New SqlParameter
        CollectSQLParameterDataCreazione.ParameterName = "@DataCreazione"
        CollectSQLParameterDataCreazione.Value() = DateTime.Now()
        CollectSQLParameterDataCreazione.DbType = DbType.DateTime
        objComando.Parameters.Add(CollectSQLParameterDataCreazione)

        objConn.Open()
        Try
            objComando.ExecuteNonQuery()
            ' top.location sends the whole browser window, including any enclosing frame, back to
            ' SearchDocument.aspx after the alert.
            Page.RegisterStartupScript("codice", "<script>alert('" & "Il Documento modificato è stato inserito" & "');top.location.href = ""SearchDocument.aspx"";</script>")
        Catch ex As Exception
            Dim errore As New HandlingError
            errore.ErrorToHandle(ex)
        Finally
            objConn.Close()
        End Try
    End Sub
    '*******************************************************
    ' Name: MyDataGrid_Page
    ' Description: Location of Pagination
    '*******************************************************
    Public Sub MyDataGrid_Page(ByVal sender As Object, _
        ByVal e As DataGridPageChangedEventArgs)
        ' Set CurrentPageIndex to the page the user clicked.
        DataGridDocumentiAttivi.CurrentPageIndex = e.NewPageIndex
        ' Rebind the grid
        BindGrid()
    End Sub
    '--------------------------------------------------------------------
    ' BindGrid 
    '--------------------------------------------------------------------

    Public Sub BindGrid()
        ' Bind Grid with added paging information
        PopulateDatagridDocumentiAttivi()
    End Sub

    ''' <summary>
    ''' Returns to the main document search page.
    ''' </summary>
    Private Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        Response.Redirect("SearchDocument.aspx")
    End Sub

End Class
