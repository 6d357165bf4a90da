' Lets a room administrator choose one of the plain users of their room, edit that user's profile
' and, if the username changes, carry the new name into every table that refers to it. Page_Init
' sends anyone without an administrator-room session value back to the home page, and Page_Load
' fills the user list and locks the edit boxes until a user is chosen. Choosing a user keeps the
' old name in ViewState("UserToCheck") and loads the Utenti row. The update button writes that row
' only if the old name is still a "User" member of the session's room. A rename then runs a chain
' in which each step opens its own connection and calls the next from inside its Try: room
' memberships, mailing list, room heads, document archive, documents, news, and finally an e-mail
' to the user; every step reads the old name from ViewState, so the whole chain runs within the
' button's postback.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Mail
Imports System.Web.Security
Imports System.Web.UI.WebControls

Public Class ModifyUserAdminRoom
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Init runs before Load and before any postback event handler, so the redirect below stops the
    ''' page before the list is filled or an update can run.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'Inserire il codice utente per inizializzare la pagina
        'CODE ADDED FOR SECURITY: ADMINISTRATOR OF THIS ROOM
        InitializeComponent()

        ' Session returns an Object; compared with "" in VB, a missing value (Nothing) counts as
        ' equal to the empty string, so a missing key and an empty value both lead to sign-out.
        If Session("AdministratorRoom") = "" Then
            'FORMS AUTHENTICATION: SIGN OUT
            FormsAuthentication.SignOut()
            ' Clear empties the session values at once for the rest of this request, while Abandon
            ' ends the session itself when the request finishes.
            Session.Clear()
            Session.Abandon()
            ' The home path from configuration is joined directly to the page name, so it must end
            ' with a slash; for example "/app/" gives "/app/default.aspx".
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
            'CODE ADDED FOR SECURITY=====================================================================
        End If

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Page.SmartNavigation = True
        ' The list and the box states are rebuilt only on the first request; on postbacks they
        ' come back from ViewState, and binding again would lose the user the administrator chose.
        If Page.IsPostBack = False Then
            'POPULATE DROPDOWS-----------------------------------
            PopulateDropDownListUtente()

            'DISABLE TEXTBOXES
            TextBoxNome.Enabled = False
            TextBoxCognome.Enabled = False
            TextBoxUsername.Enabled = False
            TextBoxTelefono.Enabled = False
            TextBoxCellulare.Enabled = False
            TextBoxAzienda.Enabled = False
            TextBoxRuoloAzienda.Enabled = False
            TextBoxNote.Enabled = False
            ' The update button is turned on only by the selection handler, once a user has been
            ' chosen and UserToCheck has been set.
            ButtonModificaUtente.Enabled = False
        End If

        '======================================================================================================
        'ADD POPUP WARNING BUTTON
        '======================================================================================================
        ButtonModificaUtente.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")
    End Sub

    ''' <summary>
    ''' Fills the user list with the members of the room named in Session("NomeStanzaAdminRoom")
    ''' whose role is "User", then adds a prompt item. The prompt is added after DataBind, so it is
    ''' the last item and the one shown as selected.
    ''' </summary>
    Sub PopulateDropDownListUtente()
        '1--CREAZIONE CONNESSIONE E COMANDO
        Dim conn As IDbConnection
        ' The connection is never opened here; Fill opens a closed connection itself and closes it
        ' again afterwards, so the Close in Finally finds it already closed.
        conn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))


        Dim commSelect As IDbCommand
        Dim paramSelect As IDataParameter
        Dim strSQLSelect As String
        Dim SelectAdapter As IDbDataAdapter
        Dim MyDataSet As DataSet

        ' DISTINCT applies to all six selected columns, not to the username alone.
        strSQLSelect = "SELECT DISTINCT [UtentiStanze].[UsernameUtente], [UtentiStanze].[Stanza], [UtentiStanze].[RuoloLorleNo], [UtentiStanze].[AbilitatoInserimentoNews], [UtentiStanze].[AbilitatoInserimentoDocumenti], [UtentiStanze].[AbilitatoInserimentoEventi]"
        strSQLSelect = strSQLSelect & " FROM [UtentiStanze]"
        strSQLSelect = strSQLSelect & " WHERE (([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"

        commSelect = New SqlCommand
        commSelect.CommandText = strSQLSelect
        commSelect.Connection = conn

        paramSelect = New SqlParameter
        paramSelect.ParameterName = "@Stanza"
        ' Convert.ToString turns a missing session value into an empty string, which matches no
        ' room; the list then holds only the prompt item.
        paramSelect.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        paramSelect.DbType = DbType.String
        commSelect.Parameters.Add(paramSelect)

        paramSelect = New SqlParameter
        paramSelect.ParameterName = "@RuoloLorleNo"
        paramSelect.Value = "User"
        paramSelect.DbType = DbType.String
        commSelect.Parameters.Add(paramSelect)

        SelectAdapter = New SqlDataAdapter
        SelectAdapter.SelectCommand = commSelect
        MyDataSet = New DataSet()

        ' Fill runs before the Try, so a database error here is not passed to HandlingError.
        SelectAdapter.Fill(MyDataSet)
        Try
            DropDownListUtente.DataSource = MyDataSet.Tables(0)
            ' Columns(...).ToString() yields the column name, so both the shown text and the value
            ' of each item are the username.
            DropDownListUtente.DataTextField = MyDataSet.Tables(0).Columns("UsernameUtente").ToString()
            DropDownListUtente.DataValueField = MyDataSet.Tables(0).Columns("UsernameUtente").ToString()
            DropDownListUtente.DataBind()
            Dim SceltaCorrettaUtente As New ListItem
            SceltaCorrettaUtente.Text = "Seleziona un Utente"
            SceltaCorrettaUtente.Value = "Seleziona un Utente"
            SceltaCorrettaUtente.Selected = True
            DropDownListUtente.Items.Add(SceltaCorrettaUtente)
        Catch ex As Exception
            Dim standardHandlerError As New HandlingError
            standardHandlerError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the chosen user's profile into the edit boxes and unlocks them and the update button.
    ''' </summary>
    Private Sub DropDownListUtente_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListUtente.SelectedIndexChanged
        ' The name chosen here is kept in ViewState until the button postback. It is the old name
        ' that the update and every rename step search for, while TextBoxUsername may be edited to
        ' a new one.
        ViewState("UserToCheck") = DropDownListUtente.SelectedItem.Text
        Dim conn As IDbConnection
        conn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim commSelect As IDbCommand
        Dim paramSelect As IDataParameter
        Dim strSQLSelect As String
        Dim SelectAdapter As IDbDataAdapter
        Dim MyDataSet As DataSet

        strSQLSelect = "SELECT [Utenti].[Username], [Utenti].[Nome], [Utenti].[Cognome], [Utenti].[Telefono], [Utenti].[Cellulare], [Utenti].[Azienda], [Utenti].[RuoloAzienda], [Utenti].[Note]"
        strSQLSelect = strSQLSelect & " FROM [Utenti]"
        strSQLSelect = strSQLSelect & " WHERE ([Utenti].[Username] = @Username)"

        commSelect = New SqlCommand
        commSelect.CommandText = strSQLSelect
        commSelect.Connection = conn

        paramSelect = New SqlParameter
        paramSelect.ParameterName = "@Username"
        ' Both the lookup and the stored old name use the item text, which equals its value
        ' because of how the list is bound.
        paramSelect.Value = DropDownListUtente.SelectedItem.Text
        paramSelect.DbType = DbType.String
        commSelect.Parameters.Add(paramSelect)

        SelectAdapter = New SqlDataAdapter
        SelectAdapter.SelectCommand = commSelect
        MyDataSet = New DataSet()

        SelectAdapter.Fill(MyDataSet)
        Try
            ' The boxes and the button are unlocked before any row is read, so they stay unlocked
            ' even when no row is found.
            TextBoxNome.Enabled = True
            TextBoxCognome.Enabled = True
            TextBoxUsername.Enabled = True
            TextBoxTelefono.Enabled = True
            TextBoxCellulare.Enabled = True
            TextBoxAzienda.Enabled = True
            TextBoxRuoloAzienda.Enabled = True
            TextBoxNote.Enabled = True
            ButtonModificaUtente.Enabled = True
            ' Rows(0) throws IndexOutOfRangeException when no Utenti row has this username; that
            ' exception is caught and ignored, so the boxes keep whatever text they held before.
            TextBoxNome.Text = Server.HtmlDecode(MyDataSet.Tables(0).Rows(0)("Nome"))
            TextBoxCognome.Text = Server.HtmlDecode(MyDataSet.Tables(0).Rows(0)("Cognome"))
            ' The username is taken from the list item and not HTML-decoded, in line with its
            ' being stored trimmed only.
            TextBoxUsername.Text = DropDownListUtente.SelectedItem.Text
            TextBoxTelefono.Text = Server.HtmlDecode(MyDataSet.Tables(0).Rows(0)("Telefono"))
            TextBoxCellulare.Text = Server.HtmlDecode(MyDataSet.Tables(0).Rows(0)("Cellulare"))
            TextBoxAzienda.Text = Server.HtmlDecode(MyDataSet.Tables(0).Rows(0)("Azienda"))
            TextBoxRuoloAzienda.Text = Server.HtmlDecode(MyDataSet.Tables(0).Rows(0)("RuoloAzienda"))
            TextBoxNote.Text = Server.HtmlDecode(MyDataSet.Tables(0).Rows(0)("Note"))
        Catch myException As IndexOutOfRangeException
        Catch ex As Exception
            Dim standardHandlerError As New HandlingError
            standardHandlerError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the edited profile over the row of the user chosen earlier; when the username has
    ''' changed, it starts the rename chain through UpdateStanze.
    ''' </summary>
    Private Sub ButtonModificaUtente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonModificaUtente.Click
        Dim conn As IDbConnection
        conn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim commUpdate As IDbCommand
        Dim paramUsername, paramNome, paramCognome, paramTelefono, paramCellulare, paramAzienda, paramRuoloAzienda, paramNote As IDataParameter
        Dim paramUserToCheck As IDataParameter
        Dim paramStanza, paramRuoloLorleNo As IDataParameter
        Dim strSQL As String
        Dim righeAggiornate As Integer

        strSQL = "UPDATE [Utenti] SET [Username]=@Username, [Nome]=@Nome, [Cognome]=@Cognome, [Telefono]=@Telefono, [Cellulare]=@Cellulare, [Azienda]=@Azienda, [RuoloAzienda]=@RuoloAzienda, [Note]=@Note"
        ' The EXISTS clause lets the row change only while the old name still belongs to the
        ' session's room with role "User". For example, old "mrossi" in room "Alpha" is updated
        ' only if UtentiStanze holds (mrossi, Alpha, User); otherwise zero rows change and nothing
        ' further happens.
        strSQL = strSQL & " WHERE (([Utenti].[Username] = @UserToCheck) AND EXISTS (SELECT [UtentiStanze].[UsernameUtente] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UserToCheck) AND ([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))))"

        commUpdate = New SqlCommand
        commUpdate.CommandText = strSQL
        commUpdate.Connection = conn

        '========================================================================
        'USERNAME UTENTE
        paramUsername = New SqlParameter
        paramUsername.ParameterName = "@Username"
        ' The username is trimmed only, as it is stored in the other tables and at sign-up. The
        ' other values are trimmed and HTML-encoded before saving, so "A&B" is stored as
        ' "A&amp;B"; they are decoded when loaded into the boxes.
        paramUsername.Value = Trim(TextBoxUsername.Text)
        paramUsername.DbType = DbType.String
        commUpdate.Parameters.Add(paramUsername)

        '========================================================================
        'NOME UTENTE
        paramNome = New SqlParameter
        paramNome.ParameterName = "@Nome"
        paramNome.Value = Server.HtmlEncode(Trim(TextBoxNome.Text))
        paramNome.DbType = DbType.String
        commUpdate.Parameters.Add(paramNome)

        '========================================================================
        'COGNOME UTENTE
        paramCognome = New SqlParameter
        paramCognome.ParameterName = "@Cognome"
        paramCognome.Value = Server.HtmlEncode(Trim(TextBoxCognome.Text))
        paramCognome.DbType = DbType.String
        commUpdate.Parameters.Add(paramCognome)

        '========================================================================
        'TELEFONO UTENTE
        paramTelefono = New SqlParameter
        paramTelefono.ParameterName = "@Telefono"
        paramTelefono.Value = Server.HtmlEncode(Trim(TextBoxTelefono.Text))
        ' StringFixedLength is the DbType for fixed-length text, which a SqlParameter maps to an
        ' nchar type; both phone fields use it.
        paramTelefono.DbType = DbType.StringFixedLength
        commUpdate.Parameters.Add(paramTelefono)

        '========================================================================
        'CELLULARE UTENTE
        paramCellulare = New SqlParameter
        paramCellulare.ParameterName = "@Cellulare"
        paramCellulare.Value = Server.HtmlEncode(Trim(TextBoxCellulare.Text))
        paramCellulare.DbType = DbType.StringFixedLength
        commUpdate.Parameters.Add(paramCellulare)

        '========================================================================
        'AZIENDA UTENTE
        paramAzienda = New SqlParameter
        paramAzienda.ParameterName = "@Azienda"
        paramAzienda.Value = Server.HtmlEncode(Trim(TextBoxAzienda.Text))
        paramAzienda.DbType = DbType.String
        commUpdate.Parameters.Add(paramAzienda)

        '========================================================================
        'RUOLO AZIENDA UTENTE
        paramRuoloAzienda = New SqlParameter
        paramRuoloAzienda.ParameterName = "@RuoloAzienda"
        paramRuoloAzienda.Value = Server.HtmlEncode(Trim(TextBoxRuoloAzienda.Text))
        paramRuoloAzienda.DbType = DbType.String
        commUpdate.Parameters.Add(paramRuoloAzienda)

        '========================================================================
        'NOTE AMMINISTRATORE
        paramNote = New SqlParameter
        paramNote.ParameterName = "@Note"
        paramNote.Value = Server.HtmlEncode(Trim(TextBoxNote.Text))
        paramNote.DbType = DbType.String
        commUpdate.Parameters.Add(paramNote)

        'USERNAME DA MODIFICARE
        paramUserToCheck = New SqlParameter
        paramUserToCheck.ParameterName = "@UserToCheck"
        ' This is the name chosen in the list, not the edited box text; the WHERE clause matches
        ' on it, so the row is found even when the username itself is being changed.
        paramUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        paramUserToCheck.DbType = DbType.String
        commUpdate.Parameters.Add(paramUserToCheck)

        'STANZA DELL'AMMINISTRATORE
        paramStanza = New SqlParameter
        paramStanza.ParameterName = "@Stanza"
        ' The room comes from the session, not from the page, so the administrator can only reach
        ' users of the room kept in their session.
        paramStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        paramStanza.DbType = DbType.String
        commUpdate.Parameters.Add(paramStanza)

        'RUOLO UTENTE NELLA STANZA
        paramRuoloLorleNo = New SqlParameter
        paramRuoloLorleNo.ParameterName = "@RuoloLorleNo"
        paramRuoloLorleNo.Value = "User"
        paramRuoloLorleNo.DbType = DbType.String
        commUpdate.Parameters.Add(paramRuoloLorleNo)

        ' Unlike Fill, ExecuteNonQuery needs a connection that is already open.
        conn.Open()

        Try
            ' The count is the number of Utenti rows changed; zero leaves the page without a
            ' message and starts no rename.
            righeAggiornate = commUpdate.ExecuteNonQuery()
            'Aggiornamento del Database
            If righeAggiornate > 0 Then
                ' If the trimmed box text differs from the old name, the cascade starts; in that
                ' case the success alert is registered only by AdvertUser at the end of the chain.
                If Trim(TextBoxUsername.Text) <> ViewState("UserToCheck") Then
                    UpdateStanze(Trim(TextBoxUsername.Text))
                Else
                    ' The script shows an alert and then loads ModifyUser.aspx into the top
                    ' window; AdvertUser registers a script under the same key "codice".
                    Page.RegisterStartupScript("codice", "<script>alert('Aggiornamento completato con successo');top.location.href = ""ModifyUser.aspx"";</script>")
                End If
            End If
        Catch ex As Exception
            Dim standardHandlerError As New HandlingError
            standardHandlerError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    'The function to update the Database
    Public Sub UpdateStanze(ByVal User As String)
        ' The first cascade step moves the renamed user's room memberships, across all rooms, to
        ' the new name. User is the trimmed textbox text as passed in.
        Dim conn As IDbConnection
        conn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim commUpdate As IDbCommand
        Dim paramUsername As IDataParameter
        Dim paramUserToCheck As IDataParameter
        Dim strSQL As String

        ' The old name is read from ViewState rather than passed in, so this step and the later
        ' ones depend on the page's ViewState still holding it.
        strSQL = "UPDATE [UtentiStanze] SET [UsernameUtente]=@UsernameUtente"
        strSQL = strSQL & " WHERE ([UtentiStanze].[UsernameUtente] = @UserToCheck)"

        commUpdate = New SqlCommand
        commUpdate.CommandText = strSQL
        commUpdate.Connection = conn

        '========================================================================
        'USERNAME UTENTE
        paramUsername = New SqlParameter
        paramUsername.ParameterName = "@UsernameUtente"
        paramUsername.Value = User
        paramUsername.DbType = DbType.String
        commUpdate.Parameters.Add(paramUsername)

        'USERNAME DA MODIFICARE
        paramUserToCheck = New SqlParameter
        paramUserToCheck.ParameterName = "@UserToCheck"
        paramUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        paramUserToCheck.DbType = DbType.String
        commUpdate.Parameters.Add(paramUserToCheck)

        conn.Open()

        Try
            ' The row count is ignored, so the chain goes on even when the user had no
            ' memberships. An exception instead goes to HandlingError and skips the later steps,
            ' leaving the earlier tables renamed and the later ones not.
            commUpdate.ExecuteNonQuery()
            'Aggiornamento del Database
            UpdateMailingList(User)
        Catch ex As Exception
            Dim standardHandlerError As New HandlingError
            standardHandlerError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    'The function to update the Database
    Public Sub UpdateMailingList(ByVal User As String)
        ' The second rename step moves the user's mailing-list entries from the old name to the
        ' new one, then calls UpdateResponsabileStanze from inside the Try, so it runs only if
        ' this update succeeds.
        Dim conn As IDbConnection
        conn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim commUpdate As IDbCommand
        Dim paramUsername As IDataParameter
        Dim paramUserToCheck As IDataParameter
        Dim strSQL As String

        ' No room filter is applied, so every mailing-list entry carrying the old name changes.
        strSQL = "UPDATE [UtentiMailingList] SET [Username]=@Username"
        strSQL = strSQL & " WHERE ([UtentiMailingList].[Username] = @UserToCheck)"

        commUpdate = New SqlCommand
        commUpdate.CommandText = strSQL
        commUpdate.Connection = conn

        '========================================================================
        'USERNAME UTENTE
        paramUsername = New SqlParameter
        paramUsername.ParameterName = "@Username"
        paramUsername.Value = User
        paramUsername.DbType = DbType.String
        commUpdate.Parameters.Add(paramUsername)

        'USERNAME DA MODIFICARE
        paramUserToCheck = New SqlParameter
        paramUserToCheck.ParameterName = "@UserToCheck"
        paramUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        paramUserToCheck.DbType = DbType.String
        commUpdate.Parameters.Add(paramUserToCheck)

        conn.Open()

        Try
            commUpdate.ExecuteNonQuery()
            'Aggiornamento del Database
            UpdateResponsabileStanze(User)
        Catch ex As Exception
            Dim standardHandlerError As New HandlingError
            standardHandlerError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    'The function to update the Database
    Public Sub UpdateResponsabileStanze(ByVal User As String)
        ' The third rename step gives every room whose head is the old name the new name, then
        ' continues with UpdateArchivioDocumenti.
        Dim conn As IDbConnection
        conn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim commUpdate As IDbCommand
        Dim paramUsername As IDataParameter
        Dim paramUserToCheck As IDataParameter
        Dim strSQL As String

        strSQL = "UPDATE [Stanze] SET [UsernameResponsabileStanza]=@UsernameResponsabileStanza"
        strSQL = strSQL & " WHERE ([Stanze].[UsernameResponsabileStanza] = @UserToCheck)"

        commUpdate = New SqlCommand
        commUpdate.CommandText = strSQL
        commUpdate.Connection = conn

        '========================================================================
        'USERNAME UTENTE
        paramUsername = New SqlParameter
        paramUsername.ParameterName = "@UsernameResponsabileStanza"
        paramUsername.Value = User
        paramUsername.DbType = DbType.String
        commUpdate.Parameters.Add(paramUsername)

        'USERNAME DA MODIFICARE
        paramUserToCheck = New SqlParameter
        paramUserToCheck.ParameterName = "@UserToCheck"
        paramUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        paramUserToCheck.DbType = DbType.String
        commUpdate.Parameters.Add(paramUserToCheck)

        conn.Open()

        Try
            ' As in the other steps, the number of rooms changed does not matter; the chain
            ' continues even when the user heads no room.
            commUpdate.ExecuteNonQuery()
            'Aggiornamento del Database
            UpdateArchivioDocumenti(User)
        Catch ex As Exception
            Dim standardHandlerError As New HandlingError
            standardHandlerError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    'The function to update the Database
    Public Sub UpdateArchivioDocumenti(ByVal User As String)
        ' The fourth rename step changes the creator name on archived documents, then continues
        ' with UpdateDocumenti.
        Dim conn As IDbConnection
        conn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim commUpdate As IDbCommand
        Dim paramUsername As IDataParameter
        Dim paramUserToCheck As IDataParameter
        Dim strSQL As String

        strSQL = "UPDATE [ArchivioDocumenti] SET [UsernameCreatoreDocumento]=@UsernameCreatoreDocumento"
        strSQL = strSQL & " WHERE ([ArchivioDocumenti].[UsernameCreatoreDocumento] = @UserToCheck)"

        commUpdate = New SqlCommand
        commUpdate.CommandText = strSQL
        commUpdate.Connection = conn

        '========================================================================
        'USERNAME UTENTE
        paramUsername = New SqlParameter
        paramUsername.ParameterName = "@UsernameCreatoreDocumento"
        paramUsername.Value = User
        paramUsername.DbType = DbType.String
        commUpdate.Parameters.Add(paramUsername)

        'USERNAME DA MODIFICARE
        paramUserToCheck = New SqlParameter
        paramUserToCheck.ParameterName = "@UserToCheck"
        paramUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        paramUserToCheck.DbType = DbType.String
        commUpdate.Parameters.Add(paramUserToCheck)

        conn.Open()

        Try
            commUpdate.ExecuteNonQuery()
            'Aggiornamento del Database
            UpdateDocumenti(User)
        Catch ex As Exception
            Dim standardHandlerError As New HandlingError
            standardHandlerError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    'The function to update the Database
    Public Sub UpdateDocumenti(ByVal User As String)
        ' The fifth rename step changes the creator and the last reviewer of live documents in a
        ' single statement, then continues with UpdateNews.
        Dim conn As IDbConnection
        conn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim commUpdate As IDbCommand
        Dim paramUsername, paramUsernameRev As IDataParameter
        Dim paramUserToCheck As IDataParameter
        Dim strSQL As String

        ' Each CASE keeps a column's current value unless that column holds the old name. For
        ' example, with creator "mrossi" and reviewer "bianchi", renaming "mrossi" to "mario"
        ' gives creator "mario" and leaves the reviewer "bianchi".
        strSQL = "UPDATE [Documenti] SET [UsernameCreatoreDocumento]=CASE WHEN [Documenti].[UsernameCreatoreDocumento] = @UserToCheck THEN @UsernameCreatoreDocumento ELSE [Documenti].[UsernameCreatoreDocumento] END, [UsernameUltimoRevisore]=CASE WHEN [Documenti].[UsernameUltimoRevisore] = @UserToCheck THEN @UsernameUltimoRevisore ELSE [Documenti].[UsernameUltimoRevisore] END"
        ' Each of the creator and the last reviewer takes the new name where it holds the old one.
        strSQL = strSQL & " WHERE (([Documenti].[UsernameCreatoreDocumento] = @UserToCheck) OR ([Documenti].[UsernameUltimoRevisore] = @UserToCheck))"

        commUpdate = New SqlCommand
        commUpdate.CommandText = strSQL
        commUpdate.Connection = conn

        '========================================================================
        'USERNAME UTENTE
        paramUsername = New SqlParameter
        paramUsername.ParameterName = "@UsernameCreatoreDocumento"
        ' The creator and reviewer parameters carry the same new name; they are separate only
        ' because each CASE names its own parameter.
        paramUsername.Value = User
        paramUsername.DbType = DbType.String
        commUpdate.Parameters.Add(paramUsername)

        'USERNAME REVISORE DOCUMENTO
        paramUsernameRev = New SqlParameter
        paramUsernameRev.ParameterName = "@UsernameUltimoRevisore"
        paramUsernameRev.Value = User
        paramUsernameRev.DbType = DbType.String
        commUpdate.Parameters.Add(paramUsernameRev)

        'USERNAME DA MODIFICARE
        paramUserToCheck = New SqlParameter
        paramUserToCheck.ParameterName = "@UserToCheck"
        paramUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        paramUserToCheck.DbType = DbType.String
        commUpdate.Parameters.Add(paramUserToCheck)

        conn.Open()


        Try
            commUpdate.ExecuteNonQuery()
            'Aggiornamento del Database
            UpdateNews(User)
        Catch ex As Exception
            Dim standardHandlerError As New HandlingError
            standardHandlerError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    'The function to update the Database
    Public Sub UpdateNews(ByVal User As String)
        ' The sixth and last database step changes the author of news items, then sends the notice
        ' through AdvertUser.
        Dim conn As IDbConnection
        conn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim commUpdate As IDbCommand
        Dim paramUsername As IDataParameter
        Dim paramUserToCheck As IDataParameter
        Dim strSQL As String

        strSQL = "UPDATE [News] SET [Autore]=@Autore"
        strSQL = strSQL & " WHERE ([News].[Autore] = @UserToCheck)"

        commUpdate = New SqlCommand
        commUpdate.CommandText = strSQL
        commUpdate.Connection = conn

        '========================================================================
        'USERNAME UTENTE
        paramUsername = New SqlParameter
        paramUsername.ParameterName = "@Autore"
        paramUsername.Value = User
        paramUsername.DbType = DbType.String
        commUpdate.Parameters.Add(paramUsername)

        'USERNAME DA MODIFICARE
        paramUserToCheck = New SqlParameter
        paramUserToCheck.ParameterName = "@UserToCheck"
        paramUserToCheck.Value = Convert.ToString(ViewState("UserToCheck"))
        paramUserToCheck.DbType = DbType.String
        commUpdate.Parameters.Add(paramUserToCheck)

        conn.Open()

        Try
            commUpdate.ExecuteNonQuery()
            ' AdvertUser is reached only if every earlier step ran without an exception, so the
            ' user is told about the rename only after all six tables have been updated.
            AdvertUser(User)
        Catch ex As Exception
            Dim standardHandlerError As New HandlingError
            standardHandlerError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    'The subroutine to send the notice of the changed Username to the User
    Public Sub AdvertUser(ByVal UserMail As String)
        ' The parameter holds the new username, which is also used as the To address, so the
        ' notice reaches the user only when usernames are e-mail addresses.
        Dim myBody As String = ConfigurationSettings.AppSettings("TestoHeader")

        ' ViewState still holds the old name, so the body shows both the old and the new name,
        ' between the header and footer text from configuration.
        myBody = myBody & "Gentile Utente" & "<br/>" & "La tua Username '" & ViewState("UserToCheck") & "' è stata modificata;" & "<br/>" & "La nuova Username è " & UserMail & "<br/><b>NOTA BENE CHE LA TUA PASSWORD NON E' STATA MODIFICATA</b><br/>Cordiali Saluti<br/>" & "LorleNo" & "<br/>"
        myBody = myBody & "<br/>" & ConfigurationSettings.AppSettings("TestoFooter")
        Dim myMessage As System.Web.Mail.MailMessage
        myMessage = New System.Web.Mail.MailMessage()
        With myMessage
            .To = UserMail
            .From = "LorleNo@localhost"
            .Subject = "Modifica Account " & "LorleNo"
            .Body = myBody
            ' The body is sent as HTML, which is why line breaks in the text are written as br
            ' tags.
            .BodyFormat = Web.Mail.MailFormat.Html
            .Priority = Web.Mail.MailPriority.High
        End With

        ' SmtpMail.SmtpServer is a shared setting, so it applies to every send in the application,
        ' not only to this message.
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")

        Try
            SmtpMail.Send(myMessage)
            ' The success alert and the move to ModifyUser.aspx are registered only after the mail
            ' has been sent without an exception.
            Page.RegisterStartupScript("codice", "<script>alert('Aggiornamenti completati con successo');top.location.href = ""ModifyUser.aspx"";</script>")
        Catch ex As Exception
            ' If sending fails, the exception text is written into the response and no alert or
            ' redirect is registered, although all the database changes have already been made.
            Response.Write(ex.ToString)
        End Try
    End Sub

End Class
