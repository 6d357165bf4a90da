Imports LorleNo.LorleNoNamespace
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Configuration

''' <summary>
''' Code-behind for an administrator-only page that creates a user in two steps. A validated first
''' click shows a confirmation panel. The confirm click checks that the username is free and, for
''' the room-administrator role, that the room has no administrator yet. It then runs a chain of
''' calls: insert the user, link the user to a room with permission flags, add a mailing-list entry,
''' and mail the credentials. Each call in the chain runs only if the previous insert succeeded, and
''' nothing wraps the chain in a transaction, so rows already written stay in place when a later
''' step fails.
''' </summary>
Public Class User
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents LabelPresentazione As System.Web.UI.WebControls.Label
    Protected WithEvents TextBoxNome As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxCognome As System.Web.UI.WebControls.TextBox
    Protected WithEvents ButtonInserimentoUtente As System.Web.UI.WebControls.Button
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents CustomValidator1 As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents DropDownListStanze As System.Web.UI.WebControls.DropDownList
    Protected WithEvents LabelRuoloUtente As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Items 0, 1 and 2 of this list are read by position as the events, news and documents
    ''' permissions, so the list must keep at least three items in that order.
    ''' </summary>
    Protected WithEvents CheckBoxListPermessiUtente As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents TextBoxUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxAzienda As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxRuoloAzienda As System.Web.UI.WebControls.TextBox
    Protected WithEvents LabelAziendadiRiferimento As System.Web.UI.WebControls.Label
    Protected WithEvents LabelRuoloAziendaRiferimento As System.Web.UI.WebControls.Label
    Protected WithEvents RegularExpressionValidatorUsername As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents TextBoxNote As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidatorAzienda As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidatorRuoloAzienda As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidatorNote As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents LabelNome As System.Web.UI.WebControls.Label
    Protected WithEvents LabelCognome As System.Web.UI.WebControls.Label
    Protected WithEvents LabelNote As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidatorNome As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidatorCognome As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RegularExpressionValidatorNome As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents RegularexpressionvalidatorCognome As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents LabelUsername As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidatorUsername As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents LabelStanza As System.Web.UI.WebControls.Label
    Protected WithEvents LabelTelefono As System.Web.UI.WebControls.Label
    Protected WithEvents TextBoxTelefono As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidatorTelefono As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents LabelCellulare As System.Web.UI.WebControls.Label
    Protected WithEvents TextBoxCellulare As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidatorCellulare As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RegularExpressionValidatorTelefono As System.Web.UI.WebControls.RegularExpressionValidator
    ''' <summary>
    ''' Consent box whose checked state alone decides CustomValidator1, so the first submit button
    ''' cannot pass Page.IsValid while it is unchecked.
    ''' </summary>
    Protected WithEvents Consenso As System.Web.UI.WebControls.CheckBox
    Protected WithEvents DropDownListRuoloStanza As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidatorRuoloApplicazione As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CheckBoxMailListPubblica As System.Web.UI.WebControls.CheckBox
    Protected WithEvents RegularExpressionValidatorSecondoTelefono As System.Web.UI.WebControls.RegularExpressionValidator
    ''' <summary>
    ''' PanelTestoControllo and ShowContent are toggled as a pair: the edit form shows in one state
    ''' and the confirmation text in the other.
    ''' </summary>
    Protected WithEvents PanelTestoControllo As System.Web.UI.WebControls.Panel
    Protected WithEvents ButtonInserimentoDefinitivo As System.Web.UI.WebControls.Button
    Protected WithEvents RequiredFieldValidatorStanze As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ShowContent As System.Web.UI.WebControls.Panel
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button

    'NOTA: la dichiarazione segnaposto che segue è richiesta da Progettazione Web Form.
    'Non spostarla o rimuoverla.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' ASP.NET builds a new page object for every request, so this initializer generates a fresh
    ''' password on each request, postbacks included. Within the confirming postback, the stored
    ''' hash, the mailed text and the fallback alert all read this one field, so they agree with
    ''' each other.
    ''' </summary>
    Dim RandomPassword As String = "Q" & LorleNoClassLibrary.RandPw()

    ''' <summary>
    ''' Runs before Load, so a request without an administrator session never reaches the page logic
    ''' below.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il codice della pagina utente è richiesto da Progettazione Web Form.
        'Non modificarlo nell'editor del codice.
        InitializeComponent()
        'controllo e modifica solo dall'Amministratore
        If (Session.Item("AdministratorApplication") = "") Then
            ' VB string comparison treats a missing session key (Nothing) as equal to the empty
            ' string, so both an absent and an empty AdministratorApplication value lead here.
            ' Response.Redirect then ends the response, and nothing after it runs for this
            ' request.
            System.Web.Security.FormsAuthentication.SignOut()   'si slogga
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If

    End Sub

''' <summary>
''' Load runs before the button and drop-down event handlers. Any Enabled change those handlers make
''' to the permissions list therefore overrides the reset done here.
''' </summary>
Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    'Inserire qui il codice utente per inizializzare la pagina.
    If Not Page.IsPostBack Then
        ' Rooms are queried only on the first request; on postbacks the drop-down keeps its items
        ' and selection through view state.
        PopulateDropDownListStanze()
    End If

    ' The focus script is registered on every request, so the first-name box regains focus after
    ' each postback as well.
    Page.RegisterStartupScript("SetFocus", "<script>document.getElementById('" & TextBoxNome.ClientID & "').focus();</script>")
    ' Reset on every request. Only a role change to User or the Back button (Button1) re-enables
    ' the list later in the same request.
    CheckBoxListPermessiUtente.Enabled = False

End Sub

''' <summary>
''' Server-side check behind CustomValidator1: it is valid exactly when the consent checkbox is
''' ticked.
''' </summary>
Public Sub CustomValidator1_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles CustomValidator1.ServerValidate
    args.IsValid = Consenso.Checked
End Sub

''' <summary>
''' Binds every room name from the Stanze table to the room drop-down, using the name as both text
''' and value, and then appends a selected prompt item.
''' </summary>
Private Sub PopulateDropDownListStanze()
    'Dichiarazioni variabili connessione al database
    Dim cn As IDbConnection

    'Instanza della connessione al database utilizzando le impostazioni del web.config
    cn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

    'Dichiarazioni strutture che si occupano acceedere e prelevare i dati dal database
    Dim strSQLString As String
    Dim cmd As IDbCommand
    Dim da As IDbDataAdapter
    Dim ds As DataSet

    'Query
    strSQLString = "SELECT [Stanze].[NomeStanza] FROM [Stanze]"

    'Inizializzazione oggetti
    cmd = New SqlCommand

    'Comando
    cmd.CommandText = strSQLString

    'Connessione
    cmd.Connection = cn

    'Adattatore comando per prendere e fornire i dati dal database
    da = New SqlDataAdapter
    ' The adapter opens and closes the connection itself inside Fill when the connection is
    ' closed. Fill sits before the Try, so an error while querying is not routed to the error
    ' handler below.
    da.SelectCommand = cmd

    ds = New DataSet
    da.Fill(ds)
    Try
        DropDownListStanze.DataSource = ds.Tables(0)
        ' Columns("NomeStanza").ToString yields the column's name, so text and value are both
        ' bound to the NomeStanza field.
        DropDownListStanze.DataTextField = Server.HtmlDecode(ds.Tables(0).Columns("NomeStanza").ToString)
        DropDownListStanze.DataValueField = Server.HtmlDecode(ds.Tables(0).Columns("NomeStanza").ToString)
        DropDownListStanze.DataBind()

        'Aggiunta di un testo iniziale con spiegazione al pubblico nella Dropdownlist
        Dim Item As New ListItem
        ' The prompt item is added after DataBind, so it is the last entry, yet it is shown first
        ' because it is marked selected. Text and value are the same string.
        Item.Text = "Seleziona una Stanza"
        Item.Value = "Seleziona una Stanza"
        Item.Selected = True
        DropDownListStanze.Items.Add(Item)
    Catch ex As Exception
        'Instanziazione oggetto handling error per mandare l'errore a pagina specialistica e inviarlo tramite mail all'amministratore del sito
        Dim HandleError As New HandlingError
        ' Hands the exception to the shared error handler instead of letting it escape the page.
        HandleError.ErrorToHandle(ex)
    Finally
        cn.Close()
    End Try
End Sub

''' <summary>
''' First step of the two-step flow: nothing is written to the database here. If validation fails,
''' the edit form stays visible with the validator messages; otherwise the form is swapped for the
''' confirmation panel.
''' </summary>
Private Sub ButtonInserimentoUtente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInserimentoUtente.Click
    If Not Page.IsValid Then Exit Sub
    ShowContent.Visible = False
    PanelTestoControllo.Visible = True
    CheckBoxListPermessiUtente.Enabled = False
End Sub

''' <summary>
''' Second step: checks whether the username already exists before any insert. The value is trimmed
''' only, so "  mrossi " is looked up as "mrossi".
''' </summary>
Private Sub ButtonInserimentoDefinitivo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInserimentoDefinitivo.Click
        Dim cn As IDbConnection
        cn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim cmd As IDbCommand
        Dim dr As IDataReader
        Dim UsernameInstance As IDataParameter
        cmd = New SqlCommand
        Dim strSQLString As String
        strSQLString = "SELECT [Utenti].[Username] FROM [Utenti] WHERE ([Utenti].[Username] = @Username)"
        cmd.CommandText = strSQLString
        cmd.Connection = cn
        UsernameInstance = New SqlParameter
        UsernameInstance.ParameterName = "@Username"
        UsernameInstance.Value = Trim(TextBoxUsername.Text)
        UsernameInstance.DbType = DbType.StringFixedLength
        cmd.Parameters.Add(UsernameInstance)
        cn.Open()
        Dim Utente
        ' With CloseConnection, closing the reader also closes the connection, so no separate
        ' Close is needed on this path.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        ' Keeps the last Username read. When no row matches, Utente stays Nothing.
        While dr.Read
            Utente = dr.Item("Username")
        End While

        dr.Close()
        ' Nothing compares equal to "" here, so an unknown username takes the Else branch. Any
        ' found value shows the alert and stops the chain before any insert.
        If Utente <> "" Then
            Page.RegisterStartupScript("codice", "<script>alert('Esiste già un Utente con questo Username')</script>")
            ' Re-enabled so the administrator can adjust permissions after correcting the username
            ' without first changing the role.
            CheckBoxListPermessiUtente.Enabled = True
        Else
            CheckNoDuplicateAdmin(Utente)
        End If

End Sub

''' <summary>
''' Only the AdministratorRoom role triggers a lookup. Any other role goes straight to the insert,
''' so each room can hold at most one administrator inserted through this page.
''' </summary>
Sub CheckNoDuplicateAdmin(ByVal Username As String)
        Dim Admin As String
        If (DropDownListRuoloStanza.SelectedValue = "AdministratorRoom") Then
            Dim cn As IDbConnection
            cn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
            Dim cmd As IDbCommand
            Dim dr As IDataReader
            Dim StanzaInstance As IDataParameter
            cmd = New SqlCommand
            Dim strSQLString As String
            ' The role value is a literal in the SQL, and only the room name is passed as a
            ' parameter.
            strSQLString = "SELECT [UtentiStanze].[UsernameUtente] FROM [UtentiStanze] WHERE (([UtentiStanze].[RuoloLorleNo] = 'AdministratorRoom') AND ([UtentiStanze].[Stanza] = @Stanza))"
            cmd.CommandText = strSQLString
            cmd.Connection = cn
            StanzaInstance = New SqlParameter
            StanzaInstance.ParameterName = "@Stanza"
            ' The room is taken from the selected item's text, which equals its value because both
            ' were bound to NomeStanza.
            StanzaInstance.Value = DropDownListStanze.SelectedItem.Text
            StanzaInstance.DbType = DbType.String
            cmd.Parameters.Add(StanzaInstance)
            Try
                cn.Open()
                dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                While dr.Read
                    ' Admin stays Nothing when the room has no administrator, and Nothing <> "" is
                    ' False, so that case proceeds to the insert.
                    Admin = CStr(dr.Item("UsernameUtente"))
                End While

                dr.Close()
                If Admin <> "" Then
                    ' Reuses the "codice" script key. RegisterStartupScript keeps only the first
                    ' script registered under a key in a request, so at most one such alert
                    ' reaches the browser per request.
                    Page.RegisterStartupScript("codice", "<script>alert('Esiste già un Utente con il ruolo di Amministratore in questa Stanza')</script>")
                Else
                    InserimentoDefinitivo(Admin)
                End If
            Catch ex As Exception
                'Instanziazione oggetto handleerror per mandare l'errore a pagina specialistica e inviarlo tramite mail all'amministratore del sito
                Dim HandleError As New HandlingError
                HandleError.ErrorToHandle(ex)
            Finally
                cn.Close()
            End Try
        Else
            InserimentoDefinitivo(Admin)
        End If
    End Sub

    ''' <summary>
    ''' Writes the Utenti row and, on success, continues to the room link. The User argument is
    ''' passed along by both callers.
    ''' </summary>
    Public Sub InserimentoDefinitivo(ByVal User As String)
        Dim objLorleNoClassLibrary As New LorleNoClassLibrary
        Dim cn As IDbConnection

        'Rende obbligatoria la scelta delle aree di competenza agli Amministratori della stanza
        If (DropDownListRuoloStanza.SelectedValue = "AdministratorRoom") Then
            ' A room administrator always gets all three permissions, whatever was ticked.
            ' InsertUtentiStanza later reads these same three items, so it stores 1 for each flag.
            CheckBoxListPermessiUtente.Items.Item(0).Selected = True
            CheckBoxListPermessiUtente.Items.Item(1).Selected = True
            CheckBoxListPermessiUtente.Items.Item(2).Selected = True
        End If

        cn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        'Dichiarazioni strutture connessione al database per lavorare con i dati in tabelle
        Dim strSQLString As String
        Dim cmd As IDbCommand

        'Instanziazioni variabili da inserire nel database

        Dim UsernameInstance As IDataParameter
        Dim PasswordInstance As IDataParameter
        Dim NomeInstance As IDataParameter
        Dim CognomeInstance As IDataParameter
        Dim CellulareInstance As IDataParameter
        Dim TelefonoInstance As IDataParameter
        Dim AziendaInstance As IDataParameter
        Dim RuoloAziendaInstance As IDataParameter
        Dim NoteInstance As IDataParameter
        Dim UltimoInserimentoPasswordInstance As IDataParameter
        Dim AttivoInstance As IDataParameter

        'Valorizzazione query da eseguire e utilizzo del comando relativo nella connessione
        strSQLString = "INSERT INTO [Utenti] ([Username], [Password], [Nome], [Cognome], [Telefono], [Cellulare], [Azienda], [RuoloAzienda], [Note], [UltimoInserimentoPassword], [Attivo]) VALUES (@Username, @Password, @Nome, @Cognome, @Telefono, @Cellulare, @Azienda, @RuoloAzienda, @Note, @UltimoInserimentoPassword, @Attivo)"
        cmd = New SqlCommand
        cmd.CommandText = strSQLString
        cmd.Connection = cn

        'Instanziazioni valori da inserire normali e protetti e connessione
        UsernameInstance = New SqlParameter
        UsernameInstance.ParameterName = "@Username"
        ' Stored lower-cased and trimmed: "  MRossi " is saved as "mrossi". The room and
        ' mailing-list inserts and the mail recipient use the same transformation, so all of them
        ' carry the same key.
        UsernameInstance.Value = Trim(TextBoxUsername.Text.ToLower)
        UsernameInstance.DbType = DbType.String
        cmd.Parameters.Add(UsernameInstance)

        PasswordInstance = New SqlParameter
        PasswordInstance.ParameterName = "@Password"
        ' Only the hash of the generated password is stored; the plain text survives only in the
        ' page field for the mail or the fallback alert.
        PasswordInstance.Value = LorleNoClassLibrary.HashPassword(RandomPassword)
        PasswordInstance.DbType = DbType.StringFixedLength
        cmd.Parameters.Add(PasswordInstance)

        NomeInstance = New SqlParameter
        NomeInstance.ParameterName = "@Nome"
        ' First and last names are trimmed and passed through the library's UpperCaseFirst before
        ' storage.
        NomeInstance.Value = objLorleNoClassLibrary.UpperCaseFirst(Trim(TextBoxNome.Text))
        NomeInstance.DbType = DbType.StringFixedLength
        cmd.Parameters.Add(NomeInstance)

        CognomeInstance = New SqlParameter
        CognomeInstance.ParameterName = "@Cognome"
        CognomeInstance.Value = objLorleNoClassLibrary.UpperCaseFirst(Trim(TextBoxCognome.Text))
        CognomeInstance.DbType = DbType.StringFixedLength
        cmd.Parameters.Add(CognomeInstance)

        TelefonoInstance = New SqlParameter
        TelefonoInstance.ParameterName = "@Telefono"
        TelefonoInstance.Value = Trim(TextBoxTelefono.Text)
        TelefonoInstance.DbType = DbType.StringFixedLength
        cmd.Parameters.Add(TelefonoInstance)

        CellulareInstance = New SqlParameter
        CellulareInstance.ParameterName = "@Cellulare"
        CellulareInstance.Value = Trim(TextBoxCellulare.Text)
        CellulareInstance.DbType = DbType.StringFixedLength
        cmd.Parameters.Add(CellulareInstance)

        AziendaInstance = New SqlParameter
        AziendaInstance.ParameterName = "@Azienda"
        ' Free-text fields are HTML-encoded before trimming. A value like "A&B" is stored as
        ' "A&amp;B", so readers of these columns receive encoded text.
        AziendaInstance.Value = Trim(Server.HtmlEncode(TextBoxAzienda.Text))
        AziendaInstance.DbType = DbType.String
        cmd.Parameters.Add(AziendaInstance)

        RuoloAziendaInstance = New SqlParameter
        RuoloAziendaInstance.ParameterName = "@RuoloAzienda"
        RuoloAziendaInstance.Value = Trim(Server.HtmlEncode(TextBoxRuoloAzienda.Text))
        RuoloAziendaInstance.DbType = DbType.String
        cmd.Parameters.Add(RuoloAziendaInstance)

        NoteInstance = New SqlParameter
        NoteInstance.ParameterName = "@Note"
        NoteInstance.Value = Trim(Server.HtmlEncode(TextBoxNote.Text))
        NoteInstance.DbType = DbType.String
        cmd.Parameters.Add(NoteInstance)

        UltimoInserimentoPasswordInstance = New SqlParameter
        UltimoInserimentoPasswordInstance.ParameterName = "@UltimoInserimentoPassword"
        ' Today's date is sent as a short-date string typed as DateTime, so the provider parses it
        ' according to the current culture's date format.
        UltimoInserimentoPasswordInstance.Value = Date.Today.ToShortDateString
        UltimoInserimentoPasswordInstance.DbType = DbType.DateTime
        cmd.Parameters.Add(UltimoInserimentoPasswordInstance)

        AttivoInstance = New SqlParameter
        AttivoInstance.ParameterName = "@Attivo"
        ' New accounts are created active.
        AttivoInstance.Value = True
        AttivoInstance.DbType = DbType.Boolean
        cmd.Parameters.Add(AttivoInstance)


        'Tentativo di esecuzione del comando nella connessione con eventuale errore nel caso presentarsene uno.
        cn.Open()
        Try
            cmd.ExecuteNonQuery()
            ' The next insert runs while this connection is still open and uses its own
            ' connection. An error there is caught inside InsertUtentiStanza, so this Catch only
            ' sees failures of the Utenti insert itself.
            InsertUtentiStanza()
        Catch ex As Exception
            'Instanziazione oggetto handleerror per mandare l'errore a pagina specialistica e inviarlo tramite mail all'amministratore del sito
            Dim HandleError As New HandlingError
            HandleError.ErrorToHandle(ex)
        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Links the new user to the selected room with the chosen role and three permission flags,
    ''' then passes control to the mailing-list insert.
    ''' </summary>
    Sub InsertUtentiStanza()
        Dim cn As IDbConnection
        cn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        'Dichiarazioni variabili connessione al database
        Dim strSQLString As String
        Dim cmd As IDbCommand

        'Instanziazioni variabili da inserire nel database 
        Dim UsernameUtente As IDataParameter
        Dim Stanza As IDataParameter
        Dim RuoloApplicazione As IDataParameter
        Dim AbilitatoInserimentoEventi As IDataParameter
        Dim AbilitatoInserimentoNews As IDataParameter
        Dim AbilitatoInserimentoDocumenti As IDataParameter

        'Valorizzazione query da eseguire e utilizzo del comando relativo nella connessione
        strSQLString = "INSERT INTO [UtentiStanze] ([UsernameUtente], [Stanza], [RuoloLorleNo], [AbilitatoInserimentoEventi], [AbilitatoInserimentoNews], [AbilitatoInserimentoDocumenti] ) VALUES (@UsernameUtente, @Stanza, @RuoloLorleNo, @AbilitatoInserimentoEventi, @AbilitatoInserimentoNews, @AbilitatoInserimentoDocumenti)"
        cmd = New SqlCommand
        cmd.CommandText = strSQLString
        cmd.Connection = cn

        'Instanziazioni valori da inserire nel database 
        UsernameUtente = New SqlParameter
        UsernameUtente.ParameterName = "@UsernameUtente"
        UsernameUtente.Value = Trim(TextBoxUsername.Text.ToLower)
        UsernameUtente.DbType = DbType.String
        cmd.Parameters.Add(UsernameUtente)

        Stanza = New SqlParameter
        Stanza.ParameterName = "@Stanza"
        Stanza.Value = DropDownListStanze.SelectedItem.Text
        Stanza.DbType = DbType.String
        cmd.Parameters.Add(Stanza)

        RuoloApplicazione = New SqlParameter
        RuoloApplicazione.ParameterName = "@RuoloLorleNo"
        ' The role stored is the drop-down value, such as "User" or "AdministratorRoom", which are
        ' the values this page's own checks compare against.
        RuoloApplicazione.Value = DropDownListRuoloStanza.SelectedValue
        RuoloApplicazione.DbType = DbType.String
        cmd.Parameters.Add(RuoloApplicazione)

        AbilitatoInserimentoEventi = New SqlParameter
        AbilitatoInserimentoEventi.ParameterName = "@AbilitatoInserimentoEventi"
        ' IIf maps the checked state of item 0 to 1 or 0 for the Boolean column. Items 1 and 2
        ' below follow the same rule for news and documents.
        AbilitatoInserimentoEventi.Value = IIf(CheckBoxListPermessiUtente.Items.Item(0).Selected = True, 1, 0)
        AbilitatoInserimentoEventi.DbType = DbType.Boolean
        cmd.Parameters.Add(AbilitatoInserimentoEventi)

        AbilitatoInserimentoNews = New SqlParameter
        AbilitatoInserimentoNews.ParameterName = "@AbilitatoInserimentoNews"
        AbilitatoInserimentoNews.Value = IIf(CheckBoxListPermessiUtente.Items.Item(1).Selected = True, 1, 0)
        AbilitatoInserimentoNews.DbType = DbType.Boolean
        cmd.Parameters.Add(AbilitatoInserimentoNews)

        AbilitatoInserimentoDocumenti = New SqlParameter
        AbilitatoInserimentoDocumenti.ParameterName = "@AbilitatoInserimentoDocumenti"
        AbilitatoInserimentoDocumenti.Value = IIf(CheckBoxListPermessiUtente.Items.Item(2).Selected = True, 1, 0)
        AbilitatoInserimentoDocumenti.DbType = DbType.Boolean
        cmd.Parameters.Add(AbilitatoInserimentoDocumenti)

        'Tentativo di esecuzione del comando nella connessione con eventuale errore nel caso presentarsene uno.
        cn.Open()
        Try
            cmd.ExecuteNonQuery()
            ' Runs only after the link row is written, so a failed link insert leaves no
            ' mailing-list entry and sends no mail.
            InsertMailingList(DropDownListStanze.SelectedItem.ToString)
        Catch ex As Exception
            'Instanziazione oggetto handlingerror per mandare l'errore a pagina specialistica e inviarlo tramite mail all'amministratore del sito
            Dim HandleError As New HandlingError
            HandleError.ErrorToHandle(ex)
        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Subscribes the user to the selected room's mailing list, always active, and public or not
    ''' according to the checkbox.
    ''' </summary>
    Private Sub InsertMailingList(ByVal value As String)
        Dim cn As IDbConnection
        cn = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        'Dichiarazioni strutture che si occupano di accedere e prelevare i dati dal database
        Dim strSQLString As String
        Dim cmd As IDbCommand

        'Instanziazioni variabili da inserire nel database 
        Dim UsernameInstance As IDataParameter
        Dim MailingListStanzaInstance As IDataParameter
        Dim ListaPubblicaInstance As IDataParameter

        'Valorizzazione query da eseguire e utilizzo del comando relativo nella connessione
        strSQLString = "INSERT INTO [UtentiMailingList] ([Username], [MailingListStanza], [ListaPubblica], [Attivo]) VALUES (@Username, @MailingListStanza, @ListaPubblica, 1)"
        cmd = New SqlCommand
        cmd.CommandText = strSQLString
        cmd.Connection = cn

        'Instanziazioni valori da inserire nel database 
        UsernameInstance = New SqlParameter
        UsernameInstance.ParameterName = "@Username"
        UsernameInstance.Value = Trim(TextBoxUsername.Text.ToLower)
        UsernameInstance.DbType = DbType.String
        cmd.Parameters.Add(UsernameInstance)

        MailingListStanzaInstance = New SqlParameter
        MailingListStanzaInstance.ParameterName = "@MailingListStanza"
        ' The room name is read again from the drop-down; SelectedItem.ToString returns the item's
        ' text.
        MailingListStanzaInstance.Value = DropDownListStanze.SelectedItem.ToString
        MailingListStanzaInstance.DbType = DbType.String
        cmd.Parameters.Add(MailingListStanzaInstance)

        ListaPubblicaInstance = New SqlParameter
        ListaPubblicaInstance.ParameterName = "@ListaPubblica"
        ' Converted to 1 or 0 in the same way as the permission flags.
        ListaPubblicaInstance.Value = IIf(CheckBoxMailListPubblica.Checked = True, 1, 0)
        ListaPubblicaInstance.DbType = DbType.Boolean
        cmd.Parameters.Add(ListaPubblicaInstance)

        'Tentativo di esecuzione del comando nella connessione con eventuale errore nel caso presentarsene uno.
        cn.Open()
        Try
            cmd.ExecuteNonQuery()
            ' The mail is sent only after all three inserts have succeeded.
            SendMailUser(Trim(TextBoxUsername.Text.ToLower))
        Catch ex As Exception
            'Instanziazione oggetto handleerror per mandare l'errore a pagina specialistica e inviarlo tramite mail all'amministratore del sito
            Dim HandleError As New HandlingError
            HandleError.ErrorToHandle(ex)
        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sends the welcome mail with the username and the plain generated password. The outcome of
    ''' the send decides which alert is shown. Both alerts end by sending the top window back to
    ''' CreateUsers.aspx.
    ''' </summary>
    Public Sub SendMailUser(ByVal username As String)
        'Variabili di appoggio
        Dim ReadHeader As String = ConfigurationSettings.AppSettings("TestoHeader")
        Dim MessageUsername As System.Web.Mail.MailMessage
        Dim MailAddUsername As MailMessage
        'Creazione testo mail
        ReadHeader = ReadHeader & "Benvenuto " & Trim(TextBoxNome.Text) & ",<br/> La tua Username è: " & Trim(TextBoxUsername.Text.ToLower) & "<br/> La tua Password è: " & RandomPassword & "<br/> Cambia immediatamente la Password "
        ReadHeader = ReadHeader & " seguendo questo <a href='" + ConfigurationSettings.AppSettings("strPathHome") & "ModifyPassword.aspx' >link</a><br/>"
        ReadHeader = ReadHeader & "<br/><br/>" & ConfigurationSettings.AppSettings("TestoFooter")
        MessageUsername = New System.Web.Mail.MailMessage
        'Creazione mail
        MailAddUsername = MessageUsername
        ' The lower-cased username itself is the recipient address.
        MailAddUsername.To = username
        MailAddUsername.From = "LorleNo@localhost"
        MailAddUsername.Subject = "Benvenuto in LorleNo"
        MailAddUsername.Body = ReadHeader
        MailAddUsername.BodyFormat = MailFormat.Html
        MailAddUsername.Priority = MailPriority.High
        ' Clearing the alias does not affect the message, which is still held by MessageUsername
        ' and sent below.
        MailAddUsername = Nothing
        'Invio della mail
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
        Try
            SmtpMail.Send(MessageUsername)
            Page.RegisterStartupScript("codice", "<script>alert('L\'Utente è stato inserito');top.location.href = ""CreateUsers.aspx"";</script>")
        Catch ex As Exception
            ' If the send fails, the user row already exists, so the password is shown to the
            ' administrator to pass on by hand.
            Page.RegisterStartupScript("codice", "<script>alert('L\'Utente è stato inserito ma la mail non è stata inviata: comunicagli tu la Password " & RandomPassword & "');top.location.href = ""CreateUsers.aspx"";</script>")
        End Try
    End Sub

    ''' <summary>
    ''' Changing the role to User unlocks the permissions list and clears earlier ticks, so the
    ''' permissions start empty. Any other role locks the list, and for AdministratorRoom all three
    ''' items are forced on at insert time.
    ''' </summary>
    Private Sub DropDownListRuoloStanza_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListRuoloStanza.SelectedIndexChanged
        If (DropDownListRuoloStanza.SelectedValue = "User") Then
            CheckBoxListPermessiUtente.Enabled = True
            CheckBoxListPermessiUtente.ClearSelection()
        Else
            CheckBoxListPermessiUtente.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Back from the confirmation panel to the edit form. Re-enables the permissions list that
    ''' Page_Load disabled during this request.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ShowContent.Visible = True
        PanelTestoControllo.Visible = False
        CheckBoxListPermessiUtente.Enabled = True
    End Sub

    ''' <summary>
    ''' Abandons the form and returns to CreateUsers.aspx without writing anything.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Response.Redirect("CreateUsers.aspx")
    End Sub

End Class
