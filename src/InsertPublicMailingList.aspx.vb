Imports System.Configuration
Imports System.Web.Mail.MailMessage

''' <summary>
''' Page for subscribing to the public mailing list in two steps: ButtonInserimentoUtente_Click
''' validates the form and the captcha, then swaps the entry panel for a review panel;
''' ButtonInserimentoDefinitivo_Click checks the database for the address and, if no row is found,
''' SendMailUser emails a confirmation link instead of storing anything here.
''' </summary>
Public Class InsertPublicMailingList
    Inherits System.Web.UI.Page

    'Utilizzo quest'interfaccia per inserire inserire solo userName

#Region " Codice generato da Progettazione Web Form "

    ''' <summary>
    ''' Label2 is the captcha-failure message: shown when CaptchaControl1 rejects the user and
    ''' hidden again once it accepts.
    ''' </summary>
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents TextBoxRuoloAzienda As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxAzienda As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxUsername As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' CustomValidator1 is handled by CustomValidator1_ServerValidate, so Page.IsValid stays False
    ''' until the Consenso checkbox is ticked.
    ''' </summary>
    Protected WithEvents CustomValidator1 As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents ButtonInserimentoUtente As System.Web.UI.WebControls.Button
    Protected WithEvents TextBoxCognome As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxNome As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents LabelPresentazione As System.Web.UI.WebControls.Label
    Protected WithEvents LabelRuoloAziendaRiferimento As System.Web.UI.WebControls.Label
    Protected WithEvents RegularExpressionValidatorUsername As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents RequiredFieldValidatorAzienda As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents RequiredFieldValidatorRuoloAzienda As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents LabelNome As System.Web.UI.WebControls.Label
    Protected WithEvents LabelCognome As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidatorCognome As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RegularExpressionValidatorNome As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents RegularexpressionvalidatorCognome As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents LabelUsername As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidatorNome As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidatorUsername As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CaptchaControl1 As WebControlCaptcha.CaptchaControl
    Protected WithEvents LabelTelefono As System.Web.UI.WebControls.Label
    Protected WithEvents CaptchaControl1ID As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents TextBoxTelefono As System.Web.UI.WebControls.TextBox
    Protected WithEvents LabelAziendadiRiferimento As System.Web.UI.WebControls.Label
    Protected WithEvents ButtonInserimentoDefinitivo As System.Web.UI.WebControls.Button
    Protected WithEvents RegularExpressionValidatorSecondoTelefono As System.Web.UI.WebControls.RegularExpressionValidator
    ''' <summary>
    ''' PanelTestoInserimento and PanelTestoControllo are always toggled as a pair, one visible and
    ''' the other hidden: the entry view and the review view.
    ''' </summary>
    Protected WithEvents PanelTestoInserimento As System.Web.UI.WebControls.Panel
    Protected WithEvents RequiredFieldValidatorTelefono As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ButtonCancellazione As System.Web.UI.WebControls.Button
    Protected WithEvents LabelCellulare As System.Web.UI.WebControls.Label
    Protected WithEvents PanelTestoControllo As System.Web.UI.WebControls.Panel
    Protected WithEvents ButtonModifica As System.Web.UI.WebControls.Button
    Protected WithEvents TextBoxCellulare As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidatorCellulare As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RegularExpressionValidatorTelefono As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents Consenso As System.Web.UI.WebControls.CheckBox

    'La dichiarazione seguente è richiesta da Progettazione Web Form.
    Private designerPlaceholderDeclaration As System.Object

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo seguente è richiesto da Progettazione Web Form
        'Non modificarlo nell'editor del codice.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The focus script is registered on every request, postbacks included, so the first-name box
    ''' regains focus after each round trip.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice utente necessario per la pagina contenitrice.

        Page.RegisterStartupScript("SetFocus", "<script>document.getElementById('" & TextBoxNome.ClientID & "').focus();</script>")

    End Sub

    ''' <summary>
    ''' Runs on the server during page validation; the result simply mirrors the consent checkbox,
    ''' with no check on the text fields.
    ''' </summary>
    Public Sub CustomValidator1_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles CustomValidator1.ServerValidate
        args.IsValid = Consenso.Checked
    End Sub

    ''' <summary>
    ''' Page.IsValid covers the required-field, regular-expression and consent validators; the
    ''' captcha is checked separately only after they pass, so a form with an empty field never
    ''' reaches the captcha test.
    ''' </summary>
    Private Sub ButtonInserimentoUtente_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInserimentoUtente.Click
        If Not Page.IsValid Then Exit Sub

        'Uso il controllo antispam
        If (CaptchaControl1.UserValidated) Then

            ' Switching panels is the only effect of this step; no query runs and no mail is sent
            ' until ButtonInserimentoDefinitivo is clicked.
            PanelTestoInserimento.visible = False
            PanelTestoControllo.visible = True
            Label2.Visible = False

        Else

            'There was a problem
            Label2.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Looks up the trimmed username among rows flagged as public list (ListaPubblica = 1); if none
    ''' matches, SendMailUser sends the confirmation mail, otherwise the browser shows an "already
    ''' subscribed" alert.
    ''' </summary>
    Private Sub ButtonInserimentoDefinitivo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInserimentoDefinitivo.Click

        Dim strConnessione As String = ConfigurationSettings.AppSettings("strConnessione")
        Dim strSQL As String
        Dim objRead As IDataReader
        Dim objCommand As IDbCommand
        Dim objConn As IDbConnection
        Dim UtenteToInsert As Object

        objConn = New SqlClient.SqlConnection(strConnessione)

        strSQL = "SELECT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE (([UtentiMailingList].[Username] = @Username) AND ([UtentiMailingList].[ListaPubblica] = @ListaPubblica))"

        'Verifico prima se l'utente è già inserito nella MailingList
        'crea i parametri
        Dim ListaPubblica As Data.IDataParameter = New data.SqlClient.sqlparameter
        Dim Username As Data.IDataParameter = New data.SqlClient.sqlparameter

        ' The command is parameterised, so the typed address is passed as a value and is never
        ' spliced into the SQL text.
        objCommand = New SqlClient.SqlCommand
        objCommand.CommandText = strSQL
        objCommand.Connection = objConn

        'imposta il parametro username
        Username.ParameterName = "@Username"
        Username.Value = (Trim(TextBoxUsername.Text))
        Username.DbType = DbType.String
        objCommand.Parameters.Add(Username)

        'imposta il parametro ListaPubblica (cioè =1)
        ListaPubblica.ParameterName = "@ListaPubblica"
        ' A value of 1 typed as Byte restricts the check to the public list, so an address present
        ' only with another ListaPubblica value counts as not subscribed.
        ListaPubblica.Value = 1
        ListaPubblica.DbType = DbType.Byte
        objCommand.Parameters.Add(ListaPubblica)

        ' objConn.open indica di aprire una connessione anche lato db (con il comando sopra era solo un'operazione in RAM)
        objConn.Open()
        ' With CommandBehavior.CloseConnection, closing objRead below also closes objConn, so the
        ' connection needs no separate Close.
        objRead = objCommand.ExecuteReader(CommandBehavior.CloseConnection)

        ' Each matching row overwrites UtenteToInsert, so after the loop it holds the last row's
        ' Username, or stays Nothing when no row matched.
        While objRead.Read
            UtenteToInsert = objRead.Item("Username")
        End While

        objRead.Close()

        ' The Object-to-String comparison is late bound, and in Visual Basic Nothing compares
        ' equal to "": for an address with no matching row, UtenteToInsert is Nothing, the test is
        ' True and the mail is sent.
        If UtenteToInsert = "" Then
            'Non risulta inserito
            SendMailUser(Trim(TextBoxUsername.Text))

        Else
            'Risulta già inserito
            Page.RegisterStartupScript("codice", "<script>alert('Sei già inserito nella Mailing List')</script>")

        End If

    End Sub

    ''' <summary>
    ''' Reads every value straight from the text boxes, builds a link to InsertMailingListFinal.aspx
    ''' carrying all the form fields plus a Firma value, and emails it as HTML to the address.
    ''' </summary>
    Sub SendMailUser(ByVal Username As String)

        'Dichiaro 
        Dim TestoDestinazione As String
        Dim CellulareUser As String
        Dim TelefonoUser As String
        Dim UsernameToInsert As String
        Dim NomeUser As String
        Dim CognomeUser As String
        Dim AziendaUser As String
        Dim RuoloAziendaUser As String

        ' The address is lowercased and every field trimmed; these same seven values go
        ' URL-encoded into the link's query string and, in the same order, to Firma, whose result
        ' is appended unencoded as the Firma parameter.
        UsernameToInsert = Trim(TextBoxUsername.Text.ToLower)
        NomeUser = Trim(TextBoxNome.Text)
        CognomeUser = Trim(TextBoxCognome.Text)
        TelefonoUser = Trim(TextBoxTelefono.Text)
        CellulareUser = Trim(TextBoxCellulare.Text)
        AziendaUser = Trim(TextBoxAzienda.Text)
        RuoloAziendaUser = Trim(TextBoxRuoloAzienda.Text)

        'Creo la Var Path che dovrà atterrare sull'objectWeb che immette l'user in libellomailinglist
        Dim Path As String = ConfigurationSettings.AppSettings("strPathHome") & "InsertMailingListFinal.aspx?UsernameToInsert=" & Server.UrlEncode(UsernameToInsert) & "&Nome=" & Server.UrlEncode(NomeUser) & "&Cognome=" & Server.UrlEncode(CognomeUser) & "&Telefono=" & Server.UrlEncode(TelefonoUser) & "&Cellulare=" & Server.UrlEncode(CellulareUser) & "&Azienda=" & Server.UrlEncode(AziendaUser) & "&RuoloAzienda=" & Server.UrlEncode(RuoloAziendaUser) & "&Firma=" & LorleNoNamespace.LorleNoClassLibrary.Firma(UsernameToInsert, NomeUser, CognomeUser, TelefonoUser, CellulareUser, AziendaUser, RuoloAziendaUser)

        'Creo la mail
        TestoDestinazione = ConfigurationSettings.AppSettings("TestoHeader")
        ' The name is HTML-encoded because the body is sent as HTML, so markup typed into the name
        ' field shows as text.
        TestoDestinazione = TestoDestinazione & "Benvenuto " & Server.HtmlEncode(Trim(TextBoxNome.Text)) & ",<br/>"
        TestoDestinazione = TestoDestinazione & "Per terminare tua iscrizione alla Mailing List LorleNo segui questo "
        ' The link is HTML-encoded for the attribute, so the & separators between query parameters
        ' become &amp; and the browser decodes them back when following it.
        TestoDestinazione = TestoDestinazione & "<a href=""" & Server.HtmlEncode(Path) & """>link</a><br/>"
        TestoDestinazione = TestoDestinazione & "<br/>" & ConfigurationSettings.AppSettings("TestoFooter")

        'Creo la mail con i vari misericordiosissimi elementi
        Dim MailToUser As New System.Web.Mail.MailMessage

        ' The recipient is the lowercased, trimmed address, the same form that was placed in the
        ' link.
        With MailToUser
            .To = Trim(TextBoxUsername.Text.ToLower)
            .From = "LorleNo@localhost"
            .Subject = "Benvenuto in LorleNo"
            .Body = TestoDestinazione
            ' Html format is needed for the anchor and <br/> tags in the body to render instead of
            ' appearing as raw text.
            .BodyFormat = System.Web.Mail.MailFormat.Html
            .Priority = System.Web.Mail.MailPriority.High
        End With

        ' SmtpServer is a shared setting on SmtpMail, read from configuration and set before each
        ' Send.
        System.Web.Mail.SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")

        Try
            ' On success, the alert is followed by a navigation of the top frame back to this
            ' page, so the form starts empty.
            System.Web.Mail.SmtpMail.Send(MailToUser)
            Page.RegisterStartupScript("codice", "<script>alert('Per terminare l\'iscrizione segui il link contenuto nella Mail che riceverai a breve');top.location.href = ""InsertPublicMailingList.aspx"";</script>")

        Catch Exc As Exception

            ' On failure the exception text is written into the response, and no alert or redirect
            ' is registered.
            Response.Write(Exc.ToString)

        End Try

    End Sub

    Private Sub ButtonCancellazione_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles ButtonCancellazione.Click

        ' The redirect issues a fresh request for the page, discarding every entered value and
        ' restoring the entry panel.
        Response.Redirect("InsertPublicMailingList.aspx")

    End Sub

    Private Sub ButtonModifica_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles ButtonModifica.Click

        ' Going back to the entry panel keeps the typed values, because the text boxes retain
        ' their contents across the postback.
        PanelTestoInserimento.visible = True
        PanelTestoControllo.visible = False

    End Sub

End Class
