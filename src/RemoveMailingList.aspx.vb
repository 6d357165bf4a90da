Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationSettings

''' <summary>
''' Removes an address from the mailing lists in two steps. The form mails a link signed for that
''' address, and opening that link deactivates the address.
''' </summary>
Public Class RemoveMailingList
    Inherits System.Web.UI.Page
#Region " Codice generato da Progettazione Web Form "

    'chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents UsernameToDelete As System.Web.UI.WebControls.TextBox
    Protected WithEvents RegularExpressionValidatorUsername As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label

    Private designerPlaceholderDeclaration As System.Object

    'NOTA: il passaggio successivo è richiesto da Progettazione Web Form.
    'Può essere modificata tramite Progettazione Web Form.  
    'Non modificarla nell'editor del codice.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'Inizio della generazione di codice richiesta da Progettazione Web Form
        InitializeComponent()
        'Fine della generazione di codice richiesta da Progettazione Web Form
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        'Solo il link firmato nella mail di SendMailUser cancella l'indirizzo che porta
        If Request.QueryString("UsernameToDelete") <> "" AndAlso LorleNoNamespace.LorleNoClassLibrary.FirmaValida(Request.QueryString("Firma"), Request.QueryString("UsernameToDelete")) Then
            ' The removal runs only when UsernameToDelete is non-empty and FirmaValida accepts the
            ' Firma value for that username. Any other request just shows the form.
            Call Remove(Request.QueryString("UsernameToDelete"))
            Exit Sub
        End If


    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Page.IsValid reflects the required and regular expression validators on the text box.
        ' When it is false no mail is sent. The address is lowercased first, so the link carries
        ' and signs the lowercase form.
        If Not Page.IsValid Then Exit Sub
        'mostra il codice per invio mail
            Call SendMailUser(UsernameToDelete.Text.ToLower)

    End Sub

    ''' <summary>
    ''' Firma is computed over the same Username that is placed in the link. When the link comes
    ''' back, Page_Load checks the signature against that value with FirmaValida.
    ''' </summary>
    Public Sub SendMailUser(ByVal Username As String)
        Dim strlink As String
        ' strPathHome is joined directly to the page name, so the configured value must end with a
        ' slash for the link to resolve.
        strlink = Configuration.ConfigurationSettings.AppSettings("strPathHome") & "RemoveMailingList.aspx?UsernameToDelete=" & System.Web.HttpUtility.UrlEncode(Username) & "&Firma=" & LorleNoNamespace.LorleNoClassLibrary.Firma(Username)

        ' The body is HTML, framed by the header and footer texts taken from configuration.
        Dim strTesto As String = Configuration.ConfigurationSettings.AppSettings("TestoHeader")
        strTesto = strTesto + "Gentile Utente,<br/>"
        strTesto = strTesto + "Per rimuovere la tua iscrizione alla Mailing List LorleNo segui questo "
        strTesto = strTesto + "<a href='" & strlink & "'>link</a><br/>"
        strTesto = strTesto + "<br/>" + Configuration.ConfigurationSettings.AppSettings("TestoFooter")

        'Creazione del messaggio
        Dim objMail As New System.Web.Mail.MailMessage
        With objMail
            ' The recipient is the text box value, trimmed and lowercased.
            .To = Trim(UsernameToDelete.Text.ToLower)
            .From = "LorleNo@localhost"
            .Subject = "Rimozione Mailing List LorleNo"
            .Body = strTesto
            .BodyFormat = Web.Mail.MailFormat.Html
            .Priority = Web.Mail.MailPriority.High
        End With
        'specifica il server smtp
        Web.Mail.SmtpMail.SmtpServer = Configuration.ConfigurationSettings.AppSettings("SMTPServer")
        'provo ad inviare la mail
        Try
            Web.Mail.SmtpMail.Send(objMail)
            ' This alert is registered only when Send returns. If it throws, the exception text is
            ' written to the response instead.
            Page.RegisterStartupScript("codice", "<script>alert('Per terminare la cancellazione segui il link contenuto nella Mail che riceverai a breve');</script>")

        Catch exc As Exception
            Response.Write(exc.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Deactivates rather than deletes. Attivo is set to 0 in UtentiPublicMailingList, then
    ''' RemoveAgain does the same in UtentiMailingList. A username missing from a table simply
    ''' updates no rows there.
    ''' </summary>
    Public Sub Remove(ByVal User As String)
        Dim cn As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSql As String = "UPDATE [UtentiPublicMailingList] SET [Attivo]=0 WHERE " & _
                                "([UtentiPublicMailingList].[Username] = @Username)"
        Dim cmd As IDbCommand = New SqlCommand
        Dim ParamUsername As IDataParameter
        cmd.CommandText = strSql
        cmd.Connection = cn
        ParamUsername = New SqlParameter

        ParamUsername.ParameterName = "@Username"
        ParamUsername.Value = User
        ParamUsername.DbType = DbType.String
        cmd.Parameters.Add(ParamUsername)
        ' The connection is opened before the Try. A failure to open therefore does not pass
        ' through HandlingError.
        cn.Open()

        Try

            cmd.ExecuteNonQuery()
            ' Called only after the first update succeeds. An exception there skips the second
            ' table entirely.
            Call RemoveAgain(User)

        Catch ex As Exception

            Dim objError As New HandlingError

            objError.ErrorToHandle(ex)

        Finally

            cn.Close()

        End Try

    End Sub
    ''' <summary>
    ''' Runs the same parameterized update against UtentiMailingList. It uses its own connection,
    ''' while the one in Remove is still open until Remove's Finally runs.
    ''' </summary>
    Public Sub RemoveAgain(ByVal User As String)
        Dim cn As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSql As String = "UPDATE [UtentiMailingList] SET [Attivo]=0 WHERE " & _
                                "([UtentiMailingList].[Username] = @Username)"
        Dim cmd As IDbCommand = New SqlCommand
        Dim ParamUsername As IDataParameter
        cmd.CommandText = strSql
        cmd.Connection = cn
        ParamUsername = New SqlParameter

        ParamUsername.ParameterName = "@Username"
        ParamUsername.Value = User
        ParamUsername.DbType = DbType.String
        cmd.Parameters.Add(ParamUsername)
        cn.Open()

        Try

            cmd.ExecuteNonQuery()
            ' The success alert is registered only here, after the second update. The redirect
            ' drops the query string, so the removal is not repeated by the next load.
            Page.RegisterStartupScript("codice", "<script>alert('La Cancellazione si è conclusa felicemente');top.location.href = ""RemoveMailingList.aspx""" & _
                                        ";</script>")

        Catch ex As Exception

            Dim objError As New HandlingError

            objError.ErrorToHandle(ex)

        Finally

            cn.Close()

        End Try

    End Sub
End Class
