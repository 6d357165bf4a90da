Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Security

''' <summary>
''' Shows an administration view for one room: it checks the session, binds a DataList to the
''' account of the user stored in Session("UsernameUtente"), and fills each list item with that
''' user's roles, online state and last access. Each role and status lookup runs its own SQL query
''' against UtentiStanze or LoginUtenti. Demoting an administrator is driven by a postback from a
''' LinkButtonDelete control together with an IDUtenteToDelete query-string value. That postback
''' runs CommandBtn_Delete, which updates UtentiStanze for Session("StanzaInEsame") and then hands
''' off to AdvertUser to e-mail the user and redirect. The session GUID in ChiaveModulo ties the
''' delete request to a page that this same session rendered.
''' </summary>
Public Class GestAdminRoom
    Inherits System.Web.UI.Page

    Protected WithEvents LblLastLogin As System.Web.UI.WebControls.Label
    Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Private pagedData As New PagedDataSource

    ''' <summary>
    ''' Runs before Page_Load, so a session without the AdministratorApplication value is sent home
    ''' before any query runs; in Visual Basic a missing session value (Nothing) compares equal to
    ''' "", so an absent key also triggers the sign-out.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        'With these session lines enable the user with role AdministratorApplication only
        If Session("AdministratorApplication") = "" Then
            ' Signs out of forms authentication and discards all session state, so a redirected
            ' visitor keeps no leftover keys such as UsernameUtente or StanzaInEsame.
            FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
        ' Creates the per-session key only once; Page_Load compares it with the copy saved in
        ' ViewState to accept a delete request.
        If Session("ChiaveModulo") = "" Then Session("ChiaveModulo") = Guid.NewGuid().ToString()

    End Sub

    ''' <summary>
    ''' The delete check below runs on every request, including the first, but it can only pass on a
    ''' postback whose ViewState carries the same key as the session.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Without a selected user there is nothing to show, so the session is cleared and the
        ' browser goes to Room.aspx.
        If Session("UsernameUtente") = "" Then
            Session.Clear()
            Response.Redirect("Room.aspx")

        'Populate the datalist with the users of this Room
        ElseIf Not Page.IsPostBack Then
            ' Binding happens only on the first GET; on postbacks the DataList rebuilds its items
            ' from ViewState.
            PopulateDatalistUtente()
        End If

        'Delete the user
        If ViewState("ChiaveModulo") = Session("ChiaveModulo") AndAlso Request.Form("__EVENTTARGET") Like "*$LinkButtonDelete" AndAlso Not Request.QueryString("IDUtenteToDelete") = "" Then
            ' The query-string value is used both as the username in UtentiStanze and as the
            ' e-mail address in AdvertUser. The check needs three things: the key posted back in
            ' ViewState must equal the session key, the postback target must end in
            ' "$LinkButtonDelete", and IDUtenteToDelete must not be empty.
            CommandBtn_Delete(Request.QueryString("IDUtenteToDelete").ToString) 'Call Remove sub
        End If
        ' Saved after the check, so the value compared above is always the one written when the
        ' previous page was rendered; on a first GET, ViewState holds Nothing and the comparison
        ' fails.
        ViewState("ChiaveModulo") = Session("ChiaveModulo")

    End Sub

    ''' <summary>
    ''' Returns a bold heading when at least one UtentiStanze row gives the user the
    ''' AdministratorApplication role. If there are no rows, or the query fails, the function result
    ''' stays Nothing and the bound label shows nothing.
    ''' </summary>
    Function ListUserAdminApplication(ByVal user As String) As String

        'This function returns a string with the rooms of which the user with the Roles AdministratorApplication is the Responsible
        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim cmd As IDbCommand
        Dim par1, par2 As IDataParameter
        Dim strSQL As String = "SELECT [UtentiStanze].[Stanza] FROM [UtentiStanze] " & _
            "WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) " & _
            "AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        cmd = New SqlCommand
        cmd.CommandText = strSQL
        cmd.Connection = conn
        par2 = New SqlParameter
        par2.ParameterName = "@UsernameUtente"
        par2.Value = user
        par2.DbType = DbType.String
        cmd.Parameters.Add(par2)
        par1 = New SqlParameter
        par1.ParameterName = "@RuoloLorleNo"
        par1.Value = "AdministratorApplication"
        par1.DbType = DbType.String
        cmd.Parameters.Add(par1)
        Dim da As IDbDataAdapter = New SqlDataAdapter
        da.SelectCommand = cmd
        Dim dsUtentiStanze As New DataSet
        da.Fill(dsUtentiStanze)

        conn.Open()
        Dim dr As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Dim con As Integer = 0

        Try
            ' Any row at all sets the heading; because con is incremented first, it is never 0
            ' inside the loop.
            While dr.Read()
                con = con + 1
                If con = 0 Then
                    ListUserAdminApplication = ""
                Else
                    ListUserAdminApplication = "<b>L'Utente è l'Amministratore di LorleNo</b><br/>"

                End If
            End While

        Catch ex As Exception
            'If an error occurs, handle it properly
            Dim objHanErr As New HandlingError
            objHanErr.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Queries with the role fixed to "AdministratorRoom" and builds an HTML list of the matching
    ''' room names, or a fixed sentence when there are none. Errors go to HandlingError and leave
    ''' the result as Nothing.
    ''' </summary>
    Function ListUserAdminRoom(ByVal user As String) As String

        'This function returns a string with the rooms of which the user with the Roles AdministratorRoom is the Responsible
        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim cmd As IDbCommand
        Dim par1, par2 As IDataParameter
        Dim strSQL As String = "SELECT [UtentiStanze].[Stanza] FROM [UtentiStanze] " & _
            "WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) " & _
            "AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        cmd = New SqlCommand
        cmd.CommandText = strSQL
        cmd.Connection = conn
        par2 = New SqlParameter
        par2.ParameterName = "@UsernameUtente"
        par2.Value = user
        par2.DbType = DbType.String
        cmd.Parameters.Add(par2)
        par1 = New SqlParameter
        par1.ParameterName = "@RuoloLorleNo"
        par1.Value = "AdministratorRoom"
        par1.DbType = DbType.String
        cmd.Parameters.Add(par1)
        Dim da As IDbDataAdapter = New SqlDataAdapter
        da.SelectCommand = cmd
        Dim dsUtentiStanze As New DataSet
        da.Fill(dsUtentiStanze)

        conn.Open()
        Dim dr As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Dim Intro As String = "<b>L'Utente è Amministratore delle seguenti Stanze</b><br/>"
        Dim con As Integer = 0

        Dim Stanze As String

        Try
            While dr.Read()
                con = con + 1
                ' Each room name is followed by a comma, so the string always ends with one; for
                ' example, rooms "A" and "B" give "A,B,".
                Stanze = Stanze & dr("Stanza") & ","
            End While
            If con = 0 Then
                ListUserAdminRoom = "L'Utente non è Amministratore di alcuna Stanza"
            Else
                ' Turns every comma into a line break, so "A,B," becomes "A<br/>B<br/>"; a comma
                ' inside a room name would also become a break.
                ListUserAdminRoom = Intro & Stanze.Replace(",", "<br/>")

            End If

        Catch ex As Exception
            'If an error occurs, handle it properly
            Dim objHanErr As New HandlingError
            objHanErr.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Works the same way as ListUserAdminRoom, but with the role fixed to "User": it lists the
    ''' rooms where the user is an ordinary member, or returns a fixed sentence when there are none.
    ''' </summary>
    Function ListUser(ByVal User As String) As String


        'This function returns a string with the rooms that the user has in
        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim cmd As IDbCommand
        Dim par1, par2 As IDataParameter
        Dim strSQL As String = "SELECT [UtentiStanze].[Stanza] FROM [UtentiStanze] " & _
            "WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) " & _
            "AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        cmd = New SqlCommand
        cmd.CommandText = strSQL
        cmd.Connection = conn
        par2 = New SqlParameter
        par2.ParameterName = "@UsernameUtente"
        par2.Value = User
        par2.DbType = DbType.String
        cmd.Parameters.Add(par2)
        par1 = New SqlParameter
        par1.ParameterName = "@RuoloLorleNo"
        par1.Value = "User"
        par1.DbType = DbType.String
        cmd.Parameters.Add(par1)
        Dim da As IDbDataAdapter = New SqlDataAdapter
        da.SelectCommand = cmd
        Dim dsUtentiStanze As New DataSet
        da.Fill(dsUtentiStanze)

        conn.Open()
        Dim dr As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Dim Intro As String = "<b>L'Utente fa parte delle seguenti Stanze</b><br/>"
        Dim con As Integer = 0

        Dim Stanze As String

        Try
            While dr.Read()
                con = con + 1
                Stanze = Stanze & dr("Stanza") & ","
            End While
            If con = 0 Then
                ListUser = "L'Utente non fa parte di alcuna Stanza"
            Else
                ListUser = Intro & Stanze.Replace(",", "<br/>")

            End If

        Catch ex As Exception
            'If an error occurs, handle it properly
            Dim objHanErr As New HandlingError
            objHanErr.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads every LoginUtenti row and returns the path of the online or offline image. The result
    ''' is Nothing when the table is empty, and in that case Item_Created leaves the image
    ''' untouched.
    ''' </summary>
    Function IsOnline(ByVal User As String) As String
        Dim UtenteDaVerificare As String = User
        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSQL As String = "SELECT [LoginUtenti].[UtenteOnLine], [LoginUtenti].[UtenteOffLine] FROM [LoginUtenti]"
        Dim cmd As IDbCommand = New SqlCommand
        cmd.CommandText = strSQL
        cmd.Connection = conn

        conn.Open()

        Dim dr As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While dr.Read()
                ' The empty-string guard stops an empty user from matching an empty column; the
                ' first row with the user in UtenteOnLine ends the scan with the online image.
                If Not Convert.ToString(dr("UtenteOnLine")) = "" And Convert.ToString(dr("UtenteOnLine")) = User Then
                    IsOnline = "../APP_Skin/img/Emoticons/online.gif"
                    Exit While
                ElseIf Not Convert.ToString(dr("UtenteOffLine")) = "" And Convert.ToString(dr("UtenteOffLine")) = User Then
                    IsOnline = "../APP_Skin/img/Emoticons/offline.gif"

                Else
                    ' Every row that does not match still sets the offline image, so after a full
                    ' scan without an online match the result is the offline path.
                    IsOnline = "../APP_Skin/img/Emoticons/offline.gif"
                End If
            End While


        Catch ex As Exception

            Dim objHanErr As New HandlingError
            objHanErr.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Describes the most recent LoginUtenti row that names the user in either the online or the
    ''' offline column.
    ''' </summary>
    Function LastLogin(ByVal User As String) As String

        Dim UserForLogin As String = User

        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        ' TOP 1 with ORDER BY ID DESC picks the row with the highest ID, so at most one row is
        ' read.
        Dim strSQL As String = "SELECT TOP 1 [LoginUtenti].[Login], [LoginUtenti].[Logout] FROM [LoginUtenti] WHERE ([LoginUtenti].[UtenteOnLine] = @Utente) or ([LoginUtenti].[UtenteOffLine] = @Utente) ORDER BY ID DESC"

        Dim cmd As IDbCommand = New SqlCommand
        cmd.CommandText = strSQL
        cmd.Connection = conn
        Dim par As IDataParameter = New SqlParameter
        par.ParameterName = "@Utente"
        ' A Nothing user becomes an empty string, so the parameter always carries a value.
        par.Value = If(User, "")
        par.DbType = DbType.String
        cmd.Parameters.Add(par)

        conn.Open()
        Dim dr As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Try
            While dr.Read()
                If Not Convert.ToString(dr("Login")) = "" Then
                    LastLogin = "L'ultimo ingresso è avvenuto il " & dr("Login")

                End If
                ' Checked after Login, so a row with both values reports the logout; for example,
                ' a row with a Login and a Logout yields "L'utente è uscito il " followed by the
                ' Logout value.
                If Not Convert.ToString(dr("Logout")) = "" Then
                    LastLogin = "L'utente è uscito il " & dr("Logout")
                End If
            End While

        Catch ex As Exception

            Dim objHanErr As New HandlingError
            objHanErr.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fills the labels and the image of a data item while it is being created; all values are
    ''' keyed on column index 1 of the bound row.
    ''' </summary>
    Sub Item_Created(ByVal sender As Object, ByVal e As DataListItemEventArgs)
        ' Make sure the item is either an Item or an AlternatingItem.
        Try


            ' Only data rows carry a DataItem; header, footer and separator items have no such
            ' labels. On postbacks the items are rebuilt without a DataItem, and the
            ' NullReferenceException this raises is caught and ignored below.
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                Dim AdminApplication As Label = CType(e.Item.FindControl("LabelAdminApplication"), Label)
                Dim AdminRoom As Label = CType(e.Item.FindControl("LabelAdminRoom"), Label)
                Dim UserOfRoom As Label = CType(e.Item.FindControl("LabelUser"), Label)
                Dim UserOnLine As Image = CType(e.Item.FindControl("UserOnline"), Image)

                ' Each of these calls opens its own connection and runs its own query for the same
                ' user value.
                AdminApplication.Text = ListUserAdminApplication(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                AdminRoom.Text = ListUserAdminRoom(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                UserOfRoom.Text = ListUser(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)

                ' IsOnline is queried again for each comparison and assignment, and the image
                ' changes only if the result is one of the two known paths.
                If IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString) = "../APP_Skin/img/Emoticons/online.gif" Then
                    UserOnLine.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                    UserOnLine.ToolTip = "L'Utente è Online"
                ElseIf IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString) = "../APP_Skin/img/Emoticons/offline.gif" Then
                    UserOnLine.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                    UserOnLine.ToolTip = "L'Utente non è Online"
                End If

                ' LblLastLogin is a page-level label rather than a control inside the item, so
                ' when the list has several items the last one created sets the text.
                LblLastLogin.Text = LastLogin(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
            End If
        Catch NullException As NullReferenceException
        End Try


    End Sub


    ''' <summary>
    ''' Checks that Session("UsernameUtente") has a row in UtentiStanze for Session("StanzaInEsame")
    ''' before binding that user's data into DataList1.
    ''' </summary>
    Sub PopulateDatalistUtente()

        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim cmd As IDbCommand
        Dim par1, par2 As IDataParameter
        Dim strSQL As String = "SELECT [UtentiStanze].[UsernameUtente], [UtentiStanze].[Stanza] FROM [UtentiStanze] " & _
            "WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) " & _
            "AND ([UtentiStanze].[Stanza] = @Stanza))"
        cmd = New SqlCommand
        cmd.CommandText = strSQL
        cmd.Connection = conn
        par1 = New SqlParameter
        par1.ParameterName = "@UsernameUtente"
        par1.Value = Session("UsernameUtente")
        par1.DbType = DbType.String
        cmd.Parameters.Add(par1)
        par2 = New SqlParameter
        par2.ParameterName = "@Stanza"
        par2.Value = Session("StanzaInEsame")
        par2.DbType = DbType.String
        cmd.Parameters.Add(par2)
        Dim da As IDbDataAdapter = New SqlDataAdapter
        da.SelectCommand = cmd
        Dim dsUtentiStanze As New DataSet
        ' Fill opens and closes the connection itself, which is why the connection is never opened
        ' explicitly here.
        da.Fill(dsUtentiStanze)

        Try
            ' A matching row leads to FindUserData binding the list; with no rows, the list stays
            ' unbound.
            If dsUtentiStanze.Tables(0).Rows.Count <> 0 Then
                FindUserData(Session("UsernameUtente"))
            Else
                ' Registers a script that shows an alert and then sends the top window to
                ' AddAdmin.aspx, so the page also escapes from any frame it is shown in.
                Page.RegisterStartupScript("codice", "<script>alert('Non vi è alcun Utente con il Ruolo di Amministratore nella Stanza selezionata\nCreane immediatamente uno');top.location.href = ""AddAdmin.aspx"";</script>")
            End If


        Catch ex As Exception
            'If an error occurs, handle it properly
            Dim objHanErr As New HandlingError
            objHanErr.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Binds DataList1 to every column of the user's Utenti row; Item_Created later reads the
    ''' second column of this row.
    ''' </summary>
    Sub FindUserData(ByVal Username As String)


        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim cmd As IDbCommand
        Dim par As IDataParameter
        ' The Attivo = 1 filter means an inactive account binds zero rows, so the list renders no
        ' items.
        Dim strSQL As String = "SELECT [Utenti].* FROM [Utenti] WHERE (([Utenti].[Username] = @Username) AND ([Utenti].[Attivo] = 1))"
        cmd = New SqlCommand
        cmd.CommandText = strSQL
        cmd.Connection = conn
        par = New SqlParameter
        par.ParameterName = "@Username"
        par.Value = Username
        par.DbType = DbType.String
        cmd.Parameters.Add(par)
        Dim da As IDbDataAdapter = New SqlDataAdapter
        da.SelectCommand = cmd
        Dim dsUtente As New DataSet
        da.Fill(dsUtente)

        Try
            ' The list binds to the DataSet's first table, which is the table Fill created.
            DataList1.DataSource = dsUtente
            DataList1.DataBind()
        Catch ex As Exception
            'If an error occurs, handle it properly
            Dim objHanErr As New HandlingError
            objHanErr.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Demotes the given user in the current room: it sets RuoloLorleNo to 'User' and clears the
    ''' three insert permissions for news, documents and events.
    ''' </summary>
    Sub CommandBtn_Delete(ByVal ID As String)

        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim cmd As IDbCommand
        Dim par1, par2 As IDataParameter
        ' Only the row for this user and Session("StanzaInEsame") is changed; the user's rows for
        ' other rooms keep their roles.
        Dim strSQL As String = "UPDATE [UtentiStanze] SET [RuoloLorleNo]='User', " & _
       "[AbilitatoInserimentoNews]=0, " & _
       "[AbilitatoInserimentoDocumenti]=0, " & _
       "[AbilitatoInserimentoEventi]=0 WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[Stanza] = @Stanza))"
        cmd = New SqlCommand
        cmd.CommandText = strSQL
        cmd.Connection = conn
        par2 = New SqlParameter
        par2.ParameterName = "@UsernameUtente"
        par2.Value = ID
        par2.DbType = DbType.String
        cmd.Parameters.Add(par2)
        par1 = New SqlParameter
        par1.ParameterName = "@Stanza"
        par1.Value = Session("StanzaInEsame")
        par1.DbType = DbType.String
        cmd.Parameters.Add(par1)

        conn.Open()

        Try
            cmd.ExecuteNonQuery()
            ' Runs only after ExecuteNonQuery returns without an exception; if the update throws,
            ' control goes to HandlingError and no mail is sent.
            AdvertUser(ID)
        Catch ex As Exception
            'If an error occurs, handle it properly
            Dim objHanErr As New HandlingError
            objHanErr.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try


    End Sub
    ''' <summary>
    ''' Sends a high-priority HTML mail naming the room the recipient no longer manages, then
    ''' redirects to AddAdmin.aspx. The parameter is used directly as the recipient address.
    ''' </summary>
    Sub AdvertUser(ByVal UserMail As String)

        Dim strMsg As String = ConfigurationSettings.AppSettings("TestoHeader")

        'Part of the body text
        strMsg = ("Gentile Utente" & "<br/>" _
        & "Non sei più il Responsabile della Stanza ") + Session("StanzaInEsame") _
        + ("<br/>" & "Cordiali Saluti" _
        & "<br/>" & "LorleNo" & "<br/>")

        ' Appends the configured footer after a line break.
        strMsg = strMsg + "<br/>" + ConfigurationSettings.AppSettings("TestoFooter")
        Dim objBody As New System.Web.Mail.MailMessage
        With objBody
        .To = UserMail
        .From = "LorleNo@localhost"
        .Subject = "Il tuo Account LorleNo è stato modificato"
        .Body = (strMsg)
        .BodyFormat = System.Web.Mail.MailFormat.Html
        .Priority = System.Web.Mail.MailPriority.High
        End With
        ' The SMTP server is set as a shared static property on SmtpMail just before sending, so
        ' it applies to every send that follows in the process.
        System.Web.Mail.SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")

        Try
            System.Web.Mail.SmtpMail.Send(objBody)
            ' Redirects only after Send returns; if Send throws, the exception text is written
            ' into the response instead.
            Response.Redirect("AddAdmin.aspx")
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try

    End Sub

End Class
