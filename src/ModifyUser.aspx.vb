' Lets an administrator pick a user, view that user's Utenti record, edit it and save it, and
' renames the user across the related tables when the username changes. Page_Init ends the session
' and redirects to the home page unless the session holds a non-empty AdministratorApplication
' value. The first load fills the user list and disables editing. Picking a user stores that name
' in ViewState as "UserToCheck", and every later UPDATE uses it as the old key, so a selection
' must come before a save. Saving updates Utenti and, for a changed username, runs a chain of
' methods: each updates one table, then calls the next, and a failure at any step stops the rest
' of the chain.
Imports System.Configuration.ConfigurationSettings
Imports System.Web.Mail
Imports System.Web.UI.WebControls


Public Class ModifyUser
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTA: la seguente dichiarazione è richiesta da Progettazione Web Form.
    'Non spostarla o rimuoverla.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: metodo richiesto per la Progettazione Web Form.
        'Non modificarlo nell'editor del codice.
        InitializeComponent()
        ' Session values are Objects, and VB's late-bound comparison treats a missing entry
        ' (Nothing) as equal to "", so an absent value and an empty value both take the Else
        ' branch.
        If Session("AdministratorApplication") <> "" Then
        Else
            ' Sign-out, clearing and abandoning come before the redirect because the one-argument
            ' Response.Redirect ends the request, so Page_Load and the event handlers never run
            ' for a rejected visitor.
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(AppSettings("strPathHome") & "default.aspx")
        End If

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Page.SmartNavigation = True
        ' Only on the first request: on postbacks the list items and Enabled states come back from
        ' view state, and rebinding here would replace the selection just posted.
        If Not (Page.IsPostBack) Then
            PopulateDropDownListUtente()
            ' Boxes and button stay disabled until a user is picked, so a save is offered only
            ' after SelectedIndexChanged has set UserToCheck.
            TextBoxNome.Enabled = False
            TextBoxCognome.Enabled = False
            TextBoxUsername.Enabled = False
            TextBoxTelefono.Enabled = False
            TextBoxCellulare.Enabled = False
            TextBoxAzienda.Enabled = False
            TextBoxRuoloAzienda.Enabled = False
            TextBoxNote.Enabled = False
            ButtonModificaUtente.Enabled = False
        End If
        ' A false return from confirm cancels the click in the browser, so the Click handler and
        ' the rename chain run only after the user agrees.
        ButtonModificaUtente.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")
    End Sub


    ''' <summary>
    ''' Binds the list to each distinct UsernameUtente in UtentiStanze, then appends a placeholder
    ''' entry; a user with no UtentiStanze row is therefore never listed.
    ''' </summary>
    Sub PopulateDropDownListUtente()
        Dim ConnessioneDb As IDbConnection = New SqlClient.SqlConnection(AppSettings("strConnessione"))
        ' The role filter acts per row: a user whose only rows have the AdministratorApplication
        ' role is left out, one with mixed roles is still listed via the other rows, and DISTINCT
        ' lists a user with three rows just once.
        Dim QuerystringDropDownListUtente As String = "SELECT DISTINCT [UtentiStanze].[UsernameUtente] FROM [UtentiStanze] WHERE ([UtentiStanze].[RuoloLorleNo] <> 'AdministratorApplication')"
        Dim CommandDropDownListUtente As IDbCommand = New SqlClient.SqlCommand
        CommandDropDownListUtente.CommandText = QuerystringDropDownListUtente
        CommandDropDownListUtente.Connection = ConnessioneDb
        Dim DataAdapterDropDownListUtente As IDbDataAdapter = New SqlClient.SqlDataAdapter
        DataAdapterDropDownListUtente.SelectCommand = CommandDropDownListUtente
        Dim DataSetDropDownListUtente As DataSet = New DataSet
        ' Fill opens the closed connection for the query and closes it again afterwards.
        DataAdapterDropDownListUtente.Fill(DataSetDropDownListUtente)
        Try
            DropDownListUtente.DataSource = DataSetDropDownListUtente.Tables(0)
            ' Text and value are both the username, so the SelectedItem.Text read in later
            ' handlers is the key itself.
            DropDownListUtente.DataTextField = DataSetDropDownListUtente.Tables(0).Columns("UsernameUtente").ToString
            DropDownListUtente.DataValueField = DataSetDropDownListUtente.Tables(0).Columns("UsernameUtente").ToString
            DropDownListUtente.DataBind()
            ' Added after DataBind, because binding replaces the items. The placeholder therefore
            ' sits last in the list and is marked selected so the page opens on it. Choosing it
            ' still raises SelectedIndexChanged like any real user.
            Dim liDropDownListUtente As New ListItem
            liDropDownListUtente.Text = "Seleziona un Utente"
            liDropDownListUtente.Value = "Seleziona un Utente"
            liDropDownListUtente.Selected = True
            DropDownListUtente.Items.Add(liDropDownListUtente)
        Catch ex As Exception
            Dim errorhandler As New HandlingError
            errorhandler.ErrorToHandle(ex)
        Finally
            ' Fill has already closed the connection, and Close on a closed SqlConnection does
            ' nothing.
            ConnessioneDb.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the postback after a new list choice. It records the chosen name as the old key,
    ''' enables editing, and loads that user's Utenti row into the boxes.
    ''' </summary>
    Private Sub DropDownListUtente_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListUtente.SelectedIndexChanged
        ' Kept in ViewState so it survives to the save postback and stays the pre-edit name even
        ' after the username box is changed; every UPDATE in the save and the rename chain matches
        ' rows by it.
        ViewState("UserToCheck") = DropDownListUtente.SelectedItem.Text
        Dim ConnessioneDb As IDbConnection = New SqlClient.SqlConnection(AppSettings("strConnessione"))
        Dim QuerystringUsername As String = "SELECT [Utenti].[Username], [Utenti].[Nome], [Utenti].[Cognome], [Utenti].[Telefono], [Utenti].[Cellulare], [Utenti].[Azienda], [Utenti].[RuoloAzienda], [Utenti].[Note] FROM [Utenti] WHERE ([Utenti].[Username] = @Username)"
        Dim CommandUsername As IDbCommand = New SqlClient.SqlCommand
        CommandUsername.CommandText = QuerystringUsername
        CommandUsername.Connection = ConnessioneDb
        Dim ParameterUsername As IDataParameter = New SqlClient.SqlParameter
        ParameterUsername.ParameterName = "@Username"
        ParameterUsername.Value = DropDownListUtente.SelectedItem.Text
        ParameterUsername.DbType = DbType.String
        CommandUsername.Parameters.Add(ParameterUsername)
        Dim DataAdapterUsername As IDbDataAdapter = New SqlClient.SqlDataAdapter
        DataAdapterUsername.SelectCommand = CommandUsername
        Dim DataSetUsername As DataSet = New DataSet
        DataAdapterUsername.Fill(DataSetUsername)
        Try
            TextBoxNome.Enabled = True
            TextBoxCognome.Enabled = True
            TextBoxUsername.Enabled = True
            TextBoxTelefono.Enabled = True
            TextBoxCellulare.Enabled = True
            TextBoxAzienda.Enabled = True
            TextBoxRuoloAzienda.Enabled = True
            TextBoxNote.Enabled = True
            ButtonModificaUtente.Enabled = True
            ' With no matching row, as for the placeholder, Rows(0) raises
            ' IndexOutOfRangeException, which is ignored. The boxes and button are already enabled
            ' and keep their earlier text. A DBNull column fails the string conversion and goes to
            ' the general handler, leaving the later boxes unfilled. The stored values are
            ' HTML-encoded (the save encodes them), so the boxes get them decoded, as typed.
            TextBoxNome.Text = Server.HtmlDecode(DataSetUsername.Tables(0).Rows(0).Item("Nome"))
            TextBoxCognome.Text = Server.HtmlDecode(DataSetUsername.Tables(0).Rows(0).Item("Cognome"))
            ' Filled from the list text rather than from the Utenti row, so the box starts with
            ' exactly the value stored as UserToCheck, which the save compares against to detect a
            ' rename.
            TextBoxUsername.Text = DropDownListUtente.SelectedItem.Text
            TextBoxTelefono.Text = Server.HtmlDecode(DataSetUsername.Tables(0).Rows(0).Item("Telefono"))
            TextBoxCellulare.Text = Server.HtmlDecode(DataSetUsername.Tables(0).Rows(0).Item("Cellulare"))
            TextBoxAzienda.Text = Server.HtmlDecode(DataSetUsername.Tables(0).Rows(0).Item("Azienda"))
            TextBoxRuoloAzienda.Text = Server.HtmlDecode(DataSetUsername.Tables(0).Rows(0).Item("RuoloAzienda"))
            TextBoxNote.Text = Server.HtmlDecode(DataSetUsername.Tables(0).Rows(0).Item("Note"))
        Catch ex As IndexOutOfRangeException
        Catch ex As Exception
            Dim errorhandler As New HandlingError
            errorhandler.ErrorToHandle(ex)
        Finally
            ConnessioneDb.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the edits to the Utenti row matched by UserToCheck. Then it either shows the success
    ''' alert and reloads the page, or, when the username changed, starts the rename chain, which
    ''' shows the alert at its end.
    ''' </summary>
    Private Sub ButtonModificaUtente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonModificaUtente.Click
        Dim ConnessioneDb As IDbConnection = New SqlClient.SqlConnection(AppSettings("strConnessione"))
        ' Username is itself in the SET list, so this statement renames the main row. For example,
        ' with old name user1 and typed name user2, the row keyed user1 becomes user2 along with
        ' the other fields.
        Dim QueryStringUpdateUtenti As String = "UPDATE [Utenti] SET [Username]=@Username, [Nome]=@Nome, [Cognome]=@Cognome, [Telefono]=@Telefono, [Cellulare]=@Cellulare, [Azienda]=@Azienda, [RuoloAzienda]=@RuoloAzienda, [Note]=@Note WHERE ([Utenti].[Username] = @UserToCheck)"
        ' ParameterUpdateUtenti
        Dim CommandUpdateUtenti As IDbCommand = New SqlClient.SqlCommand
        CommandUpdateUtenti.CommandText = QueryStringUpdateUtenti
        CommandUpdateUtenti.Connection = ConnessioneDb
        Dim parameterUpdateutenti As IDataParameter = New SqlClient.SqlParameter
        parameterUpdateutenti.ParameterName = "@Username"
        ' Stored values are HTML-encoded, so "A&B" is saved as "A&amp;B"; the username is not: it is
        ' the key of the related tables and of the login, kept trimmed as typed, as at its creation.
        parameterUpdateutenti.Value = Trim(TextBoxUsername.Text)
        parameterUpdateutenti.DbType = DbType.String
        CommandUpdateUtenti.Parameters.Add(parameterUpdateutenti)
        Dim parameterUpdateutentiNome As IDataParameter = New SqlClient.SqlParameter
        parameterUpdateutentiNome.ParameterName = "@Nome"
        parameterUpdateutentiNome.Value = Server.HtmlEncode(Trim(TextBoxNome.Text))
        parameterUpdateutentiNome.DbType = DbType.String
        ' VB identifiers ignore case, so the lowercased names in these Add calls refer to the
        ' parameters declared just above.
        CommandUpdateUtenti.Parameters.Add(parameterUpdateutentinome)
        Dim parameterUpdateutentiCognome As IDataParameter = New SqlClient.SqlParameter
        parameterUpdateutentiCognome.ParameterName = "@Cognome"
        parameterUpdateutentiCognome.Value = Server.HtmlEncode(Trim(TextBoxCognome.Text))
        parameterUpdateutentiCognome.DbType = DbType.String
        CommandUpdateUtenti.Parameters.Add(parameterUpdateutenticognome)
        Dim parameterUpdateutentiTelefono As IDataParameter = New SqlClient.SqlParameter
        parameterUpdateutentiTelefono.ParameterName = "@Telefono"
        parameterUpdateutentiTelefono.Value = Server.HtmlEncode(Trim(TextBoxTelefono.Text))
        ' The two phone fields are sent as fixed-length strings; the other text fields use
        ' DbType.String.
        parameterUpdateutentiTelefono.DbType = DbType.StringFixedLength
        CommandUpdateUtenti.Parameters.Add(parameterUpdateutentitelefono)
        Dim parameterUpdateutentiCellulare As IDataParameter = New SqlClient.SqlParameter
        parameterUpdateutentiCellulare.ParameterName = "@Cellulare"
        parameterUpdateutentiCellulare.Value = Server.HtmlEncode(Trim(TextBoxCellulare.Text))
        parameterUpdateutentiCellulare.DbType = DbType.StringFixedLength
        CommandUpdateUtenti.Parameters.Add(parameterUpdateutenticellulare)
        Dim parameterUpdateutentiAzienda As IDataParameter = New SqlClient.SqlParameter
        parameterUpdateutentiAzienda.ParameterName = "@Azienda"
        parameterUpdateutentiAzienda.Value = Server.HtmlEncode(Trim(TextBoxAzienda.Text))
        parameterUpdateutentiAzienda.DbType = DbType.String
        CommandUpdateUtenti.Parameters.Add(parameterUpdateutentiazienda)
        Dim parameterUpdateutentiRuoloAzienda As IDataParameter = New SqlClient.SqlParameter
        parameterUpdateutentiRuoloAzienda.ParameterName = "@RuoloAzienda"
        parameterUpdateutentiRuoloAzienda.Value = Server.HtmlEncode(Trim(TextBoxRuoloAzienda.Text))
        parameterUpdateutentiRuoloAzienda.DbType = DbType.String
        CommandUpdateUtenti.Parameters.Add(parameterUpdateutentiruoloazienda)
        Dim parameterUpdateutentinote As IDataParameter = New SqlClient.SqlParameter
        parameterUpdateutentinote.ParameterName = "@Note"
        parameterUpdateutentinote.Value = Server.HtmlEncode(Trim(TextBoxNote.Text))
        parameterUpdateutentinote.DbType = DbType.String
        CommandUpdateUtenti.Parameters.Add(parameterUpdateutentinote)
        Dim parameterUpdateutentiUserToCheck As IDataParameter = New SqlClient.SqlParameter
        parameterUpdateutentiUserToCheck.ParameterName = "@UserToCheck"
        ' Convert.ToString turns the ViewState object into a string; this value, not the edited
        ' box, picks the row to update.
        parameterUpdateutentiUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        parameterUpdateutentiUserToCheck.DbType = DbType.String
        CommandUpdateUtenti.Parameters.Add(parameterUpdateutentiUserToCheck)
        ' Opened explicitly because ExecuteNonQuery, unlike Fill, needs an open connection.
        ConnessioneDb.Open()
        Try
            CommandUpdateUtenti.ExecuteNonQuery()
            ' A trimmed name that differs from the loaded one starts the rename chain. The chain
            ' receives the same trimmed name as the Utenti row.
            If Trim(TextBoxUsername.Text) <> ViewState("UserToCheck") Then
                ' Reached only after the Utenti update succeeded. Example: UserToCheck user1 and
                ' box " user2 " give user2. The UtentiStanze, UtentiMailingList, Stanze,
                ' ArchivioDocumenti, Documenti and News rows holding user1 then move to user2 in
                ' that order, followed by a notice mail.
                UpdateStanze(Trim(TextBoxUsername.Text))
            Else
                ' Only for an unchanged username. The script alerts, then reloads the whole page
                ' in the top frame, which starts again from the first-load state with a rebuilt
                ' list.
                Page.RegisterStartupScript("codice", "<script>alert('Aggiornamento completato con successo');top.location.href = ""ModifyUser.aspx"";</" & "script>")
            End If
        Catch ex As Exception
            ' On failure no alert is registered and the rename chain is not started.
            Dim errorhandler As New HandlingError
            errorhandler.ErrorToHandle(ex)
        Finally
            ConnessioneDb.Close()
        End Try
    End Sub

    ''' <summary>
    ''' First link of the rename chain. It moves the UtentiStanze rows from the old name to User,
    ''' then calls UpdateMailingList. Every link follows this pattern: its own connection, one
    ''' UPDATE, and the next call inside the Try. A failure stops all later links, while earlier
    ''' ones stay applied.
    ''' </summary>
    Sub UpdateStanze(ByVal User As String)
        Dim ConnessioneDB As IDbConnection = New SqlClient.SqlConnection(AppSettings("strConnessione"))
        ' This is the table the user list is built from, so after the rename the user is listed
        ' under the new name.
        Dim QuerystringUpdateUtentiStanze As String = "UPDATE [UtentiStanze] SET [UsernameUtente]=@UsernameUtente WHERE ([UtentiStanze].[UsernameUtente] = @UserToCheck)"
        Dim CommandUpdateUtentiStanze As IDbCommand = New SqlClient.SqlCommand
        CommandUpdateUtentiStanze.CommandText = QuerystringUpdateUtentiStanze
        CommandUpdateUtentiStanze.Connection = ConnessioneDb
        Dim ParameterUpdateUtentiStanzeUsername As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateUtentiStanzeUsername.ParameterName = "@UsernameUtente"
        ParameterUpdateUtentiStanzeUsername.Value = User
        ParameterUpdateUtentiStanzeUsername.DbType = DbType.String
        CommandUpdateUtentiStanze.Parameters.Add(parameterUpdateutentistanzeusername)
        Dim ParameterUpdateUtentiStanzeUserToCheck As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateUtentiStanzeUserToCheck.ParameterName = "@UserToCheck"
        ' The old name comes from ViewState and is the same in every link; only User is passed
        ' down the chain.
        ParameterUpdateUtentiStanzeUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        ParameterUpdateUtentiStanzeUserToCheck.DbType = DbType.String
        CommandUpdateUtentiStanze.Parameters.Add(ParameterUpdateUtentiStanzeUserToCheck)
        ConnessioneDb.Open()
        Try
            CommandUpdateUtentiStanze.ExecuteNonQuery()
            ' Called while this link's connection is still open. Each link closes only after the
            ' rest of the chain returns, so a full rename holds seven connections at once,
            ' counting the one opened by the save.
            UpdateMailingList(User)
        Catch ex As Exception
            Dim errorhandler As New HandlingError
            errorhandler.ErrorToHandle(ex)
        Finally
            ConnessioneDb.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Second link: renames the user's UtentiMailingList rows, then calls UpdateResponsabileStanze.
    ''' </summary>
    Sub UpdateMailingList(ByVal User As String)
        Dim ConnessioneDB As IDbConnection = New SqlClient.SqlConnection(AppSettings("strConnessione"))
        Dim QuerystringUpdateUtentiMailingList As String = "UPDATE [UtentiMailingList] SET [Username]=@Username WHERE ([UtentiMailingList].[Username] = @UserToCheck)"
        Dim CommandUpdateUtentiMailingList As IDbCommand = New SqlClient.SqlCommand
        CommandUpdateUtentiMailingList.CommandText = QuerystringUpdateUtentiMailingList
        CommandUpdateUtentiMailingList.Connection = ConnessioneDb
        Dim ParameterUpdateUtentiMailingListUsername As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateUtentiMailingListUsername.ParameterName = "@Username"
        ParameterUpdateUtentiMailingListUsername.Value = User
        ParameterUpdateUtentiMailingListUsername.DbType = DbType.String
        CommandUpdateUtentiMailingList.Parameters.Add(parameterUpdateutentimailinglistusername)
        Dim ParameterUpdateUtentiMailingListUserToCheck As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateUtentiMailingListUserToCheck.ParameterName = "@UserToCheck"
        ParameterUpdateUtentiMailingListUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        ParameterUpdateUtentiMailingListUserToCheck.DbType = DbType.String
        CommandUpdateUtentiMailingList.Parameters.Add(ParameterUpdateUtentiMailingListUserToCheck)
        ConnessioneDb.Open()
        Try
            CommandUpdateUtentiMailingList.ExecuteNonQuery()
            UpdateResponsabileStanze(User)
        Catch ex As Exception
            Dim errorhandler As New HandlingError
            errorhandler.ErrorToHandle(ex)
        Finally
            ConnessioneDb.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Third link: rooms whose responsible user is the old name get User, and rooms with other
    ''' responsibles are untouched; then calls UpdateArchivioDocumenti.
    ''' </summary>
    Sub UpdateResponsabileStanze(ByVal User As String)
        Dim ConnessioneDB As IDbConnection = New SqlClient.SqlConnection(AppSettings("strConnessione"))
        Dim QuerystringUpdateStanze As String = "UPDATE [Stanze] SET [UsernameResponsabileStanza]=@UsernameResponsabileStanza WHERE ([Stanze].[UsernameResponsabileStanza] = @UserToCheck)"
        Dim CommandUpdateStanza As IDbCommand = New SqlClient.SqlCommand
        CommandUpdateStanza.CommandText = QuerystringUpdateStanze
        CommandUpdateStanza.Connection = ConnessioneDb
        Dim ParameterUpdateStanzaUsernameResponsabileStanza As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateStanzaUsernameResponsabileStanza.ParameterName = "@UsernameResponsabileStanza"
        ParameterUpdateStanzaUsernameResponsabileStanza.Value = User
        ParameterUpdateStanzaUsernameResponsabileStanza.DbType = DbType.String
        CommandUpdateStanza.Parameters.Add(ParameterUpdateStanzaUsernameResponsabileStanza)
        Dim ParameterUpdateStanzaUserToCheck As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateStanzaUserToCheck.ParameterName = "@UserToCheck"
        ParameterUpdateStanzaUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        ParameterUpdateStanzaUserToCheck.DbType = DbType.String
        CommandUpdateStanza.Parameters.Add(ParameterUpdateStanzaUserToCheck)
        ConnessioneDb.Open()
        Try
            CommandUpdateStanza.ExecuteNonQuery()
            UpdateArchivioDocumenti(User)
        Catch ex As Exception
            Dim errorhandler As New HandlingError
            errorhandler.ErrorToHandle(ex)
        Finally
            ConnessioneDb.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fourth link: renames the document creator in ArchivioDocumenti, then calls UpdateDocumenti.
    ''' </summary>
    Sub UpdateArchivioDocumenti(ByVal User As String)
        Dim ConnessioneDB As IDbConnection = New SqlClient.SqlConnection(AppSettings("strConnessione"))
        Dim QuerystringUpdateArchivioDocumenti As String = "UPDATE [ArchivioDocumenti] SET [UsernameCreatoreDocumento]=@UsernameCreatoreDocumento WHERE ([ArchivioDocumenti].[UsernameCreatoreDocumento] = @UserToCheck)"
        Dim CommandUpdateArchivioDocumenti As IDbCommand = New SqlClient.SqlCommand
        CommandUpdateArchivioDocumenti.CommandText = QuerystringUpdateArchivioDocumenti
        CommandUpdateArchivioDocumenti.Connection = ConnessioneDb
        Dim ParameterUpdateArchivioDocumentiUsernameCreatoreDocumento As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateArchivioDocumentiUsernameCreatoreDocumento.ParameterName = "@UsernameCreatoreDocumento"
        ParameterUpdateArchivioDocumentiUsernameCreatoreDocumento.Value = User
        ParameterUpdateArchivioDocumentiUsernameCreatoreDocumento.DbType = DbType.String
        CommandUpdateArchivioDocumenti.Parameters.Add(parameterupdatearchiviodocumentiusernamecreatoredocumento)
        Dim ParameterUpdateArchivioDocumentiUserToCheck As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateArchivioDocumentiUserToCheck.ParameterName = "@UserToCheck"
        ParameterUpdateArchivioDocumentiUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        ParameterUpdateArchivioDocumentiUserToCheck.DbType = DbType.String
        CommandUpdateArchivioDocumenti.Parameters.Add(ParameterUpdateArchivioDocumentiUserToCheck)
        ConnessioneDb.Open()
        Try
            CommandUpdateArchivioDocumenti.ExecuteNonQuery()
            UpdateDocumenti(User)
        Catch ex As Exception
            Dim errorhandler As New HandlingError
            errorhandler.ErrorToHandle(ex)
        Finally
            ConnessioneDb.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fifth link. In Documenti the old name may be the creator, the last reviser or both. Example
    ''' with old user1 and new user2: creator user1 with reviser user3 becomes user2/user3, and a
    ''' row with user1 in both becomes user2/user2.
    ''' </summary>
    Sub UpdateDocumenti(ByVal User As String)
        Dim ConnessioneDB As IDbConnection = New SqlClient.SqlConnection(AppSettings("strConnessione"))
        ' Rows where the old name is creator or last reviser are updated; each of the two columns
        ' takes the new name only where it holds the old one.
        Dim QuerystringUpdateDocumenti As String = "UPDATE [Documenti] SET [UsernameCreatoreDocumento]=CASE WHEN [Documenti].[UsernameCreatoreDocumento] = @UserToCheck THEN @UsernameCreatoreDocumento ELSE [Documenti].[UsernameCreatoreDocumento] END, [UsernameUltimoRevisore]=CASE WHEN [Documenti].[UsernameUltimoRevisore] = @UserToCheck THEN @UsernameUltimoRevisore ELSE [Documenti].[UsernameUltimoRevisore] END WHERE (([Documenti].[UsernameCreatoreDocumento] = @UserToCheck) OR ([Documenti].[UsernameUltimoRevisore] = @UserToCheck))"
        Dim CommandUpdateDocumenti As IDbCommand = New SqlClient.SqlCommand
        CommandUpdateDocumenti.CommandText = QuerystringUpdateDocumenti
        CommandUpdateDocumenti.Connection = ConnessioneDb
        Dim ParameterUpdateDocumentiUsernameCreatoreDocumento As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateDocumentiUsernameCreatoreDocumento.ParameterName = "@UsernameCreatoreDocumento"
        ' Both SET parameters carry the same User; there are two only because each CASE names its
        ' own.
        ParameterUpdateDocumentiUsernameCreatoreDocumento.Value = User
        ParameterUpdateDocumentiUsernameCreatoreDocumento.DbType = DbType.String
        CommandUpdateDocumenti.Parameters.Add(parameterupdatedocumentiusernamecreatoredocumento)
        Dim ParameterUpdateDocumentiUsernameUltimoRevisore As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateDocumentiUsernameUltimoRevisore.ParameterName = "@UsernameUltimoRevisore"
        ParameterUpdateDocumentiUsernameUltimoRevisore.Value = User
        ParameterUpdateDocumentiUsernameUltimoRevisore.DbType = DbType.String
        CommandUpdateDocumenti.Parameters.Add(parameterupdatedocumentiusernameultimorevisore)
        Dim ParameterUpdateDocumentiUserToCheck As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateDocumentiUserToCheck.ParameterName = "@UserToCheck"
        ParameterUpdateDocumentiUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        ParameterUpdateDocumentiUserToCheck.DbType = DbType.String
        CommandUpdateDocumenti.Parameters.Add(ParameterUpdateDocumentiUserToCheck)
        ConnessioneDb.Open()
        Try
            CommandUpdateDocumenti.ExecuteNonQuery()
            ' Called only after the Documenti update succeeded; the News rename and the mail
            ' depend on it.
            UpdateNews(User)
        Catch ex As Exception
            Dim errorhandler As New HandlingError
            errorhandler.ErrorToHandle(ex)
        Finally
            ConnessioneDb.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sixth link: renames the author of News items, then sends the notice through AdvertUser.
    ''' </summary>
    Sub UpdateNews(ByVal User As String)
        Dim ConnessioneDB As IDbConnection = New SqlClient.SqlConnection(AppSettings("strConnessione"))
        Dim QuerystringUpdateNews As String = "UPDATE [News] SET [Autore]=@Autore WHERE ([News].[Autore] = @UserToCheck)"
        Dim CommandUpdateNews As IDbCommand = New SqlClient.SqlCommand
        CommandUpdateNews.CommandText = QuerystringUpdateNews
        CommandUpdateNews.Connection = ConnessioneDb
        Dim ParameterUpdateNewsAutore As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateNewsAutore.ParameterName = "@Autore"
        ParameterUpdateNewsAutore.Value = User
        ParameterUpdateNewsAutore.DbType = DbType.String
        CommandUpdateNews.Parameters.Add(parameterupdatenewsautore)
        Dim ParameterUpdateNewsUserToCheck As IDataParameter = New SqlClient.SqlParameter
        ParameterUpdateNewsUserToCheck.ParameterName = "@UserToCheck"
        ParameterUpdateNewsUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        ParameterUpdateNewsUserToCheck.DbType = DbType.String
        CommandUpdateNews.Parameters.Add(ParameterUpdateNewsUserToCheck)
        ConnessioneDb.Open()
        Try
            CommandUpdateNews.ExecuteNonQuery()
            ' The mail is the last step, so it is sent only when all six table updates have
            ' succeeded.
            AdvertUser(User)
        Catch ex As Exception
            Dim errorhandler As New HandlingError
            errorhandler.ErrorToHandle(ex)
        Finally
            ConnessioneDb.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Last link. It mails a rename notice and, only if the send succeeds, registers the success
    ''' alert and reload. The new username serves as the recipient address, and the body also shows
    ''' the old name from ViewState.
    ''' </summary>
    Sub AdvertUser(ByVal UserMail As String)
        Dim MsgMail As String = AppSettings("TestoHeader")
        ' The HTML body sits between the configured TestoHeader and TestoFooter, with both names
        ' inserted into it.
        MsgMail = MsgMail & "Gentile Utente<br/>La tua Username '" & ViewState("UserToCheck") & "' è stata modificata;<br/>La nuova Username è " & UserMail & "<br/><b>NOTA BENE CHE LA TUA PASSWORD NON E' STATA MODIFICATA</b><br/>Cordiali Saluti<br/>LorleNo<br/>"
        MsgMail = MsgMail & "<br/>" & AppSettings("TestoFooter")
        Dim ReportMail As New MailMessage()
        With ReportMail
            .To() = UserMail
            .From() = "LorleNo@localhost"
            .Subject() = "Modifica Account LorleNo"
            .Body() = MsgMail
            .BodyFormat() = System.Web.Mail.MailFormat.Html
            .Priority() = System.Web.Mail.MailPriority.High
        End With
        ' SmtpMail.SmtpServer is a static setting, so it is set from configuration just before
        ' each send.
        SmtpMail.SmtpServer() = AppSettings("SMTPServer")
        Try
            SmtpMail.Send(ReportMail)
            ' Uses the same script key "codice" as the unchanged-name path in the save; only one
            ' of the two paths runs per save.
            Page.RegisterStartupScript("codice", "<script>alert('Aggiornamenti completati con successo');top.location.href = ""ModifyUser.aspx"";</" & "script>")
        Catch e As Exception
            ' A failed send writes the exception text into the response instead of the alert. All
            ' database changes are already done by then and stay.
            Response.Write(e.ToString())
        End Try
    End Sub
End Class
