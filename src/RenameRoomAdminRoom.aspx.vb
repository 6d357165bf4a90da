' Lets a room administrator change the description and welcome message of the room named in
' Session("NomeStanzaAdminRoom"), then e-mails that room's active mailing-list subscribers.
' Page_Init turns away any request without an administrator session before anything else runs. On
' the first request, PopulateTextBoxes fills both text boxes from the Stanze row. On the confirmed
' button postback, Button1_Click writes them back and, only if the UPDATE raised no error, calls
' SendMailingListStanza. Errors in each step go to HandlingError instead of propagating.
Imports System.Data.SqlClient
Imports System.Web.Security
Imports System.Configuration

Public Class RenameRoomAdminRoom
    Inherits System.Web.UI.Page

    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidatorDescrizioneStanza As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidatorBenvenuto As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents TextBoxDescrizioneStanza As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxMessaggioBenvenuto As System.Web.UI.WebControls.TextBox
    Protected WithEvents LabelDescrizioneStanza As System.Web.UI.WebControls.Label
    Protected WithEvents LabelMessaggioBenvenuto As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Comma-terminated list of subscriber usernames built by SendMailingListStanza; it starts as
    ''' Nothing in each new page instance, so it holds only the names gathered in the current
    ''' request.
    ''' </summary>
    Dim MailUtenti As String
#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTA: l'istruzione seguente è richiesta da Progettazione Web Form.
    'Può essere modificata mediante Progettazione Web Form.  Non modificarla
    'nell'editor del codice.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo richiesto da Progettazione Web Form è così definito
        'Non modificarlo mediante l'editor del codice.
        InitializeComponent()

        ' A missing session value compares equal to "" in VB, so both absent and empty values end
        ' the login and send the user to the home page; Response.Redirect also ends the request
        ' here, so Page_Load does not run.
        If Session("AdministratorRoom") = "" Then
            FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice utente per inizializzare la pagina
        If Not Page.IsPostBack Then
            ' Filled only on the first request, so a postback keeps the values the user typed
            ' instead of overwriting them with the stored ones before Button1_Click reads them.
            PopulateTextBoxes(Convert.ToString(Session("NomeStanzaAdminRoom")))
        End If
        ' The browser confirm returns false when the user cancels, which stops the click from
        ' posting back, so Button1_Click runs only after confirmation.
        Button1.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")
    End Sub
    ''' <summary>
    ''' Loads the Stanze row matching Session("NomeStanzaAdminRoom") and copies its welcome message
    ''' and description into the text boxes.
    ''' </summary>
    Private Sub PopulateTextBoxes(ByVal NomeStanza As String)
        Dim myConnection As System.Data.IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim SQL As String = "SELECT [Stanze].[NomeStanza], [Stanze].[DescrizioneStanza], [Stanze].[MessaggioBenvenutoStanza] FROM [Stanze] WHERE ([Stanze].[NomeStanza] = @NomeStanza)"
        Dim myCommand As System.Data.IDbCommand = New SqlCommand
        myCommand.CommandText = SQL
        myCommand.Connection = myConnection
        Dim myParam1 As System.Data.IDataParameter = New SqlParameter()
        myParam1.ParameterName = "@NomeStanza"
        myParam1.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        myParam1.DbType = DbType.String
        myCommand.Parameters.Add(myParam1)
        Dim m_da As IDbDataAdapter = New SqlDataAdapter()
        m_da.SelectCommand = myCommand
        Dim ds As New DataSet()
        ' Fill opens and closes the connection itself when it is closed, so no explicit Open is
        ' needed before it.
        m_da.Fill(ds)
        Try
            ' With no matching row Rows(0) throws, and a NULL column fails the conversion to
            ' String; either way the exception goes to HandlingError.
            TextBoxMessaggioBenvenuto.Text = ds.Tables(0).Rows(0).Item("MessaggioBenvenutoStanza")
            TextBoxDescrizioneStanza.Text = ds.Tables(0).Rows(0).Item("DescrizioneStanza")
        Catch ex As Exception
            Dim handlingError As New HandlingError
            handlingError.ErrorToHandle(ex)
        Finally
            myConnection.Close()
        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim myConnection As System.Data.IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        ' NomeStanza is both set and matched with the same parameter, so the room keeps its name
        ' and only its description and welcome message change; every row with that name is
        ' updated.
        Dim commandoUpdate As String = "UPDATE [Stanze] SET [NomeStanza]=@NomeStanza, [DescrizioneStanza]=@DescrizioneStanza, [MessaggioBenvenutoStanza]=@MessaggioBenvenutoStanza WHERE (([Stanze].[NomeStanza] = @NomeStanza))"
        Dim utCommand As System.Data.IDbCommand = New SqlCommand
        utCommand.CommandText = commandoUpdate
        utCommand.Connection = myConnection
        Dim utParam1 As System.Data.IDataParameter = New SqlParameter
        utParam1.ParameterName = "@NomeStanza"
        utParam1.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        utParam1.DbType = DbType.String
        utCommand.Parameters.Add(utParam1)
        Dim utParam2 As System.Data.IDataParameter = New SqlParameter
        utParam2.ParameterName = "@DescrizioneStanza"
        utParam2.Value = TextBoxDescrizioneStanza.Text
        utParam2.DbType = DbType.String
        utCommand.Parameters.Add(utParam2)
        Dim utParam3 As System.Data.IDataParameter = New SqlParameter
        utParam3.ParameterName = "@MessaggioBenvenutoStanza"
        utParam3.Value = TextBoxMessaggioBenvenuto.Text
        utParam3.DbType = DbType.String
        utCommand.Parameters.Add(utParam3)
        ' Opened outside the Try, so a connection failure is not handled here and propagates out
        ' of the click handler.
        myConnection.Open()
        Try
            utCommand.ExecuteNonQuery()
            ' Runs only when the UPDATE raised no error; the affected-row count is ignored, so
            ' mail goes out even when no row matched.
            SendMailingListStanza(Convert.ToString(Session("NomeStanzaAdminRoom")))
        Catch ex As System.Exception
            Dim handlingError As New HandlingError
            handlingError.ErrorToHandle(ex)
        Finally
            myConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Collects the distinct active subscriber usernames of the given room into MailUtenti and
    ''' sends one HTML mail announcing the change, with those usernames as Bcc addresses; on success
    ''' it registers a browser alert.
    ''' </summary>
    Public Sub SendMailingListStanza(ByVal NomeStanza As String)
        Dim myConnection2 As System.Data.IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim SQL2 As String = "SELECT DISTINCT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE (([UtentiMailingList].[MailingListStanza] = @MailingListStanza) AND ([UtentiMailingList].[Attivo] = 1))"
        Dim myCommand2 As System.Data.IDbCommand = New SqlCommand
        myCommand2.CommandText = SQL2
        myCommand2.Connection = myConnection2
        Dim myParam1Bis As System.Data.IDataParameter = New SqlParameter()
        myParam1Bis.ParameterName = "@MailingListStanza"
        myParam1Bis.Value = NomeStanza
        myParam1Bis.DbType = DbType.String
        myCommand2.Parameters.Add(myParam1Bis)
        myConnection2.Open()
        ' CloseConnection ties the connection's lifetime to the reader; the Finally also closes
        ' myConnection2 directly.
        Dim myReader2 As IDataReader = myCommand2.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            Do While myReader2.Read
                ' Usernames are used unchanged as mail addresses, each followed by a comma.
                MailUtenti = MailUtenti & myReader2("Username") & ","
            Loop
            Dim Testo As String = ConfigurationSettings.AppSettings("TestoHeader")
            Testo = "Gentile Utente<br/>Il Messaggio di Benvenuto e la Descrizione della Stanza " + Convert.ToString(Session("NomeStanzaAdminRoom")) + " sono stati modificati<br/><b>NOTA BENE I TUOI RUOLI NON SONO STATI MODIFICATI</b><br/>Cordiali Saluti<br/>LorleNo<br/>"
            Testo = Testo + "<br/>" + ConfigurationSettings.AppSettings("TestoFooter")
            Dim ObjMsgMail As New System.Web.Mail.MailMessage()
            With ObjMsgMail
                .From = "LorleNo@localhost"
                .To = "MailingListIntranet@LorleNo.example"
                .Subject = "Modifiche relative alla Stanza " + Convert.ToString(Session("NomeStanzaAdminRoom"))
                .BodyFormat = Web.Mail.MailFormat.Html
                ' Drops the trailing comma, so "a,b," becomes "a,b". With no subscribers the
                ' mail goes without Bcc.
                If Len(MailUtenti) > 0 Then .Bcc = Strings.Left(MailUtenti, Len(MailUtenti) - 1)
                .Body = Testo
                .Priority = Web.Mail.MailPriority.High
            End With
            ' SmtpServer is a shared static setting, so this assignment applies to every later
            ' Send in the process.
            System.Web.Mail.SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
            System.Web.Mail.SmtpMail.Send(ObjMsgMail)
            ' Registered only after Send returns, so the alert appears only when the mail was
            ' handed to the server; a failure skips it and goes to HandlingError.
            Page.RegisterStartupScript("codice", "<script>alert('Gli aggiornamenti sono stati effettuati con successo e gli utenti sono stati avvertiti con una Mail');</script>")
        Catch ex As System.Exception
            Dim handlingError As New HandlingError
            handlingError.ErrorToHandle(ex)
        Finally
            myConnection2.Close()
        End Try

    End Sub
End Class
