' Lets an application administrator create a room: choose a manager from the Utenti table, tick
' members, enter a name, description and welcome message, and write the room's rows to SQL Server.
' ButtonCreaStanza only checks that the HTML-encoded name is not yet in Stanze and then swaps the
' form for a confirmation panel. ButtonCreazioneDefinitiva then writes the member rows to
' UtentiStanze and starts a chain in which each step calls the next: the manager's UtentiStanze
' row, the members' rows in UtentiMailingList, the manager's mailing-list row, and last the Stanze
' row. Every step reads the name, manager and ticks straight from the page controls, so the chain
' works only within the postback that submitted the form. ButtonCreaNuoviUtenti instead keeps the
' typed values in session and hands off to CreateUsersForRoom.aspx. Page_Init turns away any
' session that lacks the AdministratorApplication value.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports System.Web.Security
Imports System.Web.Mail

Public Class CreateRoom
    Inherits System.Web.UI.Page
    Protected WithEvents ButtonCreazioneDefinitiva As System.Web.UI.WebControls.Button
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Pannello1, Pannello2 and PanelTestoControllo are shown in turn: Button1 leaves the first for
    ''' the form panel, ButtonCreaStanza swaps the form for the confirmation panel, and Button2 goes
    ''' back to the form.
    ''' </summary>
    Protected WithEvents Pannello1 As System.Web.UI.WebControls.Panel
    Protected WithEvents ButtonCancellazioneModulo As System.Web.UI.WebControls.Button
    Protected WithEvents TextBoxMessaggioBenvenuto As System.Web.UI.WebControls.TextBox
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents RequiredFieldValidatorBenvenuto As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ButtonCreaStanza As System.Web.UI.WebControls.Button
    Protected WithEvents LabelNomeStanza As System.Web.UI.WebControls.Label
    Protected WithEvents PanelTestoControllo As System.Web.UI.WebControls.Panel
    Protected WithEvents ButtonCreaNuoviUtenti As System.Web.UI.WebControls.Button
    Protected WithEvents TextBoxNomeStanza As System.Web.UI.WebControls.TextBox
    Protected WithEvents DropDownListResponsabileDellaStanza As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidatorNome As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents LabelDescrizioneStanza As System.Web.UI.WebControls.Label
    Protected WithEvents LabelResponsabile As System.Web.UI.WebControls.Label
    Protected WithEvents LabelMessaggioBenvenuto As System.Web.UI.WebControls.Label
    Protected WithEvents LabelUtenti As System.Web.UI.WebControls.Label
    Protected WithEvents TextBoxDescrizioneStanza As System.Web.UI.WebControls.TextBox
    Protected WithEvents Pannello2 As System.Web.UI.WebControls.Panel
    Protected WithEvents RequiredFieldValidatorDescrizioneStanza As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CheckBoxListUtenti As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents LabelUtentiDaSelezionare As System.Web.UI.WebControls.Label

    'Dichiarazione segnaposto richiesta da Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    'Chiamata richiesta da Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'Page_Init event sub gestisce il boilerplate per l'inizializzazione della pagina
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' NOTA: Il codice seguente viene richiesto da Web Form Designer.
        ' Non modificarlo nell'editor del codice.
        InitializeComponent()

        ' A missing session value compares equal to the empty string in Visual Basic, so both an
        ' absent and an empty AdministratorApplication entry end the session here; because this
        ' runs in Init, before Load and any click handler, no query on this page runs for such a
        ' request.
        If (Session("AdministratorApplication") = "") Then

            FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' Response.Redirect with one argument ends the response, so nothing after this runs
            ' for a rejected request.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")

        End If

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice utente per inizializzare la pagina
        If (Not (Page.IsPostBack)) Then

            ' The lists are filled only on the first GET; on postbacks they come back from view
            ' state, which keeps the user's selection and ticks for the click handlers to read.
            PopulateDropDownListResponsabileDellaStanza()
            PopulateCheckBoxListUtenti()

        End If
    End Sub

    ''' <summary>
    ''' Fills the manager drop-down with one item per Utenti row, in whatever order the server
    ''' returns them, unlike the surname-ordered check-box list; the first item is selected by
    ''' default, and that default counts as a choice for ButtonCreazioneDefinitiva and InsertStanza
    ''' even if the user never touches the list.
    ''' </summary>
    Sub PopulateDropDownListResponsabileDellaStanza()

        Dim DataReader As IDataReader
        Dim CommandSql As IDbCommand
        Dim ConnectionSql As IDbConnection
        Dim QueryString As String

        'Istanza l'oggetto-connessione sulla stringa di connessione
        ConnectionSql = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        QueryString = "SELECT [Utenti].[Cognome], [Utenti].[Nome], [Utenti].[Username] FROM [Utenti]"
        CommandSql = New SqlCommand(QueryString)
        CommandSql.CommandText = QueryString
        CommandSql.Connection = ConnectionSql
        ConnectionSql.Open()
        ' Open and ExecuteReader sit outside the Try, so only errors raised while reading rows
        ' reach HandlingError; a failure to connect propagates to the page.
        DataReader = CommandSql.ExecuteReader(CommandBehavior.CloseConnection)

        Try
            Do While DataReader.Read
                ' Item text is surname, space, name, e.g. "Rossi Mario", and the value is the
                ' Username, which every later insert uses as the manager's key.
                DropDownListResponsabileDellaStanza.Items.Add(New ListItem(DataReader(("Cognome")).ToString + " " + DataReader(("nome")).ToString, DataReader(("Username")).ToString))
            Loop

        Catch ex As Exception
            Dim MyError As HandlingError
            MyError = New HandlingError
            MyError.ErrorToHandle(ex)
        Finally
            ConnectionSql.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Binds the member check boxes to every user, ordered by surname, with "Cognome Nome" as text
    ''' and Username as value; on first load the manager is still among them, and only
    ''' SelectedIndexChanged rebinds the list without that user.
    ''' </summary>
    Sub PopulateCheckBoxListUtenti()
        'Definisce la stringa SqlCommand da eseguire al momento del Caricamento della pagina

        'Dichiara una variabile dell'oggetto SqlDataAdapter
        Dim CommandSql As IDbCommand
        Dim ConnectionSql As IDbConnection
        Dim QueryString As String
        Dim DataAdapterSql As IDbDataAdapter
        Dim DataSetSql As DataSet

        'Istanza l'oggetto-connessione sulla stringa di connessione
        ConnectionSql = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        QueryString = "SELECT [Utenti].[Cognome] + ' ' +  [Utenti].[Nome] AS [CognomeNome], " _
        & " [Utenti].[Username] FROM [Utenti] Order By [Utenti].[Cognome] ASC"

        CommandSql = New SqlCommand(QueryString)
        CommandSql.CommandText = QueryString
        CommandSql.Connection = ConnectionSql

        'Istanza l'oggetto-DataAdapter sull'oggetto SqlCommand appena instanziato
        DataAdapterSql = New SqlDataAdapter
        DataAdapterSql.SelectCommand = CommandSql

        'Istanza l'oggetto-DataSet, utilizzato in seguito per caricare i risultati dell'oggetto-DataAdapter
        DataSetSql = New DataSet

        'Carica i risultati dell'oggetto-DataAdapter all'interno dell'oggetto-DataSet DataSetSql
        DataAdapterSql.Fill(DataSetSql)

        ' Fill opens and closes the connection itself when handed a closed one, so no Open is
        ' needed; with zero users the list is simply left unbound and empty.
        If (DataSetSql.Tables(0).Rows.Count <> 0) Then

            Try
                CheckBoxListUtenti.DataSource = DataSetSql.Tables(0)
                CheckBoxListUtenti.DataTextField = DataSetSql.Tables(0).Columns("CognomeNome").ToString
                CheckBoxListUtenti.DataValueField = DataSetSql.Tables(0).Columns("Username").ToString
                CheckBoxListUtenti.DataBind()

            Catch ex As Exception
                Dim MyError As HandlingError
                MyError = New HandlingError
                MyError.ErrorToHandle(ex)
            Finally
                ' Fill has already closed the connection, so this Close changes nothing.
                ConnectionSql.Close()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Rebinds the member list to all users but the selected manager, so the manager cannot be
    ''' ticked as an ordinary member; it runs only when the drop-down posts a new selection.
    ''' </summary>
    Private Sub DropDownListResponsabileDellaStanza_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListResponsabileDellaStanza.SelectedIndexChanged

        'Dichiara una variabile dell'oggetto SqlDataAdapter
        Dim CommandSql As IDbCommand
        Dim ConnectionSql As IDbConnection
        Dim QueryString As String
        Dim DataAdapterSql As IDbDataAdapter
        Dim DataSetSql As DataSet

        'Istanza l'oggetto-connessione sulla stringa di connessione
        ConnectionSql = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim UsernameUtentiStanzaParam As IDBDataParameter

        QueryString = "SELECT [Utenti].[Cognome] + ' ' +  [Utenti].[Nome] AS [CognomeNome], " _
        & " [Utenti].[Username] FROM [Utenti]  " _
        & "WHERE ([Utenti].[Username] <> @Username) Order By [Utenti].[Cognome] ASC"

        CommandSql = New SqlCommand(QueryString)
        CommandSql.CommandText = QueryString
        CommandSql.Connection = ConnectionSql

        UsernameUtentiStanzaParam = New SqlParameter

        UsernameUtentiStanzaParam.ParameterName = "@Username"
        ' SelectedValue is the manager's Username, passed as a parameter rather than joined into
        ' the SQL text.
        UsernameUtentiStanzaParam.Value = DropDownListResponsabileDellaStanza.SelectedValue
        UsernameUtentiStanzaParam.DbType = DbType.String
        CommandSql.Parameters.Add(UsernameUtentiStanzaParam)

        'Istanza l'oggetto-DataAdapter sull'oggetto SqlCommand appena instanziato
        DataAdapterSql = New SqlDataAdapter
        DataAdapterSql.SelectCommand = CommandSql

        'Istanza l'oggetto-DataSet, utilizzato in seguito per caricare i risultati dell'oggetto-DataAdapter
        DataSetSql = New DataSet

        'Carica i risultati dell'oggetto-DataAdapter all'interno dell'oggetto-DataSet DataSetSql
        DataAdapterSql.Fill(DataSetSql)

        ' When the manager is the only user the query returns no rows and the list is not rebound,
        ' so it keeps its earlier items, manager included; both insert loops therefore test the
        ' manager's value again.
        If (DataSetSql.Tables(0).Rows.Count <> 0) Then

            Try
                CheckBoxListUtenti.DataSource = DataSetSql.Tables(0)
                CheckBoxListUtenti.DataTextField = DataSetSql.Tables(0).Columns("CognomeNome").ToString
                CheckBoxListUtenti.DataValueField = DataSetSql.Tables(0).Columns("Username").ToString
                ' DataBind replaces the items, so ticks made before the manager changed are lost
                ' and must be made again.
                CheckBoxListUtenti.DataBind()

            Catch ex As Exception
                Dim MyError As HandlingError
                MyError = New HandlingError
                MyError.ErrorToHandle(ex)
            Finally
                ConnectionSql.Close()
            End Try

        End If

    End Sub

    Private Sub ButtonCancellazioneModulo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancellazioneModulo.Click

        ' Only the room's data kept by ButtonCreaNuoviUtenti goes: the administrator stays signed in.
        Session.Remove("NomeStanza")
        Session.Remove("DescrizioneStanza")
        Session.Remove("MessaggioBenvenuto")
        ' Redirecting to the page itself makes the next request a first load, so Page_Load refills
        ' both lists and every text box and panel returns to its initial state.
        Response.Redirect("CreateRoom.aspx")

    End Sub

    ''' <summary>
    ''' First step of creation: checks only that the name is free and, if so, swaps the form panel
    ''' for the confirmation panel; nothing is written to the database here.
    ''' </summary>
    Private Sub ButtonCreaStanza_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCreaStanza.Click

        Dim DataReader As IDataReader
        Dim CommandSql As IDbCommand
        Dim ConnectionSql As IDbConnection
        Dim QueryString As String
        Dim ControllodataReader As String

        Dim NomeStanzaParam As IDBDataParameter

        'Istanza l'oggetto-connessione sulla stringa di connessione
        ConnectionSql = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        QueryString = "SELECT [Stanze].[NomeStanza] FROM [Stanze]" _
         & " WHERE ([Stanze].[NomeStanza] = @NomeStanza)"

        CommandSql = New SqlCommand(QueryString)
        CommandSql.CommandText = QueryString
        CommandSql.Connection = ConnectionSql

        NomeStanzaParam = New SqlParameter

        NomeStanzaParam.ParameterName = "@NomeStanza"
        ' The name is trimmed and HTML-encoded exactly as every insert stores it, so the lookup
        ' compares like with like: "Rossi & Co " is searched as "Rossi &amp; Co". Changing the
        ' encoding in one place only would let duplicate names through.
        NomeStanzaParam.Value = Server.HtmlEncode(Trim(TextBoxNomeStanza.Text))
        NomeStanzaParam.DbType = DbType.String
        CommandSql.Parameters.Add(NomeStanzaParam)

        ConnectionSql.Open()
        DataReader = CommandSql.ExecuteReader(CommandBehavior.CloseConnection)

        Try
            Do While DataReader.Read
                ' Keeps the last matching name; with no match the variable stays Nothing.
                ControllodataReader = (DataReader(("NomeStanza")))
            Loop

            ' Nothing compares equal to the empty string, so no matching row means the name is
            ' free; e.g. typing "Sala A" when Stanze holds only "Sala B" leads here.
            If (ControllodataReader = "") Then

                Pannello2.Visible = False
                PanelTestoControllo.Visible = True

            Else

                ' The alert is registered under the key "codice", so it is emitted once per
                ' response; the form panel is left as it was, so the name can be changed and
                ' checked again.
                Page.RegisterStartupScript("codice", "<script>alert('Esiste già una Stanza con questo nome.\nPer procedere cambia il nome della Stanza');</script>")

            End If

        Catch ex As Exception
            Dim MyError As HandlingError
            MyError = New HandlingError
            MyError.ErrorToHandle(ex)
        Finally
            ConnectionSql.Close()
        End Try

    End Sub

    ''' <summary>
    ''' The name check is not repeated here; only ButtonCreaStanza tests it against Stanze. Members
    ''' come from the checked items, less the user chosen as manager, who gets only the
    ''' AdministratorRoom row.
    ''' </summary>
    Private Sub ButtonCreazioneDefinitiva_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCreazioneDefinitiva.Click

        Dim ElementoLista As ListItem
        Dim CommandSql As IDbCommand
        Dim ConnectionSql As IDbConnection
        Dim QueryString As String

        Dim UsernameUtenteParam As IDBDataParameter
        Dim StanzaParam As IDBDataParameter
        Dim ruoloLorleNoUtenteParam As IDBDataParameter
        Dim AbilitatoInserimentoEventiParam As IDBDataParameter
        Dim AbilitatoInserimentoNewsParam As IDBDataParameter
        Dim AbilitatoInserimentoDocumentiParam As IDBDataParameter


        ' Each selected member gets its own connection and its own INSERT, committed at once; no
        ' transaction wraps this loop or the chain that follows, so rows already written stay in
        ' the tables if a later step fails.
        For Each ElementoLista In CheckBoxListUtenti.Items

            ' Example: with A, B and manager M ticked, only A and B pass here; M is written by
            ' InsertAdministratorRoom whether ticked or not.
            If ElementoLista.Selected AndAlso ElementoLista.Value <> DropDownListResponsabileDellaStanza.SelectedValue Then

                'Istanza l'oggetto-connessione sulla stringa di connessione
                ConnectionSql = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

                QueryString = "INSERT INTO [UtentiStanze] ([UsernameUtente], [Stanza], [RuoloLorleNo], [AbilitatoInserimentoNews], [AbilitatoInserimentoDocumenti], [AbilitatoInserimentoEventi])" _
                & " VALUES (@UsernameUtente, @Stanza, @RuoloLorleNo, @AbilitatoInserimentoEventi, @AbilitatoInserimentoNews, @AbilitatoInserimentoDocumenti )"

                CommandSql = New SqlCommand(QueryString)
                CommandSql.CommandText = QueryString
                CommandSql.Connection = ConnectionSql

                UsernameUtenteParam = New SqlParameter

                UsernameUtenteParam.ParameterName = "@UsernameUtente"
                UsernameUtenteParam.Value = ElementoLista.Value
                UsernameUtenteParam.DbType = DbType.String
                CommandSql.Parameters.Add(UsernameUtenteParam)

                StanzaParam = New SqlParameter

                StanzaParam.ParameterName = "@Stanza"
                ' Same trim-and-encode as the name check in ButtonCreaStanza, so the stored room
                ' name matches the one that was searched for.
                StanzaParam.Value = Server.HtmlEncode(Trim(TextBoxNomeStanza.Text))
                StanzaParam.DbType = DbType.String
                CommandSql.Parameters.Add(StanzaParam)

                ruoloLorleNoUtenteParam = New SqlParameter

                ruoloLorleNoUtenteParam.ParameterName = "@RuoloLorleNo"
                ' Ordinary members get the role "User" and all three posting flags off; only the
                ' manager gets them on.
                ruoloLorleNoUtenteParam.Value = "User"
                ruoloLorleNoUtenteParam.DbType = DbType.String
                CommandSql.Parameters.Add(ruoloLorleNoUtenteParam)

                AbilitatoInserimentoEventiParam = New SqlParameter

                AbilitatoInserimentoEventiParam.ParameterName = "@AbilitatoInserimentoEventi"
                AbilitatoInserimentoEventiParam.Value = 0
                AbilitatoInserimentoEventiParam.DbType = DbType.Boolean
                CommandSql.Parameters.Add(AbilitatoInserimentoEventiParam)

                AbilitatoInserimentoNewsParam = New SqlParameter

                AbilitatoInserimentoNewsParam.ParameterName = "@AbilitatoInserimentoNews"
                AbilitatoInserimentoNewsParam.Value = 0
                AbilitatoInserimentoNewsParam.DbType = DbType.Boolean
                CommandSql.Parameters.Add(AbilitatoInserimentoNewsParam)


                AbilitatoInserimentoDocumentiParam = New SqlParameter

                AbilitatoInserimentoDocumentiParam.ParameterName = "@AbilitatoInserimentoDocumenti"
                AbilitatoInserimentoDocumentiParam.Value = 0
                AbilitatoInserimentoDocumentiParam.DbType = DbType.Boolean
                CommandSql.Parameters.Add(AbilitatoInserimentoDocumentiParam)

                'Apre la connessione, esegue il comando e chiude la connessione
                ConnectionSql.Open()
                ' Try without Catch: a failed member insert ends the handler with the exception,
                ' skipping the remaining members and the whole manager chain, so no Stanze row is
                ' written.
                Try
                    CommandSql.ExecuteNonQuery()
                Finally
                    ConnectionSql.Close()
                End Try

            End If

        Next

        ' The manager steps call the next one only after their own insert succeeds (UtentiStanze
        ' row, then mailing lists, then Stanze), while failed member mailing-list rows are logged
        ' and skipped; so the room reaches Stanze last, and not at all if a manager step fails.
        InsertAdministratorRoom(DropDownListResponsabileDellaStanza.SelectedValue)


    End Sub

    ''' <summary>
    ''' Adds the manager's UtentiStanze row with role "AdministratorRoom" and all three posting
    ''' flags set, then calls InsertMailingList inside the same Try.
    ''' </summary>
    Sub InsertAdministratorRoom(ByVal UsernameAdministratorRoom As String)

        'Istanza l'oggetto-connessione sulla stringa di connessione
        Dim ConnectionSql As IDbConnection
        ConnectionSql = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim QueryString As String
        QueryString = "INSERT INTO [UtentiStanze] ([UsernameUtente], [Stanza], [RuoloLorleNo], [AbilitatoInserimentoEventi], " _
        & " [AbilitatoInserimentoNews], [AbilitatoInserimentoDocumenti])" _
        & " VALUES (@UsernameUtente, @Stanza, @RuoloLorleNo, " _
        & " @AbilitatoInserimentoEventi, @AbilitatoInserimentoNews, @AbilitatoInserimentoDocumenti)"

        Dim CommandSql As IDbCommand
        CommandSql = New SqlCommand(QueryString)
        CommandSql.CommandText = QueryString
        CommandSql.Connection = ConnectionSql

        Dim AbilitatoInserimentoEventiParam As IDBDataParameter
        AbilitatoInserimentoEventiParam = New SqlParameter

        Dim AbilitatoInserimentoNewsParam As IDBDataParameter
        AbilitatoInserimentoNewsParam = New SqlParameter

        Dim AbilitatoInserimentoDocumentiParam As IDBDataParameter
        AbilitatoInserimentoDocumentiParam = New SqlParameter

        Dim UsernameUtenteParam As IDBDataParameter
        UsernameUtenteParam = New SqlParameter

        UsernameUtenteParam.ParameterName = "@UsernameUtente"
        UsernameUtenteParam.Value = UsernameAdministratorRoom
        UsernameUtenteParam.DbType = DbType.String
        CommandSql.Parameters.Add(UsernameUtenteParam)

        Dim StanzaParam As IDBDataParameter
        StanzaParam = New SqlParameter

        StanzaParam.ParameterName = "@Stanza"
        StanzaParam.Value = Server.HtmlEncode(Trim(TextBoxNomeStanza.Text))
        StanzaParam.DbType = DbType.String
        CommandSql.Parameters.Add(StanzaParam)

        Dim ruoloLorleNoUtenteParam As IDBDataParameter
        ruoloLorleNoUtenteParam = New SqlParameter

        ruoloLorleNoUtenteParam.ParameterName = "@RuoloLorleNo"
        ruoloLorleNoUtenteParam.Value = "AdministratorRoom"
        ruoloLorleNoUtenteParam.DbType = DbType.String
        CommandSql.Parameters.Add(ruoloLorleNoUtenteParam)

        AbilitatoInserimentoEventiParam.ParameterName = "@AbilitatoInserimentoEventi"
        ' DbType.Boolean sends 1 as true for each of the three flags.
        AbilitatoInserimentoEventiParam.Value = 1
        AbilitatoInserimentoEventiParam.DbType = DbType.Boolean
        CommandSql.Parameters.Add(AbilitatoInserimentoEventiParam)

        AbilitatoInserimentoNewsParam.ParameterName = "@AbilitatoInserimentoNews"
        AbilitatoInserimentoNewsParam.Value = 1
        AbilitatoInserimentoNewsParam.DbType = DbType.Boolean
        CommandSql.Parameters.Add(AbilitatoInserimentoNewsParam)

        AbilitatoInserimentoDocumentiParam.ParameterName = "@AbilitatoInserimentoDocumenti"
        AbilitatoInserimentoDocumentiParam.Value = 1
        AbilitatoInserimentoDocumentiParam.DbType = DbType.Boolean
        CommandSql.Parameters.Add(AbilitatoInserimentoDocumentiParam)

        ' This connection stays open while the rest of the chain runs inside the Try, so three
        ' connections are open at once by the time InsertStanza executes.
        ConnectionSql.Open()
        Try
            CommandSql.ExecuteNonQuery()
            ' Called only if the insert above succeeded; the name goes through the same
            ' trim-and-encode, so the membership, mailing-list and room rows share one key.
            InsertMailingList(Server.HtmlEncode(Trim(TextBoxNomeStanza.Text)))

        Catch ex As Exception
            Dim MyError As HandlingError
            MyError = New HandlingError
            ' Exceptions from later steps that they do not catch themselves also land here, and
            ' nothing further in the chain runs.
            MyError.ErrorToHandle(ex)
        Finally
            ConnectionSql.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Adds each checked user but the manager to the room's mailing list with ListaPubblica 0 and
    ''' Attivo 1, then adds the manager.
    ''' </summary>
    Sub InsertMailingList(ByVal NomeStanza As String)
        'Istanza l'oggetto-Command, definisce la stringa SqlCommand da eseguire
        'e popola i Paramenti

        Dim ElementoLista As ListItem
        Dim CommandSql As IDbCommand
        Dim ConnectionSql As IDbConnection
        Dim QueryString As String

        ' costruisce il parametro per la Tabella [UtentiMailingList]
        Dim UsernameUtenteParam As IDBDataParameter
        Dim MailingListStanzaParam As IDBDataParameter

        For Each ElementoLista In CheckBoxListUtenti.Items

            ' The manager is skipped here for the same reason as in ButtonCreazioneDefinitiva and
            ' is added by InsertAdministratorRoomInMailingList after the loop.
            If ElementoLista.Selected AndAlso ElementoLista.Value <> DropDownListResponsabileDellaStanza.SelectedValue Then

                'Istanza l'oggetto-connessione sulla stringa di connessione
                ConnectionSql = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

                'inserisce la Nuova Mailing List nella Tabella [UtentiMailingList]
                QueryString = "INSERT INTO [UtentiMailingList] ([Username], [MailingListStanza], " _
                        & "[ListaPubblica], [Attivo]) " _
                        & "VALUES (@Username, @MailingListStanza, 0, 1)"

                CommandSql = New SqlCommand(QueryString)
                CommandSql.CommandText = QueryString
                CommandSql.Connection = ConnectionSql

                UsernameUtenteParam = New SqlParameter

                UsernameUtenteParam.ParameterName = "@Username"
                UsernameUtenteParam.Value = ElementoLista.Value
                UsernameUtenteParam.DbType = DbType.String
                CommandSql.Parameters.Add(UsernameUtenteParam)

                MailingListStanzaParam = New SqlParameter

                MailingListStanzaParam.ParameterName = "@MailingListStanza"
                MailingListStanzaParam.Value = NomeStanza
                MailingListStanzaParam.DbType = DbType.String
                CommandSql.Parameters.Add(MailingListStanzaParam)

                'Apre la connessione, esegue il comando e chiude la connessione
                ConnectionSql.Open()
                Try
                    CommandSql.ExecuteNonQuery()
                Catch ex As Exception
                    Dim MyError As HandlingError
                    MyError = New HandlingError
                    ' A failed row is handed to HandlingError and the loop goes on with the next
                    ' member; e.g. if B fails, A and C still get their rows.
                    MyError.ErrorToHandle(ex)
                Finally
                    ConnectionSql.Close()
                End Try

            End If

        Next

        ' Runs after the loop whatever happened to individual members, so the manager's row and
        ' the Stanze row do not depend on the member inserts.
        InsertAdministratorRoomInMailingList(DropDownListResponsabileDellaStanza.SelectedValue, NomeStanza)

    End Sub

    ''' <summary>
    ''' Inserts the manager's mailing-list row with the same fixed values as the members, then
    ''' writes the room itself only if that insert succeeds.
    ''' </summary>
    Private Sub InsertAdministratorRoomInMailingList(ByVal NomeResponsabile As String, ByVal NomeStanza As String)

        'Istanza l'oggetto-Command, definisce la stringa SqlCommand da eseguire
        'e popola i Paramenti

        Dim CommandSql As IDbCommand
        Dim ConnectionSql As IDbConnection
        Dim QueryString As String

        ' costruisce il parametro per la Tabella [UtentiMailingList]
        Dim UsernameUtenteParam As IDBDataParameter
        Dim MailingListStanzaParam As IDBDataParameter

        'Istanza l'oggetto-connessione sulla stringa di connessione
        ConnectionSql = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        'inserisce la Nuova Mailing List nella Tabella [UtentiMailingList]
        QueryString = "INSERT INTO [UtentiMailingList] ([Username], [MailingListStanza], " _
                & "[ListaPubblica], [Attivo]) " _
                & "VALUES (@Username, @MailingListStanza, 0, 1)"

        CommandSql = New SqlCommand(QueryString)
        CommandSql.CommandText = QueryString
        CommandSql.Connection = ConnectionSql


        UsernameUtenteParam = New SqlParameter

        UsernameUtenteParam.ParameterName = "@Username"
        UsernameUtenteParam.Value = NomeResponsabile
        UsernameUtenteParam.DbType = DbType.String
        CommandSql.Parameters.Add(UsernameUtenteParam)

        MailingListStanzaParam = New SqlParameter

        MailingListStanzaParam.ParameterName = "@MailingListStanza"
        MailingListStanzaParam.Value = NomeStanza
        MailingListStanzaParam.DbType = DbType.String
        CommandSql.Parameters.Add(MailingListStanzaParam)

        'Apre la connessione, esegue il comando e chiude la connessione
        ConnectionSql.Open()
        Try
            CommandSql.ExecuteNonQuery()

            ' The name is rebuilt from the text box rather than taken from NomeStanza; both come
            ' from the same trim-and-encode, so they are equal.
            InsertStanza(Server.HtmlEncode(Trim(TextBoxNomeStanza.Text)))

        Catch ex As Exception
            Dim MyError As HandlingError
            MyError = New HandlingError
            MyError.ErrorToHandle(ex)
        Finally
            ConnectionSql.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the Stanze row that ButtonCreaStanza searches: the encoded name as passed in, the
    ''' trimmed and encoded description and welcome message, and the drop-down's Username as
    ''' manager; nothing is called after it.
    ''' </summary>
    Private Sub InsertStanza(ByVal NomeStanza As String)

        'Istanza l'oggetto-connessione sulla stringa di connessione
        Dim ConnectionSql As IDbConnection
        ConnectionSql = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        'inserisce la Nuova Stanza nella Tabella Stanze
        Dim QueryString As String
        QueryString = "INSERT INTO [Stanze] ([NomeStanza], [DescrizioneStanza], [MessaggioBenvenutoStanza], [UsernameResponsabileStanza])" _
        & " VALUES (@NomeStanza, @DescrizioneStanza, @MessaggioBenvenutoStanza, @UsernameResponsabileStanza)"

        Dim CommandSql As IDbCommand
        CommandSql = New SqlCommand(QueryString)
        CommandSql.CommandText = QueryString
        CommandSql.Connection = ConnectionSql

        'Dichiara i parametri da aggiungere al commandSql
        Dim DescrizioneStanzaParam As IDBDataParameter
        DescrizioneStanzaParam = New SqlParameter

        Dim MessaggioBenvenutoParam As IDBDataParameter
        MessaggioBenvenutoParam = New SqlParameter

        Dim NomeStanzaParam As IDBDataParameter
        NomeStanzaParam = New SqlParameter

        Dim UsernameAdministratorParam As IDBDataParameter
        UsernameAdministratorParam = New SqlParameter

        NomeStanzaParam.ParameterName = "@NomeStanza"
        NomeStanzaParam.Value = NomeStanza
        NomeStanzaParam.DbType = DbType.String
        CommandSql.Parameters.Add(NomeStanzaParam)

        'Abbinda i Parametri dichiarati alle TextBox della pagina
        DescrizioneStanzaParam.ParameterName = "@DescrizioneStanza"
        DescrizioneStanzaParam.Value = Server.HtmlEncode(Trim(TextBoxDescrizioneStanza.Text))
        DescrizioneStanzaParam.DbType = DbType.String
        CommandSql.Parameters.Add(DescrizioneStanzaParam)

        MessaggioBenvenutoParam.ParameterName = "@MessaggioBenvenutoStanza"
        MessaggioBenvenutoParam.Value = Server.HtmlEncode(Trim(TextBoxMessaggioBenvenuto.Text))
        MessaggioBenvenutoParam.DbType = DbType.String
        CommandSql.Parameters.Add(MessaggioBenvenutoParam)

        UsernameAdministratorParam.ParameterName = "@UsernameResponsabileStanza"
        UsernameAdministratorParam.Value = DropDownListResponsabileDellaStanza.SelectedValue
        UsernameAdministratorParam.DbType = DbType.String
        CommandSql.Parameters.Add(UsernameAdministratorParam)

        ' Open sits outside the Try, so a failure to connect here is caught one level up by the
        ' handler in InsertAdministratorRoomInMailingList.
        ConnectionSql.Open()
        Try
            CommandSql.ExecuteNonQuery()

        Catch ex As Exception
            Dim MyError As HandlingError
            MyError = New HandlingError
            MyError.ErrorToHandle(ex)
        Finally
            ConnectionSql.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Skips the database entirely: the three typed values are kept in session, trimmed and
    ''' HTML-encoded in the same form the inserts use, for CreateUsersForRoom.aspx;
    ''' ButtonCancellazioneModulo removes these same three keys.
    ''' </summary>
    Private Sub ButtonCreaNuoviUtenti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCreaNuoviUtenti.Click

        Session("DescrizioneStanza") = Server.HtmlEncode(Trim(TextBoxDescrizioneStanza.Text))
        Session("MessaggioBenvenuto") = Server.HtmlEncode(Trim(TextBoxMessaggioBenvenuto.Text))
        Session("NomeStanza") = Server.HtmlEncode(Trim(TextBoxNomeStanza.Text))
        ' No name check against Stanze runs before this hand-off, unlike the ButtonCreaStanza
        ' path.
        Response.Redirect("CreateUsersForRoom.aspx")

    End Sub

    ''' <summary>
    ''' Moves from the first panel to the form panel.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Pannello1.Visible = False
        Pannello2.Visible = True

    End Sub

    ''' <summary>
    ''' Leaves the confirmation panel shown by ButtonCreaStanza and returns to the form, e.g. to
    ''' change the name or members before confirming.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        Pannello2.Visible = True
        PanelTestoControllo.Visible = False

    End Sub

End Class
