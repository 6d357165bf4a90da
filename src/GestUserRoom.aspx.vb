' Manages the ordinary members of the room stored in the session: it lists them, shows and changes
' their three insert permissions, removes their membership, and notifies each affected user by
' HTML mail. Page_Init turns away sessions without the administrator flag, and Page_Load sends
' back any session that has lost the room value; the drop-down is filled only on the first
' request. Picking a user loads that user's flags into the checkbox list. LinkButton1 deletes the
' membership and calls AdvertUser, while LinkButton2 updates the flags, builds the mail text and
' calls AdvertModifiedUser. The session room value and the drop-down's selected value, which
' serves as both username and mail address, are the state shared by every query and mail.
Imports System.Web.Mail
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind page whose handlers all depend on two session values, the administrator flag and the
''' room under examination, and on the drop-down holding the user being managed.
''' </summary>
Public Class GestUserRoom
    Inherits System.Web.UI.Page

    'NOTA: la seguente dichiarazione è richiesta da Progettazione Web Form.
    Private designerPlaceholderDeclaration As System.Object

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs before Page_Load, so a session without the administrator flag is signed out before any
    ''' room check or database access happens. A missing session entry is Nothing, and in VB Nothing
    ''' = "" is True, so absent and empty values are both rejected.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: richiesta dalla finestra di progettazione Web Form
        InitializeComponent()

        'Gestione che ci permette di far sì che un Utente non Amministratore non possa entrare nella pagina (es.modificando l'URL)
        If Session("AdministratorApplication") = "" Then
            'Annullamento testimonianze dell'autenticazione
            System.Web.Security.FormsAuthentication.SignOut()
            ' Clear empties the current session's values at once, and Abandon discards the session
            ' itself at the end of the request.
            Session.Clear()
            Session.Abandon()
            ' Response.Redirect with one argument ends the response, so nothing after this line
            ' runs for a rejected request.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If

    End Sub

    ''' <summary>
    ''' Checks that the room being administered is still in the session. It fills the drop-down only
    ''' on the first request, so a user's selection survives postbacks through view state instead of
    ''' being reset with a new placeholder item.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'If per controllare che non si sia passati all'Home e sia persa così le informzioni sulla Stanza da cui si è partiti ad Amministrare le Stanze (che è possibile gestire solo da una stanza)
        If Session("StanzainEsame") = "" Then
            'Annullamento sessione in corso e reindirizzamento alla Room corrente
            Session.Clear()
            ' Clear also removes the administrator flag, so any later request for this page is
            ' sent home by Page_Init.
            Response.Redirect("Room.aspx")
            'Se la pagina non è un postback
        ElseIf Page.IsPostBack = False Then
            'Funzione di popolamento della Dropdownlist di selezione dell'utente da gestire
            PopulateDropDownListUtente()
        End If

        'Messaggio di alert
        LinkButton1.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")

    End Sub

    ''' <summary>
    ''' Lists the room's members whose role column is exactly "User"; rows with any other role are
    ''' left out. DISTINCT compares all six selected columns, so the same username appears twice if
    ''' its rows differ in any flag. The username is used as both the text and the value of each
    ''' entry.
    ''' </summary>
    Sub PopulateDropDownListUtente() 'Popolamento della ddl contenente la lista delle utenze da gestire per la stanza corrente

        'Query per la selezione degli utenti della stanza
        Dim strSQLSelect As String = "SELECT DISTINCT [UtentiStanze].[UsernameUtente], [UtentiStanze].[Stanza], [UtentiStanze].[RuoloLorleNo], [UtentiStanze].[AbilitatoInserimentoNews], [UtentiStanze].[AbilitatoInserimentoDocumenti], [UtentiStanze].[AbilitatoInserimentoEventi] FROM [UtentiStanze] WHERE (([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"

        'Dichiarazioni di connessione al DB e parametri
        Dim cmdel As IDbCommand = New SqlCommand
        ' The connection is not opened here because SqlDataAdapter.Fill opens a closed connection
        ' itself and closes it again afterwards.
        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim paramRuolo, paramStanza As IDataParameter

        'Associazione della connessione al comando
        cmdel.CommandText = strSQLSelect
        cmdel.Connection = conn

        'stanza
        paramStanza = New SqlParameter
        paramStanza.ParameterName = "@Stanza"
        paramStanza.Value = Session("StanzainEsame")
        paramStanza.DbType = DbType.String
        cmdel.Parameters.Add(paramStanza)

        'Ruolo
        paramRuolo = New SqlParameter
        paramRuolo.ParameterName = "@RuoloLorleNo"
        ' Literal role filter; LinkButton1_Click's DELETE uses the same 'User' value, so only
        ' listed members can be removed.
        paramRuolo.Value = "User"
        paramRuolo.DbType = DbType.String
        cmdel.Parameters.Add(paramRuolo)

        'Dichiarazione di Data Adapter e DataSet
        Dim da As IDbDataAdapter = New SqlDataAdapter
        da.SelectCommand = cmdel
        Dim ds As DataSet = New DataSet
        ' Fill runs outside the Try, so a query failure propagates from this method instead of
        ' reaching the Catch below.
        da.Fill(ds)

        'Bind della DDL
        Try
            DropDownListUtente.DataSource = ds.Tables(0)
            ' Columns(...).ToString returns the column name, so text and value both come from
            ' UsernameUtente.
            DropDownListUtente.DataTextField = ds.Tables(0).Columns("UsernameUtente").ToString
            DropDownListUtente.DataValueField = ds.Tables(0).Columns("UsernameUtente").ToString
            DropDownListUtente.DataBind()

            'Inserimento della voce di default (fittizia) in coda alla DDL
            Dim DefaultItem As New ListItem
            DefaultItem.Text = "Seleziona un Utente"
            DefaultItem.Value = "Seleziona un Utente"
            DefaultItem.Selected = True
            ' Items.Add appends after the bound rows and Selected makes the placeholder the shown
            ' entry; with members a and b the list reads a, b, "Seleziona un Utente".
            ' LinkButton1_Click recognises this entry by its text.
            DropDownListUtente.Items.Add(DefaultItem)
        Catch ex As Exception
            Dim myHandlingError As New HandlingError
            myHandlingError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Removes the selected user's 'User' row for the current room and then mails that user. The
    ''' browser confirm dialog attached in Page_Load runs before this postback.
    ''' </summary>
    Private Sub LinkButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton1.Click

        ' Nothing happens while the placeholder entry is selected.
        If DropDownListUtente.SelectedItem.Text = "Seleziona un Utente" Then
            Exit Sub
        End If

        If DropDownListUtente.SelectedItem.Text <> "Seleziona un Utente" Then

            'Query per eliminare all'Utente selezionato la qualità di Utente della Stanza corrente
            Dim DeleteUser As String = "DELETE FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = 'User'))"

            'Dichiarazioni di connessione al DB e parametri
            Dim DeleteCMD As IDbCommand = New SqlCommand
            Dim DeleteConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
            Dim paramUsernameUtente, paramStanza As IDataParameter

            'Associazione della connessione al comando
            DeleteCMD.CommandText = DeleteUser
            DeleteCMD.Connection = DeleteConnection

            'UsernameUtente
            paramUsernameUtente = New SqlParameter
            paramUsernameUtente.ParameterName = "@UsernameUtente"
            paramUsernameUtente.Value = DropDownListUtente.SelectedValue
            paramUsernameUtente.DbType = DbType.String
            DeleteCMD.Parameters.Add(paramUsernameUtente)

            'Stanza
            paramStanza = New SqlParameter
            paramStanza.ParameterName = "@Stanza"
            paramStanza.Value = Session("StanzainEsame")
            paramStanza.DbType = DbType.String
            DeleteCMD.Parameters.Add(paramStanza)

            'Esecuzione della Query
            DeleteConnection.Open()

            Try
                ' There is no Catch, so a failing DELETE propagates after Finally closes the
                ' connection, and no mail is sent. A DELETE that matches zero rows still sends the
                ' mail.
                DeleteCMD.ExecuteNonQuery()
                AdvertUser(DropDownListUtente.SelectedValue)
            Finally
                DeleteConnection.Close()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Builds the removal notice from the configured header, fixed text that includes the room
    ''' name, and the configured footer, then sends it as high-priority HTML mail.
    ''' </summary>
    Sub AdvertUser(ByVal UserMail As String)
        'Testo della mail
        Dim TestoMail = ConfigurationSettings.AppSettings("TestoHeader")
        TestoMail &= "Gentile Utente" & "<br/>" & "Non sei più Utente della Stanza " & Session("StanzaInEsame") & "<br/>" & "Cordiali Saluti" & "<br/>" & "LorleNo" & "<br/>"
        TestoMail &= "<br/><br/>" & ConfigurationSettings.AppSettings("TestoFooter")

        Dim Message As New MailMessage

        With Message
            .To = UserMail
            .From = "LorleNo@localhost"
            .Subject = "Il tuo Account LorleNo è stato modificato"
            .Body = TestoMail
            .BodyFormat = MailFormat.Html
            .Priority = MailPriority.High
        End With

        ' SmtpMail.SmtpServer is a shared static setting, so it is set again just before each
        ' send.
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")

        Try
            SmtpMail.Send(Message)
            ' On success, the startup script shows an alert and then reloads the page as a fresh
            ' request, so Page_Load refills the drop-down without the removed user.
            Page.RegisterStartupScript("codice", "<script>alert('Le modifiche sono state effettuate e l\'Utente è stato avvertito con una mail');top.location.href = ""GestUserRoom.aspx"";</script>")
        Catch objException As Exception
            ' On failure, the exception text is written into the page; no reload follows, and the
            ' deletion has already been committed.
            Response.Write(objException.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Enables the checkbox list and loads the selected user's three flags. Item indexes 0, 1 and 2
    ''' stand for events, news and documents, the same order LinkButton2_Click writes back. The
    ''' query has no role filter, and if several rows match, the last one read decides the boxes. If
    ''' no row matches, the boxes keep their previous states.
    ''' </summary>
    Private Sub DropDownListUtente_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListUtente.SelectedIndexChanged

        'Abilitazione della CheckBox List
        CheckBoxListPermessiUtente.Enabled = True

        'Query per la selezione dei permessi dell'Utente selezionato nella Stanza corrente
        Dim strSQLSelect As String = "SELECT [UtentiStanze].[AbilitatoInserimentoEventi], [UtentiStanze].[AbilitatoInserimentoNews], [UtentiStanze].[AbilitatoInserimentoDocumenti] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[Stanza] = @Stanza))"

        'Dichiarazioni di connessione al DB e parametri
        Dim cmdel As IDbCommand = New SqlCommand
        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim paramUsernameUtente, paramStanza As IDataParameter

        'Associazione della connessione al comando
        cmdel.CommandText = strSQLSelect
        cmdel.Connection = conn

        'UsernameUtente
        paramUsernameUtente = New SqlParameter
        paramUsernameUtente.ParameterName = "@UsernameUtente"
        paramUsernameUtente.Value = DropDownListUtente.SelectedValue
        paramUsernameUtente.DbType = DbType.String
        cmdel.Parameters.Add(paramUsernameUtente)

        'Stanza
        paramStanza = New SqlParameter
        paramStanza.ParameterName = "@Stanza"
        paramStanza.Value = Session("StanzaInEsame")
        paramStanza.DbType = DbType.String
        cmdel.Parameters.Add(paramStanza)

        conn.Open()
        ' CloseConnection ties the connection's lifetime to the reader; the Finally still closes
        ' the connection directly.
        Dim dataread As IDataReader = cmdel.ExecuteReader(CommandBehavior.CloseConnection)

        Try
            'Lettura del DB
            While dataread.Read
                If dataread("AbilitatoInserimentoEventi") = True Then
                    CheckBoxListPermessiUtente.Items(0).Selected = True
                Else
                    CheckBoxListPermessiUtente.Items(0).Selected = False
                End If
                If dataread("AbilitatoInserimentoNews") = True Then
                    CheckBoxListPermessiUtente.Items(1).Selected = True
                Else
                    CheckBoxListPermessiUtente.Items(1).Selected = False
                End If
                If dataread("AbilitatoInserimentoDocumenti") = True Then
                    CheckBoxListPermessiUtente.Items(2).Selected = True
                Else
                    CheckBoxListPermessiUtente.Items(2).Selected = False
                End If
            End While

        Catch ex As Exception
            Dim myHandlingError As New HandlingError
            myHandlingError.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Writes the three checkbox states to the selected user's rows in the current room and then
    ''' mails the resulting permissions to that user.
    ''' </summary>
    Private Sub LinkButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton2.Click


        'Query per modificare i permessi dell'Utente
        Dim ModifyUserPermissions = "UPDATE [UtentiStanze] SET [AbilitatoInserimentoEventi]=@AbilitatoInserimentoEventi, [AbilitatoInserimentoNews]=@AbilitatoInserimentoNews, [AbilitatoInserimentoDocumenti]=@AbilitatoInserimentoDocumenti WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[Stanza] = @Stanza))"

        'Dichiarazioni di connessione al DB e parametri
        Dim ModifyCMD As IDbCommand = New SqlCommand
        Dim ModifyConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim paramUsernameUtente, paramStanza, paramAbilitatoInserimentoEventi, paramAbilitatoInserimentoNews, paramAbilitatoInserimentoDocumenti As IDataParameter

        'Associazione della connessione al comando
        ModifyCMD.CommandText = ModifyUserPermissions
        ModifyCMD.Connection = ModifyConnection

        'UsernameUtente
        paramUsernameUtente = New SqlParameter
        paramUsernameUtente.ParameterName = "@UsernameUtente"
        paramUsernameUtente.Value = DropDownListUtente.SelectedValue
        paramUsernameUtente.DbType = DbType.String
        ModifyCMD.Parameters.Add(paramUsernameUtente)

        'Stanza
        paramStanza = New SqlParameter
        paramStanza.ParameterName = "@Stanza"
        paramStanza.Value = Session("StanzaInEsame")
        paramStanza.DbType = DbType.String
        ModifyCMD.Parameters.Add(paramStanza)

        'AbilitatoInserimentoEventi
        paramAbilitatoInserimentoEventi = New SqlParameter
        paramAbilitatoInserimentoEventi.ParameterName = "@AbilitatoInserimentoEventi"
        ' IIf turns each box into 1 or 0 for a Boolean parameter; with Events checked and News
        ' unchecked, the parameters are 1 and 0.
        paramAbilitatoInserimentoEventi.Value = IIf(CheckBoxListPermessiUtente.Items(0).Selected = True, 1, 0)
        paramAbilitatoInserimentoEventi.DbType = DbType.Boolean
        ModifyCMD.Parameters.Add(paramAbilitatoInserimentoEventi)

        'AbilitatoInserimentoNews
        paramAbilitatoInserimentoNews = New SqlParameter
        paramAbilitatoInserimentoNews.ParameterName = "@AbilitatoInserimentoNews"
        paramAbilitatoInserimentoNews.Value = IIf(CheckBoxListPermessiUtente.Items(1).Selected = True, 1, 0)
        paramAbilitatoInserimentoNews.DbType = DbType.Boolean
        ModifyCMD.Parameters.Add(paramAbilitatoInserimentoNews)

        'AbilitatoInserimentoDocumenti
        paramAbilitatoInserimentoDocumenti = New SqlParameter
        paramAbilitatoInserimentoDocumenti.ParameterName = "@AbilitatoInserimentoDocumenti"
        paramAbilitatoInserimentoDocumenti.Value = IIf(CheckBoxListPermessiUtente.Items(2).Selected = True, 1, 0)
        paramAbilitatoInserimentoDocumenti.DbType = DbType.Boolean
        ModifyCMD.Parameters.Add(paramAbilitatoInserimentoDocumenti)

        'Esecuzione della Query
        ModifyConnection.Open()

        Try
            ModifyCMD.ExecuteNonQuery()
            ' Built only after ExecuteNonQuery returns, so an update failure skips the mail and
            ' goes to the Catch.
            Dim TestoMailModifyUserPermissions As String = "Gentile Utente" & "<br/>" & _
            "Sono state fatte le seguenti modifiche ai tuoi permessi su LorleNo" & "<br/>"

            ' Each line states the permission as it is now, not what changed. With only News
            ' checked, the mail reads not enabled for Events, enabled for News, not enabled for
            ' Documents.
            If IIf(CheckBoxListPermessiUtente.Items(0).Selected = True, 1, 0) = 1 Then
                TestoMailModifyUserPermissions &= ("Sei abilitato all'inserimento di Eventi " & "nella Stanza " & Session("StanzaInEsame")) & "<br/>"
            Else
                TestoMailModifyUserPermissions &= ("Non sei abilitato all'inserimento di Eventi  " & "nella Stanza " & Session("StanzaInEsame")) & "<br/>"
            End If
            If IIf(CheckBoxListPermessiUtente.Items(1).Selected = True, 1, 0) = 1 Then
                TestoMailModifyUserPermissions &= ("Sei abilitato all'inserimento di News " & "nella Stanza " & Session("StanzaInEsame")) & "<br/>"
            Else
                TestoMailModifyUserPermissions &= ("Non sei abilitato all'inserimento di News " & "nella Stanza " & Session("StanzaInEsame")) & "<br/>"
            End If
            If IIf(CheckBoxListPermessiUtente.Items(2).Selected = True, 1, 0) = 1 Then
                TestoMailModifyUserPermissions &= ("Sei abilitato all'inserimento di Documenti " & "nella Stanza " & Session("StanzaInEsame")) & "<br/>"
            Else
                TestoMailModifyUserPermissions &= ("Non sei abilitato all'inserimento di Documenti " & "nella Stanza " & Session("StanzaInEsame")) & "<br/>"
            End If

            ' Only the configured footer is added here; unlike AdvertUser, no header is used.
            TestoMailModifyUserPermissions &= ConfigurationSettings.AppSettings("TestoFooter")

            ' AdvertModifiedUser handles its own send errors, so this Catch receives errors from
            ' the update and from building the text.
            AdvertModifiedUser(DropDownListUtente.SelectedValue, TestoMailModifyUserPermissions)

        Catch ex As Exception
            Dim myHandlingError As New HandlingError
            myHandlingError.ErrorToHandle(ex)
        Finally
            ModifyConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Sends caller-built HTML text as high-priority mail, with the same sender and subject as
    ''' AdvertUser.
    ''' </summary>
    Sub AdvertModifiedUser(ByVal UserMail As String, ByVal TestoMail As String)

        Dim Message As New MailMessage

        With Message
            .To = UserMail
            .From = "LorleNo@localhost"
            .Subject = "Il tuo Account LorleNo è stato modificato"
            .Body = TestoMail
            .BodyFormat = MailFormat.Html
            .Priority = MailPriority.High
        End With

        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")

        Try
            ' Success and failure behave as in AdvertUser: an alert plus a page reload, or the
            ' exception text written into the page.
            SmtpMail.Send(Message)
            'Scrittura messaggio su Front-End
            Page.RegisterStartupScript("codice", "<script>alert('Le modifiche sono state effettuate e l\'Utente è stato avvertito con una mail');top.location.href = ""GestUserRoom.aspx"";</script>")
        Catch objException As Exception
            Response.Write(objException.ToString)
        End Try

    End Sub

End Class
