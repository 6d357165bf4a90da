' Shows administrators a paged list of all rooms, and deletes a room's member and mailing-list
' rows after notifying its members by mail. Page_Init turns away any session without an
' AdministratorRoom value and gives the session a ChiaveModulo key. Page_Load then rebuilds the
' paging on every request through doPaging, which calls getTheData for the full room list and
' binds one page of it to DataList1. The First, Prev, Next and Last handlers only redirect back to
' this page with a new Page query value, using the index and ViewState LastPage that doPaging set
' earlier in the same request. Removal runs as a chain: UpdateUserRoom mails the members, then
' calls DeleteUserRoom, which calls DeleteMailingList, and each step runs only if the previous one
' did not throw.
Option Strict Off
Public Class ListRoomAdminRoom
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Created fresh with each page instance, so it holds only the current request's page; doPaging
    ''' fills it and the paging click handlers read its CurrentPageIndex afterwards.
    ''' </summary>
    Dim pagedData As New PagedDataSource
#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnPrev As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton
    Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList
    Protected WithEvents Linkbutton1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton4 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents LabelCountUser As System.Web.UI.WebControls.Label

    'NOTA: il segnaposto del designer Web Form è richiesto dalla procedura
    'Pagina Web.
    'Non rimuoverlo. Può contenere dei controlli.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: la chiamata richiesta da Progettazione Web Form non deve
        'essere modificata nell'editor del codice.
        InitializeComponent()
        ' Under Option Strict Off a missing session key compares equal to the empty string, so
        ' both an absent and an empty AdministratorRoom sign the user out; Response.Redirect ends
        ' the request, so the key assignment below is skipped for them.
        If Session.Item("AdministratorRoom") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
        ' One GUID per session, created only once; Page_Load copies it into ViewState so a later
        ' postback can be matched against the session that rendered the page.
        If Session("ChiaveModulo") = "" Then Session("ChiaveModulo") = Guid.NewGuid().ToString()
    End Sub

#End Region

    ''' <summary>
    ''' doPaging runs on every load, before any postback click handler, and those handlers depend on
    ''' the index and LastPage it sets.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice utente per inizializzare la pagina.
        doPaging()
        If ViewState("ChiaveModulo") = Session("ChiaveModulo") AndAlso Request.Form("__EVENTTARGET") Like "*$LinkButtonDelete" AndAlso Request.QueryString("IDRoomToDelete") <> "" Then
        End If
        ' Written after the comparison above, so that comparison sees the value carried by the
        ' posted ViewState rather than the one just stored.
        ViewState("ChiaveModulo") = Session("ChiaveModulo")
    End Sub


    Public Sub UpdateUserRoom(ByVal Room As String)
        Dim strListUsersMail As String
        ' DISTINCT keeps one address per user even when that user has several rows in the room.
        Dim strSqlNamesList As String = "SELECT DISTINCT [UtentiStanze].[UsernameUtente] FROM [UtentiStanze] WHERE ([UtentiStanze].[Stanza] = @Stanza)   "
        Dim iConn As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim iCmd As IDbCommand = New SqlClient.SqlCommand
        iCmd.CommandText = strSqlNamesList
        iCmd.Connection = iConn
        Dim p_Room As IDataParameter = New SqlClient.SqlParameter
        p_Room.ParameterName = "@Stanza"
        p_Room.Value = Room
        p_Room.DbType = DbType.String
        iCmd.Parameters.Add(p_Room)
        iConn.Open()
        Dim iDR As IDataReader = iCmd.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.CloseConnection)
        Try
            While iDR.Read()
                ' Builds a comma-terminated list such as "anna,luca,"; strListUsersMail stays
                ' Nothing when the room has no members, which Len treats as length 0.
                strListUsersMail = strListUsersMail & iDR.Item("UsernameUtente") & ","
            End While
            Dim strHead As String = System.Configuration.ConfigurationSettings.AppSettings("TestoHeader")
            Dim strBody As String
            ' The room name in the mail comes from the NomeStanza query string, not from Room, and
            ' is HTML-encoded because the body is sent as HTML.
            strBody = "Gentile Utente<br/>" & "La Stanza " & Server.HtmlEncode(Request.QueryString("NomeStanza")) & " ed i relativi Ruoli sono stati cancellati<br/>" & "Cordiali Saluti<br/>" & "LorleNo<br/>"
            strBody = strBody & (System.Configuration.ConfigurationSettings.AppSettings("TestoFooter"))
            Dim oMsg As System.Web.Mail.MailMessage = New System.Web.Mail.MailMessage
            With oMsg
                .From = "LorleNo@localhost"
                .To = "MailingListPubblica@LorleNo.example"
                .Subject = "Aggiornamenti LorleNo "
                .BodyFormat = System.Web.Mail.MailFormat.Html
                ' Removes the last trailing comma, so "anna,luca," becomes "anna,luca"; a room
                ' without members has no Bcc. Members go in Bcc, so no member sees the other addresses.
                If Len(strListUsersMail) > 0 Then .Bcc = Left(strListUsersMail, Len(strListUsersMail) - 1)
                .Body = strBody
                .Priority = System.Web.Mail.MailPriority.High
            End With
            ' SmtpServer is a static setting, so it is assigned before every send and affects
            ' every sender in the application.
            System.Web.Mail.SmtpMail.SmtpServer = System.Configuration.ConfigurationSettings.AppSettings("SMTPServer")
            System.Web.Mail.SmtpMail.Send(oMsg)
            ' Deletion happens only after Send returns; if the mail fails, the Catch below runs
            ' and no rows are removed.
            DeleteUserRoom(Room)
        Catch ex As Exception
            Dim Err As New HandlingError
            Err.ErrorToHandle(ex)
        Finally
            iConn.Close()
        End Try
    End Sub
    Public Sub DeleteUserRoom(ByVal Room As String)
        ' Removes every membership row of the room, whatever its role or Attivo value.
        Dim UserRooms As String = "DELETE FROM [UtentiStanze] WHERE ([UtentiStanze].[Stanza] = @Stanza)"
        Dim iConn As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim iCmd As IDbCommand = New SqlClient.SqlCommand
        iCmd.CommandText = UserRooms
        iCmd.Connection = iConn
        Dim p_Room As IDataParameter = New SqlClient.SqlParameter
        p_Room.ParameterName = "@Stanza"
        p_Room.Value = Room
        p_Room.DbType = DbType.String
        iCmd.Parameters.Add(p_Room)
        iConn.Open()
        Try
            iCmd.ExecuteNonQuery()
            ' Mailing-list rows are removed only when the member rows were deleted without an
            ' exception; the two deletes run on separate connections and not in one transaction.
            DeleteMailingList(Room)
        Catch ex As Exception
            Dim Err As New HandlingError
            Err.ErrorToHandle(ex)
        Finally
            iConn.Close()
        End Try
    End Sub
    Public Sub DeleteMailingList(ByVal Room As String)
        Dim MailingListUserRooms As String = "DELETE FROM [UtentiMailingList] WHERE ([UtentiMailingList].[MailingListStanza] = @MailingListStanza)"
        Dim iConn As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim iCmd As IDbCommand = New SqlClient.SqlCommand
        iCmd.CommandText = MailingListUserRooms
        iCmd.Connection = iConn
        Dim p_Room As IDataParameter = New SqlClient.SqlParameter
        p_Room.ParameterName = "@MailingListStanza"
        p_Room.Value = Room
        p_Room.DbType = DbType.String
        iCmd.Parameters.Add(p_Room)
        iConn.Open()
        Try
            iCmd.ExecuteNonQuery()
            ' Success is reported only at the end of the whole chain, and the script then sends
            ' the topmost browser window to ListRoom.aspx, leaving this page even when it is shown
            ' inside a frame.
            Page.RegisterStartupScript("codice", "<script>alert('La cancellazione è avvenuta con successo');top.location.href = ""ListRoom.aspx"";</script>")

        Catch ex As Exception
            Dim Err As New HandlingError
            Err.ErrorToHandle(ex)
        Finally
            iConn.Close()
        End Try
    End Sub
    Public Function getTheData() As DataTable 'Return DataTable
        Dim strSqlStanze As String = "SELECT [Stanze].[IDStanza], [Stanze].[NomeStanza], [Stanze].[DescrizioneStanza], [Stanze].[MessaggioBenvenutoStanza], [Stanze].[UsernameResponsabileStanza] FROM [Stanze] ORDER BY [Stanze].[NomeStanza] ASC"
        Dim iConn As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim iCmd As IDbCommand = New SqlClient.SqlCommand
        iCmd.CommandText = strSqlStanze
        iCmd.Connection = iConn
        Dim iDA As IDbDataAdapter = New SqlClient.SqlDataAdapter
        iDA.SelectCommand = iCmd
        Dim iDS As New DataSet
        ' Fill opens and closes the connection itself because it is still closed at this point.
        iDA.Fill(iDS)
        ' The label follows the count: 0 gives the no-rooms text, 1 uses the singular wording, and
        ' 7 gives "Sono presenti 7 Stanze".
        If iDS.Tables(0).Rows.Count = 0 Then
            LabelCountUser.Text = "Non sono presenti Stanze"
        ElseIf iDS.Tables(0).Rows.Count = 1 Then
            LabelCountUser.Text = "E' presente una Stanza"
        Else
            LabelCountUser.Text = "Sono presenti " & iDS.Tables(0).Rows.Count.ToString & " Stanze"
        End If
        ViewState("CountItems") = iDS.Tables(0).Rows.Count.ToString
        Try
            ' Returns a copy of the table; the count label and ViewState are already set even when
            ' this step fails.
            Return (iDS.Tables(0).Copy)
        Catch ex As Exception
            Dim Err As New HandlingError
            Err.ErrorToHandle(ex)
        Finally
            iConn.Close()
        End Try
    End Function 'dovrebbe estrarre dal database
    ''' <summary>
    ''' Runs on every request. The current page number is carried in the "Page" query
    ''' string, not in ViewState.
    ''' </summary>
    Public Sub doPaging()
        ' Reloads every room from the database on each call, which also refreshes the count label.
        pagedData.DataSource = getTheData.DefaultView
        pagedData.AllowPaging = True
        ' Five rooms per page: 12 rooms give pages 0, 1 and 2, with ViewState LastPage = 2 and two
        ' rooms on page 2.
        pagedData.PageSize = 5
        Try
            ' A missing or non-numeric Page value, such as ?Page=abc, makes Parse throw and falls
            ' back to the first page; the parsed number passes through a string and is converted
            ' back to Integer by late conversion under Option Strict Off.
            pagedData.CurrentPageIndex = Integer.Parse(Request.QueryString("Page")).ToString
        Catch ex As Exception
            pagedData.CurrentPageIndex = 0
        End Try
        ' On a successful bind these checks are overwritten below and all four arrows are shown;
        ' Prev_Click and Next_Click themselves refuse to move past the first or last page.
        btnPrev.Visible = Not pagedData.IsFirstPage
        btnNext.Visible = Not pagedData.IsLastPage
        ViewState("LastPage") = pagedData.PageCount - 1
        Try
            ' If binding throws IndexOutOfRangeException, it is swallowed and the visibility
            ' settings after it are skipped, so the controls keep their earlier state apart from
            ' the two arrows set above.
            DataList1.DataSource = pagedData
            DataList1.DataBind()
            DataList1.Visible = True
            btnFirst.Visible = True
            btnNext.Visible = True
            btnPrev.Visible = True
            btnLast.Visible = True
            Linkbutton1.Visible = True
            Linkbutton2.Visible = True
            Linkbutton3.Visible = True
            Linkbutton4.Visible = True
        Catch ex As IndexOutOfRangeException
        End Try
    End Sub
    Public Sub Prev_Click(ByVal obj As Object, ByVal e As EventArgs)
        ' pagedData already holds the current index because doPaging ran in Page_Load before this
        ' postback event; on page 2 this redirects to ?Page=1. The URL carries only Page, so other
        ' query values are dropped.
        If pagedData.CurrentPageIndex > 0 Then
            Response.Redirect(Request.CurrentExecutionFilePath & _
            "?Page=" & (pagedData.CurrentPageIndex - 1))
        Else
        End If
    End Sub
    Public Sub Next_Click(ByVal obj As Object, ByVal e As EventArgs)
        ' LastPage comes from the ViewState written by doPaging in this request; with LastPage =
        ' 2, page 1 goes to ?Page=2 and page 2 stays put.
        If pagedData.CurrentPageIndex < CInt(ViewState("LastPage")) Then
            Response.Redirect(Request.CurrentExecutionFilePath & _
                              "?Page=" & (pagedData.CurrentPageIndex + 1))
        Else
        End If
    End Sub
    Public Sub First_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Redirects instead of rebinding here; the rebinding happens in doPaging on the request
        ' that follows the redirect.
        Response.Redirect(Request.CurrentExecutionFilePath & "?Page=0")
    End Sub
    Public Sub Last_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Uses LastPage from this request's doPaging, so a room count that changed since the page
        ' was shown is already taken into account.
        Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & ViewState("LastPage"))
    End Sub
    Public Function ListUserRoom(ByVal Room As String) As String
        ' Lists only active members (Attivo = 1) whose role is "User", each listed once because of
        ' DISTINCT.
        Dim strSqlUtenti As String = "SELECT DISTINCT [UtentiStanze].[UsernameUtente] FROM [UtentiStanze] WHERE ([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo) AND ([UtentiStanze].[Attivo] = 1)"
        Dim iConn As IDbConnection = New SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("strConnessione"))
        Dim iCmd As IDbCommand = New SqlClient.SqlCommand
        iCmd.CommandText = strSqlUtenti
        iCmd.Connection = iConn
        Dim p_Room As IDataParameter = New SqlClient.SqlParameter
        p_Room.ParameterName = "@Stanza"
        p_Room.Value = Room
        p_Room.DbType = DbType.String
        iCmd.Parameters.Add(p_Room)
        Dim p_Role As IDataParameter = New SqlClient.SqlParameter
        p_Role.ParameterName = "@RuoloLorleNo"
        p_Role.Value = "User"
        p_Role.DbType = DbType.String
        iCmd.Parameters.Add(p_Role)
        iConn.Open()
        Dim iDR As IDataReader = iCmd.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.CloseConnection)
        Dim list As String
        Dim loadlist As String
        Try
            While iDR.Read()
                list = list & iDR.Item("UsernameUtente") & ","
            End While
            ' Turns the comma list into HTML lines: "anna,luca," becomes "anna<br/>luca<br/>".
            loadlist = list.Replace(",", "<br/>")
        Catch ex As NullReferenceException
            loadlist = "<br/>Questa Stanza è priva di Utenti ed è necessario popolarla."
        Catch ex As Exception
            Dim Err As New HandlingError
            Err.ErrorToHandle(ex)
        Finally
            iConn.Close()
        End Try
        Return loadlist
    End Function

End Class
