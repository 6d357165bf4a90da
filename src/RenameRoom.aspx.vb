' Lets an administrator pick a room, edit its name, description and welcome message, and rename it
' across the database. Page_Init turns away sessions without the administrator flag. Page_Load
' fills the room list once, selecting a room loads its fields, and Button1_Click checks that the
' new name is free. A confirmed rename first mails the room's active mailing-list subscribers,
' then runs a chain in which each update method, after its own statement succeeds, calls the next:
' Stanze, ArchivioDocumenti, Documenti, Eventi, News, UtentiStanze, UtentiMailingList. Every step
' builds its command from the old name passed down and the new name read from
' TextBoxNuovoNomeStanza.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class RenameRoom
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Page_Load, so the session check here decides whether the page's data code runs
    ''' at all for this request.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()


        ' An empty or missing AdministratorApplication value counts as not signed in as
        ' administrator: the forms-authentication ticket is removed, the session is discarded, and
        ' the browser is sent to default.aspx under the configured strPathHome prefix.
        If Session("AdministratorApplication") = "" Then
            'User trys to open the page directly form address bar so prevent it redirect to home page
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' Response.Redirect with one argument ends the response, so Page_Load and the event
            ' handlers do not run after it.
            Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Comma-separated list of recipient usernames built by SendMailingListStanza; as a page field
    ''' it starts as Nothing on each request, because a new page instance serves every request.
    ''' </summary>
    Private MailUtenti As String

    '''<summary>
    ''' Procedura per la tipologia di business di ricopre l'applicazione
    '''<remarks>
    ''' Verri chiamata al caricamento della pagina
    '''<remarks>
    '''<param name="sender">espressione per la tipologia di variabile dell'oggetto che la richiama
    '''<param name="e">Espressione del tipo di eventi associati alla procedura
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The list is bound only on the first request; on postbacks its items and selection come
        ' back from view state, and rebinding would reset the selection that the handlers read.
        If Not Page.IsPostBack Then
            PopulateDropDownListStanze()
        End If
        ' Added on every request so the rendered button always carries it; if the user cancels the
        ' confirm dialog, the handler returns false and no postback reaches Button1_Click.
        Button1.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")
    End Sub
    '''<summary>
    ''' Procedura per mostrare le stanze presenti in archivio e selezionare quella desiderata
    '''<remarks>
    ''' Verri chiamata al caricamento della pagina
    '''<remarks>Inoltre inserisce una voce utile a resettare il campo
    Private Sub PopulateDropDownListStanze()
        ' Reads every room name in Stanze and binds it as both the text and the value of the room
        ' list.
        Dim dbConnection As IDbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSql As String = "SELECT [Stanze].[NomeStanza] FROM [Stanze]"
        Dim dbCommand As IDbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection
        Dim SqlDA As IDbDataAdapter = New SqlDataAdapter
        SqlDA.SelectCommand = dbCommand
        Dim ds As New DataSet()
        ' Fill opens the closed connection itself and closes it again; it sits before the Try, so
        ' an error here is not passed to the error handler.
        SqlDA.Fill(ds)
        Try
            DropDownListStanze.DataSource = ds.Tables(0)
            ' DataColumn.ToString returns the column name when the column has no expression, so
            ' both fields resolve to NomeStanza and each item's text and value are the room name.
            DropDownListStanze.DataTextField = Server.HtmlDecode(ds.Tables(0).Columns("NomeStanza").ToString)
            DropDownListStanze.DataValueField = Server.HtmlDecode(ds.Tables(0).Columns("NomeStanza").ToString)
            DropDownListStanze.DataBind()
            ' Added after DataBind, so the prompt item is appended after the bound rooms and,
            ' being marked selected, is what the list shows first; choosing a real room afterwards
            ' raises SelectedIndexChanged.
            Dim li As New ListItem()
            li.Text = "Seleziona una Stanza"
            li.Value = "Seleziona una Stanza"
            li.Selected = True
            DropDownListStanze.Items.Add(li)
        Catch ex As Exception
            ' Binding errors go to the shared HandlingError class; the Finally closes the
            ' connection whether or not binding worked.
            Dim HandlingErrorClass As New LorleNo.HandlingError
            HandlingErrorClass.ErrorToHandle(ex)
        Finally
            dbConnection.Close()
        End Try
    End Sub
    '''<summary>
    ''' Procedura per R/W/Update dei parametri della Stanza 
    '''<remarks>
    ''' Verri chiamata al cambiamento della variabile DropDownListStanze 
    '''<remarks>
    '''<returns>Ritorna riempimento campi Stanza 
    '''da modificare
    '''<remarks>
    '''<remarks>Abilita a scrivere
    '''<param name="sender">espressione per la tipologia di variabile dell'oggetto che la richiama
    '''<param name="e">Espressione del tipo di eventi associati alla procedura
    Private Sub DropDownListStanze_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListStanze.SelectedIndexChanged
        ' The editing controls and Button1 are enabled before the query, so they stay enabled even
        ' if loading the room's values fails below.
        TextBoxNuovoNomeStanza.Enabled = True
        TextBoxMessaggioBenvenuto.Enabled = True
        TextBoxDescrizioneStanza.Enabled = True
        Button1.Enabled = True
        Dim dbConnection As IDbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        ' Reads one room's current values by exact name; they prefill the form, so fields the user
        ' leaves alone are written back unchanged by UpdateStanza.
        Dim strSql As String = "SELECT [Stanze].[NomeStanza], [Stanze].[DescrizioneStanza], [Stanze].[MessaggioBenvenutoStanza] FROM [Stanze] WHERE ([Stanze].[NomeStanza] = @NomeStanza)"

        Dim dbCommand As IDbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection
        Dim dbParameter0 As IDataParameter = New SqlParameter
        dbParameter0.ParameterName = "@NomeStanza"
        ' The item text is HTML-decoded so it matches the name as stored; the selected text is
        ' also what the later methods use as the old name.
        dbParameter0.Value = Server.HtmlDecode(DropDownListStanze.SelectedItem.Text)
        dbParameter0.DbType = DbType.String
        dbCommand.Parameters.Add(dbParameter0)
        Dim SqlDA As IDbDataAdapter = New SqlDataAdapter
        SqlDA.SelectCommand = dbCommand
        Dim ds As New DataSet()
        SqlDA.Fill(ds)
        Try
            ' Rows(0) assumes the name matched; with no row, for example when the prompt item is
            ' chosen, an IndexOutOfRangeException goes to the handler and the text boxes keep
            ' their previous values. CStr on a DBNull column throws as well, leaving the later
            ' boxes unfilled.
            TextBoxNuovoNomeStanza.Text = Server.HtmlDecode(ds.Tables(0).Rows(0)("NomeStanza"))
            TextBoxMessaggioBenvenuto.Text = CStr(ds.Tables(0).Rows(0)("MessaggioBenvenutoStanza"))
            TextBoxDescrizioneStanza.Text = CStr(ds.Tables(0).Rows(0)("DescrizioneStanza"))
        Catch ex As Exception
            Dim HandlingErrorClass As New LorleNo.HandlingError
            HandlingErrorClass.ErrorToHandle(ex)
        Finally
            dbConnection.Close()
        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The new name is trimmed and decoded; a blank or all-space entry falls back to the
        ' selected name, which already exists, so the check below reports it as taken and no
        ' rename happens.
        Dim RoomNameTrim As String = Server.HtmlDecode(Trim(TextBoxNuovoNomeStanza.Text))
        Dim ExistingRoom As String
        If RoomNameTrim = "" Then
            RoomNameTrim = DropDownListStanze.SelectedItem.Text
        Else
            RoomNameTrim = RoomNameTrim
        End If
        Dim dbConnection As IDbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSql As String = "SELECT [Stanze].[NomeStanza] FROM [Stanze] WHERE ([Stanze].[NomeStanza] = @NomeStanza)"
        Dim dbCommand As IDbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection
        Dim dbParameter0 As IDataParameter = New SqlParameter
        dbParameter0.ParameterName = "@NomeStanza"
        dbParameter0.Value = RoomNameTrim
        dbParameter0.DbType = DbType.String
        dbCommand.Parameters.Add(dbParameter0)
        ' Opened explicitly because ExecuteReader, unlike Fill, needs an open connection;
        ' CloseConnection ties the connection's lifetime to the reader.
        dbConnection.Open()
        Dim dr As IDataReader

        dr = dbCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            ' Any matching row marks the name as taken; with several rows the last value is kept,
            ' which makes no difference to the test below.
            While dr.Read()
                ExistingRoom = dr("NomeStanza")
            End While


            ' In Visual Basic, Nothing compares equal to an empty string, so this is True when no
            ' room already has the new name. Example: renaming Vendite to Acquisti while a room
            ' Acquisti exists finds a row, takes the Else branch and only shows the alert.
            If ExistingRoom = "" Then
                ' Passes the selected name as the old name: the room's list is mailed, then the
                ' room is renamed.
                SendMailingListStanza(DropDownListStanze.SelectedItem.Text)

            Else
                ' The script is emitted when the page renders; under the key codice only one
                ' startup script is registered per page.
                Page.RegisterStartupScript("codice", "<script>alert('Esiste già una Stanza con questo nome.\nPer procedere cambia il nome della Stanza');</script>")
            End If
        Catch ex As Exception
            Dim HandlingErrorClass As New LorleNo.HandlingError
            HandlingErrorClass.ErrorToHandle(ex)
        Finally
            dbConnection.Close()
        End Try
    End Sub

    '''<summary>
    ''' Procedura per inviare la mail agli utenti abilitati 
    '''<remarks>
    '''Agli utenti che si sono registrati alla mailing list della Stanza
    '''<remarks>
    '''<param name="NomeStanza">Espressione che rappresenta il Nome della 
    '''Stanza di cui si avvisano gli utenti registrati
    Private Sub SendMailingListStanza(ByVal NomeStanza As String)
        ' Collects the active subscribers of the room under its old name, mails them, then starts
        ' the rename chain through UpdateStanza; the query must run before UpdateMailingList moves
        ' the subscriptions to the new name.
        Dim dbConnection As IDbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        ' DISTINCT keeps a user who is subscribed twice from appearing twice among the recipients;
        ' only rows with Attivo = 1 are read.
        Dim strSql As String = "SELECT DISTINCT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE (([UtentiMailingList].[MailingListStanza] = @MailingListStanza) AND ([UtentiMailingList].[Attivo] = 1))"
        Dim dbCommand As IDbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection
        Dim dbParameter0 As IDataParameter = New SqlParameter
        dbParameter0.ParameterName = "@MailingListStanza"
        dbParameter0.Value = NomeStanza
        dbParameter0.DbType = DbType.String
        dbCommand.Parameters.Add(dbParameter0)
        dbConnection.Open()
        Dim dr As IDataReader
        dr = dbCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While dr.Read()
                ' Builds a list with a trailing comma: users a and b give "a,b,", and the Bcc
                ' assignment below strips the last character to get "a,b".
                MailUtenti = MailUtenti & dr("Username") & ","
            End While
            Dim HeaderHTML As String = System.Configuration.ConfigurationSettings.AppSettings("TestoHeader")
            ' The body names the old room from the list and the new one from the text box; the
            ' configured footer is appended after it.
            HeaderHTML = "Gentile Utente<br/>Il Nome della Stanza " & Server.HtmlDecode(DropDownListStanze.SelectedItem.Text) & " è stata modificato;<br/>Il nuovo nome è " & TextBoxNuovoNomeStanza.Text & "<br/><b>NOTA BENE I TUOI RUOLI NON SONO STATI MODIFICATI</b><br/>Cordiali Saluti<br/>LorleNo<br/>"
            HeaderHTML = HeaderHTML & "<br/>" & System.Configuration.ConfigurationSettings.AppSettings("TestoFooter")
            'MailMessage istance
            Dim m As System.Web.Mail.MailMessage
            m = New System.Web.Mail.MailMessage()
            With m
                .From = "LorleNo@localhost"
                .To = "MailingListIntranet@LorleNo.example"
                .Subject = "Il nome della Stanza " & DropDownListStanze.SelectedItem.Text & " è stato modificato"
                .BodyFormat = System.Web.Mail.MailFormat.Html
                ' With no subscribers MailUtenti is Nothing, Len gives 0 and Left is asked for -1
                ' characters, which throws ArgumentException; the handler below then renames
                ' without sending any mail.
                .Bcc = Microsoft.VisualBasic.Left(MailUtenti, Microsoft.VisualBasic.Len(MailUtenti) - 1)
                .Body() = HeaderHTML
                .Priority = System.Web.Mail.MailPriority.High
            End With
            ' SmtpServer is a shared setting of SmtpMail, assigned from configuration right before
            ' each send.
            System.Web.Mail.SmtpMail.SmtpServer = System.Configuration.ConfigurationSettings.AppSettings("SMTPServer")
            System.Web.Mail.SmtpMail.Send(m)
            ' The rename starts only after the send returns, passing the selected name as the old
            ' name.
            UpdateStanza(DropDownListStanze.SelectedItem.Text)
        Catch EX As ArgumentException
            ' Only ArgumentException is caught here; any other exception, such as a failed send,
            ' leaves the method before the rename, and the Finally still closes the connection.
            UpdateStanza(DropDownListStanze.SelectedItem.Text)
        Finally
            dbConnection.Close()
        End Try
    End Sub
    '''<summary>
    ''' Modifica del nome della Stanza 
    '''<remarks>
    ''' Verri chiamata al click del Button1
    '''<remarks>
    '''<param name="OldRoomName">Espressione che rappresenta il Nome della Stanza
    '''Che si desidera modificare
    Private Sub UpdateStanza(ByVal OldRoomName As String)
        ' Rewrites the room row in Stanze, matched by old name, with the new name, description and
        ' welcome message from the form, then continues the chain. Button1_Click reaches this only
        ' when the new name is not already present in Stanze.
        Dim dbConnection As IDbConnection
        Dim strSql As String
        Dim dbCommand As IDbCommand
        Dim dbParameter0 As IDataParameter

        dbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        strSql = "UPDATE [Stanze] SET [NomeStanza]=@NuovoNomeStanza, [DescrizioneStanza]=@DescrizioneStanza, [MessaggioBenvenutoStanza]=@MessaggioBenvenutoStanza WHERE (([Stanze].[NomeStanza] = @NomeStanza))"
        dbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection

        dbParameter0 = New SqlParameter
        dbParameter0.ParameterName = "@NomeStanza"
        dbParameter0.Value = OldRoomName
        dbParameter0.DbType = DbType.String
        dbCommand.Parameters.Add(dbParameter0)
        dbCommand.Parameters.Add(New SqlParameter("@NuovoNomeStanza", TextBoxNuovoNomeStanza.Text))
        dbCommand.Parameters.Add(New SqlParameter("@DescrizioneStanza", TextBoxDescrizioneStanza.Text))
        dbCommand.Parameters.Add(New SqlParameter("@MessaggioBenvenutoStanza", TextBoxMessaggioBenvenuto.Text))

        dbConnection.Open()
        Try
            ' Each step of the chain commits on its own connection with no shared transaction, so
            ' an exception stops the chain: tables already updated hold the new name and the later
            ' ones keep the old name. Each caller's connection stays open until its callee
            ' returns.
            dbCommand.ExecuteNonQuery()
            UpdateArchiveDocumentRoom(OldRoomName)
        Catch ex As Exception
            Dim HandlingErrorClass As New LorleNo.HandlingError
            HandlingErrorClass.ErrorToHandle(ex)
        Finally
            dbConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Moves archived documents from the old room name to the new one in ArchivioDocumenti, then
    ''' hands on to UpdateDocumentRoom.
    ''' </summary>
    Private Sub UpdateArchiveDocumentRoom(ByVal OldRoomName As String)
        Dim dbConnection As IDbConnection
        Dim strSql As String
        Dim dbCommand As IDbCommand
        Dim dbParameter0 As IDataParameter

        dbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        strSql = "UPDATE [ArchivioDocumenti] SET [StanzaRelativaAlDocumento]=@NuovaStanza WHERE ([ArchivioDocumenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"
        dbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection

        dbParameter0 = New SqlParameter
        dbParameter0.ParameterName = "@StanzaRelativaAlDocumento"
        dbParameter0.Value = OldRoomName
        dbParameter0.DbType = DbType.String
        dbCommand.Parameters.Add(dbParameter0)
        dbCommand.Parameters.Add(New SqlParameter("@NuovaStanza", TextBoxNuovoNomeStanza.Text))

        dbConnection.Open()
        Try
            dbCommand.ExecuteNonQuery()
            UpdateDocumentRoom(OldRoomName)
        Catch ex As Exception
            Dim HandlingErrorClass As New LorleNo.HandlingError
            HandlingErrorClass.ErrorToHandle(ex)
        Finally
            dbConnection.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Same step for the Documenti table, followed by UpdateEvent.
    ''' </summary>
    Private Sub UpdateDocumentRoom(ByVal OldRoomName As String)
        Dim dbConnection As IDbConnection
        Dim strSql As String
        Dim dbCommand As IDbCommand
        Dim dbParameter0 As IDataParameter

        dbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        strSql = "UPDATE [Documenti] SET [StanzaRelativaAlDocumento]=@NuovaStanza WHERE ([Documenti].[StanzaRelativaAlDocumento] = @StanzaRelativaAlDocumento)"
        dbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection

        dbParameter0 = New SqlParameter
        dbParameter0.ParameterName = "@StanzaRelativaAlDocumento"
        dbParameter0.Value = OldRoomName
        dbParameter0.DbType = DbType.String
        dbCommand.Parameters.Add(dbParameter0)
        dbCommand.Parameters.Add(New SqlParameter("@NuovaStanza", TextBoxNuovoNomeStanza.Text))

        dbConnection.Open()
        Try
            dbCommand.ExecuteNonQuery()
            UpdateEvent(OldRoomName)
        Catch ex As Exception
            Dim HandlingErrorClass As New LorleNo.HandlingError
            HandlingErrorClass.ErrorToHandle(ex)
        Finally
            dbConnection.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Renames the room on Eventi rows through their Stanza column, then calls UpdateNews.
    ''' </summary>
    Private Sub UpdateEvent(ByVal OldRoomName As String)
        Dim dbConnection As IDbConnection
        Dim strSql As String
        Dim dbCommand As IDbCommand
        Dim dbParameter0 As IDataParameter

        dbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        strSql = "UPDATE [Eventi] SET [Stanza]=@NuovaStanza WHERE ([Eventi].[Stanza] = @Stanza)"
        dbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection

        dbParameter0 = New SqlParameter
        dbParameter0.ParameterName = "@Stanza"
        dbParameter0.Value = OldRoomName
        dbParameter0.DbType = DbType.String
        dbCommand.Parameters.Add(dbParameter0)
        dbCommand.Parameters.Add(New SqlParameter("@NuovaStanza", TextBoxNuovoNomeStanza.Text))
        dbConnection.Open()
        Try
            dbCommand.ExecuteNonQuery()
            UpdateNews(OldRoomName)
        Catch ex As Exception
            Dim HandlingErrorClass As New LorleNo.HandlingError
            HandlingErrorClass.ErrorToHandle(ex)
        Finally
            dbConnection.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Same step for the Stanza column of News, followed by UpdateUserRoom.
    ''' </summary>
    Private Sub UpdateNews(ByVal OldRoomName As String)
        Dim dbConnection As IDbConnection
        Dim strSql As String
        Dim dbCommand As IDbCommand
        Dim dbParameter0 As IDataParameter

        dbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        strSql = "UPDATE [News] SET [Stanza]=@NuovaStanza WHERE ([News].[Stanza] = @Stanza)"
        dbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection

        dbParameter0 = New SqlParameter
        dbParameter0.ParameterName = "@Stanza"
        dbParameter0.Value = OldRoomName
        dbParameter0.DbType = DbType.String
        dbCommand.Parameters.Add(dbParameter0)
        dbCommand.Parameters.Add(New SqlParameter("@NuovaStanza", TextBoxNuovoNomeStanza.Text))
        dbConnection.Open()
        Try
            dbCommand.ExecuteNonQuery()
            UpdateUserRoom(OldRoomName)
        Catch ex As Exception
            Dim HandlingErrorClass As New LorleNo.HandlingError
            HandlingErrorClass.ErrorToHandle(ex)
        Finally
            dbConnection.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Moves room assignments in UtentiStanze to the new name, so users assigned to the old name
    ''' stay assigned under the new one, then calls UpdateMailingList.
    ''' </summary>
    Private Sub UpdateUserRoom(ByVal OldRoomName As String)
        Dim dbConnection As IDbConnection
        Dim strSql As String
        Dim dbCommand As IDbCommand
        Dim dbParameter0 As IDataParameter

        dbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        strSql = "UPDATE [UtentiStanze] SET [Stanza]=@NuovaStanza WHERE ([UtentiStanze].[Stanza] = @Stanza)"
        dbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection

        dbParameter0 = New SqlParameter
        dbParameter0.ParameterName = "@Stanza"
        dbParameter0.Value = OldRoomName
        dbParameter0.DbType = DbType.String
        dbCommand.Parameters.Add(dbParameter0)
        dbCommand.Parameters.Add(New SqlParameter("@NuovaStanza", TextBoxNuovoNomeStanza.Text))

        dbConnection.Open()
        Try
            dbCommand.ExecuteNonQuery()
            UpdateMailingList(OldRoomName)
        Catch ex As Exception
            Dim HandlingErrorClass As New LorleNo.HandlingError
            HandlingErrorClass.ErrorToHandle(ex)
        Finally
            dbConnection.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Last step of the chain: moves mailing-list subscriptions to the new name, after
    ''' SendMailingListStanza has already read the subscribers under the old name.
    ''' </summary>
    Private Sub UpdateMailingList(ByVal OldRoomName As String)
        Dim dbConnection As IDbConnection
        Dim strSql As String
        Dim dbCommand As IDbCommand
        Dim dbParameter0 As IDataParameter

        dbConnection = New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        strSql = "UPDATE [UtentiMailingList] SET [MailingListStanza]= @NuovaStanza WHERE ([UtentiMailingList].[MailingListStanza] = @MailingListStanza)"
        dbCommand = New SqlCommand
        dbCommand.CommandText = strSql
        dbCommand.Connection = dbConnection

        dbParameter0 = New SqlParameter
        dbParameter0.ParameterName = "@MailingListStanza"
        dbParameter0.Value = OldRoomName
        dbParameter0.DbType = DbType.String
        dbCommand.Parameters.Add(dbParameter0)
        dbCommand.Parameters.Add(New SqlParameter("@NuovaStanza", TextBoxNuovoNomeStanza.Text))
        dbConnection.Open()
        Try
            dbCommand.ExecuteNonQuery()
            ' Reached only when every earlier step succeeded; the script reloads RenameRoom.aspx
            ' in the top window, so the list is rebound from the renamed data and the form starts
            ' empty.
            Page.RegisterStartupScript("codice", "<script>alert('Gli aggiornamenti sono stati effettuati con successo e gli utenti sono stati avvertiti con una mail');top.location.href = ""RenameRoom.aspx"";</script>")
        Catch ex As Exception
            Dim HandlingErrorClass As New LorleNo.HandlingError
            HandlingErrorClass.ErrorToHandle(ex)
        Finally
            dbConnection.Close()
        End Try
    End Sub
End Class
