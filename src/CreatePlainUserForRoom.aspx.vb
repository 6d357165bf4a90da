' Lets an administrator give an existing user the 'User' role in a room, with three on/off insert
' permissions, and then emails that user about it. Page_Init turns away sessions with no
' administrator value before any other handler runs. The first load fills the room list, and
' picking a room fills the user list and shows the permission controls. The insert button checks
' UtentiStanze for an existing row, inserts one, and then builds and sends the notification mail.
' Each database step opens its own connection from the strConnessione setting, so the methods
' share state only through the controls' selections that survive postbacks.
Imports System.Configuration
Imports System.Data.SQLClient
Imports System.Web
Imports System.IO
Imports System.Data
Imports System.Web.UI
Imports System.Exception
Imports System.Web.UI.WebControls
Imports System.Web.Security.FormsAuthentication
Public Class CreatePlainUserForRoom
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Controls are declared WithEvents so the Handles clauses below can attach to their events.
    ''' </summary>
    Protected WithEvents DropDownListUtente As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents DropDownListStanze As System.Web.UI.WebControls.DropDownList
    Protected WithEvents CheckBoxListPermessiUtente As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents ButtonInsertUser As System.Web.UI.WebControls.Button
    Protected WithEvents RequiredFieldValidatorStanze As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Ajaxpanel1 As MagicAjax.UI.Controls.AjaxPanel
    Protected WithEvents RequiredFieldValidatorUtente As System.Web.UI.WebControls.RequiredFieldValidator

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTA: l'istruzione successiva è richiesta da Progettazione Web Form.
    'Non spostarla o rimuoverla.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo seguente è richiesto da Progettazione Web Form.
        'Non modificarlo nell'editor del codice.
        InitializeComponent()
        ' A missing session key returns Nothing, and Nothing compares equal to "", so a session
        ' without the key is treated the same as an empty one. Because Init runs before Load, this
        ' check comes before any database work.
        If Session("AdministratorApplication") = "" Then
            SignOut()
            Session.Clear()
            Session.Abandon()
            ' Response.Redirect ends the current response, so no other handler on the page runs
            ' for a session that is signed out.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

#End Region



    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Rooms are bound only on the first request, so the user's room choice, kept across
        ' postbacks, is not reset by a rebind.
        If Not Page.IsPostBack Then
            PopulateDropDownListStanze()

        End If
        ' The confirm dialog returns false when the user cancels, and that stops the button's
        ' postback on the client.
        ButtonInsertUser.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")

    End Sub


    ''' <summary>
    ''' Fills the room list from every NomeStanza in Stanze and adds a prompt entry after the bound
    ''' rows. The prompt is added last but marked Selected, so it is what shows at first.
    ''' </summary>
    Private Sub PopulateDropDownListStanze()
        Dim Connessione As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim ComandoSQL As IDbCommand
        Dim strSQL As String
        strSQL = "SELECT [Stanze].[NomeStanza] FROM [Stanze]"
        ComandoSQL = New SqlCommand()
        ComandoSQL.CommandText = strSQL
        ComandoSQL.Connection = Connessione
        Dim dataAdapter As IDbDataAdapter = New SqlDataAdapter()
        dataAdapter.SelectCommand = ComandoSQL
        Dim dataSet As New DataSet()
        ' The adapter opens and closes the closed connection by itself, so the query runs before
        ' the Try. A failure here is not passed to HandlingError.
        dataAdapter.Fill(dataSet)

        Try
            With DropDownListStanze
                .DataSource = dataSet.Tables(0)
                .DataTextField = Server.HtmlDecode(dataSet.Tables(0).Columns("NomeStanza").ToString)
                .DataValueField = Server.HtmlDecode(dataSet.Tables(0).Columns("NomeStanza").ToString)
                .DataBind()
                Dim defItem As New ListItem()
                defItem.Text = "Seleziona una Stanza"
                defItem.Value = "Seleziona una Stanza"
                defItem.Selected = True
                .Items.Add(defItem)

            End With


        Catch E As Exception
            Dim Oerror As New HandlingError
            Oerror.ErrorToHandle(E)
        Finally
            Connessione.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Stops if the chosen user already holds a 'User' row in the chosen room, and otherwise hands
    ''' off to UltimateInsert. This check is needed because the user list can include someone
    ''' already in this room, as long as they are also in another room.
    ''' </summary>
    Private Sub ButtonInsertUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInsertUser.Click
        ' The validators reject the "Seleziona" prompts; the click still arrives, so stop here.
        If Not Page.IsValid Then Exit Sub
        Dim Connessione As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim userProfileDB As String
        Dim myParameterStanza As IDataParameter
        Dim myParameterUsername As IDataParameter
        Dim ComandoSQL As IDbCommand
        Dim strSQlVerificaUtente As String
        strSQlVerificaUtente = "SELECT DISTINCT [UtentiStanze].[UsernameUtente], [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = 'User'))"
        ComandoSQL = New SqlCommand()
        ComandoSQL.CommandText = strSQlVerificaUtente
        ComandoSQL.Connection = Connessione

        myParameterUsername = New SqlParameter()
        myParameterUsername.ParameterName = "@UsernameUtente"
        myParameterUsername.Value = DropDownListUtente.SelectedItem.Text
        myParameterUsername.DbType = DbType.String
        ComandoSQL.Parameters.Add(myParameterUsername)
        myParameterStanza = New SqlParameter()
        myParameterStanza.ParameterName = "@Stanza"
        myParameterStanza.Value = DropDownListStanze.SelectedItem.Text
        myParameterStanza.DbType = DbType.String
        ComandoSQL.Parameters.Add(myParameterStanza)
        Connessione.Open()
        ' CommandBehavior.CloseConnection ties the connection's life to the reader, and the
        ' Finally below also closes the connection.
        Dim UtenteEsiste As IDataReader = ComandoSQL.ExecuteReader(CommandBehavior.CloseConnection)


        Try
            ' If several rows match, the loop keeps the username from the last one. Only whether
            ' any row was read matters here.
            While UtenteEsiste.Read
                userProfileDB = UtenteEsiste("UsernameUtente")
            End While
            ' With no rows, userProfileDB stays Nothing, and Nothing = "" is True in VB, so the
            ' insert runs. Any matching row gives a non-empty name and leads to the alert branch.
            If userProfileDB = "" Then
                UltimateInsert("pippo")
            Else
                ' The alert tells the admin the user is already in the room, then reloads the
                ' page, which clears both lists.
                Page.RegisterStartupScript("codice", "<script>alert('Questo Utente è già stato inserito\nE\' possibile inserirne un\'altro');top.location.href ='CreatePlainUserForRoom.aspx';</script>")
            End If

        Catch ex As Exception
            Dim Oerror As New HandlingError
            Oerror.ErrorToHandle(ex)
        Finally
            Connessione.Close()
        End Try

    End Sub

    ''' <summary>
    ''' The parameters are built before the Try, so CheckBoxListPermessiUtente must have at least
    ''' three items. A shorter list throws outside the HandlingError path.
    ''' </summary>
    Private Sub UltimateInsert(ByVal value As String)
        Dim Connessione As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim ComandoSQL As IDbCommand
        Dim strSQL As String
        Dim myParameterUsername As IDataParameter
        Dim myParameterStanza As IDataParameter
        Dim myParameterEventi As IDataParameter
        Dim myParameterNews As IDataParameter
        Dim myParameterDocumenti As IDataParameter
        ' The role is fixed at 'User', the same value the verification and listing queries filter
        ' on, so a new row shows up in both.
        strSQL = "INSERT INTO [UtentiStanze] ([UsernameUtente], [Stanza], [RuoloLorleNo], [AbilitatoInserimentoEventi], [AbilitatoInserimentoNews], [AbilitatoInserimentoDocumenti]) VALUES (@UsernameUtente, @Stanza, 'User', @AbilitatoInserimentoEventi, @AbilitatoInserimentoNews, @AbilitatoInserimentoDocumenti)"
        ComandoSQL = New SqlCommand()
        ComandoSQL.CommandText = strSQL
        ComandoSQL.Connection = Connessione

        myParameterUsername = New SqlParameter()
        myParameterUsername.ParameterName = "@UsernameUtente"
        myParameterUsername.Value = DropDownListUtente.SelectedItem.Text
        myParameterUsername.DbType = DbType.String
        ComandoSQL.Parameters.Add(myParameterUsername)
        myParameterStanza = New SqlParameter()
        myParameterStanza.ParameterName = "@Stanza"
        myParameterStanza.Value = DropDownListStanze.SelectedItem.Text
        myParameterStanza.DbType = DbType.String
        ComandoSQL.Parameters.Add(myParameterStanza)
        myParameterEventi = New SqlParameter()
        myParameterEventi.ParameterName = "@AbilitatoInserimentoEventi"
        ' Items 0, 1 and 2 map in order to Eventi, News and Documenti. A checked box becomes 1 and
        ' an unchecked one 0, each sent as DbType.Boolean.
        myParameterEventi.Value = IIf(CheckBoxListPermessiUtente.Items(0).Selected = True, 1, 0)
        myParameterEventi.DbType = DbType.Boolean
        ComandoSQL.Parameters.Add(myParameterEventi)
        myParameterNews = New SqlParameter()
        myParameterNews.ParameterName = "@AbilitatoInserimentoNews"
        myParameterNews.Value = IIf(CheckBoxListPermessiUtente.Items(1).Selected = True, 1, 0)
        myParameterNews.DbType = DbType.Boolean
        ComandoSQL.Parameters.Add(myParameterNews)
        myParameterDocumenti = New SqlParameter()
        myParameterDocumenti.ParameterName = "@AbilitatoInserimentoDocumenti"
        myParameterDocumenti.Value = IIf(CheckBoxListPermessiUtente.Items(2).Selected = True, 1, 0)
        myParameterDocumenti.DbType = DbType.Boolean
        ComandoSQL.Parameters.Add(myParameterDocumenti)
        Connessione.Open()
        Try

            ComandoSQL.ExecuteNonQuery()
            ' !!!!!!!! Manda una mail all'Utente che viene  stato inserito al Progetto
            Dim MailTestoStanze As String
            ' The mail body is HTML built with <br/> breaks, which matches the Html BodyFormat set
            ' in AdvertModifiedUser.
            MailTestoStanze = "Gentile Utente<br/>" & "Sei stato inserito nella Stanza " & DropDownListStanze.SelectedItem.Text & " <br/>"
            Dim MailTestoModerator As String
            MailTestoModerator = ""
            ' Adds one line per permission, saying either "abilitato" or "Non sei abilitato". For
            ' example, if boxes 0 and 2 are checked, the mail says Eventi yes, News no and
            ' Documenti yes.
            If IIf(CheckBoxListPermessiUtente.Items(0).Selected = True, 1, 0) = 1 Then
                MailTestoModerator = "Sei abilitato all'inserimento di Eventi nella Stanza " & DropDownListStanze.SelectedItem.Text & "<br/>"
            Else : MailTestoModerator = "Non sei abilitato all'inserimento di Eventi  nella Stanza " & DropDownListStanze.SelectedItem.Text & "<br/>"
            End If
            If IIf(CheckBoxListPermessiUtente.Items(1).Selected = True, 1, 0) = 1 Then
                MailTestoModerator &= "Sei abilitato all'inserimento di News nella Stanza " & DropDownListStanze.SelectedItem.Text & "<br/>"
            Else : MailTestoModerator &= "Non sei abilitato all'inserimento di News nella Stanza " & DropDownListStanze.SelectedItem.Text & "<br/>"
            End If
            If IIf(CheckBoxListPermessiUtente.Items(2).Selected = True, 1, 0) = 1 Then
                MailTestoModerator &= "Sei abilitato all'inserimento di Documenti nella Stanza " & DropDownListStanze.SelectedItem.Text & "<br/>"
            Else : MailTestoModerator &= "Non sei abilitato all'inserimento di Documenti nella Stanza " & DropDownListStanze.SelectedItem.Text & "<br/>"
            End If
            Dim MailTestoFooter As String
            ' A footer read from the TestoFooter setting is appended after the room line and the
            ' permission lines.
            MailTestoFooter = ConfigurationSettings.AppSettings("TestoFooter")
            Dim MailTesto As String
            MailTesto = MailTestoStanze & MailTestoModerator & MailTestoFooter
            ' SelectedValue is the bound UsernameUtente, so the username itself is used as the
            ' recipient's address. The mail is sent only after ExecuteNonQuery succeeds.
            AdvertModifiedUser(DropDownListUtente.SelectedValue, MailTesto)
        Catch ex As Exception
            Dim Oerror As New HandlingError
            Oerror.ErrorToHandle(ex)
        Finally
            Connessione.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Sends the HTML mail at high priority through the server named in the SMTPServer setting. The
    ''' success alert and page reload come only after Send returns.
    ''' </summary>
    Sub AdvertModifiedUser(ByVal UserMail As String, ByVal TestoMail As String)
        Dim myMail As New System.Web.Mail.MailMessage

        With myMail
            .To = UserMail
            .From = "LorleNo@localhost"
            .Subject = "Il tuo Account LorleNo è stato modificato"
            .Body = TestoMail
            ' Html format is needed because the body text uses <br/> for its line breaks.
            .BodyFormat = Web.Mail.MailFormat.Html
            .Priority = Web.Mail.MailPriority.High
        End With

        'Change the address to a valid SMPTP server. 
        System.Web.Mail.SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")

        Try
            System.Web.Mail.SmtpMail.Send(myMail)
            ' If Send throws, this alert is skipped and the exception text is written into the
            ' response. The database row inserted earlier stays in place.
            Page.RegisterStartupScript("codice", "<script>alert('L\'Utente è stato inserito');top.location.href = ""CreatePlainUserForRoom.aspx"";</script>")

        Catch Ex As System.Exception
            ' Else grab the exception and write the exception to the stream. 
            Response.Write(Ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Lists the distinct usernames that hold a 'User' row in some room other than the selected
    ''' one, and shows the user list, the permission list, the button and the validator when there
    ''' are any. If there are none, it alerts and reloads the page.
    ''' </summary>
    Private Sub DropDownListStanze_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListStanze.SelectedIndexChanged
        Dim Connessione As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim ComandoSQL As IDbCommand
        Dim strSQL As String
        Dim myParameter As IDataParameter
        strSQL = "SELECT DISTINCT [UtentiStanze].[UsernameUtente] FROM [UtentiStanze] WHERE (([UtentiStanze].[RUOLOLorleNo] ='User') AND ([UtentiStanze].[Stanza] <>@Stanza))"
        ComandoSQL = New SqlCommand()
        ComandoSQL.CommandText = strSQL
        ComandoSQL.Connection = Connessione

        myParameter = New SqlParameter()
        myParameter.ParameterName = "@Stanza"
        ' The selected room's text fills the <> comparison. When the prompt entry is selected, no
        ' room has that name, so every 'User' username is listed.
        myParameter.Value = DropDownListStanze.SelectedItem.Text
        myParameter.DbType = DbType.String
        ComandoSQL.Parameters.Add(myParameter)
        Dim dataAdapter As IDbDataAdapter = New SqlDataAdapter()
        dataAdapter.SelectCommand = ComandoSQL
        Dim dataSet As New DataSet()
        dataAdapter.Fill(dataSet)
        ' Zero rows means no candidates for this room, so the controls stay as they are and the
        ' script in the Else branch reloads the page.
        If dataSet.Tables(0).Rows.Count <> 0 Then
        Try
            ' The integer 1 converts to True for Visible.
            CheckBoxListPermessiUtente.Visible = 1
            DropDownListUtente.Visible = 1
            ButtonInsertUser.Visible = 1
            RequiredFieldValidatorUtente.Visible = 1

            With DropDownListUtente
                .DataSource = dataSet.Tables(0)
                .DataTextField = dataSet.Tables(0).Columns("UsernameUtente").ToString
                .DataValueField = dataSet.Tables(0).Columns("UsernameUtente").ToString
                .DataBind()
                ' As with the rooms, the prompt is added after binding and marked Selected, so it
                ' is shown first even though it is the last item.
                Dim defItem As New ListItem()
                defItem.Text = "Seleziona un Utente"
                defItem.Value = "Seleziona un Utente"
                defItem.Selected = True
                .Items.Add(defItem)

            End With

        Catch ex As Exception
            Dim Oerror As New HandlingError
            Oerror.ErrorToHandle(ex)
        Finally
            Connessione.Close()
        End Try
        Else
         Page.RegisterStartupScript("codice", "<script>alert('Non ci sono Utenti disponibili all\'inserimento in questa Stanza');top.location.href = ""CreatePlainUserForRoom.aspx"";</script>")

        End If
    End Sub

End Class
