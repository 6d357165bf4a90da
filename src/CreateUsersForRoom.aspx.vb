Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Mail
Imports System.Web.Security
Imports LorleNo.LorleNoNamespace
Imports LorleNo.LorleNoNamespace.LorleNoClassLibrary
Public Class CreateUsersForRoom
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The initializer runs for every new page instance, so each request gets a fresh value. On the
    ''' final insert request this value is both hashed into the Utenti row and sent in plain form by
    ''' mail or in the fallback alert. The two stay consistent because both uses happen within that
    ''' single request.
    ''' </summary>
    Dim RandomPassword as String = "Q"+ RandPw()

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents LabelPresentazione As System.Web.UI.WebControls.Label
    Protected WithEvents TextBoxNome As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxCognome As System.Web.UI.WebControls.TextBox
    Protected WithEvents ButtonInserimentoUtente As System.Web.UI.WebControls.Button
    Protected WithEvents CustomValidator1 As System.Web.UI.WebControls.CustomValidator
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
    Protected WithEvents TextBoxTelefono As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidatorTelefono As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents LabelCellulare As System.Web.UI.WebControls.Label
    Protected WithEvents TextBoxCellulare As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidatorCellulare As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RegularExpressionValidatorTelefono As System.Web.UI.WebControls.RegularExpressionValidator
    ''' <summary>
    ''' CustomValidator1 reads this checkbox, so the form passes validation only when it is ticked.
    ''' </summary>
    Protected WithEvents Consenso As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Its checked state becomes the ListaPubblica value, 1 or 0, of the mailing-list row written
    ''' by InsertMailingList.
    ''' </summary>
    Protected WithEvents CheckBoxMailListPubblica As System.Web.UI.WebControls.CheckBox
    Protected WithEvents RegularExpressionValidatorSecondoTelefono As System.Web.UI.WebControls.RegularExpressionValidator
    
    ''' <summary>
    ''' This panel and ShowContent are toggled in opposite directions. ButtonInserimentoUtente_Click
    ''' shows this one and hides ShowContent, and Button1_Click does the reverse.
    ''' </summary>
    Protected WithEvents PanelTestoControllo As System.Web.UI.WebControls.Panel
    Protected WithEvents ButtonInserimentoDefinitivo As System.Web.UI.WebControls.Button
    Protected WithEvents LabelTelefono As System.Web.UI.WebControls.Label
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents LabelAmministratore As System.Web.UI.WebControls.Label
    Protected WithEvents LabelNomeStanza As System.Web.UI.WebControls.Label
    Protected WithEvents ShowContent As System.Web.UI.WebControls.Panel
    Protected WithEvents LabelPresentazioneStanza As System.Web.UI.WebControls.Label

    'NOTA: la seguente dichiarazione è richiesta da Progettazione Web Form.
    'Non spostarla o rimuoverla.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo seguente è richiesto da Progettazione Web Form.
        'Non modificarlo nell'editor del codice.
        InitializeComponent()
        ' Session returns Object, and a missing entry is Nothing. In Visual Basic, Nothing = ""
        ' evaluates to True, so a missing administrator value signs the user out just like an
        ' empty one.
        If Session("AdministratorApplication") = "" Then
            FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' Redirect with the default end-response behaviour stops the page, so Page_Load and
            ' the button handlers never run for a user without the administrator session value.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' Every insert below reads the room from Session("NomeStanza"). Without it the user is sent
    ' back to CreateRoom.aspx before any label or button logic runs.
    If Session("NomeStanza") = "" then
        Response.Redirect("CreateRoom.aspx")
    End If
       LabelNomeStanza.Text = Session("NomeStanza")
       LabelPresentazioneStanza.Text = Session("NomeStanza")
       ' This is registered on every load, including postbacks, so focus returns to the first-name
       ' box each time the form is redrawn.
       Me.Page.RegisterStartupScript("SetFocus","<script>document.getElementById('" + TextBoxNome.ClientID + "').focus();</script>")

    End Sub

    Public Sub CustomValidator1_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles CustomValidator1.ServerValidate
        ' When the consent box is unchecked, Page.IsValid becomes False and
        ' ButtonInserimentoUtente_Click stops before showing the confirmation panel.
        args.IsValid = Consenso.Checked
    End Sub
    Private Sub ButtonInserimentoUtente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInserimentoUtente.Click
        ' Page.IsValid reflects all validators on the page, including the required-field,
        ' regular-expression and consent checks. If any of them fails, the form stays as it is.
        If Not Page.IsValid Then Exit Sub

        ShowContent.Visible = False
        PanelTestoControllo.Visible = True
    End Sub

    ''' <summary>
    ''' This is the final step of the two-click flow. It first looks for an existing Utenti row with
    ''' the typed username. Only if none is found does it start the chain of inserts that ends with
    ''' the welcome mail.
    ''' </summary>
    Private Sub ButtonInserimentoDefinitivo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInserimentoDefinitivo.Click
        Dim MioConnection As IDbConnection = New SqlConnection((ConfigurationSettings.AppSettings("strConnessione")))

        Dim SelQuery As String = "SELECT [Utenti].[Username] FROM [Utenti] WHERE ([Utenti].[Username] = @Username)"
        Dim SelCommand As IDbCommand = New SqlCommand
        SelCommand.CommandText = SelQuery
        SelCommand.Connection = MioConnection
        Dim SqlParamUserName As IDataParameter = New SqlParameter
        SqlParamUserName.ParameterName = "@Username"
        SqlParamUserName.Value = Trim(TextBoxUsername.Text)
        SqlParamUserName.DbType = DbType.StringFixedLength
        SelCommand.Parameters.Add(SqlParamUserName)
        MioConnection.Open()
        ' CloseConnection ties the connection's lifetime to the reader, so Result.Close below also
        ' closes MioConnection.
        Dim Result As IDataReader = SelCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Dim RetuUsername
        ' The loop keeps the last Username read. With no matching row, RetuUsername stays Nothing.
        While Result.Read()
            RetuUsername = Result("Username")
        End While
        Result.Close()
        ' Nothing <> "" evaluates to False in Visual Basic, so a username that was not found leads
        ' to the Else branch. A found one only shows an alert and inserts nothing.
        If RetuUsername <> "" then
            Me.Page.RegisterStartupScript("codice", "<script>alert('Esiste già un Utente con questo Username')</script>")
        Else
InserimentoDefinitivo(RetuUsername)
    End If

    End Sub
    ''' <summary>
    ''' This is the first link of a strictly ordered chain: the Utenti row, then UtentiStanze
    ''' through InsertUtentiStanza, then Stanze through InsertStanza, then UtentiMailingList through
    ''' InsertMailingList, then the welcome mail. Each step opens its own connection and calls the
    ''' next step inside its Try, so earlier connections stay open while later steps run. No
    ''' transaction spans the steps, so rows already written remain if a later step fails.
    ''' </summary>
    Public Sub InserimentoDefinitivo(ByVal User as String)
Dim objLorleNoClassLibrary As New LorleNoClassLibrary
        Dim MioConnection As IDbConnection = New SqlConnection((ConfigurationSettings.AppSettings("strConnessione")))
    Dim MioSqlCommand As IDbCommand
    Dim SqlParamTelefono, SqlParamNote, SqlParamUltimoInserimentoPassword, SqlParamRuoloAzienda, SqlParamUserName, SqlParamPassword, SqlParamNome, SqlParamCognome, SqlParamAzienda, SqlParamCellulare As IDataParameter

    ' Attivo is written as the literal 1, so the new user is active from creation.
    Dim MioQuery As String ="INSERT INTO [Utenti] ([Username], [Password], [Nome], [Cognome], [Telefono], [Cellulare], [Azienda], [RuoloAzienda], [Note], [UltimoInserimentoPassword], [Attivo]) VALUES " & _
                "(@Username, @Password, @Nome, @Cognome, @Telefono, @Cellulare, @Azienda, @RuoloAzienda, @Note, @UltimoInserimentoPassword, 1)"
    MioSqlCommand = New SqlCommand
    MioSqlCommand.CommandText = MioQuery
    MioSqlCommand.Connection = MioConnection
    SqlParamUserName = New SqlParameter
    SqlParamUserName.ParameterName = "@Username"
    ' The same trimmed, lowercased expression is recomputed in every later insert and in the mail
    ' recipient. It must stay identical everywhere for the rows to refer to the same user.
    SqlParamUserName.Value = Trim(TextBoxUsername.Text.ToLower)
    SqlParamUserName.DbType = DbType.String
    MioSqlCommand.Parameters.Add(SqlParamUserName)
    SqlParamPassword = New SqlParameter
    SqlParamPassword.ParameterName = "@Password"
    ' Only the hash of RandomPassword is stored. The plain value exists solely in the page field
    ' and in the mail or alert produced by SendMailUser.
    SqlParamPassword.Value = LorleNoClassLibrary.HashPassword(RandomPassword)
    SqlParamPassword.DbType = DbType.StringFixedLength
    MioSqlCommand.Parameters.Add(SqlParamPassword)
    SqlParamNome = New SqlParameter
    SqlParamNome.ParameterName = "@Nome"
    ' Both name fields pass through the library instance's UpperCaseFirst before storage, while
    ' phone, company, role and notes are stored as typed.
    SqlParamNome.Value = objLorleNoClassLibrary.UpperCaseFirst(TextBoxNome.Text)
    SqlParamNome.DbType = DbType.StringFixedLength
    MioSqlCommand.Parameters.Add(SqlParamNome)
    SqlParamCognome = New SqlParameter
    SqlParamCognome.ParameterName = "@Cognome"
    SqlParamCognome.Value = objLorleNoClassLibrary.UpperCaseFirst(TextBoxCognome.Text)
    SqlParamCognome.DbType = DbType.StringFixedLength
    MioSqlCommand.Parameters.Add(SqlParamCognome)
    SqlParamTelefono = New SqlParameter
        SqlParamTelefono.ParameterName = "@Telefono"
        SqlParamTelefono.Value = TextBoxTelefono.Text
        SqlParamTelefono.DbType = DbType.StringFixedLength
        MioSqlCommand.Parameters.Add(SqlParamTelefono)
    SqlParamCellulare = New SqlParameter
        SqlParamCellulare.ParameterName = "@Cellulare"
        SqlParamCellulare.Value = TextBoxCellulare.Text
        SqlParamCellulare.DbType = DbType.StringFixedLength
        MioSqlCommand.Parameters.Add(SqlParamCellulare)
        SqlParamAzienda = New SqlParameter
        SqlParamAzienda.ParameterName = "@Azienda"
        SqlParamAzienda.Value = TextBoxAzienda.Text
        SqlParamAzienda.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamAzienda)
        SqlParamRuoloAzienda = New SqlParameter
        SqlParamRuoloAzienda.ParameterName = "@RuoloAzienda"
        SqlParamRuoloAzienda.Value = TextBoxRuoloAzienda.Text
        SqlParamRuoloAzienda.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamRuoloAzienda)
        SqlParamNote = New SqlParameter
        SqlParamNote.ParameterName = "@Note"
        SqlParamNote.Value = TextBoxNote.Text
        SqlParamNote.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamNote)
        SqlParamUltimoInserimentoPassword = New SqlParameter
        SqlParamUltimoInserimentoPassword.ParameterName = "@UltimoInserimentoPassword"
        ' The value is today's date at midnight as a short-date string. The DateTime DbType makes
        ' the provider convert it back to a date when the command runs.
        SqlParamUltimoInserimentoPassword.Value = Date.Today.ToShortDateString
        SqlParamUltimoInserimentoPassword.DbType = DbType.DateTime
        MioSqlCommand.Parameters.Add(SqlParamUltimoInserimentoPassword)
        MioConnection.Open()
    ' This Try has no Catch, so a failure of the Utenti insert propagates out of the click
    ' handler. The Finally still closes the connection.
    Try
        MioSqlCommand.ExecuteNonQuery()
        InsertUtentiStanza()

    Finally
        MioConnection.Close()
    End Try
    End Sub

    ''' <summary>
    ''' This method grants the new user the AdministratorRoom role in the session's room, with the
    ''' three enablement flags set to 1. The next link in the chain, InsertStanza, is then called
    ''' inside this method's Try.
    ''' </summary>
    Public Sub InsertUtentiStanza()
        Dim MioConnection As IDbConnection = New SqlConnection((ConfigurationSettings.AppSettings("strConnessione")))
        Dim MioSqlCommand As IDbCommand
        Dim SqlParamStanza, SqlParamUsernameUtente As IDataParameter
        Dim MioQuery As String ="INSERT INTO [UtentiStanze] ([UsernameUtente], [Stanza], [RuoloLorleNo], [AbilitatoInserimentoEventi], [AbilitatoInserimentoNews], [AbilitatoInserimentoDocumenti]) " & _
            "VALUES (@UsernameUtente, @Stanza, 'AdministratorRoom', 1, 1, 1)"
        MioSqlCommand = New SqlCommand
        MioSqlCommand.CommandText = MioQuery
        MioSqlCommand.Connection = MioConnection
        SqlParamUsernameUtente = New SqlParameter
        SqlParamUsernameUtente.ParameterName = "@UsernameUtente"
        SqlParamUsernameUtente.Value = Trim(TextBoxUsername.Text.ToLower)
        SqlParamUsernameUtente.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamUsernameUtente)
        SqlParamStanza = New SqlParameter
        SqlParamStanza.ParameterName = "@Stanza"
        SqlParamStanza.Value = Session("NomeStanza")
        SqlParamStanza.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamStanza)
        MioConnection.Open()
        Try
            MioSqlCommand.ExecuteNonQuery()
            InsertStanza("Pippo")
        Catch ex As Exception
            Dim Errore As New HandlingError
            Errore.ErrorToHandle(ex)
        Finally
            MioConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' This method creates the Stanze row from the three room values held in session. The new user
    ''' is named as the room's responsible username, so the room row is written only after its
    ''' administrator's Utenti and UtentiStanze rows exist.
    ''' </summary>
    Public Sub InsertStanza(ByVal Value as String)
        Dim MioConnection As IDbConnection = New SqlConnection((ConfigurationSettings.AppSettings("strConnessione")))
        Dim MioSqlCommand As IDbCommand
        Dim SqlParamDescrizioneStanza, SqlParamMessaggioBenvenutoStanza, SqlParamNomeStanza, SqlParamUsernameResponsabileStanza As IDataParameter

        Dim MioQuery As String = "INSERT INTO [Stanze] ([NomeStanza], [DescrizioneStanza], [MessaggioBenvenutoStanza], [UsernameResponsabileStanza]) " & _
                "VALUES (@NomeStanza, @DescrizioneStanza, @MessaggioBenvenutoStanza, @UsernameResponsabileStanza)"
        MioSqlCommand = New SqlCommand
        MioSqlCommand.CommandText = MioQuery
        MioSqlCommand.Connection = MioConnection
        SqlParamNomeStanza = New SqlParameter
        SqlParamNomeStanza.ParameterName = "@NomeStanza"
        ' The session keys NomeStanza, DescrizioneStanza and MessaggioBenvenuto must all be set
        ' before this step. A missing key reaches the parameter as Nothing.
        SqlParamNomeStanza.Value = Session("NomeStanza")
        SqlParamNomeStanza.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamNomeStanza)
        SqlParamDescrizioneStanza = New SqlParameter
        SqlParamDescrizioneStanza.ParameterName = "@DescrizioneStanza"
        SqlParamDescrizioneStanza.Value = Session("DescrizioneStanza")
        SqlParamDescrizioneStanza.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamDescrizioneStanza)
        SqlParamMessaggioBenvenutoStanza = New SqlParameter
        SqlParamMessaggioBenvenutoStanza.ParameterName = "@MessaggioBenvenutoStanza"
        SqlParamMessaggioBenvenutoStanza.Value = Session("MessaggioBenvenuto")
        SqlParamMessaggioBenvenutoStanza.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamMessaggioBenvenutoStanza)
        SqlParamUsernameResponsabileStanza = New SqlParameter
        SqlParamUsernameResponsabileStanza.ParameterName = "@UsernameResponsabileStanza"
        SqlParamUsernameResponsabileStanza.Value = Trim(TextBoxUsername.Text.ToLower)
        SqlParamUsernameResponsabileStanza.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamUsernameResponsabileStanza)
        MioConnection.Open()
        ' There is no Catch here, so an insert failure, or one from InsertMailingList that
        ' escapes, rises to the Catch in InsertUtentiStanza.
        Try
            MioSqlCommand.ExecuteNonQuery()
            InsertMailingList(Session("NomeStanza"))
        Finally
            MioConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' This method subscribes the new user to the mailing list named by value, which InsertStanza
    ''' passes as the session room name. It marks the subscription active and then sends the welcome
    ''' mail.
    ''' </summary>
    Private Sub InsertMailingList(ByVal value as String)
        Dim MioConnection As IDbConnection = New SqlConnection((ConfigurationSettings.AppSettings("strConnessione")))
        Dim MioSqlCommand As IDbCommand
        Dim SqlParamListaPubblica, SqlParamUsernameUtente, SqlParamMailingListStanza As IDataParameter
        Dim MioQuery As String = "INSERT INTO [UtentiMailingList] ([Username], [MailingListStanza], [ListaPubblica], [Attivo]) VALUES " & _
            "(@Username, @MailingListStanza, @ListaPubblica, 1)"
        MioSqlCommand = New SqlCommand
        MioSqlCommand.CommandText = MioQuery
        MioSqlCommand.Connection = MioConnection
        SqlParamUsernameUtente = New SqlParameter
        SqlParamUsernameUtente.ParameterName = "@Username"
        SqlParamUsernameUtente.Value = Trim(TextBoxUsername.Text.ToLower)
        SqlParamUsernameUtente.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamUsernameUtente)
        SqlParamMailingListStanza = New SqlParameter
        SqlParamMailingListStanza.ParameterName = "@MailingListStanza"
        SqlParamMailingListStanza.Value = value
        SqlParamMailingListStanza.DbType = DbType.String
        MioSqlCommand.Parameters.Add(SqlParamMailingListStanza)
        SqlParamListaPubblica = New SqlParameter
        SqlParamListaPubblica.ParameterName = "@ListaPubblica"
        ' IIf evaluates both branches and returns Object. Here both branches are constants, giving
        ' 1 when the checkbox is ticked and 0 otherwise, and the Boolean DbType maps these to true
        ' and false.
        SqlParamListaPubblica.Value = IIf(CheckBoxMailListPubblica.Checked = True, 1, 0)
        SqlParamListaPubblica.DbType = DbType.Boolean
        MioSqlCommand.Parameters.Add(SqlParamListaPubblica)
        MioConnection.Open()
        Try
            MioSqlCommand.ExecuteNonQuery()
            SendMailUser
        Catch ex As Exception
            Dim Errore As New HandlingError
            Errore.ErrorToHandle(ex)
        Finally
            MioConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' This method builds an HTML welcome message with the username and the plain RandomPassword
    ''' and sends it through System.Web.Mail. Whether or not sending succeeds, it registers a script
    ''' that alerts the administrator and moves the top window to the page for adding ordinary users
    ''' to the room.
    ''' </summary>
    Public Sub SendMailUser()
        Dim Corpo As String = ConfigurationSettings.AppSettings("TestoHeader")
        Dim strUrl As String
        ' The body is wrapped between the configured TestoHeader and TestoFooter texts. It
        ' includes a link to ModifyPassword.aspx under strPathHome.
        Corpo = Corpo & "Benvenuto " & TextBoxNome.Text & ",<br/> La tua Username è: " & Trim(TextBoxUsername.Text.ToLower) & "<br/> La tua Password è: " & RandomPassword & "<br/> Cambia immediatamente la Password "
        Corpo = Corpo & " seguendo questo <a href='" & ConfigurationSettings.AppSettings("strPathHome") & "ModifyPassword.aspx' >link</a><br/>"
        Corpo = Corpo & "<br/><br/>" & ConfigurationSettings.AppSettings("TestoFooter")

        Dim MyMail As New MailMessage
        With MyMail
            ' The lowercased username doubles as the recipient address, so a username that is not
            ' a mail address makes the send fail and triggers the fallback alert.
            .To = Trim(TextBoxUsername.Text.ToLower)
            .From = "LorleNo@localhost"
            .Subject = "Benvenuto in LorleNo"
            .Body = Corpo
            .BodyFormat = MailFormat.Html
            .Priority = MailPriority.High
        End With
        ' SmtpMail.SmtpServer is a shared setting, so this assignment applies to every send in the
        ' application from now on, not just this message.
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
        ' The room name is appended to the query string as is, for example "Vendite" gives
        ' CreatePlainUserForPlainRoom.aspx?Stanza=Vendite.
        strUrl = "CreatePlainUserForPlainRoom.aspx?Stanza=" & Convert.ToString(Session("NomeStanza"))


        Try
            SmtpMail.Send(MyMail)
            ' Both branches register under the key "codice", the same key used by the
            ' duplicate-username alert. Only one of these paths runs per request.
            Me.Page.RegisterStartupScript("codice", "<script>alert('L\'Utente con il ruolo di Amministratore della Stanza è stato inserito nella Stanza creata\nPopola ora la Stanza con nuovi Utenti clickando OK');top.location.href = "" " & strUrl & " "";</script>")
        Catch e As Exception
            ' When sending fails, the plain password is shown in the alert so the administrator
            ' can pass it on. This is the only other place it ever appears.
            Me.Page.RegisterStartupScript("codice", "<script>alert('L\'Utente con il ruolo di Amministratore della Stanza è stato inserito ma la mail non è stata inviata: comunicagli tu la Password " & RandomPassword & "\nPopola ora la Stanza con nuovi Utenti clickando OK');top.location.href = "" " & strUrl & " "";</script>")
        End Try
    End Sub

    ''' <summary>
    ''' This returns from the confirmation panel to the editable form without touching the database.
    ''' The values typed earlier remain in the text boxes.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ShowContent.Visible = True
        PanelTestoControllo.Visible = False

    End Sub

    ''' <summary>
    ''' This navigates straight to adding ordinary users for the session room. Nothing is inserted
    ''' by this page on that path.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Response.Redirect("CreatePlainUserForPlainRoom.aspx?Stanza=" & Convert.ToString(Session("NomeStanza")))
    End Sub
End Class
