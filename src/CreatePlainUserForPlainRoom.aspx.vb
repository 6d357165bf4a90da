' Lets an application administrator add a user who already has a 'User' row in another room to the
' room named by the Stanza query string, with three permission flags. Page_Init sends anyone
' without an administrator session back to the home page. Page_Load fills the user list, and
' choosing a user reveals the permission checkboxes and the insert button. On click, the page
' checks UtentiStanze for an existing row for that user and room; if there is none, UltimateInsert
' adds the row and AdvertModifiedUser emails the user and reloads the page. Every step reads
' Stanza from the query string and HTML-decodes it first.
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Web.Mail.MailMessage
Imports System.Web.Mail.SmtpMail
Imports System.Web.UI.WebControls
Public Class CreatePlainUserForPlainRoom
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Text and value are both bound to UsernameUtente, so SelectedItem.Text (used in the queries)
    ''' and SelectedValue (used as the mail recipient) carry the same username.
    ''' </summary>
    Protected WithEvents DropDownListUtente As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The code reads Items(0), Items(1) and Items(2) as the events, news and documents flags, so
    ''' the list needs at least three items or UltimateInsert throws.
    ''' </summary>
    Protected WithEvents CheckBoxListPermessiUtente As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents ButtonInsertUser As System.Web.UI.WebControls.Button
    Protected WithEvents Ajaxpanel1 As MagicAjax.UI.Controls.AjaxPanel

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: il passaggio del mouse sulla prossima dichiarazione è richiesto da Progettazione Web Form.
    'Non spostarlo o rimuoverlo.
    Private designerPlaceholderDeclaration As Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo che segue è richiesto da Progettazione Web Form.
        'Non modificarlo nell'editor del codice.
        InitializeComponent()
        ' In VB a missing session key (Nothing) also compares equal to "", so an absent key signs
        ' the visitor out as well.
        If Session("AdministratorApplication") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' Response.Redirect ends the response by default, so no later page event runs for a
            ' signed-out visitor.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") + "default.aspx")
        End If
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The list is bound only on the first request; on postbacks view state keeps the items and
        ' the user's selection.
        If Not Page.IsPostBack Then
            PopulateDropDownListUtente()
        End If
        ' Added on every request; if the confirm dialog returns false, the browser cancels the
        ' click and no postback happens.
        ButtonInsertUser.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")
    End Sub
    Sub PopulateDropDownListUtente()
        'questo codice mi riempie la dropdownlist
        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim strSql As String
        ' DISTINCT collapses the several room rows one user can have. A user who is already in
        ' this room still appears if they also have a 'User' row in another room, which is why the
        ' click handler checks again.
        strSql = "SELECT DISTINCT [UtentiStanze].[UsernameUtente] " & _
        "FROM [UtentiStanze] WHERE (([UtentiStanze].[RuoloLorleNo] = 'User') AND " & _
        " ([UtentiStanze].[Stanza] <> @Stanza))"

        Dim SelectCommand As IDbCommand = New SqlCommand()
        SelectCommand.CommandText = strSql
        SelectCommand.Connection = myConnection

        Dim parameterStanza As IDataParameter = New SqlParameter()
        parameterStanza.ParameterName = "@Stanza"
        ' The page requires Stanza in the query string; without it, ToString on Nothing throws
        ' before the Try.
        parameterStanza.Value = Server.HtmlDecode(Request.QueryString("Stanza").ToString)
        parameterStanza.DbType = DbType.String
        SelectCommand.Parameters.Add(parameterStanza)

        Dim Adapter As IDbDataAdapter = New SqlDataAdapter()
        Adapter.SelectCommand = SelectCommand

        Dim myDataSet As New DataSet()

        ' Fill opens and closes the connection itself. Because it sits outside the Try, a database
        ' error here does not reach HandlingError.
        Adapter.Fill(myDataSet)
        Try
            DropDownListUtente.DataSource = myDataSet.Tables(0)
            'popola il datagrid


            DropDownListUtente.DataTextField = myDataSet.Tables(0).Columns("UsernameUtente").ToString
            DropDownListUtente.DataValueField = myDataSet.Tables(0).Columns("UsernameUtente").ToString
            'la dropdownlist sarà mostrata con il nome categoria
            'ed avrà poi come chiave l'ID_Categoria


            DropDownListUtente.DataBind()
            'carica i dati

            Dim myListItem As New ListItem()
            'aggiunge una ListItem nella prima posizione
            myListItem.Text = "Seleziona un Utente"
            myListItem.Value = "Seleziona un Utente"
            myListItem.Selected = True
            ' Items.Add appends, so the prompt item is placed after the bound usernames and is the
            ' initial selection.
            DropDownListUtente.Items.Add(myListItem)
        Catch Exc As Exception
            Dim HandlingErrorInstance As New HandlingError
            HandlingErrorInstance.ErrorToHandle(Exc)
        Finally
            myConnection.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Nothing in this class hides these controls again, so once a user is picked they stay visible
    ''' across postbacks.
    ''' </summary>
    Private Sub DropDownListUtente_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListUtente.SelectedIndexChanged
        'visualizza il ruolo dell'utente selezionato
        CheckBoxListPermessiUtente.Visible = True
        ButtonInsertUser.Visible = True
    End Sub


    Private Sub ButtonInsertUser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonInsertUser.Click
        ' The validator rejects the "Seleziona un Utente" prompt; the click still arrives, so stop here.
        If Not Page.IsValid Then Exit Sub

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim strSql As String
        ' Both columns are filtered to fixed values, so DISTINCT returns at most one row and the
        ' loop below runs zero or one time.
        strSql = "SELECT DISTINCT [UtentiStanze].[UsernameUtente], [UtentiStanze].[Stanza] " & _
        "FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND " & _
        "([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = 'User'))"

        Dim SelectCommand As IDbCommand = New SqlCommand()
        SelectCommand.CommandText = strSql
        SelectCommand.Connection = myConnection
        'questa query mi verifica se l'utente selezionato esiste già nella sua ora se esite già ricarica la pagina

        Dim parameterUsernameUtente As IDataParameter = New SqlParameter()
        parameterUsernameUtente.ParameterName = "@UsernameUtente"
        parameterUsernameUtente.Value = DropDownListUtente.SelectedItem.Text
        parameterUsernameUtente.DbType = DbType.String
        SelectCommand.Parameters.Add(parameterUsernameUtente)

        Dim parameterStanza As IDataParameter = New SqlParameter()
        parameterStanza.ParameterName = "@Stanza"
        parameterStanza.Value = Server.HtmlDecode(Request.QueryString("Stanza").ToString)
        parameterStanza.DbType = DbType.String
        SelectCommand.Parameters.Add(parameterStanza)

        myConnection.Open()
        Dim UsernameUtenteReader As IDataReader = _
            SelectCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            Dim UtenteTrovato As Boolean = False

            ' UtenteTrovato records whether a row came back, so the missing-row case can be
            ' handled after the loop.
            While UsernameUtenteReader.Read()
                UtenteTrovato = True
                Dim UsernameUtenteString As String
                UsernameUtenteString = UsernameUtenteReader("UsernameUtente")
                'aggiungo la descrizione nel BD
                If UsernameUtenteString = "" Then
                    UltimateInsert("pippo")
                    'sono io che voglio assegnare ruoli per questa stanza
                Else
                    'significa che esite già una riga in cui i 2 campi scelti in questo datagrid
                    'sono identici allora riddireziono la pagina in se stessa
                    Dim strUrl As String
                    ' The room name is decoded and then URL-encoded so the reload keeps the same
                    ' room. For example, "A&amp;B" decodes to "A&B" and is sent as "A%26B".
                    strUrl = "CreatePlainUserForPlainRoom.aspx?Stanza=" + Server.UrlEncode(Server.HtmlDecode(Request.QueryString("Stanza").ToString))
                    ' The VB string holds a literal backslash-n, which JavaScript turns into a
                    ' line break in the alert. The same "codice" key is used after a successful
                    ' insert, and only one of the two scripts is registered per request.
                    Page.RegisterStartupScript("codice", "<script>alert('Questo Utente è già stato inserito\nE\' possibile inserirne un\'altro');top.location.href = "" " & strUrl & " "";</script>")
                End If
            End While

            ' Closing the reader here releases the connection before UltimateInsert opens its own.
            If Not UtenteTrovato Then
                UsernameUtenteReader.Close()
                UltimateInsert("pippo")
            End If
        Catch Exc As Exception
            Dim HandlingErrorInstance As New HandlingError
            HandlingErrorInstance.ErrorToHandle(Exc)
        Finally
            myConnection.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Inserts the user-room row with role 'User' and the three flags, then sends the notification.
    ''' Any failure in the insert or in building the mail goes to HandlingError, and then no mail is
    ''' sent and no reload is scheduled.
    ''' </summary>
    Private Sub UltimateInsert(ByVal SomeValue As String)

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

        Dim strSql As String
        strSql = "INSERT INTO [UtentiStanze] ([UsernameUtente], [Stanza], [RuoloLorleNo], " & _
                 "[AbilitatoInserimentoEventi], [AbilitatoInserimentoNews], [AbilitatoInserimentoDocumenti]) " & _
                 "VALUES (@UsernameUtente, @Stanza, 'User', @AbilitatoInserimentoEventi, " & _
                 "@AbilitatoInserimentoNews, @AbilitatoInserimentoDocumenti)"


        Dim InsertCommand As IDbCommand = New SqlCommand()
        InsertCommand.CommandText = strSql
        InsertCommand.Connection = myConnection

        Dim parameterUsernameUtente As IDataParameter = New SqlParameter()
        parameterUsernameUtente.ParameterName = "@UsernameUtente"
        parameterUsernameUtente.Value = DropDownListUtente.SelectedItem.Text
        parameterUsernameUtente.DbType = DbType.String
        InsertCommand.Parameters.Add(parameterUsernameUtente)

        Dim parameterStanza As IDataParameter = New SqlParameter()
        parameterStanza.ParameterName = "@Stanza"
        parameterStanza.Value = Server.HtmlDecode(Request.QueryString("Stanza").ToString)
        parameterStanza.DbType = DbType.String
        InsertCommand.Parameters.Add(parameterStanza)

        Dim parameterAbilitatoInserimentoEventi As IDataParameter = New SqlParameter()
        parameterAbilitatoInserimentoEventi.ParameterName = "@AbilitatoInserimentoEventi"
        ' IIf returns 1 or 0 as Object; with DbType.Boolean the provider sends these as bit
        ' values.
        parameterAbilitatoInserimentoEventi.Value = IIf(CheckBoxListPermessiUtente.Items(0).Selected, 1, 0)
        parameterAbilitatoInserimentoEventi.DbType = DbType.Boolean
        InsertCommand.Parameters.Add(parameterAbilitatoInserimentoEventi)

        Dim parameterAbilitatoInserimentoNews As IDataParameter = New SqlParameter()
        parameterAbilitatoInserimentoNews.ParameterName = "@AbilitatoInserimentoNews"
        parameterAbilitatoInserimentoNews.Value = IIf(CheckBoxListPermessiUtente.Items(1).Selected, 1, 0)
        parameterAbilitatoInserimentoNews.DbType = DbType.Boolean
        InsertCommand.Parameters.Add(parameterAbilitatoInserimentoNews)

        Dim parameterAbilitatoInserimentoDocumenti As IDataParameter = New SqlParameter()
        parameterAbilitatoInserimentoDocumenti.ParameterName = "@AbilitatoInserimentoDocumenti"
        parameterAbilitatoInserimentoDocumenti.Value = IIf(CheckBoxListPermessiUtente.Items(2).Selected, 1, 0)
        parameterAbilitatoInserimentoDocumenti.DbType = DbType.Boolean
        InsertCommand.Parameters.Add(parameterAbilitatoInserimentoDocumenti)

        ' Open sits outside the Try, so a connection failure propagates to the caller's handler in
        ' ButtonInsertUser_Click.
        myConnection.Open()
        Try

            ' The mail is built only after ExecuteNonQuery succeeds, so the user is notified only
            ' of rows that were actually written.
            InsertCommand.ExecuteNonQuery()
            'ora l'inserimento è andato bene ed allora posso mandare una mail 
            Dim TestoMail As String
            ' Decoding and then re-encoding makes the room name display literally in the HTML
            ' body. For example, "A&amp;B" becomes "A&B" and then "A&amp;B" again, so it renders
            ' as A&B.
            Dim NomeStanzaHtml As String = Server.HtmlEncode(Server.HtmlDecode(Request.QueryString("Stanza").ToString))
            TestoMail = "Gentile Utente" + "<br/>" + "Sei stato inserito nella Stanza " + NomeStanzaHtml + " <br/>"
            ' Comparing the IIf result with 1 is the same as testing Selected; each flag adds
            ' either an enabled sentence or a not-enabled sentence.
            If IIf(CheckBoxListPermessiUtente.Items(0).Selected, 1, 0) = 1 Then
                TestoMail = TestoMail & "Sei abilitato all'inserimento di Eventi nella Stanza " + NomeStanzaHtml + "<br/>"
            Else
                TestoMail = TestoMail & "Non sei abilitato all'inserimento di Eventi  nella Stanza " + NomeStanzaHtml + "<br/>"
            End If
            If IIf(CheckBoxListPermessiUtente.Items(1).Selected, 1, 0) = 1 Then
                TestoMail = TestoMail & "Sei abilitato all'inserimento di News nella Stanza " + NomeStanzaHtml + "<br/>"
            Else
                TestoMail = TestoMail & "Non sei abilitato all'inserimento di News nella Stanza " + NomeStanzaHtml + "<br/>"
            End If
            If IIf(CheckBoxListPermessiUtente.Items(2).Selected, 1, 0) = 1 Then
                TestoMail = TestoMail & "Sei abilitato all'inserimento di Documenti nella Stanza " + NomeStanzaHtml + "<br/>"
            Else
                TestoMail = TestoMail & "Non sei abilitato all'inserimento di Documenti nella Stanza " + NomeStanzaHtml + "<br/>"
            End If
            ' The footer from configuration is appended without encoding, so it can contain HTML
            ' markup.
            TestoMail = TestoMail + ConfigurationSettings.AppSettings("TestoFooter")

            ' The username value is passed as the recipient address.
            AdvertModifiedUser(DropDownListUtente.SelectedValue, TestoMail)
        Catch Exc As Exception
            Dim HandlingErrorInstance As New HandlingError
            HandlingErrorInstance.ErrorToHandle(Exc)
        Finally
            myConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Sends an HTML, high-priority notification, then schedules an alert and a reload of the top
    ''' window with the same Stanza.
    ''' </summary>
    Sub AdvertModifiedUser(ByVal UserMail As String, ByVal TestoMail As String)
        Dim MyMailMessage As New MailMessage
        With MyMailMessage
            .To = UserMail
            .From = "LorleNo@localhost"
            .Subject = "Il tuo Account LorleNo è stato modificato"
            .Body = TestoMail
            .BodyFormat = MailFormat.Html
            .Priority = MailPriority.High
        End With
        ' SmtpServer is a shared static setting, so this assignment applies to every send in the
        ' application, not only this message.
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
        Dim strUrl As String
        strUrl = "CreatePlainUserForPlainRoom.aspx?Stanza=" + Server.UrlEncode(Server.HtmlDecode(Request.QueryString("Stanza").ToString))
        Try
            SmtpMail.Send(MyMailMessage)
            ' The list is rebound and the reload script is registered only when Send succeeds.
            PopulateDropDownListUtente()

            Page.RegisterStartupScript("codice", "<script>alert('L\'Utente è stato inserito\nE\' possibile inserirne un\'altro');top.location.href = "" " & strUrl & " "";</script>")
        Catch Exc As Exception
            ' If sending fails, the row is already committed, but the exception text is written
            ' into the response and no alert or reload happens.
            Response.Write(Exc.ToString)
        End Try

    End Sub

End Class
