' Builds and sends one HTML mail from an administrator page to a chosen audience: the public list,
' the room-list subscribers, every active subscriber, or the subscribers of one room. Page_Init
' turns away sessions without the administrator marker before any handler runs. Button1 dispatches
' on the text of DropDownList1's selected item to a Send method, except for the room option, which
' fills DropDownListStanze; choosing a room there is what sends. Each Send method collects
' distinct active usernames from UtentiMailingList into the shared MailUtenti field and puts them
' in Bcc. It then sends through SmtpMail and registers a script that alerts and moves the top
' window to CreateMailingList.aspx.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.Mail
Imports System.Configuration

Public Class MailingList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Comma-terminated list of recipient addresses built by whichever Send method runs. The page
    ''' object is created per request, so it starts as Nothing each time, and Len(Nothing) is 0,
    ''' which the Bcc steps rely on.
    ''' </summary>
    Private MailUtenti As String
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Rich-text editor whose text becomes the HTML mail body.
    ''' </summary>
    Protected WithEvents TextBoxMail1 As FreeTextBoxControls.FreeTextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents DropDownList1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents TextBoxTitolo As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    ''' <summary>
    ''' Room list, shown only for the room option; picking a room in it is what sends the room mail.
    ''' </summary>
    Protected WithEvents DropDownListStanze As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Requiredfieldvalidator4 As System.Web.UI.WebControls.RequiredFieldValidator

#Region " Codice generato da Progettazione Web Form "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: la chiamata al metodo è richiesta da Progettazione Web Form.
        InitializeComponent()

        ' Under VB's Object comparison a missing session value equals the empty string, so both
        ' missing and empty values sign out, clear the session and redirect home. Redirect ends
        ' the response, so the page's other handlers do not run.
        If Session("AdministratorApplication") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Added on every load so the rendered button always asks first; when the user cancels,
        ' onclick returns false and no postback or mail happens.
        Button1.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")
    End Sub

    '-------------------------------------------------------------------------------
    ' cambia opzione a seconda dell'elemento selezionato nella ddl
    '-------------------------------------------------------------------------------
    Private Sub DropDownList1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownList1.SelectedIndexChanged
        ' Matches on the visible item text, so these strings must stay identical to
        ' DropDownList1's item texts and to those in Button1_Click. Only the room option shows the
        ' room list and its validator, and it reloads the rooms from the database each time.
        If DropDownList1.SelectedItem.Text = "Invia una Mail alla Mailing List Pubblica" Then
            DropDownListStanze.Visible = False
            Requiredfieldvalidator4.Visible = False
        ElseIf DropDownList1.SelectedItem.Text = "Invia una Mail alla Mailing List della Intranet" Then
            DropDownListStanze.Visible = False
            Requiredfieldvalidator4.Visible = False
        ElseIf DropDownList1.SelectedItem.Text = "Invia una Mail a tutti gli utenti dell'Applicazione" Then
            DropDownListStanze.Visible = False
            Requiredfieldvalidator4.Visible = False
        ElseIf DropDownList1.SelectedItem.Text = "Seleziona una Stanza ed invia una Mail" Then
            DropDownListStanze.Visible = True
            Requiredfieldvalidator4.Visible = True
            PopulateDropDownlistStanze()
        End If

    End Sub
    '-------------------------------------------------------------------------------
    ' invia una mail alla mailing list pubblica
    '-------------------------------------------------------------------------------
    Sub SendMailingListPubblica()
        Dim CnMailingListPubblica As IDbConnection
        Dim CmdMailingListPubblica As IDbCommand
        Dim SQLMailingListPubblica As String
        Dim MyReaderUtenti As IDataReader

        ' The connection is opened and the query run before the Try, so a failure there is not
        ' passed to HandlingError.
        CnMailingListPubblica = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        SQLMailingListPubblica = "SELECT DISTINCT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE (([UtentiMailingList].[ListaPubblica] = 1) AND ([UtentiMailingList].[Attivo] = 1))"
        CmdMailingListPubblica = New SqlClient.SqlCommand()
        CmdMailingListPubblica.CommandText = SQLMailingListPubblica
        CmdMailingListPubblica.Connection = CnMailingListPubblica
        CnMailingListPubblica.Open()

        ' CloseConnection ties the connection to the reader; the Finally block also closes the
        ' connection directly, which covers an exception raised while reading.
        MyReaderUtenti = CmdMailingListPubblica.ExecuteReader(CommandBehavior.CloseConnection)

        Try

            While MyReaderUtenti.Read()
                ' Each username gets a trailing comma. For example, rows u1 and u2 give "u1,u2,"
                ' (length 6), and the Bcc step keeps Left(..., 5), which is "u1,u2".
                MailUtenti = MailUtenti & MyReaderUtenti("Username") & ","
            End While

            Dim RemoveUrl As String = ConfigurationSettings.AppSettings("strPathHome") & "RemoveMailingList.aspx"
            ' The editor text is inserted as HTML without encoding, since BodyFormat is Html; only
            ' this public-list mail adds the unsubscribe link to RemoveMailingList.aspx before the
            ' configured footer.
            Dim MessageBody As String = Trim(TextBoxMail1.Text) + "<br/>"
            MessageBody = MessageBody + "Per cancellarti dalla Mailing List LorleNo segui questo"
            MessageBody = MessageBody + "<a href='" + RemoveUrl + "'>link</a><br/>"
            MessageBody = MessageBody + ConfigurationSettings.AppSettings("TestoFooter") + "<br/>"

            '---Set the "FROM" address of the mail. 
            Dim objMessage As New MailMessage
            ' Real recipients go in Bcc so they do not see each other's addresses, while To
            ' carries a fixed list address. The title is HTML-encoded in the subject, so
            ' characters such as < and & arrive as entities. The Len check skips Bcc when no
            ' subscriber matched, and the mail then goes only to the To address.
            With objMessage
                .From = "LorleNo@localhost"
                .To = "MailingListPubblica@LorleNo.example"
                '---Set the subject of the mail message. 
                .Subject = "Aggiornamenti LorleNo  " + Trim(Server.HtmlEncode(TextBoxTitolo.Text))
                '---Specify the type of message - HTML or Text. 
                .BodyFormat = MailFormat.Html
                'Mail Address
                If Len(MailUtenti) > 0 Then .Bcc = Left(MailUtenti, Len(MailUtenti) - 1)
                '---Set the message that you want to send. 
                .Body = MessageBody
                .Priority = MailPriority.High
            End With

            '---Specify the SMTP server and send the mail. 
            SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
            ' The server name is set on the shared SmtpMail class just before each send, so it
            ' always comes from configuration.
            SmtpMail.Send(objMessage)

            ' Reached only when sending did not throw; the script shows the confirmation and then
            ' navigates the top-level window, so a page shown inside a frame is left as well.
            Page.RegisterStartupScript("codice", "<script>alert('Il messaggio è stato inviato alla Mailing List Pubblica');top.location.href = ""CreateMailingList.aspx"";</script>")

        Catch MyException As Exception
            ' Any exception raised while reading or sending goes to HandlingError, and no success
            ' script is registered.
            Dim CustomErr As New HandlingError
            CustomErr.ErrorToHandle(MyException)
        Finally
            CnMailingListPubblica.Close()
        End Try
    End Sub
    '-------------------------------------------------------------------------------
    ' invia una mail alla mailing list intranet
    '-------------------------------------------------------------------------------
    Sub SendMailingListIntranet()
        Dim CnMailingListIntranet As IDbConnection
        Dim CmdMailingListIntranet As IDbCommand
        Dim SQLMailingListIntranet As String
        Dim MyReaderUtenti As IDataReader

        CnMailingListIntranet = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' The intranet list is the active subscribers of the rooms' lists, each address once.
        SQLMailingListIntranet = "SELECT DISTINCT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE (([UtentiMailingList].[MailingListStanza] IS NOT NULL) AND ([UtentiMailingList].[Attivo] = 1))"
        CmdMailingListIntranet = New SqlClient.SqlCommand()
        CmdMailingListIntranet.CommandText = SQLMailingListIntranet
        CmdMailingListIntranet.Connection = CnMailingListIntranet
        CnMailingListIntranet.Open()

        MyReaderUtenti = CmdMailingListIntranet.ExecuteReader(CommandBehavior.CloseConnection)

        Try

            While MyReaderUtenti.Read()
                MailUtenti = MailUtenti & MyReaderUtenti("Username") & ","
            End While

            ' No unsubscribe link in this mail, unlike the public-list mail; only the footer is
            ' appended.
            Dim MessageBody As String = Trim(TextBoxMail1.Text) + "<br/>"
            MessageBody = MessageBody + ConfigurationSettings.AppSettings("TestoFooter") + "<br/>"

            '---Set the "FROM" address of the mail. 
            Dim objMessage As New MailMessage
            With objMessage
                .From = "LorleNo@localhost"
                ' The same intranet list address is used as To by SendMailingList and
                ' SendMailingListStanza.
                .To = "MailingListIntranet@LorleNo.example"
                '---Set the subject of the mail message. 
                .Subject = "Aggiornamenti LorleNo  " + Trim(Server.HtmlEncode(TextBoxTitolo.Text))
                '---Specify the type of message - HTML or Text. 
                .BodyFormat = MailFormat.Html
                'Mail Address
                If Len(MailUtenti) > 0 Then .Bcc = Left(MailUtenti, Len(MailUtenti) - 1)
                '---Set the message that you want to send. 
                .Body = MessageBody
                .Priority = MailPriority.High
            End With

            '---Specify the SMTP server and send the mail. 
            SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
            SmtpMail.Send(objMessage)

            Page.RegisterStartupScript("codice", "<script>alert('Il messaggio è stato inviato alla Mailing List Intranet');top.location.href = ""CreateMailingList.aspx"";</script>")

        Catch MyException As Exception
            ' Same handling as the public list: read and send failures go to HandlingError and no
            ' alert is shown.
            Dim CustomErr As New HandlingError
            CustomErr.ErrorToHandle(MyException)
        Finally
            CnMailingListIntranet.Close()
        End Try

    End Sub
    '-------------------------------------------------------------------------------
    ' invia una mail a tutti gli utenti
    '-------------------------------------------------------------------------------
    Sub SendMailingList()
        Dim CnMailingList As IDbConnection
        Dim CmdMailingList As IDbCommand
        Dim SQLMailingList As String
        Dim MyReaderUtenti As IDataReader

        CnMailingList = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' Only the Attivo flag filters here, so every active row counts whether it belongs to the
        ' public list, a room list or both; DISTINCT keeps a username that appears on several rows
        ' to one Bcc entry.
        SQLMailingList = "SELECT DISTINCT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE ([UtentiMailingList].[Attivo] = 1)"
        CmdMailingList = New SqlClient.SqlCommand()
        CmdMailingList.CommandText = SQLMailingList
        CmdMailingList.Connection = CnMailingList
        CnMailingList.Open()

        MyReaderUtenti = CmdMailingList.ExecuteReader(CommandBehavior.CloseConnection)

        Try

            While MyReaderUtenti.Read()
                MailUtenti = MailUtenti & MyReaderUtenti("Username") & ","
            End While

            Dim MessageBody As String = Trim(TextBoxMail1.Text) + "<br/>"
            MessageBody = MessageBody + ConfigurationSettings.AppSettings("TestoFooter") + "<br/>"

            '---Set the "FROM" address of the mail. 
            Dim objMessage As New MailMessage
            With objMessage
                .From = "LorleNo@localhost"
                .To = "MailingListIntranet@LorleNo.example"
                '---Set the subject of the mail message. 
                .Subject = "Aggiornamenti LorleNo  " + Trim(Server.HtmlEncode(TextBoxTitolo.Text))
                '---Specify the type of message - HTML or Text. 
                .BodyFormat = MailFormat.Html
                'Mail Address
                If Len(MailUtenti) > 0 Then .Bcc = Left(MailUtenti, Len(MailUtenti) - 1)
                '---Set the message that you want to send. 
                .Body = MessageBody
                .Priority = MailPriority.High
            End With

            '---Specify the SMTP server and send the mail. 
            SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
            SmtpMail.Send(objMessage)

            Page.RegisterStartupScript("codice", "<script>alert('Il messaggio è stato inviato a tutti gli utenti della Mailing List ');top.location.href = ""CreateMailingList.aspx"";</script>")

        Catch MyException As Exception
            Dim CustomErr As New HandlingError
            CustomErr.ErrorToHandle(MyException)
        Finally
            CnMailingList.Close()
        End Try

    End Sub
    '-------------------------------------------------------------------------------
    ' invia una mail agli utenti della stanza
    '-------------------------------------------------------------------------------
    Sub SendMailingListStanza(ByVal NomeStanza As String)
        ' Copy of the room name, embedded in the success and failure scripts.
        Dim NomeStanzaVariable As String = NomeStanza
        Dim CnMailingListStanza As IDbConnection
        Dim CmdMailingListStanza As IDbCommand
        Dim SQLMailingListStanza As String
        Dim MyReaderUtenti As IDataReader

        Dim ParameterNomeStanza As IDataParameter

        CnMailingListStanza = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' The room name is bound through @MailingListStanza instead of being joined into the SQL
        ' text, so any characters in it are matched literally.
        SQLMailingListStanza = "SELECT DISTINCT [UtentiMailingList].[Username] FROM [UtentiMailingList] WHERE (([UtentiMailingList].[MailingListStanza] = @MailingListStanza) AND ([UtentiMailingList].[Attivo] = 1))"
        CmdMailingListStanza = New SqlClient.SqlCommand()
        CmdMailingListStanza.CommandText = SQLMailingListStanza
        CmdMailingListStanza.Connection = CnMailingListStanza

        ParameterNomeStanza = New SqlClient.SqlParameter()
        ParameterNomeStanza.ParameterName = "@MailingListStanza"
        ParameterNomeStanza.Value = NomeStanza
        ParameterNomeStanza.DbType = DbType.String
        CmdMailingListStanza.Parameters.Add(ParameterNomeStanza)

        CnMailingListStanza.Open()

        MyReaderUtenti = CmdMailingListStanza.ExecuteReader(CommandBehavior.CloseConnection)

        Try

            While MyReaderUtenti.Read()
                MailUtenti = MailUtenti & MyReaderUtenti("Username") & ","
            End While

            Dim MessageBody As String = Trim(TextBoxMail1.Text) + "<br/>"
            MessageBody = MessageBody + ConfigurationSettings.AppSettings("TestoFooter") + "<br/>"

            '---Set the "FROM" address of the mail. 
            Dim objMessage As New MailMessage
            ' Unlike the other Send methods, Bcc is set with no Len check. When the room has no
            ' active users, MailUtenti is still Nothing, Len gives 0, and Left(MailUtenti, -1)
            ' throws ArgumentException. The Catch below turns that into the "no users" message
            ' without sending.
            With objMessage
                .From = "LorleNo@localhost"
                .To = "MailingListIntranet@LorleNo.example"
                '---Set the subject of the mail message. 
                .Subject = "Aggiornamenti LorleNo  " + Trim(Server.HtmlEncode(TextBoxTitolo.Text))
                '---Specify the type of message - HTML or Text. 
                .BodyFormat = MailFormat.Html
                'Mail Address
                .Bcc = Left(MailUtenti, Len(MailUtenti) - 1)
                '---Set the message that you want to send. 
                .Body = MessageBody
                .Priority = MailPriority.High
            End With

            '---Specify the SMTP server and send the mail. 
            SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
            SmtpMail.Send(objMessage)

            ' JavaScriptStringEncode escapes quotes and backslashes in the room name, so it cannot
            ' end the alert's string literal.
            Page.RegisterStartupScript("codice", "<script>alert('Il messaggio è stato inviato a tutti gli utenti della Stanza " + HttpUtility.JavaScriptStringEncode(NomeStanzaVariable) + "');top.location.href = ""CreateMailingList.aspx"";</script>")

        Catch MyException As ArgumentException
            ' Only ArgumentException is caught here; any other failure leaves the method once the
            ' Finally has closed the connection.
            Page.RegisterStartupScript("codice", "<script>alert('La mail non è stata inviata alla Mailing List della Stanza " + HttpUtility.JavaScriptStringEncode(NomeStanzaVariable) + " perché non contiene Utenti');top.location.href = ""CreateMailingList.aspx"";</script>")
        Finally
            CnMailingListStanza.Close()
        End Try

    End Sub
    '-------------------------------------------------------------------------------
    ' popola ddl delle stanze
    '-------------------------------------------------------------------------------
    Private Sub PopulateDropDownlistStanze()
        Dim ObjConnection As IDbConnection
        Dim ObjCommand As IDbCommand
        Dim ObjDataAdapter As IDbDataAdapter
        Dim SQLStanze As String
        Dim ObjDataSet As DataSet

        ObjConnection = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' Every room is listed, with no ordering in the query.
        SQLStanze = "SELECT [Stanze].[NomeStanza] FROM [Stanze]"
        ObjCommand = New SqlClient.SqlCommand()
        ObjCommand.CommandText = SQLStanze
        ObjCommand.Connection = ObjConnection

        ObjDataAdapter = New SqlClient.SqlDataAdapter()
        ObjDataAdapter.SelectCommand = ObjCommand
        ObjDataSet = New DataSet
        ' Fill opens and closes the connection itself and runs before the Try, so a query failure
        ' here is not passed to HandlingError.
        ObjDataAdapter.Fill(ObjDataSet)

        Try
            DropDownListStanze.DataSource = ObjDataSet.Tables(0)
            ' With no column expression, DataColumn.ToString gives the column name, NomeStanza,
            ' which HtmlDecode leaves unchanged. So both the text and the value of each item are
            ' the room name.
            DropDownListStanze.DataTextField = Server.HtmlDecode(ObjDataSet.Tables(0).Columns("NomeStanza").ToString())
            DropDownListStanze.DataValueField = Server.HtmlDecode(ObjDataSet.Tables(0).Columns("NomeStanza").ToString())
            DropDownListStanze.DataBind()

            ' The placeholder is added after DataBind, so it sits at the end of the list. It is
            ' marked selected, so picking any real room is a change of selection that
            ' DropDownListStanze_SelectedIndexChanged handles.
            Dim itemCategoria As New System.Web.UI.WebControls.ListItem()
            itemCategoria.Text = "Seleziona una Stanza"
            itemCategoria.Value = "Seleziona una Stanza"
            itemCategoria.Selected = True
            DropDownListStanze.Items.Add(itemCategoria)
        Catch MyException As Exception
            Dim CustomErr As New HandlingError
            CustomErr.ErrorToHandle(MyException)
        Finally
            ' Close on a connection that Fill has already closed does nothing.
            ObjConnection.Close()
        End Try
    End Sub
    '-------------------------------------------------------------------------------
    ' invia mail alla stanza scelta
    '-------------------------------------------------------------------------------
    Private Sub DropDownListStanze_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListStanze.SelectedIndexChanged
        ' Choosing a room sends at once, using the mail text and title posted with the same
        ' request; the item text doubles as the room name in the query.
        Dim NomeStanza As String = DropDownListStanze.SelectedItem.Text
        SendMailingListStanza(NomeStanza)
    End Sub
    '-------------------------------------------------------------------------------
    ' manda mail
    '------------------------------------------------------------------------------- 
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Dispatches on the same item texts as DropDownList1_SelectedIndexChanged. The room option
        ' does not send here; it only shows and refills the room list, and the mail goes out when
        ' a room is then chosen.
        If DropDownList1.SelectedItem.Text = "Invia una Mail alla Mailing List Pubblica" Then
            DropDownListStanze.Visible = False
            Requiredfieldvalidator4.Visible = False
            SendMailingListPubblica()
        ElseIf DropDownList1.SelectedItem.Text = "Invia una Mail alla Mailing List della Intranet" Then
            DropDownListStanze.Visible = False
            Requiredfieldvalidator4.Visible = False
            SendMailingListIntranet()
        ElseIf DropDownList1.SelectedItem.Text = "Invia una Mail a tutti gli utenti dell'Applicazione" Then
            DropDownListStanze.Visible = False
            Requiredfieldvalidator4.Visible = False
            SendMailingList()
        ElseIf DropDownList1.SelectedItem.Text = "Seleziona una Stanza ed invia una Mail" Then
            DropDownListStanze.Visible = True
            Requiredfieldvalidator4.Visible = True
            PopulateDropDownlistStanze()
        End If
    End Sub
    '-------------------------------------------------------------------------------
    ' annulla
    '------------------------------------------------------------------------------- 
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Cancels by reloading CreateMailingList.aspx; nothing is sent.
        Response.Redirect("CreateMailingList.aspx")
    End Sub

End Class
