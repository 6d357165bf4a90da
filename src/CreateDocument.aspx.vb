Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Web.UI.HtmlControls

''' <summary>
''' Page for uploading one document into a room. A click validates the file, then passes control
''' down a chain: InsertFile, then InsertFileCartellaDocumentiAttivi, then InsertDatabase, then
''' InsertCartellaArchivio. Each step calls the next only when its own work succeeded. Every step
''' reads the upload from MyFile and the room from DropdownlistStanze instead of taking them as
''' arguments, so the chain only works inside the click postback that carried the file. The grid
''' handlers at the end download a stored file or open the archive page.
''' </summary>
Public Class Document
    Inherits System.Web.UI.Page


#Region " Codice generato da Progettazione Web Form "

    'La chiamata è richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents LabelPresentazione As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Upload input. Its PostedFile is read again in every insertion step for the client file name,
    ''' so the stored names, extension and archive name all come from this one field.
    ''' </summary>
    Protected WithEvents MyFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ButtonInserimentoDocumento As System.Web.UI.WebControls.Button
    Protected WithEvents TextBoxNoteDocumento As System.Web.UI.WebControls.TextBox
    Protected WithEvents LabelNote As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    ''' <summary>
    ''' The selected item's text becomes the room stored in both the Documenti and ArchivioDocumenti
    ''' rows. The prompt item added in PopulateDropDownListStanze is always the last entry.
    ''' </summary>
    Protected WithEvents DropdownlistStanze As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LabelStanza As System.Web.UI.WebControls.Label
    Protected WithEvents AjaxPanel1 As MagicAjax.UI.Controls.AjaxPanel
    ''' <summary>
    ''' Bound once per first load from the whole Documenti table; its rows carry the buttons handled
    ''' by CommandBtn_Click and VaiAdArchivio.
    ''' </summary>
    Protected WithEvents DataGridDocumentiAttivi As System.Web.UI.WebControls.DataGrid
    Protected WithEvents LabelWarningDatagrid As System.Web.UI.WebControls.Label
    Protected WithEvents LabelInserimentoDocumento As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidatorStanze As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink

    'NOTA: l'istruzione seguente è richiesta da Progettazione Web Form.
    'Può essere modificata mediante Progettazione Web Form. 
    'Non modificarla nell'editor del codice.
    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region "Dichiarazione WebControl"
    Protected WithEvents TextBoxNote As System.Web.UI.WebControls.TextBox
#End Region

    ''' <summary>
    ''' Init runs before Load and before any click handler, so a request without the session value
    ''' is signed out and redirected before any list is filled or any file is written.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODICEGEN: la chiamata richiesta da Progettazione Web Form.
        InitializeComponent()

#Region "Controllo Sessioni"
        'Nel caso in cui le sessioni siano scadute oppure dovessero esserci problemi di qualsiasi tipo si viene
        'rimandati automaticamente alla pagina di autenticazione
        If (Session("AdministratorApplication") = "") Then
            ' Sign-out, session clear and abandon happen before the redirect because
            ' Response.Redirect ends the request and nothing after it on this page runs.
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' The strPathHome setting is joined directly to the file name, so it must end with a
            ' path separator.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
#End Region
    End Sub

    ''' <summary>
    ''' Fills the two lists on the first request only and arms the upload button's confirmation on
    ''' every request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' On postbacks the lists come back from view state; binding them again would reset the
        ' room the user picked before the click handler reads it.
        If Not Me.Page.IsPostBack Then

            'Popolo la combobox delle Stanze
            Call PopulateDropDownListStanze()

            'Popolo la datagrid dei documenti attivi
            Call PopulateDatagridDocumentiAttivi()

        End If

        'Controllo Javascript
        ButtonInserimentoDocumento.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")

    End Sub

    ''' <summary>
    ''' Loads every room name, binds it as both text and value, then appends a selected prompt entry
    ''' so the list starts with no real room chosen.
    ''' </summary>
    Private Sub PopulateDropDownListStanze()


        Dim myConnection As IDbConnection
        myConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        'Construct my select query
        Dim stringSelect As String
        ' No ORDER BY, so rooms appear in whatever order the server returns them.
        stringSelect = "SELECT [Stanze].[NomeStanza] FROM [Stanze]"

        'Construct My data command
        Dim myCommand As IDbCommand = New SqlCommand()
        myCommand.CommandText = stringSelect
        myCommand.Connection = myConnection


        'Constructing My data adapter
        Dim myDataAdapter As IDbDataAdapter = New SqlDataAdapter()
        myDataAdapter.SelectCommand = myCommand
        Dim myData As DataSet = New DataSet()

        'Fill up my data
        myDataAdapter.Fill(myData)

        Try

            DropdownlistStanze.DataSource = myData.Tables(0)
            ' Columns("NomeStanza").ToString() yields the column name, so both the text and value
            ' fields bind to the NomeStanza column.
            DropdownlistStanze.DataTextField = Server.HtmlDecode(myData.Tables(0).Columns("NomeStanza").ToString())
            DropdownlistStanze.DataValueField = Server.HtmlDecode(myData.Tables(0).Columns("NomeStanza").ToString())

            'Render my data bound datalist
            DropdownlistStanze.DataBind()

            'Aggiunta della voce Seleziona una Stanza
            Dim DropdownlistItemNothing As WebControls.ListItem
            ' The prompt is added after DataBind because binding rebuilds the item list. Adding it
            ' earlier would drop it. Its value equals its text, so any check against it must
            ' compare with that exact string.
            DropdownlistItemNothing = New WebControls.ListItem()
            DropdownlistItemNothing.Text = "Seleziona una Stanza"
            DropdownlistItemNothing.Value = "Seleziona una Stanza"
            DropdownlistItemNothing.Selected = True
            DropdownlistStanze.Items.Add(DropdownlistItemNothing)


        Catch ex As Exception
            Dim myHandlingError As New HandlingError()
            myHandlingError.ErrorToHandle(ex)

        Finally
            ' The connection was never opened by this method; closing an already closed connection
            ' raises no error.
            myConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Checks run in a fixed order: name length, then size, then content type paired with
    ''' extension. Only a file passing all three reaches InsertFile. Every rejection registers its
    ''' alert under the key "codice". A second script registered under that key in the same request
    ''' is ignored, so only the first message reaches the browser.
    ''' </summary>
    Private Sub ButtonInserimentoDocumento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInserimentoDocumento.Click
        ' The validators reject the "Seleziona una Stanza" prompt; the click still arrives, so stop here.
        If Not Page.IsValid Then Exit Sub
        Dim strStartupScriptInsert As String
        strStartupScriptInsert = ""

        ' When PostedFile is Nothing the handler ends without any message.
        If Not IsNothing(MyFile.PostedFile) Then

            ' FileName is whatever the browser sent. Some browsers include the client folder, so
            ' the 200-character limit applies to that whole string, not only the bare name.
            If (Len(MyFile.PostedFile.FileName) > 200) Then
                strStartupScriptInsert = "<script>alert('Il nome del File non deve superare i 200 caratteri ');</script>"
                Page.RegisterStartupScript("codice", strStartupScriptInsert)
            Else
                ' 10485760 is 10 × 1024 × 1024 bytes. A file of exactly that size passes; one byte
                ' more is rejected.
                If (MyFile.PostedFile.ContentLength > 10485760) Then
                    strStartupScriptInsert = "<script>alert('Hai inserito un File di dimensioni superiori a quelle consentite dal sistema.\n Il File non deve superare i 10 megabytes ');</script>"
                    Page.RegisterStartupScript("codice", strStartupScriptInsert)

                Else

                    ' Lowercasing lets ".JPG" match the lists below. GetExtension keeps the
                    ' leading dot and gives an empty string for a name without one, which matches
                    ' no list.
                    Dim Estensione As String = LCase(Path.GetExtension(MyFile.PostedFile.FileName))
                    ' Each branch needs both the browser's MIME type and an extension from its
                    ' list. For example, "photo.jpg" sent as image/pjpeg passes through the second
                    ' branch. "photo.png" sent as image/jpeg matches no pair and, not being pdf,
                    ' rar or zip, ends in the final alert.
                    If (MyFile.PostedFile.ContentType.ToString() = "image/jpeg") AndAlso Array.IndexOf(New String() {".jpg", ".jpeg", ".jpe"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "image/pjpeg") AndAlso Array.IndexOf(New String() {".jpg", ".jpeg", ".jpe"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "image/gif") AndAlso Array.IndexOf(New String() {".gif"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "image/tiff") AndAlso Array.IndexOf(New String() {".tif", ".tiff"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "image/x-tiff") AndAlso Array.IndexOf(New String() {".tif", ".tiff"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "image/png") AndAlso Array.IndexOf(New String() {".png"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "image/bmp") AndAlso Array.IndexOf(New String() {".bmp"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "image/x-windows-bmp") AndAlso Array.IndexOf(New String() {".bmp"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/msword") AndAlso Array.IndexOf(New String() {".doc"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/rtf") AndAlso Array.IndexOf(New String() {".rtf"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/x-rtf") AndAlso Array.IndexOf(New String() {".rtf"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "text/richtext") AndAlso Array.IndexOf(New String() {".rtf", ".rtx"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "text/plain") AndAlso Array.IndexOf(New String() {".txt"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/excel") AndAlso Array.IndexOf(New String() {".xls"}, Estensione) >= 0 Then
                        'Dato che in Component Art è presente un BUG mi vedo costretto
                        'a simulare in questo modo la compatibilità con i documenti Excel 5.0
                        Me.ViewState("EstensioneFile") = "xls"
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/vnd.ms-excel") AndAlso Array.IndexOf(New String() {".xls"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/x-excel") AndAlso Array.IndexOf(New String() {".xls"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/x-msexcel") AndAlso Array.IndexOf(New String() {".xls"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/mspowerpoint") AndAlso Array.IndexOf(New String() {".ppt", ".pps"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/powerpoint") AndAlso Array.IndexOf(New String() {".ppt", ".pps"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/vnd.ms-powerpoint") AndAlso Array.IndexOf(New String() {".ppt", ".pps"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/x-compressed") AndAlso Array.IndexOf(New String() {".zip", ".rar"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/x-zip-compressed") AndAlso Array.IndexOf(New String() {".zip"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "multipart/x-zip") AndAlso Array.IndexOf(New String() {".zip"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/zip") AndAlso Array.IndexOf(New String() {".zip"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/x-rar-compressed") AndAlso Array.IndexOf(New String() {".rar"}, Estensione) >= 0 Then
                        Call InsertFile()

                    ElseIf (MyFile.PostedFile.ContentType.ToString() = "application/pdf") AndAlso Array.IndexOf(New String() {".pdf"}, Estensione) >= 0 Then
                        Call InsertFile()

                        'Controllo estensione del File....Alcuni browser non Internet Explorer
                        'non gestiscono correttamente i contenttype durante la registrazione dei
                        'tipi in base all'estensione
                    ElseIf (Path.GetExtension(MyFile.PostedFile.FileName) = ".pdf") Then
                        Call InsertFile()

                    ElseIf (Path.GetExtension(MyFile.PostedFile.FileName) = ".rar") Then
                        Call InsertFile()

                    ElseIf (Path.GetExtension(MyFile.PostedFile.FileName) = ".zip") Then
                        Call InsertFile()

                    Else
                        ' The backslash-quote and \n sequences are escapes inside the JavaScript
                        ' string literal, giving apostrophes and line breaks in the alert.
                        strStartupScriptInsert = "<script>alert('Hai inserito un tipo di File che non è supportato dall\'applicazione.\n LorleNo supporta i comuni Files compatibili con Office ed i più diffusi formati grafici \n Contatta l\'Amministratore di Sistema per sapere quali sono i tipi di Files supportati');</script>"
                        Page.RegisterStartupScript("codice", strStartupScriptInsert)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Refuses the upload when a Documenti row already has the same name without extension;
    ''' otherwise it starts the file copy. Because the extension is dropped, "plan.doc" and
    ''' "plan.pdf" count as the same name, and the second is refused.
    ''' </summary>
    Public Sub InsertFile()
        Dim myConnection As IDbConnection
        myConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSelect As String
        strSelect = "SELECT [Documenti].[NomeDocumento] FROM [Documenti] WHERE ([Documenti].[NomeDocumento] = @NomeDocumento)"


        Dim myCommand As IDbCommand = New SqlCommand()
        myCommand.CommandText = strSelect
        myCommand.Connection = myConnection

        Dim ParameterNomeDocumento As IDataParameter
        ParameterNomeDocumento = New SqlParameter()
        ParameterNomeDocumento.ParameterName = "@NomeDocumento"
        ' The name without extension is what InsertDatabase later stores in NomeDocumento, so this
        ' lookup matches the way rows are written.
        ParameterNomeDocumento.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        ParameterNomeDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterNomeDocumento)

        'apertura della connessione e lettura nella posizione corrente della tabella
        myConnection.Open()
        ' SingleRow asks the provider for at most one row; one match is enough to refuse.
        Dim myDataReader As IDataReader = myCommand.ExecuteReader(CommandBehavior.SingleRow)

        Dim NomeDocumento As String

        Try
            While myDataReader.Read()
                NomeDocumento = CType(myDataReader.Item("NomeDocumento"), String)

            End While

            ' With no matching row the variable is never assigned, and this comparison sends
            ' control on to the upload. Any match carries the stored name and takes the alert
            ' branch.
            If NomeDocumento = "" Then
                ' The reader and this connection stay open while the next steps run on their own
                ' connections; the Finally below closes this connection only after the whole chain
                ' returns.
                Call InsertFileCartellaDocumentiAttivi()
            Else
                'File già presente all'interno del sistema....segnalarlo con un javascript......
                Dim strStartupScriptInsert As String
                strStartupScriptInsert = "<script>alert('Esiste già un Documento con questo nome')</script>"
                Page.RegisterStartupScript("codice", strStartupScriptInsert)
            End If


        Catch ex As Exception
            Dim myHandlingError As New HandlingError()
            myHandlingError.ErrorToHandle(ex)

        Finally
            myConnection.Close()
        End Try

    End Sub


    ''' <summary>
    ''' Saves the upload into the active-documents folder, copies it into the archive folder as
    ''' read-only version 1, then hands both full paths to InsertDatabase.
    ''' </summary>
    Public Sub InsertFileCartellaDocumentiAttivi()
        'Mi Serve per evitare inserimenti multipli
        ButtonInserimentoDocumento.Enabled = False
        ButtonInserimentoDocumento.Text = "Inserimento in corso..."

        Try
            Dim destinationpathArchivioDocumenti As String
            Dim filename As String
            Dim fileno As String

            ' Path.GetFileName strips any client folder. For example, "C:\docs\plan.doc" gives
            ' "plan.doc" in the active folder and "Versione 1 plan.doc" in the archive folder.
            ' Both folder settings are joined directly to the name, so each must end with a
            ' separator.
            fileno = MyFile.PostedFile.FileName
            filename = Path.GetFileName(fileno)
            destinationpathArchivioDocumenti = "Versione 1 " & filename

            'Salvataggio Documento in Attivi
            MyFile.PostedFile.SaveAs(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & filename)

            'Copia su sistema dei documenti attivi
            File.Copy(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & filename, ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & destinationpathArchivioDocumenti)

            'Questo Serve per impedire che l'utente possa cancellare il File
            File.SetAttributes(ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & destinationpathArchivioDocumenti, FileAttributes.ReadOnly)

            'Inserimento dati Corrispondenti al documento
            Call InsertDatabase(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") & filename, ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") & destinationpathArchivioDocumenti)

        Catch ex As Exception
            Dim myHandlingError As New HandlingError()
            myHandlingError.ErrorToHandle(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Inserts the Documenti row for the new file, then calls InsertCartellaArchivio to record the
    ''' archive copy. At creation the creator and last-reviser columns get the same user and
    ''' address. The two Date.Now reads are taken separately.
    ''' </summary>
    Public Sub InsertDatabase(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)

        Dim myConnection As IDbConnection
        myConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim myCommand As IDbCommand = New SqlCommand

        Dim ParameterDataCreazione As IDataParameter
        Dim ParameterDataUltimaModifica As IDataParameter
        Dim ParameterNomeDocumento As IDataParameter
        Dim ParameterNomeDocumentoOriginale As IDataParameter
        Dim ParameterEstensioneFileDocumento As IDataParameter
        Dim ParameterIPAddressCreatoreDocumento As IDataParameter
        Dim ParameterIPAddressUltimoRevisore As IDataParameter
        Dim ParameterNoteDocumento As IDataParameter
        Dim ParameterStanzaRelativaAlDocumento As IDataParameter
        Dim ParameterURLDocumentiAttiviLorleNo As IDataParameter
        Dim ParameterURLArchivioDocumentiLorleNo As IDataParameter
        Dim ParameterUsernameCreatoreDocumento As IDataParameter
        Dim ParameterUsernameUltimoRevisore As IDataParameter

        Dim myInsertQuery As String = "INSERT INTO [Documenti] ([NomeDocumento], [NomeDocumentoOriginale], [EstensioneFileDocumento], [NoteDocumento], [StanzaRelativaAlDocumento], [URLDocumentiAttiviLorleNo], [URLArchivioDocumentiLorleNo], [UsernameCreatoreDocumento], [IPAddressCreatoreDocumento], [DataCreazione], [UsernameUltimoRevisore], [IPAddressUltimoRevisore], [DataUltimaModifica]) VALUES (@NomeDocumento, @NomeDocumentoOriginale, @EstensioneFileDocumento, @NoteDocumento, @StanzaRelativaAlDocumento, @URLDocumentiAttiviLorleNo, @URLArchivioDocumentiLorleNo, @UsernameCreatoreDocumento, @IPAddressCreatoreDocumento, @DataCreazione, @UsernameUltimoRevisore, @IPAddressUltimoRevisore, @DataUltimaModifica)"

        myCommand.CommandText = myInsertQuery
        myCommand.Connection = myConnection

        'Nome del Documento
        ParameterNomeDocumento = New SqlParameter()
        ParameterNomeDocumento.ParameterName = "@NomeDocumento"
        ParameterNomeDocumento.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        ParameterNomeDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterNomeDocumento)

        'Nome del Documento
        ParameterNomeDocumentoOriginale = New SqlParameter()
        ParameterNomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        ' At creation the original name equals the current name; both are the client file name
        ' without extension.
        ParameterNomeDocumentoOriginale.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        ParameterNomeDocumentoOriginale.DbType = DbType.String
        myCommand.Parameters.Add(ParameterNomeDocumentoOriginale)

        'Estensione del Documento
        ParameterEstensioneFileDocumento = New SqlParameter()
        ParameterEstensioneFileDocumento.ParameterName = "@EstensioneFileDocumento"
        ' The extension keeps the leading dot and the client's case, so a file sent as "a.PDF" is
        ' stored as ".PDF". ControllaTipoFile matches only lowercase values.
        ParameterEstensioneFileDocumento.Value = Path.GetExtension(MyFile.PostedFile.FileName)
        ParameterEstensioneFileDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterEstensioneFileDocumento)

        'Note al documento
        ParameterNoteDocumento = New SqlParameter()
        ParameterNoteDocumento.ParameterName = "@NoteDocumento"
        ' Notes are trimmed and HTML-encoded before storage, so the stored text is already encoded
        ' when it is read back.
        ParameterNoteDocumento.Value = Server.HtmlEncode(Trim(TextBoxNoteDocumento.Text))
        ParameterNoteDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterNoteDocumento)

        'Stanza relativa al documento
        ParameterStanzaRelativaAlDocumento = New SqlParameter()
        ParameterStanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        ' Text and value are the same for every item here, so the text stored is the room's
        ' NomeStanza.
        ParameterStanzaRelativaAlDocumento.Value = DropdownlistStanze.SelectedItem.Text
        ParameterStanzaRelativaAlDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterStanzaRelativaAlDocumento)

        'URLDocumentiAttiviLorleNo
        ParameterURLDocumentiAttiviLorleNo = New SqlParameter()
        ParameterURLDocumentiAttiviLorleNo.ParameterName = "@URLDocumentiAttiviLorleNo"
        ParameterURLDocumentiAttiviLorleNo.Value = URLDocumentiAttivi
        ParameterURLDocumentiAttiviLorleNo.DbType = DbType.String
        myCommand.Parameters.Add(ParameterURLDocumentiAttiviLorleNo)

        'URLArchivioDocumentiLorleNo
        ParameterURLArchivioDocumentiLorleNo = New SqlParameter()
        ParameterURLArchivioDocumentiLorleNo.ParameterName = "@URLArchivioDocumentiLorleNo"
        ParameterURLArchivioDocumentiLorleNo.Value = URLDocumentiArchivio
        ParameterURLArchivioDocumentiLorleNo.DbType = DbType.String
        myCommand.Parameters.Add(ParameterURLArchivioDocumentiLorleNo)

        'UsernameCreatoreDocumento
        ParameterUsernameCreatoreDocumento = New SqlParameter()
        ParameterUsernameCreatoreDocumento.ParameterName = "@UsernameCreatoreDocumento"
        ParameterUsernameCreatoreDocumento.Value = User.Identity.Name
        ParameterUsernameCreatoreDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterUsernameCreatoreDocumento)

        'IP Address Creatore Documenti
        ParameterIPAddressCreatoreDocumento = New SqlParameter()
        ParameterIPAddressCreatoreDocumento.ParameterName = "@IPAddressCreatoreDocumento"
        ' UserHostAddress is the address the server saw for this request.
        ParameterIPAddressCreatoreDocumento.Value = Context.Request.UserHostAddress.ToString()
        ParameterIPAddressCreatoreDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterIPAddressCreatoreDocumento)

        'Data Creazione
        ParameterDataCreazione = New SqlParameter()
        ParameterDataCreazione.ParameterName = "@DataCreazione"
        ParameterDataCreazione.Value = Date.Now
        ParameterDataCreazione.DbType = DbType.DateTime
        myCommand.Parameters.Add(ParameterDataCreazione)

        'UsernameUltimoRevisore
        ParameterUsernameUltimoRevisore = New SqlParameter()
        ParameterUsernameUltimoRevisore.ParameterName = "@UsernameUltimoRevisore"
        ParameterUsernameUltimoRevisore.Value = User.Identity.Name
        ParameterUsernameUltimoRevisore.DbType = DbType.String
        myCommand.Parameters.Add(ParameterUsernameUltimoRevisore)

        'IP Address Ultimo Revisore Documenti
        ParameterIPAddressUltimoRevisore = New SqlParameter()
        ParameterIPAddressUltimoRevisore.ParameterName = "@IPAddressUltimoRevisore"
        ParameterIPAddressUltimoRevisore.Value = Context.Request.UserHostAddress.ToString()
        ParameterIPAddressUltimoRevisore.DbType = DbType.String
        myCommand.Parameters.Add(ParameterIPAddressUltimoRevisore)

        'Data Ultima Modifica
        ParameterDataUltimaModifica = New SqlParameter()
        ParameterDataUltimaModifica.ParameterName = "@DataUltimaModifica"
        ParameterDataUltimaModifica.Value = Date.Now
        ParameterDataUltimaModifica.DbType = DbType.DateTime
        myCommand.Parameters.Add(ParameterDataUltimaModifica)

        ' The connection is opened outside the Try, so an open failure propagates to the caller's
        ' Catch instead of this one.
        myConnection.Open()

        Try

            myCommand.ExecuteNonQuery()
            'Inserimento per il monitoraggio dell'archivio documenti
            Call InsertCartellaArchivio(URLDocumentiAttivi, URLDocumentiArchivio)

        Catch ex As Exception
            Dim myHandlingError As New HandlingError()
            myHandlingError.ErrorToHandle(ex)

        Finally
            myConnection.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Binds every column of every Documenti row to the grid and sets the count label with a
    ''' singular or plural sentence.
    ''' </summary>
    Public Sub PopulateDatagridDocumentiAttivi()


        Dim myConnection As IDbConnection
        myConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        'Construct my select query
        Dim stringSelect As String
        stringSelect = "SELECT [Documenti].* FROM [Documenti]"

        'Construct My data command
        Dim myCommand As IDbCommand = New SqlCommand()
        myCommand.CommandText = stringSelect
        myCommand.Connection = myConnection


        'Constructing My data adapter
        Dim myDataAdapter As IDbDataAdapter = New SqlDataAdapter()
        myDataAdapter.SelectCommand = myCommand
        Dim myData As DataSet = New DataSet()

        'Fill up my data
        myDataAdapter.Fill(myData)

        ' Zero rows leaves the grid unbound and shows the label with whatever text it already has.
        If myData.Tables(0).Rows.Count() = 0 Then

            LabelWarningDatagrid.Visible = True


        Else

            LabelWarningDatagrid.Visible = True
            ' With no DataMember set, the grid binds the first table of the DataSet.
            DataGridDocumentiAttivi.DataSource = myData
            DataGridDocumentiAttivi.DataBind()

            ' One row gives "E' già presente 1 Documento"; three give "Sono già presenti 3
            ' Documenti".
            If myData.Tables(0).Rows.Count() = 1 Then
                LabelWarningDatagrid.Text = "E' già presente " & myData.Tables(0).Rows.Count().ToString() & " Documento"
            Else
                LabelWarningDatagrid.Text = "Sono già presenti " & myData.Tables(0).Rows.Count().ToString() & " Documenti"
            End If

        End If


    End Sub

    ''' <summary>
    ''' Maps a stored extension, including its dot and in exact lowercase, to an icon path relative
    ''' to the page's folder. ".tif" and ".tiff" share one icon. Extensions accepted for upload but
    ''' not listed here, such as ".gif", ".bmp", ".jpe", ".pps" or ".rtx", fall to the unknown icon,
    ''' as does any uppercase value.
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
    ''' Returns an Italian hint about what is needed to open a file of the given extension. Image
    ''' extensions and any unlisted value get the generic "no information" sentence.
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
    ''' Records version 1 of the document in ArchivioDocumenti. On success it re-enables the button
    ''' and registers the confirmation alert that reloads the page.
    ''' </summary>
    Public Sub InsertCartellaArchivio(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)

        Dim myConnection As IDbConnection
        myConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim myCommand As IDbCommand = New SqlCommand

        Dim ParameterDataCreazione As IDataParameter
        Dim ParameterNomeDocumentoArchiviato As IDataParameter
        Dim ParameterNomeDocumentoOriginale As IDataParameter
        Dim ParameterEstensioneFileDocumento As IDataParameter
        Dim ParameterIPAddressCreatoreDocumento As IDataParameter
        Dim ParameterStanzaRelativaAlDocumento As IDataParameter
        Dim ParameterURLDocumentiAttiviLorleNo As IDataParameter
        Dim ParameterURLArchivioDocumentiLorleNo As IDataParameter
        Dim ParameterUsernameCreatoreDocumento As IDataParameter

        Dim myInsertQuery As String = "INSERT INTO [ArchivioDocumenti] ([NomeDocumentoArchiviato], [NomeDocumentoOriginale], [EstensioneFileDocumento], [StanzaRelativaAlDocumento], [URLDocumentiAttiviLorleNo], [URLArchivioDocumentiLorleNo], [UsernameCreatoreDocumento], [IPAddressCreatoreDocumento], [DataCreazione]) VALUES (@NomeDocumentoArchiviato, @NomeDocumentoOriginale, @EstensioneFileDocumento, @StanzaRelativaAlDocumento, @URLDocumentiAttiviLorleNo, @URLArchivioDocumentiLorleNo, @UsernameCreatoreDocumento, @IPAddressCreatoreDocumento, @DataCreazione)"

        myCommand.CommandText = myInsertQuery
        myCommand.Connection = myConnection

        'Nome Documento Archiviato
        ParameterNomeDocumentoArchiviato = New SqlParameter()
        ParameterNomeDocumentoArchiviato.ParameterName = "@NomeDocumentoArchiviato"
        ' The archived name is "Versione 1 " plus the base name, matching the archive file name
        ' written by InsertFileCartellaDocumentiAttivi minus its extension.
        ParameterNomeDocumentoArchiviato.Value = "Versione 1 " & Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        ParameterNomeDocumentoArchiviato.DbType = DbType.String
        myCommand.Parameters.Add(ParameterNomeDocumentoArchiviato)

        'Nome Documento Originale
        ParameterNomeDocumentoOriginale = New SqlParameter()
        ParameterNomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        ParameterNomeDocumentoOriginale.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        ParameterNomeDocumentoOriginale.DbType = DbType.String
        myCommand.Parameters.Add(ParameterNomeDocumentoOriginale)

        'Estensione del Documento
        ParameterEstensioneFileDocumento = New SqlParameter()
        ParameterEstensioneFileDocumento.ParameterName = "@EstensioneFileDocumento"
        ' Taken from the archive path rather than the client name. The copy keeps the same suffix,
        ' so "…\Versione 1 plan.doc" still gives ".doc".
        ParameterEstensioneFileDocumento.Value = Path.GetExtension(URLDocumentiArchivio)
        ParameterEstensioneFileDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterEstensioneFileDocumento)

        'Stanza relativa al documento
        ParameterStanzaRelativaAlDocumento = New SqlParameter()
        ParameterStanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        ParameterStanzaRelativaAlDocumento.Value = DropdownlistStanze.SelectedItem.Text
        ParameterStanzaRelativaAlDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterStanzaRelativaAlDocumento)

        'URLDocumentiAttiviLorleNo
        ParameterURLDocumentiAttiviLorleNo = New SqlParameter()
        ParameterURLDocumentiAttiviLorleNo.ParameterName = "@URLDocumentiAttiviLorleNo"
        ParameterURLDocumentiAttiviLorleNo.Value = URLDocumentiAttivi
        ParameterURLDocumentiAttiviLorleNo.DbType = DbType.String
        myCommand.Parameters.Add(ParameterURLDocumentiAttiviLorleNo)

        'URLArchivioDocumentiLorleNo
        ParameterURLArchivioDocumentiLorleNo = New SqlParameter()
        ParameterURLArchivioDocumentiLorleNo.ParameterName = "@URLArchivioDocumentiLorleNo"
        ParameterURLArchivioDocumentiLorleNo.Value = URLDocumentiArchivio
        ParameterURLArchivioDocumentiLorleNo.DbType = DbType.String
        myCommand.Parameters.Add(ParameterURLArchivioDocumentiLorleNo)

        'UsernameCreatoreDocumento
        ParameterUsernameCreatoreDocumento = New SqlParameter()
        ParameterUsernameCreatoreDocumento.ParameterName = "@UsernameCreatoreDocumento"
        ParameterUsernameCreatoreDocumento.Value = User.Identity.Name
        ParameterUsernameCreatoreDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterUsernameCreatoreDocumento)

        'IP Address Creatore Documenti
        ParameterIPAddressCreatoreDocumento = New SqlParameter()
        ParameterIPAddressCreatoreDocumento.ParameterName = "@IPAddressCreatoreDocumento"
        ParameterIPAddressCreatoreDocumento.Value = Context.Request.UserHostAddress.ToString()
        ParameterIPAddressCreatoreDocumento.DbType = DbType.String
        myCommand.Parameters.Add(ParameterIPAddressCreatoreDocumento)

        'Data Creazione
        ParameterDataCreazione = New SqlParameter()
        ParameterDataCreazione.ParameterName = "@DataCreazione"
        ParameterDataCreazione.Value = Date.Now
        ParameterDataCreazione.DbType = DbType.DateTime
        myCommand.Parameters.Add(ParameterDataCreazione)

        myConnection.Open()

        Try

            myCommand.ExecuteNonQuery()
            ' The button state is rendered into this response; the script below replaces the page
            ' right after the alert is dismissed.
            ButtonInserimentoDocumento.Enabled = True
            ButtonInserimentoDocumento.Text = "Inserimento effettuato"

            'Conferma Avvenuto Inserimento
            Page.RegisterStartupScript("codice", "<script>alert('Il Documento " & CodificaStringaJavaScript(Path.GetFileName(MyFile.PostedFile.FileName)) & " è stato inserito');top.location.href = ""CreateDocument.aspx"";</script>")


        Catch ex As Exception
            Dim myHandlingError As New HandlingError()
            myHandlingError.ErrorToHandle(ex)

        Finally
            myConnection.Close()
        End Try


    End Sub

    Private Function CodificaStringaJavaScript(ByVal valore As String) As String
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        Dim c As Char
        For i = 0 To valore.Length - 1
            c = valore.Chars(i)
            If Char.IsLetterOrDigit(c) OrElse c = " "c OrElse c = "."c OrElse c = "-"c OrElse c = "_"c Then
                sb.Append(c)
            Else
                sb.Append("\u" & AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function
#Region "Bottone Download nel Datagrid"
    ''' <summary>
    ''' Handles a grid download button. The button's CommandArgument is the document ID. The handler
    ''' looks up that row's active-folder path and passes it to DownloadFiles.
    ''' </summary>
    Public Sub CommandBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)

        Dim myConnection As IDbConnection
        myConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSelect As String
        strSelect = "SELECT [Documenti].[ID_Documento], [Documenti].[URLDocumentiAttiviLorleNo] FROM [Documenti] WHERE ([Documenti].[ID_Documento] = @ID_Documento)"


        Dim myCommand As IDbCommand = New SqlCommand()
        myCommand.CommandText = strSelect
        myCommand.Connection = myConnection

        Dim ParameterIdDocumento As IDataParameter
        ParameterIdDocumento = New SqlParameter()
        ParameterIdDocumento.ParameterName = "@ID_Documento"
        ' CDec runs before any Try, so an argument that is not numeric throws out of this handler.
        ' The value is sent as a Decimal to match the ID column's parameter type.
        ParameterIdDocumento.Value = CDec(e.CommandArgument)
        ParameterIdDocumento.DbType = DbType.Decimal
        myCommand.Parameters.Add(ParameterIdDocumento)

        'apertura della connessione e lettura nella posizione corrente della tabella
        myConnection.Open()
        Dim myDataReader As IDataReader = myCommand.ExecuteReader(CommandBehavior.SingleRow)

        ' If no row matches, both variables stay Nothing, and DownloadFiles receives Nothing as
        ' the path.
        Dim IdDocumento As String
        Dim URLDocumento As String


        While myDataReader.Read()
            IdDocumento = CType(myDataReader.Item("ID_Documento"), String)
            URLDocumento = CType(myDataReader.Item("URLDocumentiAttiviLorleNo"), String)


        End While

        'Chiusura Data reader
        myDataReader.Close()

        Try

            'Scarica il File del Documento
            Call DownloadFiles(IdDocumento, URLDocumento)

        Catch ex As Exception
            Dim myHandlingError As New HandlingError()
            myHandlingError.ErrorToHandle(ex)

        Finally
            myConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Puts the row's CommandArgument in session under NomeDocumentoOriginale and moves to
    ''' FastDocumentArchive.aspx. The value travels in session, not in the URL. Response.Redirect
    ''' ends this request.
    ''' </summary>
    Sub VaiAdArchivio(ByVal [sender] As Object, ByVal e As CommandEventArgs)
        Session("NomeDocumentoOriginale") = CType(e.CommandArgument, String)
        Response.Redirect("FastDocumentArchive.aspx")
    End Sub
#End Region
#Region "Funzioni Download Document"

    ''' <summary>
    ''' Streams the file at URLFile to the browser as an attachment, or shows an alert when it does
    ''' not exist. Response.End ends the request by raising ThreadAbortException. The inner Catch
    ''' receives that exception and passes it to HandlingError before the runtime raises it again.
    ''' </summary>
    Public Sub DownloadFiles(ByVal IdFile As String, ByVal URLFile As String)
        Try

            Dim strFileName As FileInfo
            Dim NomeDocumento As String

            Try

                'Nome del documento da visualizzare
                strFileName = New FileInfo(URLFile)
                ' FileInfo is built from the stored full path; when the file is missing only the
                ' alert is registered and the page renders normally.
                If strFileName.Exists Then

                    'Questo Serve a togliere i diversi caratteri (Alcuni file non presentano lo stesso set di caratteri) in modo da estrarre l'estensione
                    NomeDocumento = Replace(strFileName.Name, "_", " ")

                    Response.Clear()
                    ' Spaces become "%20", then Trim removes the listed characters only at the two
                    ' ends. For example, "_report (1).doc" becomes "report%20(1).doc"; inner
                    ' characters such as "(" are kept.
                    Response.AddHeader("Content-Disposition", "attachment; filename=" & strFileName.Name.Replace(" ", "%20").Trim("'!@#$%^&*()_+".ToCharArray()))
                    ' The length comes from the file on disk, so it matches the bytes WriteFile
                    ' sends.
                    Response.AddHeader("Content-Length", strFileName.Length.ToString())
                    ' A generic binary type together with the attachment header makes the browser
                    ' save the file instead of displaying it.
                    Response.ContentType = "application/octet-stream"
                    Response.WriteFile(strFileName.FullName)
                    Response.End()

                Else
                    Page.RegisterStartupScript("codice", "<script>alert('Il File non è presente');</script>")

                End If

            Catch ex As Exception
                Dim myHandlingError As New HandlingError()
                myHandlingError.ErrorToHandle(ex)
            End Try

        Finally
            ' Whenever the path exists, the response is ended here whichever way the inner block
            ' left, so no page markup follows the file bytes. File.Exists returns False for a
            ' Nothing path, so a missing row falls through to normal rendering.
            If System.IO.File.Exists(URLFile) Then Response.End()


        End Try

    End Sub
#End Region


End Class
