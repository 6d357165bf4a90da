Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Web.Security

''' <summary>
''' Web page that lets a signed-in user upload one document into the room held in
''' Session("NomeStanzaUserRoom"), list that room's documents and download one of them. An upload
''' passes through four methods in order: the click handler checks the file's size, name length and
''' content type with extension; InsertFile rejects a name already in Documenti;
''' InsertFileCartellaDocumentiAttivi writes the file to the active folder and a read-only copy to
''' the archive folder; then InsertDatabase and InsertCartellaArchivio add the Documenti and
''' ArchivioDocumenti rows. Every step reads the same MyFile.PostedFile during one postback.
''' </summary>
Public Class CreateDocumentUserRoom
    Inherits System.Web.UI.Page
    Protected WithEvents LabelPresentazione As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' File input whose PostedFile supplies the name, extension, size, content type and bytes to
    ''' every upload step. Each method reads it again instead of passing values along, so all the
    ''' steps must run within the same postback that carried the file.
    ''' </summary>
    Protected WithEvents MyFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ButtonInserimentoDocumento As System.Web.UI.WebControls.Button
    Protected WithEvents TextBoxNoteDocumento As System.Web.UI.WebControls.TextBox
    Protected WithEvents LabelNote As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    ''' <summary>
    ''' Receives only the session's room, added as a single preselected item on first load. The
    ''' insert and list queries read the room from the session, not from this control's selection.
    ''' </summary>
    Protected WithEvents DropdownlistStanze As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LabelStanza As System.Web.UI.WebControls.Label
    Protected WithEvents AjaxPanel1 As MagicAjax.UI.Controls.AjaxPanel
    ''' <summary>
    ''' Bound by PopulateDatagridDocumentiAttivi only on the first GET. A successful upload does not
    ''' rebind it in this request; the success script instead navigates the top window to
    ''' CreateDocument.aspx.
    ''' </summary>
    Protected WithEvents DataGridDocumentiAttivi As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' Shows the number of documents already in the room, with wording chosen for one document or
    ''' several.
    ''' </summary>
    Protected WithEvents LabelWarningDatagrid As System.Web.UI.WebControls.Label
    Protected WithEvents LabelInserimentoDocumento As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidatorStanze As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents TextBoxNote As System.Web.UI.WebControls.TextBox

    'NOTA: la seguente dichiarazione è richiesta da Progettazione Web Form.
    'Non modificarla.
    Private designerPlaceholderDeclaration As System.Object

#Region " Codice generato da Progettazione Web Form "

    'NOTA: il metodo che segue è richiesto da Progettazione Web Form
    'Non modificarlo nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Init runs before Load and before any postback event handler. Because of that, a request with
    ''' no room in the session is signed out and redirected before any upload or download code can
    ''' run.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo che segue è richiesto da Progettazione Web Form.
        'Non modificarlo nell'editor del codice.
        InitializeComponent()

        ' A room value that is missing from the session also takes this branch, because VB treats
        ' Nothing as equal to an empty string in this comparison. A new or expired session is
        ' therefore handled the same as an explicitly empty room.
        If Session("UserRoom") = "" Then
            ' Drops the forms ticket, clears and abandons the session, so the next request starts
            ' unauthenticated and without a room.
            FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' Redirect with no second argument ends the current response, so Page_Load and the
            ' click handlers never run for this request. The home path setting is joined by plain
            ' concatenation, so it must end with a slash.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") + "default.aspx")
        End If

    End Sub

    ''' <summary>
    ''' If the user cancels the confirm dialog attached below, the client click returns false and no
    ''' postback reaches ButtonInserimentoDocumento_Click. The attribute is added again on every
    ''' request, postbacks included.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The room item and the grid are filled only on the first GET. Calling
        ' PopulateDropDownListStanze again on a postback would add a second identical room item to
        ' the list.
        If Not Page.IsPostBack Then
            PopulateDropDownListStanze()
            PopulateDatagridDocumentiAttivi()
        End If
        '----------------------------------------------------
        ButtonInserimentoDocumento.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")
    End Sub

    ''' <summary>
    ''' Adds one item whose text and value are both the session's room name, so the room is the only
    ''' choice shown. Convert.ToString turns a missing session value into an empty string rather
    ''' than throwing.
    ''' </summary>
    Private Sub PopulateDropDownListStanze()
        Dim MyListItem As New ListItem
        MyListItem.Text = Convert.ToString(Session("NomeStanzaUserRoom"))
        MyListItem.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        MyListItem.Selected = True
        DropdownlistStanze.Items.Add(MyListItem)
    End Sub

    ''' <summary>
    ''' Gate for an upload. Each failed check registers an alert and exits, and InsertFile runs only
    ''' when the browser-reported content type and the lower-cased extension form one of the listed
    ''' pairs. For example, report.PDF sent as application/pdf gives the extension .pdf and is
    ''' accepted; photo.jpg sent as text/plain matches no pair and gets the unsupported-type alert.
    ''' </summary>
    Private Sub ButtonInserimentoDocumento_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInserimentoDocumento.Click
        ' When PostedFile is Nothing, the click ends silently with no message and no database or
        ' file work.
        If IsNothing(MyFile.PostedFile) Then
            Exit Sub
        Else
            ' The limit applies to the name as the browser sent it, which may include a
            ' client-side folder path. A short file name inside a long folder path can therefore
            ' be rejected.
            If Len(MyFile.PostedFile.FileName) > 200 Then
                'Stampa alert per informare l'utente che il nome del file è troppo lungo
                Page.RegisterStartupScript("codice", "<script>alert('Il nome del File non deve superare i 200 caratteri ');</script>")
                Exit Sub
            End If
            '--------------------------------------------------------------------------------------------------------------
            If MyFile.PostedFile.ContentLength > 10485760 Then
                'Stampa alert per informare l'utente che la dimensione del file supera quella consentita
                Page.RegisterStartupScript("codice", "<script>alert('Hai inserito un File di dimensioni superiori a quelle consentite dal sistema.\n Il File non deve superare i 10 megabytes ');</script>")
                ' Reached when ContentLength is above 10485760 bytes, which is 10 x 1024 x 1024
                ' and matches the 10 megabytes in the alert. A file of exactly that size passes
                ' this check.
                Exit Sub
            End If
            '-------------------------------------------------------------------------------------------------------------
            ' Se il tipo di File e l'estensione del suo nome corrispondono a tipi riconosciuti dal sistema procede all'inserimento
            Dim Estensione As String = LCase(Path.GetExtension(MyFile.PostedFile.FileName))
            ' Both the content type and the extension must match. A JPEG may arrive as image/jpeg
            ' or image/pjpeg, and either .jpg or .jpeg is accepted with each; a .png sent as
            ' image/jpeg falls through every branch. Content-type comparisons are exact and
            ' case-sensitive, while Estensione was lower-cased above.
            If MyFile.PostedFile.ContentType.ToString = "image/jpeg" AndAlso (Estensione = ".jpg" OrElse Estensione = ".jpeg") Then ' Tipo Jpeg
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "image/pjpeg" AndAlso (Estensione = ".jpg" OrElse Estensione = ".jpeg") Then ' Tipo Pjpeg
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "image/gif" AndAlso Estensione = ".gif" Then ' Tipo Gif
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "image/tiff" AndAlso (Estensione = ".tif" OrElse Estensione = ".tiff") Then ' Tipo Tiff
                ' TIFF is accepted under image/tiff or image/x-tiff, with the extension .tif or
                ' .tiff for either content type.
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "image/x-tiff" AndAlso (Estensione = ".tif" OrElse Estensione = ".tiff") Then ' Tipo X-Tiff
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "image/png" AndAlso Estensione = ".png" Then ' Tipo Png
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "image/bmp" AndAlso Estensione = ".bmp" Then ' Tipo Bmp
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "image/x-windows-bmp" AndAlso Estensione = ".bmp" Then ' Tipo Bmp
                InsertFile()
                ' Fine Tipi Immagine
                '-------------------------------------------------------------------------------------------------------- 
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/msword" AndAlso Estensione = ".doc" Then ' Tipo Doc
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/rtf" AndAlso Estensione = ".rtf" Then ' Tipo Rtf
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-rtf" AndAlso Estensione = ".rtf" Then ' Tipo rtf
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "text/richtext" AndAlso (Estensione = ".rtx" OrElse Estensione = ".rtf") Then ' Tipo Rtx
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "text/plain" AndAlso Estensione = ".txt" Then ' Tipo Txt
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/excel" AndAlso Estensione = ".xls" Then ' Tipo Xls
                Me.ViewState("EstensioneFile") = "xls" ' Notazione univoca
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/vnd.ms-excel" AndAlso Estensione = ".xls" Then ' Tipo Xls
                ' The Excel and PowerPoint branches accept several content-type spellings for one
                ' extension each. Any spelling outside this chain is rejected even when the
                ' extension is right.
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-excel" AndAlso Estensione = ".xls" Then ' Tipo Xls
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-msexcel" AndAlso Estensione = ".xls" Then ' Tipo Xls
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/mspowerpoint" AndAlso Estensione = ".ppt" Then ' Tipo Ppt
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/powerpoint" AndAlso Estensione = ".ppt" Then ' Tipo Ppt
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/vnd.ms-powerpoint" AndAlso Estensione = ".ppt" Then ' Tipo PPT
                InsertFile()
                ' Fine Documenti di Testo
                '--------------------------------------------------------------------------------------------------------------
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-compressed" AndAlso (Estensione = ".zip" OrElse Estensione = ".rar") Then ' Tipo Compresso
                ' application/x-compressed is the only content type here that accepts both .zip
                ' and .rar.
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-zip-compressed" AndAlso Estensione = ".zip" Then ' Tipo Zip 
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "multipart/x-zip" AndAlso Estensione = ".zip" Then ' Tipo Zip 
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/zip" AndAlso Estensione = ".zip" Then ' Tipo Zip 
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/x-rar-compressed" AndAlso Estensione = ".rar" Then ' Tipo Rar
                InsertFile()
            ElseIf MyFile.PostedFile.ContentType.ToString = "application/pdf" AndAlso Estensione = ".pdf" Then ' Tipo Pdf
                InsertFile()
            ElseIf Path.GetExtension(MyFile.PostedFile.FileName) = ".pdf" Then ' Tipo Pdf
                InsertFile()
            ElseIf Path.GetExtension(MyFile.PostedFile.FileName) = ".rar" Then ' Tipo Rar
                InsertFile()
            ElseIf Path.GetExtension(MyFile.PostedFile.FileName) = ".zip" Then ' Tipo Zip
                InsertFile()
                ' Fine Documenti Compressi        
            Else
                'Stampa alert per informare l'utente che il tipo di file inserito non è riconosciuto dal sistema
                Page.RegisterStartupScript("codice", "<script>alert('Hai inserito un tipo di File che non è supportato dall\'applicazione.\n LorleNo supporta i comuni Files compatibili con Office ed i più diffusi formati grafici \n Contatta l\'Amministratore di Sistema per sapere quali sono i tipi di Files supportati');</script>")
                ' Every alert on this page uses the key "codice". If several registrations with
                ' that key happen in one request, only the first one is emitted to the page.
                Exit Sub
                ' Fine tipi di Files non accettati
            End If
        End If
    End Sub

    ''' <summary>
    ''' Duplicate check done before anything is written. It looks up Documenti by the uploaded name
    ''' without its extension, with no room filter, so a match in any room blocks the upload. Only
    ''' when no row comes back does it call InsertFileCartellaDocumentiAttivi. For example,
    ''' uploading report.pdf while a row named report exists, even one from report.doc, shows the
    ''' duplicate alert.
    ''' </summary>
    Public Sub InsertFile()
        ' Controlla se il File trasferito esiste gia' tra i file disponibili oppure no usando come parametro di ricerca il campo NomeDocumento della Tabella Documenti

        Dim MyConnection As IDbConnection
        Dim MyCommand As IDbCommand
        Dim Parameter As IDataParameter
        Dim SelectSQLStatement As String
        Dim MyReader As IDataReader

        ' Connection string from the strConnessione setting; the same key is used by every query
        ' on this page.
        MyConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        SelectSQLStatement = "SELECT [Documenti].[NomeDocumento] FROM [Documenti] WHERE ([Documenti].[NomeDocumento] = @NomeDocumento)"
        '*******************************************************
        'Definisce il Command Object che mi permette di fare riferimento e lavorare sulla query SQL
        MyCommand = New SqlCommand()
        MyCommand.CommandText = SelectSQLStatement
        MyCommand.Connection = MyConnection
        '************************************************************************
        ' Aggiunta
        Parameter = New SqlParameter
        Parameter.ParameterName = "@NomeDocumento"
        ' Only the base name is compared, so two files that differ only in extension count as
        ' duplicates.
        Parameter.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        Parameter.DbType = DbType.String
        MyCommand.Parameters.Add(Parameter)
        ' Apertura e gestione della connessione
        MyConnection.Open()
        ' With CloseConnection, closing the reader would also close the connection. Here the
        ' connection is closed directly in the Finally block.
        MyReader = MyCommand.ExecuteReader(CommandBehavior.CloseConnection)

        ' Exceptions from reading the rows, and any that escape the insert chain started below,
        ' are passed to HandlingError. An error raised while opening the connection or running the
        ' query happens before this Try, so it is not caught here.
        Try
            '+++++++++++++++++++++
            Dim NomeDocumento As String
            '+++++++++++++++++++++

            'Crea un oggetto Iterator per iterare i risultati della Query 
            While MyReader.Read
                ' Controlla se il file è presente nella cartella DocumentiAttivi sulla base del suo nome
                NomeDocumento = MyReader("NomeDocumento")
            End While

            ' If no row came back, NomeDocumento is still Nothing, and Nothing equals an empty
            ' string in this comparison, so the insert proceeds. Any row read by the loop, even
            ' just one, leads to the duplicate alert.
            If NomeDocumento = "" Then
                'Chiama la sub per inserire il Documento nella cartella DocumentiAttivi e nella cartella ArchivioDocumenti 
                InsertFileCartellaDocumentiAttivi()
            Else
                'Se e' presente un Documento con lo stesso nome comunica all'utente di cambiare il nome e riprovare l'upload
                Page.RegisterStartupScript("codice", "<script>alert('Esiste già un Documento con questo nome')</script>")
            End If
            ' Leaving the method from inside Try still runs Finally, so the connection is closed
            ' on both the insert path and the duplicate path.
            Exit Sub

        Catch ExceptionObject As Exception
            ' Chiama la classe che si occupa della gestione degli errori
            Dim HandleError As New HandlingError
            HandleError.ErrorToHandle(ExceptionObject)
        Finally

            ' Chiude la connessione
            MyConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the physical files before any database row. The upload is saved under its own name in
    ''' the active folder, copied to the archive folder with the prefix "Versione 1 ", and the copy
    ''' is marked read-only. Both full paths are then passed to InsertDatabase. The button is
    ''' disabled and relabelled only in this response; InsertCartellaArchivio re-enables it after
    ''' the last insert succeeds, so a failure anywhere in between leaves it disabled in the
    ''' rendered page.
    ''' </summary>
    Public Sub InsertFileCartellaDocumentiAttivi()

        ' Disattiva il pulsante insertFile 
        ButtonInserimentoDocumento.Enabled = False
        'Visualizza l'avanzamento della procedura
        ButtonInserimentoDocumento.Text = "Inserimento in corso..."

        ' SaveAs replaces a file of the same name in the active folder. File.Copy, called without
        ' an overwrite flag, throws if the archive name already exists, and control then jumps to
        ' the Catch after the active file has already been written. The folder settings are joined
        ' to names by plain concatenation, so each must end with a path separator.
        Try
            Dim strName As String = MyFile.PostedFile.FileName
            ' Path.GetFileName drops any client folder the browser included. For example,
            ' C:\temp\report.pdf is saved as the active folder plus report.pdf and archived as the
            ' archive folder plus Versione 1 report.pdf.
            Dim strFileName As String = Path.GetFileName(strName)
            ' Assegna il nome del Documento originale al campo NomeDocumentoArchiviato
            Dim NomeDocumentoArchiviato As String = "Versione 1 " + strFileName

            'Memorizza il file fisico nella cartella Documenti attivi
            MyFile.PostedFile.SaveAs(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") + strFileName)

            'Memorizza una copia dello stesso file fisico nella cartella Archivio Documenti
            File.Copy(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") + strFileName, ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") + NomeDocumentoArchiviato)

            'Mette i file nella cartella ArchivioDocumenti in modalita Sola Lettura
            File.SetAttributes(ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") + NomeDocumentoArchiviato, FileAttributes.ReadOnly)

            'Richiama la Sub InsertDatabase passando come parametro URLDocumentiAttivi e URLDocumentiArchivio 
            ' che sono necessari per l'inserimento nella cartella ArchivioDocumenti
            InsertDatabase(ConfigurationSettings.AppSettings("strConnessioneDocumentiAttivi") + strFileName, ConfigurationSettings.AppSettings("strConnessioneArchivioDocumenti") + NomeDocumentoArchiviato)
        Catch ExceptionObject As Exception
            ' Chiama la classe che si occupa della gestione degli errori
            Dim HandleError As New HandlingError
            ' Failures in saving, copying, setting attributes or the database chain that reach
            ' this point go to HandlingError. Files already written to either folder are left in
            ' place.
            HandleError.ErrorToHandle(ExceptionObject)
        End Try
    End Sub


    ''' <summary>
    ''' Inserts the Documenti row with thirteen parameters and then, inside the same Try, calls
    ''' InsertCartellaArchivio for the archive row. The two inserts use separate connections and no
    ''' transaction, so if the second one fails, the Documenti row stays.
    ''' </summary>
    Public Sub InsertDatabase(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)

        Dim MyConnection As IDbConnection
        Dim MyCommand As IDbCommand

        MyConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        '*******************************************************
        'Dichiara gli oggetti DataParameter
        Dim ParameterDataCreazione As IDataParameter
        Dim ParameterDataUltimaRevisione As IDataParameter
        Dim ParameterURLDocumentiAttivi As IDataParameter
        Dim ParameterURLArchivioDocumenti As IDataParameter
        Dim ParameterNomeDocumento As IDataParameter
        Dim ParameterNomeDocumentoOriginale As IDataParameter
        Dim ParameterEstensioneFileDocumento As IDataParameter
        Dim ParameterNoteDocumento As IDataParameter
        Dim ParameterStanzaRelativaAlDocumento As IDataParameter
        Dim ParameterCreatoreDocumento As IDataParameter
        Dim ParameterIPAddressCreatoreDocumento As IDataParameter
        Dim ParameterUltimoRevisore As IDataParameter
        Dim ParameterIPAddressUltimoRevisore As IDataParameter
        Dim SQLStatement As String
        SQLStatement = "INSERT INTO [Documenti] ([NomeDocumento], [NomeDocumentoOriginale], [EstensioneFileDocumento], [NoteDocumento], [StanzaRelativaAlDocumento], [URLDocumentiAttiviLorleNo], [URLArchivioDocumentiLorleNo], [UsernameCreatoreDocumento], [IPAddressCreatoreDocumento], [DataCreazione], [UsernameUltimoRevisore], [IPAddressUltimoRevisore], [DataUltimaModifica]) VALUES (@NomeDocumento, @NomeDocumentoOriginale, @EstensioneFileDocumento, @NoteDocumento, @StanzaRelativaAlDocumento, @URLDocumentiAttiviLorleNo, @URLArchivioDocumentiLorleNo, @UsernameCreatoreDocumento, @IPAddressCreatoreDocumento, @DataCreazione, @UsernameUltimoRevisore, @IPAddressUltimoRevisore, @DataUltimaModifica)"

        '*******************************************************
        'Definisce il Command Object che mi permette di fare riferimento e lavorare sulla query SQL
        MyCommand = New SqlCommand()
        MyCommand.CommandText = SQLStatement
        MyCommand.Connection = MyConnection
        '*******************************************************
        ' Aggiunge il ParameterNomeDocumento
        ParameterNomeDocumento = New SqlParameter
        ParameterNomeDocumento.ParameterName = "@NomeDocumento"
        ' NomeDocumento and NomeDocumentoOriginale both get the same base name at creation.
        ' NomeDocumento is the value that InsertFile later searches for duplicates.
        ParameterNomeDocumento.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        ParameterNomeDocumento.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterNomeDocumento)
        '----------------------------------------------------------------
        ' Aggiunge il ParameterNomeDocumentoOriginale
        ParameterNomeDocumentoOriginale = New SqlParameter
        ParameterNomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        ParameterNomeDocumentoOriginale.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        ParameterNomeDocumentoOriginale.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterNomeDocumentoOriginale)
        '----------------------------------------------------------------
        ' Aggiunge il ParameterEstensioneFileDocumento
        ParameterEstensioneFileDocumento = New SqlParameter
        ParameterEstensioneFileDocumento.ParameterName = "@EstensioneFileDocumento"
        ' The extension keeps its leading dot and its original case, for example .PDF for
        ' report.PDF, unlike the lower-cased copy used to accept the file. ControllaTipoFile and
        ' InformazioniTipoFile below match lower-case keys only.
        ParameterEstensioneFileDocumento.Value = Path.GetExtension(MyFile.PostedFile.FileName)
        ParameterEstensioneFileDocumento.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterEstensioneFileDocumento)
        '----------------------------------------------------------------
        ' Aggiunge il ParameterNoteDocumento 
        ParameterNoteDocumento = New SqlParameter
        ParameterNoteDocumento.ParameterName = "@NoteDocumento"
        ' Notes are trimmed and then HTML-encoded before storage, so the stored text is already
        ' encoded. For example, a < b is stored as a &lt; b, and blank notes are stored as an
        ' empty string.
        ParameterNoteDocumento.Value = Server.HtmlEncode(Trim(TextBoxNoteDocumento.Text))
        ParameterNoteDocumento.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterNoteDocumento)
        '----------------------------------------------------------------
        ' Aggiunge il ParameterStanzaRelativaAlDocumento
        ParameterStanzaRelativaAlDocumento = New SqlParameter
        ParameterStanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        ' The room comes from the session rather than from DropdownlistStanze, so a posted
        ' dropdown value has no effect on the row.
        ParameterStanzaRelativaAlDocumento.Value = Convert.ToString(Session("NomeStanzaUserRoom")) ' Importante indicare la Stanza della UserRoom alla quale appartiente l'utente
        ParameterStanzaRelativaAlDocumento.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterStanzaRelativaAlDocumento)
        '-----------------------------------------------------------------
        ' Aggiunge il ParameterURLDocumentiAttivi
        ParameterURLDocumentiAttivi = New SqlParameter
        ParameterURLDocumentiAttivi.ParameterName = "@URLDocumentiAttiviLorleNo"
        ' Despite the URL names, both values are the server file-system paths built in
        ' InsertFileCartellaDocumentiAttivi. CommandBtn_Click later reads the active path back to
        ' find the file for download.
        ParameterURLDocumentiAttivi.Value = URLDocumentiAttivi
        ParameterURLDocumentiAttivi.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterURLDocumentiAttivi)
        '---------------------------------------------------------------
        ' Aggiunge il ParameterURLArchivioDocumenti
        ParameterURLArchivioDocumenti = New SqlParameter
        ParameterURLArchivioDocumenti.ParameterName = "@URLArchivioDocumentiLorleNo"
        ParameterURLArchivioDocumenti.Value = URLDocumentiArchivio
        ParameterURLArchivioDocumenti.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterURLArchivioDocumenti)
        '-----------------------------------------------------------------
        ' Aggiunge il ParameterCreatoreDocumento
        ParameterCreatoreDocumento = New SqlParameter
        ParameterCreatoreDocumento.ParameterName = "@UsernameCreatoreDocumento"
        ' User.Identity.Name is the signed-in user name. On a new document, the creator and the
        ' last reviser start as the same user, the same address and nearly the same time.
        ParameterCreatoreDocumento.Value = Me.User.Identity.Name
        ParameterCreatoreDocumento.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterCreatoreDocumento)
        '-----------------------------------------------------------------
        ' Aggiunge il ParameterIPAddressCreatoreDocumento
        ParameterIPAddressCreatoreDocumento = New SqlParameter
        ParameterIPAddressCreatoreDocumento.ParameterName = "@IPAddressCreatoreDocumento"
        ' UserHostAddress is the client address as the server sees it; the same value fills both
        ' the creator and the last-reviser address columns.
        ParameterIPAddressCreatoreDocumento.Value = Context.Request.UserHostAddress.ToString
        ParameterIPAddressCreatoreDocumento.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterIPAddressCreatoreDocumento)
        '-----------------------------------------------------------------
        'Aggiunge il ParameterDataCreazione
        ParameterDataCreazione = New SqlParameter
        ParameterDataCreazione.ParameterName = "@DataCreazione"
        ' Date.Now is read separately for DataCreazione and DataUltimaModifica, so the two values
        ' can differ by a few ticks.
        ParameterDataCreazione.Value = Date.Now
        ParameterDataCreazione.DbType = DbType.DateTime
        MyCommand.Parameters.Add(ParameterDataCreazione)
        '-------------------------------------------------------------------
        ' Aggiunge il ParameterUltimoRevisore
        ParameterUltimoRevisore = New SqlParameter
        ParameterUltimoRevisore.ParameterName = "@UsernameUltimoRevisore"
        ParameterUltimoRevisore.Value = Me.User.Identity.Name
        ParameterUltimoRevisore.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterUltimoRevisore)
        '-----------------------------------------------------------------------
        ' Aggiunge il ParameterIPAddressUltimoRevisore
        ParameterIPAddressUltimoRevisore = New SqlParameter
        ParameterIPAddressUltimoRevisore.ParameterName = "@IPAddressUltimoRevisore"
        ParameterIPAddressUltimoRevisore.Value = Context.Request.UserHostAddress.ToString
        ParameterIPAddressUltimoRevisore.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterIPAddressUltimoRevisore)
        '-------------------------------------------------------------------
        'Aggiunge il ParameterDataUltimaRevisione
        ParameterDataUltimaRevisione = New SqlParameter
        ParameterDataUltimaRevisione.ParameterName = "@DataUltimaModifica"
        ParameterDataUltimaRevisione.Value = Date.Now
        ParameterDataUltimaRevisione.DbType = DbType.DateTime
        MyCommand.Parameters.Add(ParameterDataUltimaRevisione)

        'Apre la connessione
        MyConnection.Open()

        ' The connection is opened before this Try, so a failure to connect is not caught here. It
        ' propagates to the Catch in InsertFileCartellaDocumentiAttivi instead.
        Try
            MyCommand.ExecuteNonQuery()
            ' Funzione che memorizza i dati nella cartella ArchivioDocumenti
            InsertCartellaArchivio(URLDocumentiAttivi, URLDocumentiArchivio)
        Catch ExceptionObject As Exception
            ' Chiama la classe che si occupa della gestione degli errori
            Dim HandleError As New HandlingError
            HandleError.ErrorToHandle(ExceptionObject)
        Finally
            ' Chiude la connessione
            MyConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads every column of every Documenti row for the session's room into a DataSet and binds
    ''' the grid. The label then reports the count: 1 row gives the singular sentence, and 3 rows
    ''' give "Sono già presenti 3 Documenti". Fill opens and closes the connection itself, so no
    ''' explicit Open or Close is needed.
    ''' </summary>
    Public Sub PopulateDatagridDocumentiAttivi()

        ' Conta i Documenti attivi in quella determinata stanza

        Dim MyConnection As IDbConnection
        Dim MyCommand As IDbCommand
        Dim Parameter As IDataParameter
        Dim SelectSQLStatement As String
        Dim MyDataAdapter As IDbDataAdapter
        Dim MyDataSet As DataSet
        MyConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        SelectSQLStatement = "SELECT [Documenti].* FROM [Documenti] WHERE ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"
        '*******************************************************
        'Definisce il Command Object che mi permette di fare riferimento e lavorare sulla query SQL
        MyCommand = New SqlCommand()
        MyCommand.CommandText = SelectSQLStatement
        MyCommand.Connection = MyConnection
        '************************************************************************
        ' Aggiunta
        Parameter = New SqlParameter
        Parameter.ParameterName = "@StanzaRelativaAlDocumento"
        Parameter.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        Parameter.DbType = DbType.String
        MyCommand.Parameters.Add(Parameter)

        MyDataAdapter = New SqlDataAdapter()
        MyDataAdapter.SelectCommand = MyCommand
        MyDataSet = New DataSet()
        MyDataAdapter.Fill(MyDataSet)

        ' With no rows, the grid stays unbound and the label keeps whatever text it already has.
        If MyDataSet.Tables(0).Rows.Count = 0 Then
            LabelWarningDatagrid.Visible = True
            Exit Sub
        Else
            LabelWarningDatagrid.Visible = True
            DataGridDocumentiAttivi.DataSource = MyDataSet
            DataGridDocumentiAttivi.DataBind()
            ' The singular and plural sentences are chosen by the exact count, so 0 never reaches
            ' this point and any count above 1 uses the plural form.
            If MyDataSet.Tables(0).Rows.Count = 1 Then
                LabelWarningDatagrid.Text = "E' già presente " & MyDataSet.Tables(0).Rows.Count.ToString & " Documento"
            Else
                LabelWarningDatagrid.Text = "Sono già presenti " & MyDataSet.Tables(0).Rows.Count.ToString & " Documenti"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Maps an extension, including its dot, to a relative icon path. Keys are lower-case and
    ''' exact, so .TIF, .gif, .bmp or an empty string all return unknown.gif, while .tif and .tiff
    ''' share one icon.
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
    ''' Returns a help sentence for an extension. Images, upper-case extensions and any other value
    ''' fall to the generic no-information text.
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
    ''' Adds the ArchivioDocumenti row for the first archived version. Only when this insert
    ''' succeeds does it re-enable the button and emit the success script, which is the last step of
    ''' an upload.
    ''' </summary>
    Public Sub InsertCartellaArchivio(ByVal URLDocumentiAttivi As String, ByVal URLDocumentiArchivio As String)

        ' Sub che insersce i dati relativi al file trasferito nel database all'interno della tabella [ArchivioDocumenti]

        Dim MyConnection As IDbConnection
        Dim MyCommand As IDbCommand
        MyConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        '*******************************************************
        'Dichiara gli oggetti DataParameter
        Dim ParameterDataCreazione As IDataParameter
        Dim ParameterIPAddressUtenteLoggato As IDataParameter
        Dim ParameterURLDocumentiAttivi As IDataParameter
        Dim ParameterURLArchivioDocumenti As IDataParameter
        Dim ParameterNomeDocumentoArchiviato As IDataParameter
        Dim ParameterNomeDocumentoOriginale As IDataParameter
        Dim ParameterEstensioneFileDocumento As IDataParameter
        Dim ParameterStanzaRelativaAlDocumento As IDataParameter
        Dim ParameterCreatoreDocumento As IDataParameter

        Dim SQLStatement As String
        'Attraverso la notazione univoca @NomeParametro indica i parametri della query SQL
        SQLStatement = "INSERT INTO [ArchivioDocumenti] ([NomeDocumentoArchiviato], [NomeDocumentoOriginale], [EstensioneFileDocumento], [StanzaRelativaAlDocumento], [URLDocumentiAttiviLorleNo], [URLArchivioDocumentiLorleNo], [UsernameCreatoreDocumento], [IPAddressCreatoreDocumento], [DataCreazione]) VALUES (@NomeDocumentoArchiviato, @NomeDocumentoOriginale, @EstensioneFileDocumento, @StanzaRelativaAlDocumento, @URLDocumentiAttiviLorleNo, @URLArchivioDocumentiLorleNo, @UsernameCreatoreDocumento, @IPAddressCreatoreDocumento, @DataCreazione)"
        'Definisce il Command Object che mi permette di fare riferimento e lavorare sulla query SQL
        MyCommand = New SqlCommand()
        MyCommand.CommandText = SQLStatement
        MyCommand.Connection = MyConnection
        '************************************************************************
        ' Aggiunge il ParameterNomeDocumentoArchiviato
        ParameterNomeDocumentoArchiviato = New SqlParameter
        ParameterNomeDocumentoArchiviato.ParameterName = "@NomeDocumentoArchiviato"
        ' The stored archive name is "Versione 1 " plus the base name without the extension, while
        ' the archived file on disk keeps its extension. For report.pdf, the row holds Versione 1
        ' report and the file is Versione 1 report.pdf.
        ParameterNomeDocumentoArchiviato.Value = "Versione 1" + " " + Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        ParameterNomeDocumentoArchiviato.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterNomeDocumentoArchiviato)
        '-------------------------------------------------------------------------
        ' Aggiunge il ParameterNomeDocumentoOriginale
        ParameterNomeDocumentoOriginale = New SqlParameter
        ParameterNomeDocumentoOriginale.ParameterName = "@NomeDocumentoOriginale"
        ParameterNomeDocumentoOriginale.Value = Path.GetFileNameWithoutExtension(MyFile.PostedFile.FileName)
        ParameterNomeDocumentoOriginale.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterNomeDocumentoOriginale)
        '-------------------------------------------------------------------------
        ' Aggiunge il ParameterEstensioneFileDocumento
        ParameterEstensioneFileDocumento = New SqlParameter
        ParameterEstensioneFileDocumento.ParameterName = "@EstensioneFileDocumento"
        ' The extension is taken from the archive path rather than from the upload name. The
        ' archive path ends with the uploaded file name, so the result is the same, for example
        ' .pdf.
        ParameterEstensioneFileDocumento.Value = Path.GetExtension(URLDocumentiArchivio)
        ParameterEstensioneFileDocumento.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterEstensioneFileDocumento)
        '-------------------------------------------------------------------------
        ' Aggiunge il ParameterStanzaRelativaAlDocumento
        ParameterStanzaRelativaAlDocumento = New SqlParameter
        ParameterStanzaRelativaAlDocumento.ParameterName = "@StanzaRelativaAlDocumento"
        ParameterStanzaRelativaAlDocumento.Value = Convert.ToString(Session("NomeStanzaUserRoom"))
        ParameterStanzaRelativaAlDocumento.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterStanzaRelativaAlDocumento)
        ' --------------------------------------------------------------------------
        ' Aggiunge il ParameterURLDocumentiAttivi
        ParameterURLDocumentiAttivi = New SqlParameter
        ParameterURLDocumentiAttivi.ParameterName = "@URLDocumentiAttiviLorleNo"
        ParameterURLDocumentiAttivi.Value = URLDocumentiAttivi
        ParameterURLDocumentiAttivi.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterURLDocumentiAttivi)
        '----------------------------------------------------------------------------
        ' Aggiunge il ParameterURLArchivioDocumenti
        ParameterURLArchivioDocumenti = New SqlParameter
        ParameterURLArchivioDocumenti.ParameterName = "@URLArchivioDocumentiLorleNo"
        ParameterURLArchivioDocumenti.Value = URLDocumentiArchivio
        ParameterURLArchivioDocumenti.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterURLArchivioDocumenti)
        '---------------------------------------------------------------------------
        ' Aggiunge il ParameterCreatoreDocumento
        ParameterCreatoreDocumento = New SqlParameter
        ParameterCreatoreDocumento.ParameterName = "@UsernameCreatoreDocumento"
        ParameterCreatoreDocumento.Value = Me.User.Identity.Name
        ParameterCreatoreDocumento.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterCreatoreDocumento)
        '-----------------------------------------------------------------------------
        ' Aggiunge il ParameterIPAddressUtenteLoggato
        ParameterIPAddressUtenteLoggato = New SqlParameter
        ParameterIPAddressUtenteLoggato.ParameterName = "@IPAddressCreatoreDocumento"
        ParameterIPAddressUtenteLoggato.Value = Context.Request.UserHostAddress.ToString ' Recupera L'IP Address Dell'utente 
        ParameterIPAddressUtenteLoggato.DbType = DbType.String
        MyCommand.Parameters.Add(ParameterIPAddressUtenteLoggato)
        '-----------------------------------------------------------------------------
        'Aggiunge il ParameterDataCreazione
        ParameterDataCreazione = New SqlParameter
        ParameterDataCreazione.ParameterName = "@DataCreazione"
        ParameterDataCreazione.Value = Date.Now
        ParameterDataCreazione.DbType = DbType.DateTime
        MyCommand.Parameters.Add(ParameterDataCreazione)
        '----------------------------------------------------------------------------

        'Apre la connessione
        MyConnection.Open()

        ' As in InsertDatabase, the connection is opened before this Try, so a connect failure
        ' propagates to the caller's handler.
        Try
            MyCommand.ExecuteNonQuery()
            'ATTIVA IL PULSANTE DI INSERT FILE perchè la transazione è stata completata con successo
            ButtonInserimentoDocumento.Enabled = True
            ' JavaScriptStringEncode escapes quotes and backslashes in the file name before it is
            ' placed inside the alert string. After the alert, the script moves the top window to
            ' CreateDocument.aspx.
            ButtonInserimentoDocumento.Text = "Inserimento effettuato"
            ' Visualizza il messaggio per comunicare all'utente l'avvenuto inserimento
            Page.RegisterStartupScript("codice", "<script>alert('Il Documento " + HttpUtility.JavaScriptStringEncode(Path.GetFileName(MyFile.PostedFile.FileName)) + " è stato inserito');top.location.href = ""CreateDocument.aspx"";</script>")
        Catch ExceptionObject As Exception
            ' Chiama la classe che si occupa della gestione degli errori
            Dim HandleError As New HandlingError
            HandleError.ErrorToHandle(ExceptionObject)
        Finally
            ' Chiude la connessione
            MyConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Download handler. The command argument must convert with CDec and is used to look up the
    ''' document's stored active-folder path, which DownloadFiles then streams. If no row matches,
    ''' IdFile and URLFile stay Nothing.
    ''' </summary>
    Sub CommandBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim MyConnection As IDbConnection
        Dim MyCommand As IDbCommand
        Dim MyReader As IDataReader
        Dim Parameter As IDataParameter
        Dim SelectSQLStatement As String
        Dim IdFile As String
        Dim URLFile As String

        MyConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        SelectSQLStatement = "SELECT [Documenti].[ID_Documento], [Documenti].[URLDocumentiAttiviLorleNo] FROM [Documenti] WHERE ([Documenti].[ID_Documento] = @ID_Documento)"


        'Definisce il Command Object che mi permette di fare riferimento e lavorare sulla query SQL
        MyCommand = New SqlCommand()
        MyCommand.CommandText = SelectSQLStatement
        MyCommand.Connection = MyConnection

        '************************************************************************
        ' Aggiunta
        Parameter = New SqlParameter
        Parameter.ParameterName = "@ID_Documento"
        ' CDec throws on an argument that is not numeric. This happens before the Try below, so
        ' that error is not passed to HandlingError here.
        Parameter.Value = CDec(e.CommandArgument)
        Parameter.DbType = DbType.Decimal
        MyCommand.Parameters.Add(Parameter)

        MyConnection.Open()
        MyReader = MyCommand.ExecuteReader(CommandBehavior.CloseConnection)

        '********************************************************************************************************************
        'Crea un oggetto Iterator per iterare i risultati della Query 
        While MyReader.Read
            '1) Acquisisce l' id del File relativo alla riga visualizzata 
            IdFile = MyReader("ID_Documento")
            '2 Acquisisce l'URLFile del File relativo alla riga visualizzata
            URLFile = MyReader("URLDocumentiAttiviLorleNo")
        End While
        ' Closing the reader also closes the connection because of CloseConnection, so the Close
        ' in Finally finds nothing left open.
        MyReader.Close()
        '************************************************
        ' Prova a lanciare la Sub che scarica il file direttamente dal Browser 
        Try
            DownloadFiles(IdFile, URLFile)
        Catch ExceptionObject As Exception
            Dim HandleError As New HandlingError
            HandleError.ErrorToHandle(ExceptionObject)
        Finally

            MyConnection.Close()

        End Try

    End Sub

    ''' <summary>
    ''' Streams the file at URLFile as an attachment. Buffered page output is cleared, the headers
    ''' are set, the whole file is written, and the response is ended so no page HTML follows the
    ''' bytes. A path that is missing on disk produces an alert instead.
    ''' </summary>
    Sub DownloadFiles(ByVal IdFile As String, ByVal URLFile As String)

        '******************************************
        Try
            ' Dichiara e crea un oggetto System.IO.FileInfo per recuperare tutte le informazioni riguardanti il file
            Dim MyFileInfo As New System.IO.FileInfo(URLFile)
            ' Nome del File dopo averlo modificato per consentire una migliore visualizzazione all'utente finale 
            Dim strFileDisplayNameCorrect As String
            ' Controlla se esiste il file fisicamente sul server e, se esiste, inizia la procedura del download direttamente dal browser 
            If MyFileInfo.Exists Then
                strFileDisplayNameCorrect = Replace(MyFileInfo.Name, "_", " ")
                ' For the filename header, spaces become %20 and the listed punctuation is trimmed
                ' only from the two ends. For example, _report file.pdf is sent as
                ' report%20file.pdf, while underscores inside the name are kept.
                Response.Clear()
                '*************************************
                Response.AddHeader("Content-Disposition", "attachment; filename=" & MyFileInfo.Name.Replace(" ", "%20").Trim("'!@#$%^&*()_+".ToCharArray()))
                ' Content-Length is the size of the file on disk, which matches the bytes written
                ' by WriteFile.
                Response.AddHeader("Content-Length", MyFileInfo.Length.ToString())
                ' application/octet-stream together with the attachment disposition makes the
                ' browser save the file instead of showing it, whatever its real type.
                Response.ContentType = "application/octet-stream"
                '************************************* 
                Response.WriteFile(MyFileInfo.FullName)
                ' Response.End raises ThreadAbortException to end the request. The runtime
                ' rethrows it at the end of each Catch and Finally that handles it.
                Response.End()
            Else
                Page.RegisterStartupScript("codice", "<script>alert('Il File non è presente');</script>")
            End If
        Catch ExceptionObject As Exception
            Dim HandleError As New HandlingError
            HandleError.ErrorToHandle(ExceptionObject)
        Finally
            ' When the file exists, Finally ends the response again. This also covers the case
            ' where writing the file threw before the first End was reached.
            If File.Exists(URLFile) Then Response.End()
        End Try
        '************************************************** 

    End Sub
End Class
