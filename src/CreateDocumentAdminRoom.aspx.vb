Imports System.IO
Imports System.Web.UI.WebControls

''' <summary>
''' Admin-room page that uploads a document into the room held in session. On first load it fills
''' the room list and the document grid. The upload button runs a chain: InsertFile →
''' InsertFileCartellaDocumentiAttivi → InsertDatabase → InsertCartellaArchivio. Each step calls the
''' next only when its own work completes without an exception, and each reads the same posted file
''' from MyFile. CommandBtn_Click turns a document ID into a stored path for DownloadFiles.
''' </summary>
Public Class CreateDocumentAdminRoom
    Inherits System.Web.UI.Page

    Protected WithEvents LabelPresentazione As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The upload input; every step of the insert chain rereads PostedFile from it during the same
    ''' postback instead of receiving the file as a parameter.
    ''' </summary>
    Protected WithEvents MyFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ButtonInserimentoDocumento As System.Web.UI.WebControls.Button
    Protected WithEvents TextBoxNoteDocumento As System.Web.UI.WebControls.TextBox
    Protected WithEvents LabelNote As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    ''' <summary>
    ''' Holds a single item, the session room name, added on the first request and carried across
    ''' postbacks by view state.
    ''' </summary>
    Protected WithEvents DropdownlistStanze As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LabelStanza As System.Web.UI.WebControls.Label
    Protected WithEvents AjaxPanel1 As MagicAjax.UI.Controls.AjaxPanel
    ''' <summary>
    ''' Bound by PopulateDatagridDocumentiAttivi to all Documenti rows whose room equals the session
    ''' room.
    ''' </summary>
    Protected WithEvents DataGridDocumentiAttivi As System.Web.UI.WebControls.DataGrid
    Protected WithEvents LabelWarningDatagrid As System.Web.UI.WebControls.Label
    Protected WithEvents LabelInserimentoDocumento As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidatorStanze As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents TextBoxNote As System.Web.UI.WebControls.TextBox

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    'NOTA: la seguente dichiarazione è richiesta dalla Progettazione Web Form.
    'Non spostarla o rimuoverla.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo richiesto da Progettazione Web Form.
        'Non modificarlo nell'editor del codice.
        InitializeComponent()

        ' Runs on every request, postbacks included, before Load. An absent or empty
        ' AdministratorRoom session value counts here, since VB treats Nothing = "" as True. It
        ' signs out of forms authentication and discards the session. Response.Redirect then ends
        ' the request, so Page_Load and the click handlers do not run.
        If Session("AdministratorRoom") = "" Then
            'Facciamo la signout mi raccomando, perchè il browser è multifinestra (serve quando viene richiamata la stanza amministrativa da altra pagina)
            System.Web.Security.FormsAuthentication.SignOut()
            'Svuotiamo la sessione
            Session.Clear()
            ' Clear empties the values for the rest of this request; Abandon also ends the session
            ' itself once the request finishes, so the next request starts a new one.
            Session.Abandon()
            'Ridirigiamo alla pagina di default, visto che invece abbiamo un errore di HackAttack
            Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Lists are filled only on the first request; on postbacks their items come back from view
        ' state, and refilling would append a second copy of the room item.
        If Page.IsPostBack = False Then
            PopulateDropDownListStanze()
            PopulateDatagridDocumentiAttivi()
        End If
        'Mettiamo il codice javascript in modo da avere un alert quando c'è il click sul bottone di conferma
        ButtonInserimentoDocumento.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")
    End Sub


    ''' <summary>
    ''' Builds the only room entry from Session("NomeStanzaAdminRoom"), using the same string as
    ''' text and value; Convert.ToString turns a missing session value into an empty string.
    ''' Items.Add appends, so a second call would leave two identical entries.
    ''' </summary>
    Private Sub PopulateDropDownListStanze()
        'Settiamo una nuova istanza di ListItem
        Dim StanzeItem As New ListItem
        'Si setta il text della prima istanza di stanze
        StanzeItem.Text = Convert.ToString(Session("NomeStanzaAdminRoom"))
        'Si setta il value della prima istanza di stanze
        StanzeItem.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        'Si aggiunge la prima istanza di stanze, impostandolo con il parametro Selected a True
        StanzeItem.Selected = True
        DropdownlistStanze.Items.Add(StanzeItem)
    End Sub

    ''' <summary>
    ''' Validates the upload before storing it. Checks run top to bottom and the first match wins:
    ''' name length, then size, then a content type paired with an extension, then a fallback on the
    ''' bare extension for .pdf, .rar and .zip. Both the content type and the file name come from
    ''' the upload request itself.
    ''' </summary>
    Private Sub ButtonInserimentoDocumento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInserimentoDocumento.Click
        If Not IsNothing(MyFile.PostedFile) Then
            ' Lowercased once here, so the paired branches below accept "REPORT.DOC" as ".doc";
            ' the three fallback branches at the end read the extension again without LCase.
            Dim Estensione As String = LCase(Path.GetExtension(MyFile.PostedFile.FileName))
            ' The 200-character limit applies to FileName as the browser sent it, which can
            ' include a client folder path, not only the bare name stored later.
            If Len(MyFile.PostedFile.FileName) > 200 Then
                ' All alerts on this page share the key "codice"; RegisterStartupScript emits only
                ' the first script registered under a key in a request, so at most one message
                ' shows per postback.
                Page.RegisterStartupScript("codice", "<script>alert('Il nome del File non deve superare i 200 caratteri ');</script>")

            ElseIf MyFile.PostedFile.ContentLength > 10485760 Then
                ' 10485760 bytes is 10 × 1024 × 1024, the 10 megabytes named in the alert; a file
                ' of exactly that size passes this check.
                Page.RegisterStartupScript("codice", "<script>alert('Hai inserito un File di dimensioni superiori a quelle consentite dal sistema.\n Il File non deve superare i 10 megabytes ');</script>")

            ElseIf MyFile.PostedFile.ContentType.ToString = "image/jpeg" And (Estensione = ".jpg" Or Estensione = ".jpeg") Then
                ' Every accepted pair leads to the same InsertFile; the pairs only decide whether
                ' the upload may proceed, and duplicates, saving and database rows are handled
                ' from there.
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "image/pjpeg" And (Estensione = ".jpg" Or Estensione = ".jpeg") Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "image/gif" And Estensione = ".gif" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "image/tiff" And (Estensione = ".tif" Or Estensione = ".tiff") Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "image/x-tiff" And (Estensione = ".tif" Or Estensione = ".tiff") Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "image/png" And Estensione = ".png" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "image/bmp" And Estensione = ".bmp" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "image/x-windows-bmp" And Estensione = ".bmp" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/msword" And Estensione = ".doc" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/rtf" And Estensione = ".rtf" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-rtf" And Estensione = ".rtf" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "text/richtext" And Estensione = ".rtf" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "text/plain" And Estensione = ".txt" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/excel" And Estensione = ".xls" Then
                'EXCEPTION: Il browser Mozilla Firefox segnala erroneamente questo tipo di file come application/excel
                'pertanto lo dobbiamo convertire come application/vnd.ms-excel
                'Anche la estensione non viene incartata correttamente dal browser
                ViewState("EstensioneFile") = "xls"
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/vnd.ms-excel" And Estensione = ".xls" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-excel" And Estensione = ".xls" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-msexcel" And Estensione = ".xls" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/mspowerpoint" And Estensione = ".ppt" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/powerpoint" And Estensione = ".ppt" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/vnd.ms-powerpoint" And Estensione = ".ppt" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-compressed" And Estensione = ".zip" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-zip-compressed" And Estensione = ".zip" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "multipart/x-zip" And Estensione = ".zip" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/zip" And Estensione = ".zip" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-rar-compressed" And Estensione = ".rar" Then
                InsertFile()

            ElseIf MyFile.PostedFile.ContentType.ToString = "application/pdf" And Estensione = ".pdf" Then
                InsertFile()

            ElseIf Path.GetExtension(MyFile.PostedFile.FileName) = ".pdf" Then
                ' Reached when the extension is .pdf but the content type matched none of the
                ' pairs above, for example a PDF posted as application/octet-stream.
                InsertFile()

                'Nel caso vada in Mozilla Firefox stranamente l'estensione .rar non viene tradotta correttamente
            ElseIf Path.GetExtension(MyFile.PostedFile.FileName) = ".rar" Then
                InsertFile()

            ElseIf Path.GetExtension(MyFile.PostedFile.FileName) = ".zip" Then
                ' Same pattern for .zip: a zip sent with a content type other than the four zip
                ' types listed above lands here.
                InsertFile()

            Else
                ' Any other combination, such as a .gif posted as image/png or an extension not
                ' listed, ends here and nothing is stored.
                Page.RegisterStartupScript("codice", "<script>alert('Hai inserito un tipo di File che non è supportato dall\'applicazione.\n LorleNo supporta i comuni Files compatibili con Office ed i più diffusi formati grafici \n Contatta l\'Amministratore di Sistema per sapere quali sono i tipi di Files supportati');</script>")
            End If
        End If
    End Sub

    'Procedura da eseguire quando siamo sicuri che il File è già conforme ai nostri tipi di File supportati
    Public Sub InsertFile()
        'Questa connessione serve a verificare se già è presente un Documento con lo stesso nome

        Dim DBReader As IDataReader
        Dim DBCommand As IDbCommand
        ' Refuses an upload whose name without extension already exists in Documenti; only a new
        ' name continues to InsertFileCartellaDocumentiAttivi. The extension is ignored, so once
        ' "report.doc" is stored, "report.pdf" also maps to "report" and is refused.
        Dim DBConnection As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim Parameter As IDataParameter

        Dim strSQL As String = _
            "SELECT [Documenti].[NomeDocumento] FROM [Documenti] WHERE ([Documenti].[NomeDocumento] = @NomeDocumento)"

        DBCommand = New SqlClient.SqlCommand()
        DBCommand.CommandText = strSQL
        DBCommand.Connection = DBConnection

        Parameter = New SqlClient.SqlParameter()
        Parameter.ParameterName = "@NomeDocumento"
        Parameter.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        Parameter.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter)

        DBConnection.Open()

        ' CloseConnection ties the connection's lifetime to the reader; the Finally below also
        ' closes the connection directly.
        DBReader = DBCommand.ExecuteReader(CommandBehavior.CloseConnection)

        Dim FileEsistente As String

        Try
            While DBReader.Read()
                ' Keeps the last matching name; a single row is enough to make FileEsistente
                ' non-empty.
                FileEsistente = DBReader("NomeDocumento")
            End While

            ' FileEsistente starts as Nothing, and VB string comparison treats Nothing as equal to
            ' "", so no matching row means the name is new.
            If FileEsistente = "" Then
                InsertFileCartellaDocumentiAttivi()
            Else
                ' The duplicate case stops here: no file is saved and no row is written.
                Page.RegisterStartupScript("codice", "<script>alert('Esiste già un Documento con questo nome')</script>")
            End If

        Catch ex As Exception
            ' The exception goes to HandlingError and the chain stops; this method registers no
            ' alert in that case.
            Dim LogError As New HandlingError
            LogError.ErrorToHandle(ex)
        Finally
            DBConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Stores the file twice. It goes under its own name in the folder from
    ''' strConnessioneDocumentiAttivi, and as "Versione 1 " + name in the folder from
    ''' strConnessioneArchivioDocumenti, marked read-only. Both full paths are then passed to
    ''' InsertDatabase. Paths are built by plain concatenation, so each setting must end with a
    ''' folder separator, or "...Attivi" &amp; "report.doc" becomes "...Attivireport.doc".
    ''' </summary>
    Public Sub InsertFileCartellaDocumentiAttivi()

        ' The disabled button and new caption only appear in this response; InsertCartellaArchivio
        ' enables it again on success, while any failure leaves it disabled in the rendered page.
        ButtonInserimentoDocumento.Enabled = False
        ButtonInserimentoDocumento.Text = "Inserimento in corso..."

        'Bisogna cancellare il VirtualPath, qui lo abbiamo messo perchè il Lab è in ambiente Docman
        Try
            Dim CustomFile As String = MyFile.PostedFile.FileName
            ' GetFileName drops any client folder part, so "C:\tmp\report.doc" becomes
            ' "report.doc".
            Dim Filename As String = Path.GetFileName(CustomFile)

            'Qui è fondamentale la variabile FileNameArchiviato per due motivi
            'Poichè abbiamo un'unica directory degli archivi, è chiaro che i files portano lo stesso nome che è
            'inserito dall'utente
            'Per ovviare a questa soluzione inseriamo in testa al file i caratteri Versione N° NomeDocumento
            'Inoltre essendo un'operazione che nasce per fotografare una versione specifica, si è modificata la
            'funzionalità di sola lettura

            'Bisogna cancellare il VirtualPath, qui lo abbiamo messo perchè il Lab è in ambiente Docman
            Dim FileNameArchiviato As String = "Versione 1 " & Filename

            ' The active copy is written first; if the archive copy or attribute step below
            ' throws, this file stays on disk with no database row.
            MyFile.PostedFile.SaveAs(System.Configuration.ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & Filename)

            ' File.Copy without the overwrite flag throws if the archive already holds "Versione 1
            ' " plus this name, e.g. "Versione 1 report.doc", which sends control to the Catch and
            ' skips InsertDatabase.
            File.Copy(System.Configuration.ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & Filename, System.Configuration.ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & FileNameArchiviato)
            'Ho impostato questa proprietà secondo logiche di rendere sola lettura l'archivio che permane in
            'modo immodificabile in un archivio documentale
            File.SetAttributes(System.Configuration.ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & FileNameArchiviato, FileAttributes.ReadOnly)
            ' The two full paths become the URL columns; CommandBtn_Click later reads the active
            ' path back to locate the file for download.
            InsertDatabase(System.Configuration.ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & Filename, System.Configuration.ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & FileNameArchiviato)
        Catch ex As Exception
            Dim LogError As New HandlingError
            LogError.ErrorToHandle(ex)
        End Try

    End Sub

    'Questa procedura e la relativa cosa da fare dopo dovranno funzionare:
    'Sia per le operazioni di InsertFile (File già presente, quindi nuova revisione del documento)
    'Sia per il File non presente, quindi nuovo File creato
    Public Sub InsertDatabase(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)
        ' Inserts the Documenti row for a new upload and, only if that INSERT returns without an
        ' exception, calls InsertCartellaArchivio with the same two paths. NomeDocumento and
        ' NomeDocumentoOriginale both get the name without extension, which is the value
        ' InsertFile checks for duplicates. No transaction spans the two inserts, so a failing
        ' archive insert leaves this row in place.
        Dim DBCommand As IDbCommand
        Dim DBConnection As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))

        Dim Parameter1 As IDataParameter
        Dim Parameter2 As IDataParameter
        Dim Parameter3 As IDataParameter
        Dim Parameter4 As IDataParameter
        Dim Parameter5 As IDataParameter
        Dim Parameter6 As IDataParameter
        Dim Parameter7 As IDataParameter
        Dim Parameter8 As IDataParameter
        Dim Parameter9 As IDataParameter
        Dim Parameter10 As IDataParameter
        Dim Parameter11 As IDataParameter
        Dim Parameter12 As IDataParameter
        Dim Parameter13 As IDataParameter

        Dim strSQL As String = _
            "INSERT INTO [Documenti] ([NomeDocumento], [NomeDocumentoOriginale], [EstensioneFileDocumento], [NoteDocumento], [StanzaRelativaAlDocumento], [URLDocumentiAttiviLorleNo], [URLArchivioDocumentiLorleNo], [UsernameCreatoreDocumento], [IPAddressCreatoreDocumento], [DataCreazione], [UsernameUltimoRevisore], [IPAddressUltimoRevisore], [DataUltimaModifica]) VALUES (@NomeDocumento, @NomeDocumentoOriginale, @EstensioneFileDocumento, @NoteDocumento, @StanzaRelativaAlDocumento, @URLDocumentiAttiviLorleNo, @URLArchivioDocumentiLorleNo, @UsernameCreatoreDocumento, @IPAddressCreatoreDocumento, @DataCreazione, @UsernameUltimoRevisore, @IPAddressUltimoRevisore, @DataUltimaModifica)"

        DBCommand = New SqlClient.SqlCommand()
        DBCommand.CommandText = strSQL
        DBCommand.Connection = DBConnection

        Parameter8 = New SqlClient.SqlParameter()
        Parameter8.ParameterName = "@NomeDocumento"
        Parameter8.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        Parameter8.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter8)

        Parameter9 = New SqlClient.SqlParameter()
        Parameter9.ParameterName = "@NomeDocumentoOriginale"
        Parameter9.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        Parameter9.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter9)

        Parameter3 = New SqlClient.SqlParameter()
        Parameter3.ParameterName = "@EstensioneFileDocumento"
        ' Stored with its leading dot and the case it had in the uploaded name; the lowercased
        ' copy made during validation is not used here.
        Parameter3.Value = Path.GetExtension(MyFile.PostedFile.FileName)
        Parameter3.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter3)

        Parameter10 = New SqlClient.SqlParameter()
        Parameter10.ParameterName = "@NoteDocumento"
        ' Notes are trimmed and HTML-encoded before storage, so "a<b" is saved as "a&lt;b";
        ' encoding it again for display would show the entity text.
        Parameter10.Value = Server.HtmlEncode(Trim(TextBoxNoteDocumento.Text))
        Parameter10.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter10)

        Parameter11 = New SqlClient.SqlParameter()
        Parameter11.ParameterName = "@StanzaRelativaAlDocumento"
        ' A missing session value becomes "" via Convert.ToString, and the row is then filed under
        ' an empty room name.
        Parameter11.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        Parameter11.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter11)

        'Bisogna cancellare il VirtualPath, qui lo abbiamo messo perchè il Lab è in ambiente Docman
        Parameter13 = New SqlClient.SqlParameter()
        Parameter13.ParameterName = "@URLDocumentiAttiviLorleNo"
        Parameter13.Value = URLDocumentiAttivi
        Parameter13.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter13)

        'Bisogna cancellare il VirtualPath, qui lo abbiamo messo perchè il Lab è in ambiente Docman
        Parameter12 = New SqlClient.SqlParameter()
        Parameter12.ParameterName = "@URLArchivioDocumentiLorleNo"
        Parameter12.Value = URLDocumentiArchivio
        Parameter12.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter12)

        Parameter1 = New SqlClient.SqlParameter()
        Parameter1.ParameterName = "@UsernameCreatoreDocumento"
        ' Name of the authenticated user; the same value is written again below as the last
        ' reviser.
        Parameter1.Value = Me.User.Identity.Name
        Parameter1.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter1)

        Parameter2 = New SqlClient.SqlParameter()
        Parameter2.ParameterName = "@IPAddressCreatoreDocumento"
        Parameter2.Value = Context.Request.UserHostAddress.ToString
        Parameter2.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter2)

        Parameter4 = New SqlClient.SqlParameter()
        Parameter4.ParameterName = "@DataCreazione"
        ' Creation and last-change times come from two separate DateTime.Now reads, so the stored
        ' values can differ by a few ticks.
        Parameter4.Value = DateTime.Now
        Parameter4.DbType = DbType.DateTime
        DBCommand.Parameters.Add(Parameter4)

        'Questi due elementi devono essere duplicati rispetto ai precedenti poichè inizialmente il primo
        'Revisore (colui che carica il Documento) corrisponde ai dati dell'ultimo Revisore. Infatti avviene
        'una aggiunta al database, bisogna prima popolare questi due valori prima di procedere come fatto
        'in modo speculare per le revisioni successive operate attraverso UPDATE

        Parameter5 = New SqlClient.SqlParameter()
        Parameter5.ParameterName = "@UsernameUltimoRevisore"
        Parameter5.Value = Me.User.Identity.Name
        Parameter5.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter5)

        Parameter6 = New SqlClient.SqlParameter()
        Parameter6.ParameterName = "@IPAddressUltimoRevisore"
        Parameter6.Value = Context.Request.UserHostAddress.ToString
        Parameter6.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter6)

        Parameter7 = New SqlClient.SqlParameter()
        Parameter7.ParameterName = "@DataUltimaModifica"
        Parameter7.Value = DateTime.Now
        Parameter7.DbType = DbType.DateTime
        DBCommand.Parameters.Add(Parameter7)

        DBConnection.Open()

        Try
            ' InsertCartellaArchivio runs only after this INSERT returns; it opens its own
            ' connection while this one is still open.
            Dim recordIntegerAffected As Integer = DBCommand.ExecuteNonQuery()

            'Utilizziamo inizialmente un codice di inserimento in linea, successivamente con l'inserimento di tutto
            'l'ambiente asp.net 2.0 faremo in modo di inglobare tutto il codice in procedure richiamate
            'Questa è la continuazione logica della Insert Database, infatti abbiamo lasciato l'sql di SELECT
            InsertCartellaArchivio(URLDocumentiAttivi, URLDocumentiArchivio)

        Catch ex As Exception
            Dim LogError As New HandlingError
            LogError.ErrorToHandle(ex)
        Finally
            DBConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads every Documenti column for the session room into a DataSet and binds it to the grid;
    ''' Fill opens and closes the connection itself. The label names the count in singular or
    ''' plural: 1 row gives "E' già presente 1 Documento", 3 rows give "Sono già presenti 3
    ''' Documenti". With no rows the grid is not bound and the label keeps the text it already has.
    ''' </summary>
    Public Sub PopulateDatagridDocumentiAttivi()
        Dim DBConnection As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim DBCommand As IDbCommand
        Dim DataAdapter As IDbDataAdapter
        Dim DataSet As DataSet
        Dim Parameter1 As IDataParameter

        Dim strSQL As String = _
            "SELECT [Documenti].* FROM [Documenti] WHERE ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"

        DBCommand = New SqlClient.SqlCommand()
        DBCommand.CommandText = strSQL
        DBCommand.Connection = DBConnection

        Parameter1 = New SqlClient.SqlParameter()
        Parameter1.ParameterName = "@StanzaRelativaAlDocumento"
        Parameter1.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        Parameter1.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter1)

        DataAdapter = New SqlClient.SqlDataAdapter
        DataAdapter.SelectCommand = DBCommand

        'Si setta il DataSet generico
        DataSet = New DataSet()

        'Si riempe il Dataset con il DataAdaptar
        DataAdapter.Fill(DataSet)
        If DataSet.Tables(0).Rows.Count = 0 Then
            LabelWarningDatagrid.Visible = True
        Else
            LabelWarningDatagrid.Visible = True
            DataGridDocumentiAttivi.DataSource = DataSet
            DataGridDocumentiAttivi.DataBind()
            If DataSet.Tables(0).Rows.Count = 1 Then
                LabelWarningDatagrid.Text = "E' già presente " & DataSet.Tables(0).Rows.Count.ToString & " Documento"
            Else
                LabelWarningDatagrid.Text = "Sono già presenti " & DataSet.Tables(0).Rows.Count.ToString & " Documenti"
            End If
        End If
    End Sub


    ''' <summary>
    ''' Maps a stored extension, dot included, to an icon path under ../APP_Skin. Extensions the
    ''' upload accepts but that are not listed here, such as .gif and .bmp, get unknown.gif. ".tif"
    ''' and ".tiff" share one icon, while ".jpg" and ".jpeg" each have their own.
    ''' </summary>
    Public Function ControllaTipoFile(ByVal TipoFile As String) As String
        Select Case TipoFile
            'Word
            Case ".doc"
                Return "../APP_Skin/img/DocumentIcons/doc.gif"
            Case ".rtf"
                Return "../APP_Skin/img/DocumentIcons/rtf.gif"
                'Excel
            Case ".xls"
                Return "../APP_Skin/img/DocumentIcons/xls.gif"
                'Powerpoint
            Case ".ppt"
                Return "../APP_Skin/img/DocumentIcons/ppt.gif"
                'Altro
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
    ''' Returns a help sentence for an extension; image types and anything not listed fall through
    ''' to the generic "no information" text.
    ''' </summary>
    Public Function InformazioniTipoFile(ByVal TipoFile As String) As String
        Select Case TipoFile
            Case ".txt"
                Return "Per visualizzare adeguatamente questo tipo di File è necessario un semplice lettore di File testo come Notepad"
                'Word
            Case ".doc"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
            Case ".rtf"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
                'Excel
            Case ".xls"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
                'Powerpoint
            Case ".ppt"
                Return "Per visualizzare adeguatamente questo tipo di File è necessaria una applicazione Office compatibile"
                'Altro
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
    ''' Writes the ArchivioDocumenti row for the first version. On success it re-enables the upload
    ''' button and registers an alert that then sends the top window to CreateDocument.aspx.
    ''' NomeDocumentoArchiviato is "Versione 1 " plus the name without extension, e.g. "Versione 1
    ''' report" for report.doc.
    ''' </summary>
    Public Sub InsertCartellaArchivio(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)
        Dim DBCommand As IDbCommand
        Dim DBConnection As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))

        Dim Parameter1 As IDataParameter
        Dim Parameter2 As IDataParameter
        Dim Parameter3 As IDataParameter
        Dim Parameter4 As IDataParameter
        Dim Parameter5 As IDataParameter
        Dim Parameter6 As IDataParameter
        Dim Parameter7 As IDataParameter
        Dim Parameter8 As IDataParameter
        Dim Parameter9 As IDataParameter

        Dim strSQL As String = _
            "INSERT INTO [ArchivioDocumenti] ([NomeDocumentoArchiviato], [NomeDocumentoOriginale], [EstensioneFileDocumento], [StanzaRelativaAlDocumento], [URLDocumentiAttiviLorleNo], [URLArchivioDocumentiLorleNo], [UsernameCreatoreDocumento], [IPAddressCreatoreDocumento], [DataCreazione]) VALUES (@NomeDocumentoArchiviato, @NomeDocumentoOriginale, @EstensioneFileDocumento, @StanzaRelativaAlDocumento, @URLDocumentiAttiviLorleNo, @URLArchivioDocumentiLorleNo, @UsernameCreatoreDocumento, @IPAddressCreatoreDocumento, @DataCreazione)"

        DBCommand = New SqlClient.SqlCommand()
        DBCommand.CommandText = strSQL
        DBCommand.Connection = DBConnection

        Parameter7 = New SqlClient.SqlParameter()
        Parameter7.ParameterName = "@NomeDocumentoArchiviato"
        Parameter7.Value = "Versione 1 " & Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        Parameter7.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter7)

        Parameter8 = New SqlClient.SqlParameter()
        Parameter8.ParameterName = "@NomeDocumentoOriginale"
        Parameter8.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        Parameter8.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter8)

        Parameter3 = New SqlClient.SqlParameter()
        Parameter3.ParameterName = "@EstensioneFileDocumento"
        ' Read from the archive path; since that path only prefixes the uploaded name, the
        ' extension matches what InsertDatabase stored.
        Parameter3.Value = Path.GetExtension(URLDocumentiArchivio)
        Parameter3.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter3)

        Parameter9 = New SqlClient.SqlParameter()
        Parameter9.ParameterName = "@StanzaRelativaAlDocumento"
        Parameter9.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        Parameter9.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter9)

        'Bisogna cancellare il VirtualPath, qui lo abbiamo messo perchè il Lab è in ambiente Docman
        Parameter4 = New SqlClient.SqlParameter()
        Parameter4.ParameterName = "@URLDocumentiAttiviLorleNo"
        Parameter4.Value = URLDocumentiAttivi
        Parameter4.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter4)

        'Bisogna cancellare il VirtualPath, qui lo abbiamo messo perchè il Lab è in ambiente Docman
        Parameter5 = New SqlClient.SqlParameter()
        Parameter5.ParameterName = "@URLArchivioDocumentiLorleNo"
        Parameter5.Value = URLDocumentiArchivio
        Parameter5.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter5)

        Parameter6 = New SqlClient.SqlParameter()
        Parameter6.ParameterName = "@UsernameCreatoreDocumento"
        Parameter6.Value = Me.User.Identity.Name
        Parameter6.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter6)


        Parameter1 = New SqlClient.SqlParameter()
        Parameter1.ParameterName = "@IPAddressCreatoreDocumento"
        Parameter1.Value = Context.Request.UserHostAddress.ToString
        Parameter1.DbType = DbType.String
        DBCommand.Parameters.Add(Parameter1)

        Parameter2 = New SqlClient.SqlParameter()
        Parameter2.ParameterName = "@DataCreazione"
        Parameter2.Value = DateTime.Now
        Parameter2.DbType = DbType.DateTime
        DBCommand.Parameters.Add(Parameter2)

        DBConnection.Open()

        Try
            Dim recordIntegerAffected As Integer = DBCommand.ExecuteNonQuery()
            ButtonInserimentoDocumento.Enabled = True
            ButtonInserimentoDocumento.Text = "Inserimento effettuato"
            ' The name passes through EncodeJsString because it sits inside a single-quoted alert
            ' string; top.location targets the outermost window, so the redirect also applies when
            ' the page is inside a frame.
            Page.RegisterStartupScript("codice", "<script>alert('Il Documento " & EncodeJsString(Path.GetFileName(MyFile.PostedFile.FileName)) & " è stato inserito');top.location.href = ""CreateDocument.aspx"";</script>")

        Catch ex As Exception
            Dim LogError As New HandlingError
            LogError.ErrorToHandle(ex)
        Finally
            DBConnection.Close()
        End Try
    End Sub

    Private Function EncodeJsString(ByVal Testo As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim c As Char
        For Each c In Testo
            Select Case c
                Case "\"c, "'"c, """"c, "<"c, ">"c, "&"c, "/"c
                    sb.Append("\u" & AscW(c).ToString("x4"))
                Case Else
                    If Char.IsControl(c) OrElse AscW(c) = &H2028 OrElse AscW(c) = &H2029 Then
                        sb.Append("\u" & AscW(c).ToString("x4"))
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Looks up the active-file path for the document ID in the command argument and passes it to
    ''' DownloadFiles. The CType to Decimal runs before any query, so a non-numeric argument throws
    ''' there. If no row matches, IdFile and URLFile stay Nothing; DownloadFiles then fails on the
    ''' path, logs it and sends nothing.
    ''' </summary>
    Public Sub CommandBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim DBReader As IDataReader
        Dim DBCommand As IDbCommand
        Dim DBConnection As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim Parameter1 As IDataParameter

        Dim strSQL As String = _
            "SELECT [Documenti].[ID_Documento], [Documenti].[URLDocumentiAttiviLorleNo] FROM [Documenti] WHERE ([Documenti].[ID_Documento] = @ID_Documento)"

        DBCommand = New SqlClient.SqlCommand()
        DBCommand.CommandText = strSQL
        DBCommand.Connection = DBConnection

        Parameter1 = New SqlClient.SqlParameter()
        Parameter1.ParameterName = "@ID_Documento"
        Parameter1.Value = CType(e.CommandArgument, Decimal)
        Parameter1.DbType = DbType.Decimal
        DBCommand.Parameters.Add(Parameter1)

        DBConnection.Open()

        DBReader = DBCommand.ExecuteReader(CommandBehavior.CloseConnection)

        Dim IdFile As String
        Dim URLFile As String

        'Bisogna cancellare il VirtualPath, qui lo abbiamo messo perchè il Lab è in ambiente Docman
        While DBReader.Read()
            IdFile = DBReader("ID_Documento")
            'Bisogna cancellare il VirtualPath, qui lo abbiamo messo perchè il Lab è in ambiente Docman
            URLFile = DBReader("URLDocumentiAttiviLorleNo")
        End While
        ' With CloseConnection, closing the reader also closes the connection, so the Finally
        ' below finds it already closed.
        DBReader.Close()

        Try
            DownloadFiles(IdFile, URLFile)
        Catch ex As Exception
            Dim LogError As New HandlingError
            LogError.ErrorToHandle(ex)
        Finally
            DBConnection.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Streams the file at URLFile as an attachment, or registers a "file not present" alert when
    ''' no file exists at that path.
    ''' </summary>
    Public Sub DownloadFiles(ByVal IdFile As String, ByVal URLFile As String)
        Try

            Dim FileRequest As FileInfo
            Dim FilenameReplaced As String

            Try
                FileRequest = New FileInfo(URLFile)
                If FileRequest.Exists Then

                    'Qui si fa tale codice in modo che il nome di Download viene sistemato, evitando gli '_' con gli spazi veri
                    FilenameReplaced = Replace(FileRequest.Name, "_", " ")
                    Response.Clear()
                    ' The header name has spaces turned into %20, then any of the characters
                    ' '!@#$%^&*()_+ stripped from both ends, so "_report_.doc" is sent as
                    ' "report_.doc"; the same characters inside the name are kept.
                    Response.AddHeader("Content-Disposition", "attachment; filename=" & FileRequest.Name.Replace(" ", "%20").Trim("'!@#$%^&*()_+".ToCharArray()))
                    Response.AddHeader("Content-Length", FileRequest.Length.ToString)
                    Response.ContentType = "application/octet-stream"
                    ' Content-Length comes from FileInfo, and octet-stream makes the browser treat
                    ' the body as a plain download; WriteFile sends the bytes after the earlier
                    ' Clear removed any buffered page output.
                    Response.WriteFile(FileRequest.FullName)
                    ' Response.End raises ThreadAbortException; the Catch below still runs for it
                    ' and the runtime raises it again afterwards, so the request ends after the
                    ' outer Finally.
                    Response.End()
                Else
                    Page.RegisterStartupScript("codice", "<script>alert('Il File non è presente');</script>")
                End If

            Catch ex As Exception
                Dim LogError As New HandlingError
                LogError.ErrorToHandle(ex)
            End Try

        Finally
            ' When the file exists the response is ended here as well, so no page markup follows
            ' whatever was written; when it does not, the page renders normally with the alert.
            If File.Exists(URLFile) Then Response.End()
        End Try
    End Sub

End Class
