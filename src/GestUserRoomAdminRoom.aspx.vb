' A room administrator uses this page to manage the ordinary users of the room whose name is held
' in Session("NomeStanzaAdminRoom"): it lists them, shows and changes their three insertion
' permissions, removes them from the room, and emails each change. Page_Init and Page_Load first
' send away any request whose session lacks the administrator flag or the room name. On the first
' load the dropdown is filled. Picking a user loads that user's flags into the checkbox list.
' LinkButton2 writes the flags back and LinkButton1 deletes the user's row. Both mail the
' dropdown's selected value, which is used both as the username in the SQL and as the recipient
' address.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.Mail
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Configuration

''' <summary>
''' The checkbox list and the dropdown are the only state carried between postbacks, through view
''' state. Every handler reads the selected username from the dropdown and the room from the
''' session.
''' </summary>
Public Class GestUserRoomAdminRoom
    Inherits System.Web.UI.Page
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents DropDownListUtente As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Image1 As System.Web.UI.WebControls.Image
    Protected WithEvents LinkButton1 As System.Web.UI.WebControls.LinkButton


#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    'NOTA: il tag DataGrid che verr¨¤ inserito in seguito dipende da questo metodo.
    'Non modificarne il contenuto con l'editor del codice.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo che segue¨¨ richiesto da Progettazione Web Forms.
        InitializeComponent()
        ' With late binding, a missing session entry (Nothing) also compares equal to "", so an
        ' expired session is signed out and sent to the home page as well as an empty one.
        If Session("AdministratorRoom") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            ' The home path comes from configuration and is joined directly with "default.aspx",
            ' so the configured value must end with a separator.
            Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If

    End Sub

#End Region
    Protected WithEvents CheckBoxListPermessiUtente As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents LinkButton2 As System.Web.UI.WebControls.LinkButton

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Convert.ToString turns a missing entry into "", so a session with no room is also
        ' cleared and sent to the relative default.aspx. Unlike Page_Init, the session is not
        ' abandoned here.
        If Convert.ToString(Session("NomeStanzaAdminRoom")) = "" Then
            Session.Clear()
            Response.Redirect("default.aspx")
        ElseIf Page.IsPostBack = False Then
            ' The list is bound only on the first request, so postbacks keep the selected user
            ' from view state instead of rebinding and resetting the selection.
            PopulateDropDownListUtente()
        End If
        ' If the browser's confirm dialog returns false, the click script returns false and the
        ' removal postback is cancelled.
        LinkButton1.Attributes.Add("onclick", "return confirm('Sei sicuro di voler procedere?');")

    End Sub

    ''' <summary>
    ''' Fills the dropdown with the users of the current room that have the role "User". DISTINCT
    ''' applies to all six selected columns, not only the username.
    ''' </summary>
    Sub PopulateDropDownListUtente()
        Dim myDataAdapter As IDbDataAdapter
        Dim myDataSet As DataSet

        'Accendo alla connessione al db
        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSelect = "SELECT DISTINCT [UtentiStanze].[UsernameUtente], [UtentiStanze].[Stanza], [UtentiStanze].[RuoloLorleNo], [UtentiStanze].[AbilitatoInserimentoNews], [UtentiStanze].[AbilitatoInserimentoDocumenti], [UtentiStanze].[AbilitatoInserimentoEventi] FROM [UtentiStanze] WHERE (([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        Dim myCommand As IDbCommand = New SqlCommand()
        myCommand.CommandText = strSelect
        myCommand.Connection = myConnection
        Dim ParameterStanza As IDataParameter
        ParameterStanza = New SqlParameter()
        ParameterStanza.ParameterName = "@Stanza"
        ParameterStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        ParameterStanza.DbType = DbType.String
        myCommand.Parameters.Add(ParameterStanza)
        Dim ParameterRuoloLorleNo As IDataParameter
        ParameterRuoloLorleNo = New SqlParameter()
        ParameterRuoloLorleNo.ParameterName = "@RuoloLorleNo"
        ParameterRuoloLorleNo.Value = "User"
        ParameterRuoloLorleNo.DbType = DbType.String
        myCommand.Parameters.Add(ParameterRuoloLorleNo)
        myDataAdapter = New SqlDataAdapter()
        myDataAdapter.SelectCommand = myCommand
        myDataSet = New DataSet()


        ' Fill opens and closes the connection itself. Because it sits outside the Try, a query
        ' failure propagates instead of reaching HandlingError.
        myDataAdapter.Fill(myDataSet)
        Try

            DropDownListUtente.DataSource = myDataSet.Tables(0)


            ' Text and value are both the username, so SelectedValue later serves as the username
            ' in the SQL and as the mail address.
            DropDownListUtente.DataTextField = myDataSet.Tables(0).Columns("UsernameUtente").ToString()
            DropDownListUtente.DataValueField = myDataSet.Tables(0).Columns("UsernameUtente").ToString()

            DropDownListUtente.DataBind()

            ' The placeholder is added after DataBind, so it is the last item but is selected. Its
            ' text is the sentinel that LinkButton1_Click checks. If the room has no users, the
            ' list holds only this item.
            Dim myitem As New ListItem
            myitem.Text = "Seleziona un Utente"
            myitem.Value = "Seleziona un Utente"
            myitem.Selected = True
            DropDownListUtente.Items.Add(myitem)

        Catch ex As Exception
            Dim myError As New HandlingError()
            myError.ErrorToHandle(ex)
        Finally
            ' Closing an already closed SqlConnection does nothing, so this is harmless after Fill
            ' has closed it.
            myConnection.Close()
        End Try


    End Sub


    Private Sub LinkButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton1.Click
        'rimuovi l'utente dalla stanza
        If DropDownListUtente.SelectedItem.Text = "Seleziona un Utente" Then
            ' With the placeholder selected there is no user to remove, so nothing is deleted and
            ' no mail is sent.
            Exit Sub
        Else
            If DropDownListUtente.SelectedItem.Text <> "Seleziona un Utente" Then
                'Accendo alla connessione al db
                Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
                ' The role is fixed to 'User' in the WHERE clause, so rows of any other role for
                ' the same username and room are never deleted here.
                Dim strDelete = "DELETE FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = 'User'))"

                Dim myCommand As IDbCommand = New SqlCommand()
                myCommand.CommandText = strDelete
                myCommand.Connection = myConnection

                Dim ParameterUsernameUtente As IDataParameter
                ParameterUsernameUtente = New SqlParameter()
                ParameterUsernameUtente.ParameterName = "@UsernameUtente"
                ParameterUsernameUtente.Value = DropDownListUtente.SelectedValue
                ParameterUsernameUtente.DbType = DbType.String
                myCommand.Parameters.Add(ParameterUsernameUtente)

                Dim ParameterStanza As IDataParameter
                ParameterStanza = New SqlParameter()
                ParameterStanza.ParameterName = "@Stanza"
                ParameterStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
                ParameterStanza.DbType = DbType.String
                myCommand.Parameters.Add(ParameterStanza)

                ' The connection is opened outside the Try, so a failure to open is not passed to
                ' HandlingError.
                myConnection.Open()
                Try
                    ' The mail is sent only if the DELETE does not throw. The affected-row count
                    ' is ignored, so a DELETE that matches no row still triggers the mail.
                    myCommand.ExecuteNonQuery()
                    'avverti l'utente con la mail
                    AdvertUser(DropDownListUtente.SelectedValue)

                Catch ex As Exception
                    Dim myError As New HandlingError()
                    myError.ErrorToHandle(ex)
                Finally
                    myConnection.Close()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds and sends the removal notice. UserMail is the selected username, used directly as the
    ''' To address.
    ''' </summary>
    Sub AdvertUser(ByVal UserMail As String)
        Dim strMessage As String
        strMessage = ConfigurationSettings.AppSettings("TestoHeader")
        strMessage = "Gentile Utente<br/>" & _
                   "Non sei più Utente della Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom")) & "<br/>" & _
                  "Cordiali Saluti<br/>LorleNo<br/>"
        ' The configured footer follows the greeting after two HTML line breaks.
        strMessage = strMessage & "<br/><br/>" & ConfigurationSettings.AppSettings("TestoFooter")
        Dim msg As New MailMessage
        With msg
            .To = UserMail
            .From = "LorleNo@localhost"
            .Subject = "Il tuo Account LorleNo è stato modificato"
            .Body = strMessage
            .BodyFormat = MailFormat.Html
            .Priority = MailPriority.High
        End With
        ' SmtpServer is a shared static setting, so it is set from configuration right before
        ' every send.
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
        Try
            SmtpMail.Send(msg)
            ' The alert and the top-frame navigation to GestUserRoom.aspx are registered only when
            ' the send succeeds.
            Page.RegisterStartupScript("codice", "<script>alert('Le modifiche sono state effettuate e l\'Utente è stato avvertito con una mail');top.location.href = ""GestUserRoom.aspx"";</script>")
        Catch Exc As Exception
            ' On a send failure the exception text is written into the response and no navigation
            ' happens, although the database change has already been committed.
            Response.Write(Exc.ToString())
        End Try

    End Sub
    ''' <summary>
    ''' Enables the permission checkboxes and loads the selected user's three flags for the current
    ''' room. Items 0, 1 and 2 stand for Eventi, News and Documenti, the same order
    ''' LinkButton2_Click uses.
    ''' </summary>
    Private Sub DropDownListUtente_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownListUtente.SelectedIndexChanged
        CheckBoxListPermessiUtente.Enabled = True

        'Accendo alla connessione al db
        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        ' This query does not filter on role, so any row for that username in the room is read.
        Dim strSelect = "SELECT [UtentiStanze].[AbilitatoInserimentoEventi], [UtentiStanze].[AbilitatoInserimentoNews], [UtentiStanze].[AbilitatoInserimentoDocumenti] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[Stanza] = @Stanza))"

        Dim myCommand As IDbCommand = New SqlCommand()
        myCommand.CommandText = strSelect
        myCommand.Connection = myConnection
        Dim ParameterUsernameUtente As IDataParameter
        ParameterUsernameUtente = New SqlParameter()
        ParameterUsernameUtente.ParameterName = "@UsernameUtente"
        ParameterUsernameUtente.Value = DropDownListUtente.SelectedValue
        ParameterUsernameUtente.DbType = DbType.String
        myCommand.Parameters.Add(ParameterUsernameUtente)
        Dim ParameterStanza As IDataParameter
        ParameterStanza = New SqlParameter()
        ParameterStanza.ParameterName = "@Stanza"
        ParameterStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        ParameterStanza.DbType = DbType.String
        myCommand.Parameters.Add(ParameterStanza)

        myConnection.Open()
        ' With CloseConnection, closing the reader would also close the connection. The Finally
        ' block closes the connection directly.
        Dim myData As IDataReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            ' If several rows match, the last row read decides the checkboxes. If no row matches,
            ' the loop body never runs and the checkboxes keep their previous state.
            Do While myData.Read()
                If myData.Item("AbilitatoInserimentoEventi") = True Then
                    CheckBoxListPermessiUtente.Items(0).Selected = True
                Else
                    CheckBoxListPermessiUtente.Items(0).Selected = False
                End If

                If myData.Item("AbilitatoInserimentoNews") = True Then
                    CheckBoxListPermessiUtente.Items(1).Selected = True
                Else
                    CheckBoxListPermessiUtente.Items(1).Selected = False
                End If


                If myData.Item("AbilitatoInserimentoDocumenti") = True Then
                    CheckBoxListPermessiUtente.Items(2).Selected = True
                Else
                    CheckBoxListPermessiUtente.Items(2).Selected = False
                End If
            Loop
        Catch ex As Exception
            Dim myError As New HandlingError()
            myError.ErrorToHandle(ex)
        Finally
            myConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Saves the three checkbox states for the selected user in the current room, then mails a
    ''' summary. The UPDATE has no role filter, unlike the DELETE in LinkButton1_Click.
    ''' </summary>
    Private Sub LinkButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkButton2.Click
        'modifica i permessi dell'utente nella stanza
        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strUpdate = "UPDATE [UtentiStanze] SET [AbilitatoInserimentoEventi]=@AbilitatoInserimentoEventi, [AbilitatoInserimentoNews]=@AbilitatoInserimentoNews, [AbilitatoInserimentoDocumenti]=@AbilitatoInserimentoDocumenti WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[Stanza] = @Stanza))"
        Dim myCommand As IDbCommand = New SqlCommand()
        myCommand.CommandText = strUpdate
        myCommand.Connection = myConnection
        Dim ParameterUsernameUtente As IDataParameter
        ParameterUsernameUtente = New SqlParameter()
        ParameterUsernameUtente.ParameterName = "@UsernameUtente"
        ParameterUsernameUtente.Value = DropDownListUtente.SelectedValue
        ParameterUsernameUtente.DbType = DbType.String
        myCommand.Parameters.Add(ParameterUsernameUtente)
        Dim ParameterStanza As IDataParameter
        ParameterStanza = New SqlParameter()
        ParameterStanza.ParameterName = "@Stanza"
        ParameterStanza.Value = Convert.ToString(Session("NomeStanzaAdminRoom"))
        ParameterStanza.DbType = DbType.String
        myCommand.Parameters.Add(ParameterStanza)

        Dim ParameterEventi As IDataParameter
        ParameterEventi = New SqlParameter()
        ParameterEventi.ParameterName = "@AbilitatoInserimentoEventi"
        ' IIf yields 1 or 0, and DbType.Boolean sends it as a bit. For example, Eventi checked and
        ' News unchecked give 1 and 0.
        ParameterEventi.Value = IIf(CheckBoxListPermessiUtente.Items(0).Selected = True, 1, 0)
        ParameterEventi.DbType = DbType.Boolean
        myCommand.Parameters.Add(ParameterEventi)
        Dim ParameterNews As IDataParameter
        ParameterNews = New SqlParameter()
        ParameterNews.ParameterName = "@AbilitatoInserimentoNews"
        ParameterNews.Value = IIf(CheckBoxListPermessiUtente.Items(1).Selected = True, 1, 0)
        ParameterNews.DbType = DbType.Boolean
        myCommand.Parameters.Add(ParameterNews)
        Dim ParameterDocumento As IDataParameter
        ParameterDocumento = New SqlParameter()
        ParameterDocumento.ParameterName = "@AbilitatoInserimentoDocumenti"
        ParameterDocumento.Value = IIf(CheckBoxListPermessiUtente.Items(2).Selected = True, 1, 0)
        ParameterDocumento.DbType = DbType.Boolean
        myCommand.Parameters.Add(ParameterDocumento)


        ' The connection is opened outside the Try, so a failure to open is not passed to
        ' HandlingError.
        myConnection.Open()
        Try
            ' The mail is built only after the UPDATE returns. The row count is not checked.
            myCommand.ExecuteNonQuery()
            Dim MessageMail As String
            MessageMail = "Gentile Utente<br/>" & _
                        "Sono state fatte le seguenti modifiche ai tuoi permessi su LorleNo<br/>"
            ' Each flag always adds one line, whether or not it changed. If only News is checked,
            ' the body reads: not enabled for Eventi, enabled for News, not enabled for Documenti,
            ' each followed by the room name.
            If IIf(CheckBoxListPermessiUtente.Items(0).Selected = True, 1, 0) = 1 Then
                MessageMail = MessageMail & "Sei abilitato all'inserimento di Eventi nella Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom")) & "<br/>"
            Else
                MessageMail = MessageMail & "Non sei abilitato all'inserimento di Eventi  nella Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom")) & "<br/>"
            End If
            If IIf(CheckBoxListPermessiUtente.Items(1).Selected = True, 1, 0) = 1 Then
                MessageMail = MessageMail & "Sei abilitato all'inserimento di News nella Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom")) & "<br/>"
            Else
                MessageMail = MessageMail & "Non sei abilitato all'inserimento di News nella Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom")) & "<br/>"
            End If
            If IIf(CheckBoxListPermessiUtente.Items(2).Selected = True, 1, 0) = 1 Then
                MessageMail = MessageMail & "Sei abilitato all'inserimento di Documenti nella Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom")) & "<br/>"
            Else
                MessageMail = MessageMail & "Non sei abilitato all'inserimento di Documenti nella Stanza " & Convert.ToString(Session("NomeStanzaAdminRoom")) & "<br/>"
            End If
            ' Unlike AdvertUser, the footer is appended with no extra line breaks, right after the
            ' last permission line.
            MessageMail = MessageMail & ConfigurationSettings.AppSettings("TestoFooter")
            'avverti l'utente con la mail
            AdvertModifiedUser(DropDownListUtente.SelectedValue, MessageMail)

        Catch ex As Exception
            Dim myError As New HandlingError()
            myError.ErrorToHandle(ex)
        Finally
            myConnection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Sends a body already built by the caller. It uses the same sender, subject, priority and
    ''' startup-script key as AdvertUser.
    ''' </summary>
    Sub AdvertModifiedUser(ByVal UserMail As String, ByVal TestoMail As String)
        Dim msg As New MailMessage
        With msg
            .To = UserMail
            .From = "LorleNo@localhost"
            .Subject = "Il tuo Account LorleNo è stato modificato"
            .Body = TestoMail
            .BodyFormat = MailFormat.Html
            .Priority = MailPriority.High
        End With
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
        Try
            SmtpMail.Send(msg)
            ' The success alert and the navigation to GestUserRoom.aspx are registered only after
            ' a successful send.
            Page.RegisterStartupScript("codice", "<script>alert('Le modifiche sono state effettuate e l\'Utente è stato avvertito con una mail');top.location.href = ""GestUserRoom.aspx"";</script>")
        Catch Exc As Exception
            ' A send failure shows the exception text instead of the alert, after the permission
            ' UPDATE has already been saved.
            Response.Write(Exc.ToString())
        End Try

    End Sub
End Class
