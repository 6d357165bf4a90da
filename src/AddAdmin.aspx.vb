Imports LorleNo.HandlingError
Imports System.Web.Mail
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Lets a signed-in administrator choose an active user and make them administrator of the room
''' named in Session("StanzaInEsame"). Page_Init sends visitors with no administrator session back
''' to the home page, and Page_Load fills the user list on the first request. On the button click, a
''' lookup of the user's existing row in UtentiStanze chooses between UpdateUser and InsertUser.
''' Either path then calls AdvertUser, which records the user as the room's owner through
''' UpdateRoom, emails them, and sends the browser back to Room.aspx. Every step reads the room from
''' the session and most read the user from the list's selection.
''' </summary>
Public Class AddAdmin
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'Placeholder declaration required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ''qui controllo se la sessione è scaduta
        If Session.Item("AdministratorApplication") = "" Then
            ' An empty or missing "AdministratorApplication" item counts as an expired session,
            ' because in VB comparing Nothing with "" is True. Sign-out and abandoning the session
            ' come before Response.Redirect, since Redirect ends the response.
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The confirm dialog returns false when the user cancels, which stops the button's postback
    ''' before ButtonInsertAdmin_Click can run.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        ButtonInsertAdmin.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")

        ' Binding only on the first request lets view state keep the list across postbacks.
        ' Rebinding on a postback would clear the selection that the click handler reads.
        If Not Page.IsPostBack Then
            PopulateRadioButtonListUtenti()
        End If
    End Sub

    ''' <summary>
    ''' Fills radiobuttonlistUtenti with active users, showing the combined name and using the
    ''' Username as the value that the later steps act on.
    ''' </summary>
    Public Sub PopulateRadioButtonListUtenti()

        'creazione connessione oggetti
        Dim MyConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        ' Surname and name are joined with no separator, so Cognome "Surname" and Nome "Name" show
        ' as "SurnameName". DISTINCT removes the repeats that the join with UtentiStanze produces
        ' for each user.
        Dim strSelect As String = " SELECT DISTINCT [Utenti].[Cognome] + [Utenti].[Nome] AS [CognomeNome], [Utenti].[Username] " & _
        "FROM [Utenti], [UtentiStanze] " & _
        " WHERE (([Utenti].[Attivo] = 1)) " & _
        "Order By CognomeNome ASC"

        ' Create the command against the table.
        Dim myCommand As IDbCommand = New SqlCommand()
        myCommand.CommandText = strSelect
        myCommand.Connection = MyConnection

        'open connection
        MyConnection.Open()

        'execute
        Dim MyReader As IDataReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)

        'close connection
        Try
            ' The reader is bound directly, so the list is filled while the reader is still open.
            ' CommandBehavior.CloseConnection ties the connection's lifetime to the reader.
            radiobuttonlistUtenti.DataSource = MyReader
            radiobuttonlistUtenti.DataTextField = "CognomeNome"
            radiobuttonlistUtenti.DataValueField = "Username"
            radiobuttonlistUtenti.DataBind()
        Catch ex As Exception
            Dim objHandler As New HandlingError()
            objHandler.ErrorToHandle(ex)
        Finally
            ' Closes the connection even when binding fails. A failure in Open or ExecuteReader
            ' happens before this Try and is not handled here.
            MyConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the selected user already has a row for the current room, then grants the
    ''' room administrator role by updating that row or inserting a new one.
    ''' </summary>
    Private Sub ButtonInsertAdmin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInsertAdmin.Click
        ' An empty SelectedValue means no user was chosen, so the page shows an alert and stops
        ' without touching the database.
        If radiobuttonlistUtenti.SelectedValue = "" Then
            Page.RegisterStartupScript("codice", "<script>alert('Seleziona un Utente')</script>")
            Exit Sub
        End If

        Dim MyConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        ' Matches on both user and room, so one existing row per pair is expected.
        Dim SQLSelect As String = "SELECT [UtentiStanze].[UsernameUtente] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[Stanza] = @Stanza))"

        Dim myCommand As IDbCommand = New SqlCommand()

        myCommand.CommandText = SQLSelect
        myCommand.Connection = MyConnection

        Dim parameterUsernameUtente As IDataParameter = New SqlParameter
        parameterUsernameUtente.ParameterName = "@UsernameUtente"
        parameterUsernameUtente.Value = radiobuttonlistUtenti.SelectedValue
        parameterUsernameUtente.DbType = DbType.String
        myCommand.Parameters.Add(parameterUsernameUtente)

        Dim parameterStanza As IDataParameter = New SqlParameter
        parameterStanza.ParameterName = "@Stanza"
        parameterStanza.Value = Session("StanzaInEsame")
        parameterStanza.DbType = DbType.String
        myCommand.Parameters.Add(parameterStanza)

        ' Create and fill a DataSet by using a DataAdapter.
        Dim myAdapter As IDbDataAdapter = New SqlDataAdapter()
        myAdapter.SelectCommand = myCommand
        Dim myData As DataSet = New DataSet()
        ' Fill opens the connection itself because it is still closed, and closes it again
        ' afterwards. No explicit Open is needed here.
        myAdapter.Fill(myData)

        Try
            ' One row means the pair exists and is updated, and zero rows means a new row is
            ' inserted. With two or more rows neither branch runs, and nothing is changed or sent.
            If myData.Tables(0).Rows.Count = 1 Then
                UpdateUser(radiobuttonlistUtenti.SelectedValue)
            ElseIf myData.Tables(0).Rows.Count = 0 Then
                InsertUser(radiobuttonlistUtenti.SelectedValue)
            End If
        Catch ex As Exception
            Dim objHandler As New HandlingError()
            objHandler.ErrorToHandle(ex)
        Finally
            MyConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Sets the role and the three insert permissions on the existing UtentiStanze row for the
    ''' selected user and the session room, then notifies the user.
    ''' </summary>
    Public Sub UpdateUser(ByVal User As String)
        Dim MyConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim SQLUpdate As String = "UPDATE [UtentiStanze] SET [RuoloLorleNo]='AdministratorRoom' , " & _
        "[AbilitatoInserimentoEventi]=1, [AbilitatoInserimentoNews]=1, [AbilitatoInserimentoDocumenti]=1 " & _
        "WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) " & _
        "AND ([UtentiStanze].[Stanza] = @Stanza))"
        Dim myCommand As IDbCommand = New SqlCommand()

        myCommand.CommandText = SQLUpdate
        myCommand.Connection = MyConnection

        Dim parameterUsernameUtente As IDataParameter = New SqlParameter
        parameterUsernameUtente.ParameterName = "@UsernameUtente"
        ' The username comes from the list selection rather than the User argument. The click
        ' handler passes that same value as User.
        parameterUsernameUtente.Value = radiobuttonlistUtenti.SelectedValue
        parameterUsernameUtente.DbType = DbType.String
        myCommand.Parameters.Add(parameterUsernameUtente)

        Dim parameterStanza As IDataParameter = New SqlParameter
        parameterStanza.ParameterName = "@Stanza"
        parameterStanza.Value = Session("StanzaInEsame")
        parameterStanza.DbType = DbType.String
        myCommand.Parameters.Add(parameterStanza)

        MyConnection.Open()

        ' Execute the update.
        Try
            myCommand.ExecuteNonQuery()
            ' The notification runs only when the update did not throw. An error in the update
            ' goes to HandlingError, and then no email or redirect follows.
            AdvertUser(radiobuttonlistUtenti.SelectedValue)
        Catch ex As Exception
            Dim objHandler As New HandlingError()
            objHandler.ErrorToHandle(ex)
        Finally
            MyConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the UtentiStanze row that gives the user the room administrator role with all three
    ''' insert permissions turned on.
    ''' </summary>
    Public Sub InsertUser(ByVal User As String)

        Dim MyConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim SQLInsert As String = "INSERT INTO [UtentiStanze] ([UsernameUtente], [Stanza], [RuoloLorleNo], " & _
        "[AbilitatoInserimentoEventi], [AbilitatoInserimentoNews], [AbilitatoInserimentoDocumenti]) " & _
        "VALUES (@UsernameUtente, @Stanza, @RuoloLorleNo, @AbilitatoInserimentoEventi, @AbilitatoInserimentoNews, @AbilitatoInserimentoDocumenti)"

        ' Create the command against the table.
        Dim myCommand As IDbCommand = New SqlCommand()

        myCommand.CommandText = SQLInsert
        myCommand.Connection = MyConnection

        Dim parameterUsernameUtente As IDataParameter = New SqlParameter
        parameterUsernameUtente.ParameterName = "@UsernameUtente"
        parameterUsernameUtente.Value = User
        parameterUsernameUtente.DbType = DbType.String
        myCommand.Parameters.Add(parameterUsernameUtente)

        Dim parameterStanza As IDataParameter = New SqlParameter
        parameterStanza.ParameterName = "@Stanza"
        parameterStanza.Value = Session("StanzaInEsame")
        parameterStanza.DbType = DbType.String
        myCommand.Parameters.Add(parameterStanza)

        Dim parameterRuoloLorleNo As IDataParameter = New SqlParameter
        parameterRuoloLorleNo.ParameterName = "@RuoloLorleNo"
        parameterRuoloLorleNo.Value = "AdministratorRoom"
        parameterRuoloLorleNo.DbType = DbType.String
        myCommand.Parameters.Add(parameterRuoloLorleNo)

        Dim parameterAbilitatoInserimentoEventi As IDataParameter = New SqlParameter
        parameterAbilitatoInserimentoEventi.ParameterName = "@AbilitatoInserimentoEventi"
        parameterAbilitatoInserimentoEventi.Value = 1
        ' The value 1 is sent as DbType.Boolean, so each permission flag is stored as true.
        parameterAbilitatoInserimentoEventi.DbType = DbType.Boolean
        myCommand.Parameters.Add(parameterAbilitatoInserimentoEventi)

        Dim parameterAbilitatoInserimentoNews As IDataParameter = New SqlParameter
        parameterAbilitatoInserimentoNews.ParameterName = "@AbilitatoInserimentoNews"
        parameterAbilitatoInserimentoNews.Value = 1
        parameterAbilitatoInserimentoNews.DbType = DbType.Boolean
        myCommand.Parameters.Add(parameterAbilitatoInserimentoNews)

        Dim parameterAbilitatoInserimentoDocumenti As IDataParameter = New SqlParameter
        parameterAbilitatoInserimentoDocumenti.ParameterName = "@AbilitatoInserimentoDocumenti"
        parameterAbilitatoInserimentoDocumenti.Value = 1
        parameterAbilitatoInserimentoDocumenti.DbType = DbType.Boolean
        myCommand.Parameters.Add(parameterAbilitatoInserimentoDocumenti)

        MyConnection.Open()

        ' Execute the insert.
        Try
            ' This Try has no Catch, so a failed insert propagates to the catch in
            ' ButtonInsertAdmin_Click, which hands it to HandlingError. The connection is still
            ' closed here first.
            myCommand.ExecuteNonQuery()
            AdvertUser(radiobuttonlistUtenti.SelectedValue)
        Finally
            MyConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Assigns the room to the user and sends them an HTML email, using the username passed in as
    ''' the To address. On success it redirects the browser to Room.aspx.
    ''' </summary>
    Public Sub AdvertUser(ByVal UserMail As String)

        Dim myMessageBody As String

        ' The body is built as configured header, then a fixed Italian message naming the room
        ' from the session, then configured footer.
        myMessageBody = ConfigurationSettings.AppSettings("TestoHeader")

        myMessageBody = myMessageBody & "Gentile Utente" + _
              "<br/>ti è stato assegnato il ruolo di Responsabile della Stanza " + _
              Session("StanzaInEsame") + _
              "<br/>Cordiali Saluti" + _
              "<br/>LorleNo" + _
              "<br/>"

        myMessageBody = myMessageBody & ConfigurationSettings.AppSettings("TestoFooter")

        Dim client As New MailMessage
        Dim ex As Exception

        With client
            .To = UserMail
            .From = "LorleNo@localhost"
            .Subject = "Il tuo Account LorleNo è stato modificato"
            .Body = myMessageBody
            .BodyFormat = MailFormat.Html
            .Priority = MailPriority.High
        End With
        ' Sets the SMTP server as a shared setting on SmtpMail, which must happen before Send is
        ' called.
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
        Try
            ' The room is updated before the mail is sent, so a mail failure leaves the room
            ' assignment in place. UpdateRoom handles its own database errors, so a failed update
            ' does not stop the send.
            UpdateRoom(UserMail)
            SmtpMail.Send(client)
            ' The alert and redirect to Room.aspx are registered only after Send returns. Because
            ' the script goes to top.location, the whole window navigates away, not just a frame.
            Page.RegisterStartupScript("codice", "<script>alert('L\'Utente è stato inserito');top.location.href = ""Room.aspx"";</script>")
        Catch ex
            ' Any error from the send or the script registration is written into the page output
            ' as text, and the redirect is skipped.
            Response.Write(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Records UserName as the owner of the room named in the session by updating
    ''' UsernameResponsabileStanza on the matching Stanze row. If no room has that name, the update
    ''' changes no rows.
    ''' </summary>
    Public Sub UpdateRoom(ByVal UserName As String)

        Dim MyConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim UpdateSQL As String = "UPDATE [Stanze] SET [UsernameResponsabileStanza]=@UsernameResponsabileStanza " & _
        "WHERE ([Stanze].[NomeStanza] = @NomeStanza)"

        ' Create the command against the table.
        Dim myCommand As IDbCommand = New SqlCommand()

        myCommand.CommandText = UpdateSQL
        myCommand.Connection = MyConnection

        Dim parameterNome As IDataParameter = New SqlParameter
        parameterNome.ParameterName = "@NomeStanza"
        ' The parameters are added in a different order from how they appear in the SQL. This
        ' works because SqlCommand binds parameters by name, not by position.
        parameterNome.Value = Session("StanzainEsame")
        parameterNome.DbType = DbType.String
        myCommand.Parameters.Add(parameterNome)

        Dim parameterUsernameResponsabileStanza As IDataParameter = New SqlParameter
        parameterUsernameResponsabileStanza.ParameterName = "@UsernameResponsabileStanza"
        parameterUsernameResponsabileStanza.Value = UserName
        parameterUsernameResponsabileStanza.DbType = DbType.String
        myCommand.Parameters.Add(parameterUsernameResponsabileStanza)

        MyConnection.Open()

        Try
            ' Errors are handed to HandlingError rather than rethrown, so AdvertUser goes on to
            ' send the email even if this update fails.
            myCommand.ExecuteNonQuery()
        Catch ex As Exception
            Dim objHandler As New HandlingError()
            objHandler.ErrorToHandle(ex)
        Finally
            MyConnection.Close()
        End Try
    End Sub

End Class
