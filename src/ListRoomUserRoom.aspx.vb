Imports FreeTextBoxControls
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind for a paged list of rooms that an administrator can delete: deleting a room first
''' emails its members, then removes its user and mailing-list rows. Every request rebuilds the list
''' in Page_Load. Navigation buttons reload the page with a new Page query value instead of
''' rebinding in place.
''' </summary>
Public Class ListRoomUserRoom
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'La chiamata è richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents btnFirst As LinkButton
    Protected WithEvents btnPrev As LinkButton
    Protected WithEvents btnNext As LinkButton
    Protected WithEvents btnLast As LinkButton
    Protected WithEvents DataList1 As DataList
    Protected WithEvents Linkbutton1 As LinkButton
    Protected WithEvents Linkbutton2 As LinkButton
    Protected WithEvents Linkbutton3 As LinkButton
    Protected WithEvents Linkbutton4 As LinkButton
    Protected WithEvents Label1 As Label
    Protected WithEvents LabelCountUser As Label
    Protected WithEvents Label2 As Label

    'NOTA: la seguente dichiarazione è richiesta da Progettazione Web Form.
    Private designerPlaceholderDeclaration As System.Object

    'NOTA: lo spostamento o la ridenominazione delle singole procedure è richiesto da Progettazione Web Form.
    'Potrebbe essere necessario modificare il modo in cui queste procedure vengono rilevate
    'per Progettazione Web Form per poterle adeguare ad eventuali modifiche.

#End Region

    ''' <summary>
    ''' Recreated with each page instance and refilled by doPaging in Page_Load, so the click
    ''' handlers, which run after Load, see the page index taken from the current query string.
    ''' </summary>
    Dim pagedData As New PagedDataSource()

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: la chiamata del metodo è richiesta da Progettazione Web Form.
        'Non modificare la procedura con l'editor del codice.
        InitializeComponent()

        ' In VB, a missing session value (Nothing) compares equal to "", so a session that never
        ' had UserRoom set is also signed out and redirected.
        If Session("UserRoom") = "" Then
            'Redirect
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings.Item("strPathHome") & "default.aspx")
        End If
        ' A per-session token, created once and then reused, that Page_Load compares against
        ' ViewState to accept delete postbacks.
        If Session("ChiaveModulo") = "" Then Session("ChiaveModulo") = Guid.NewGuid().ToString()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        doPaging()

        ' A delete runs only when all four conditions hold: the postback carries the token this
        ' page wrote into ViewState for the current session, the control that raised it ends in
        ' $LinkButtonDelete, the session has an administrator, and IDRoomToDelete is present. The
        ' room itself is identified by the NomeStanza query value.
        If ViewState("ChiaveModulo") = Session("ChiaveModulo") AndAlso Request.Form("__EVENTTARGET") Like "*$LinkButtonDelete" AndAlso Session("AdministratorApplication") <> "" AndAlso Request.QueryString.Item("IDRoomToDelete") <> "" Then
            UpdateUserRoom(Request.QueryString.Item("NomeStanza"))
        End If
        ' Written after the check; if it were written first, the comparison above would always
        ' match its own freshly written value.
        ViewState("ChiaveModulo") = Session("ChiaveModulo")

    End Sub

    'DELETE
    Sub UpdateUserRoom(ByVal Room As String)
        ' Notifies every user of the room by mail and then starts the deletion chain
        ' (DeleteUserRoom, then DeleteMailingList).
        Dim strConnection As String = ConfigurationSettings.AppSettings.Item("strConnessione")
        Dim sqlCon As New SqlConnection(strConnection)

        Dim sqlSelect As String = "SELECT DISTINCT [UtentiStanze].[UsernameUtente] FROM [UtentiStanze] WHERE ([UtentiStanze].[Stanza] = @Stanza)"
        'Creo il Command specificando la query e la connessione
        Dim sqlCom As SqlCommand = New SqlCommand
        sqlCom.CommandText = sqlSelect
        sqlCom.Connection = sqlCon

        'Creo il parametro per la Query
        Dim param1 As SqlParameter = New SqlParameter
        param1.ParameterName = "@Stanza"
        param1.Value = Room
        param1.DbType = DbType.String
        sqlCom.Parameters.Add(param1)

        'Apro la connessione
        sqlCon.Open()

        Dim drTagRead As System.Data.IDataReader

        Dim body As String
        Dim MailMessage As System.Web.Mail.MailMessage
        Dim Recipients As String

        ' CloseConnection ties the connection's lifetime to the reader; the Finally block closes
        ' sqlCon as well.
        drTagRead = sqlCom.ExecuteReader(CommandBehavior.CloseConnection)

        Try
            While drTagRead.Read
                ' Builds a comma-terminated list, e.g. users a and b give "a,b,". With no rows,
                ' Recipients stays Nothing.
                Recipients = Recipients & drTagRead.Item("UsernameUtente") & ","
            End While

            body = ConfigurationSettings.AppSettings.Get("TestoHeader")
            body = body & "Gentile Utente<br/>" & _
            "La Stanza " & Server.HtmlEncode(Request.QueryString.Item("NomeStanza")) & " ed i relativi Ruoli sono stati cancellati<br/>" & _
            "Cordiali Saluti<br/>" & _
            "LorleNo<br/>"
            body = body & ConfigurationSettings.AppSettings.Get("TestoFooter")

            MailMessage = New System.Web.Mail.MailMessage()

            With MailMessage
                .From = "LorleNo@localhost"

                .To = "MailingListPubblica@LorleNo.example"
                .Subject = "Aggiornamenti LorleNo "
                .BodyFormat = MailFormat.Html
                ' Drops the trailing comma ("a,b," becomes "a,b"). With no recipients,
                ' Len(Nothing) is 0, so Bcc is left unset and only the fixed To address gets the
                ' mail.
                If Len(Recipients) > 0 Then .Bcc = Left(Recipients, Len(Recipients) - 1)
                .Body = body
                .Priority = MailPriority.High
            End With

            System.Web.Mail.SmtpMail.SmtpServer = ConfigurationSettings.AppSettings.Get("SMTPServer")
            ' Sent before the deletion inside the same Try, so if sending throws, control jumps to
            ' the Catch and DeleteUserRoom is never called.
            System.Web.Mail.SmtpMail.Send(MailMessage)

            'cancello La stanza sul DB
            DeleteUserRoom(Room)

        Catch sqlex As Exception
            ' Any failure in reading, mail building, sending or the nested deletes that reaches
            ' here is passed to HandlingError.ErrorToHandle.
            Dim Err As New HandlingError
            Err.ErrorToHandle(sqlex)
        Finally
            'richiudo la connessione
            sqlCon.Close()

        End Try

    End Sub

    'GESTIONE DELETE

    Sub DeleteUserRoom(ByVal Room As String)
        ' Removes every UtentiStanze row for the room, then hands off to DeleteMailingList.
        Dim strConnection As String = ConfigurationSettings.AppSettings.Item("strConnessione")
        Dim sqlCon As New SqlConnection(strConnection)

        Dim sqlDelete As String = "DELETE FROM [UtentiStanze] WHERE ([UtentiStanze].[Stanza] = @Stanza)"

        'Creo il Command specificando la query e la connessione
        Dim sqlCom As SqlCommand = New SqlCommand
        sqlCom.CommandText = sqlDelete
        sqlCom.Connection = sqlCon

        'Creo il parametro per la Query
        Dim param1 As SqlParameter = New SqlParameter
        param1.ParameterName = "@Stanza"
        param1.Value = Room
        param1.DbType = DbType.String
        sqlCom.Parameters.Add(param1)

        'Apro la connessione
        sqlCon.Open()

        Try
            sqlCom.ExecuteNonQuery()
            ' Runs only if the UtentiStanze delete did not throw.
            DeleteMailingList(Room)
        Catch sqlex As Exception
            Dim Err As New HandlingError
            Err.ErrorToHandle(sqlex)
        Finally
            'richiudo la connessione
            sqlCon.Close()
        End Try

    End Sub

    Sub DeleteMailingList(ByVal Room As String)
        Dim strConnection As String = ConfigurationSettings.AppSettings.Item("strConnessione")
        Dim sqlCon As New SqlConnection(strConnection)

        Dim sqlDelete As String = "DELETE FROM [UtentiMailingList] WHERE ([UtentiMailingList].[MailingListStanza] = @MailingListStanza)"

        'Creo il Command specificando la query e la connessione
        Dim sqlCom As SqlCommand = New SqlCommand
        sqlCom.CommandText = sqlDelete
        sqlCom.Connection = sqlCon

        'Creo il parametro per la Query
        Dim param1 As SqlParameter = New SqlParameter
        param1.ParameterName = "@MailingListStanza"
        param1.Value = Room
        param1.DbType = DbType.String
        sqlCom.Parameters.Add(param1)

        'Apro la connessione
        sqlCon.Open()

        Try
            sqlCom.ExecuteNonQuery()
            ' The startup script shows a confirmation and navigates the top window to
            ' ListRoom.aspx. It is registered only when the mailing-list delete succeeds.
            Page.RegisterStartupScript("codice", "<script>alert('La cancellazione è avvenuta con successo');top.location.href = ""ListRoom.aspx"";</script>")
        Catch sqlex As Exception
            Dim Err As New HandlingError
            Err.ErrorToHandle(sqlex)
        Finally
            'richiudo la connessione
            sqlCon.Close()
        End Try

    End Sub

    Public Function getTheData() As DataTable
        ' Loads all rooms sorted by name, sets the count label and stores the count in
        ' ViewState("CountItems") as a string.
        Dim strConnection As String = ConfigurationSettings.AppSettings.Item("strConnessione")
        Dim sqlCon As New SqlConnection(strConnection)

        Dim sqlSelect As String = "SELECT [Stanze].[IDStanza], [Stanze].[NomeStanza], [Stanze].[DescrizioneStanza], [Stanze].[MessaggioBenvenutoStanza], " & _
            "[Stanze].[UsernameResponsabileStanza] FROM [Stanze] ORDER BY [Stanze].[NomeStanza] ASC"

        'Creo il Command specificando la query e la connessione
        Dim sqlCom As SqlCommand = New SqlCommand
        sqlCom.CommandText = sqlSelect
        sqlCom.Connection = sqlCon

        Dim sqlDa As SqlDataAdapter = New SqlDataAdapter
        sqlDa.SelectCommand = sqlCom

        Dim dsStanze As New DataSet
        ' Fill opens and closes the connection itself when it is closed, so no explicit Open is
        ' needed here.
        sqlDa.Fill(dsStanze)

        ' Chooses the text by row count: 0 rows, 1 row, or otherwise e.g. "Sono presenti 7
        ' Stanze".
        If dsStanze.Tables(0).Rows.Count = 0 Then
            LabelCountUser.Text = "Non sono presenti Stanze"
        ElseIf dsStanze.Tables(0).Rows.Count = 1 Then
            LabelCountUser.Text = "E' presente una Stanza"
        Else
            LabelCountUser.Text = "Sono presenti " & dsStanze.Tables(0).Rows.Count.ToString() & " Stanze"
        End If
        ViewState("CountItems") = dsStanze.Tables(0).Rows.Count.ToString()
        Try
            getTheData = dsStanze.Tables(0).Copy
        Catch ex As Exception
            Dim Err As New HandlingError
            Err.ErrorToHandle(ex)
        Finally
            sqlCon.Close()
        End Try

    End Function

    Public Sub doPaging()
        ' Every call queries the database again; the result is not cached between requests.
        pagedData.DataSource = getTheData.DefaultView
        pagedData.AllowPaging = True
        pagedData.PageSize = 5
        Try
            ' A missing or non-numeric Page value makes Integer.Parse throw, which falls back to
            ' page 0. A numeric value is used as is, without a range check.
            pagedData.CurrentPageIndex = Integer.Parse(Request.QueryString.Item("Page"))
        Catch ex As Exception
            pagedData.CurrentPageIndex = 0
        End Try

        btnPrev.Visible = Not (pagedData.IsFirstPage)
        btnNext.Visible = Not (pagedData.IsLastPage)

        ' Index of the last page, e.g. 12 rooms at 5 per page give PageCount 3 and LastPage 2.
        ' Next_Click and Last_Click read it back.
        ViewState("LastPage") = pagedData.PageCount - 1

        ' When binding succeeds, every navigation control is set visible, overriding the
        ' visibility set from IsFirstPage/IsLastPage above. An IndexOutOfRangeException from
        ' binding is swallowed and leaves those controls as they were.
        Try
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

    Public Sub Prev_Click(ByVal [obj] As Object, ByVal e As EventArgs)
        ' On page 0 nothing happens. Otherwise the page reloads with the previous index, e.g.
        ' Page=2 leads to Page=1.
        If pagedData.CurrentPageIndex > 0 Then
            Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & (pagedData.CurrentPageIndex - 1))
        Else

        End If
    End Sub

    Public Sub Next_Click(ByVal [obj] As Object, ByVal e As EventArgs)
        ' LastPage was stored by doPaging earlier in this same request, so the bound reflects the
        ' current row count.
        If pagedData.CurrentPageIndex < CInt(ViewState("LastPage")) Then
            Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & (pagedData.CurrentPageIndex + 1))
        Else

        End If
    End Sub

    Public Sub First_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Always reloads with Page=0, independent of the current index.
        Response.Redirect(Request.CurrentExecutionFilePath & "?Page=0")
    End Sub

    Public Sub Last_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Uses the LastPage value stored in ViewState by doPaging.
        Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & ViewState("LastPage"))
    End Sub

    ''' <summary>
    ''' Returns an HTML fragment listing the room's users with the "User" role, one per line, or a
    ''' notice that the room has no users.
    ''' </summary>
    Public Function ListUserRoom(ByVal Room As String) As String
        Dim strConnection As String = ConfigurationSettings.AppSettings.Item("strConnessione")
        Dim sqlCon As New SqlConnection(strConnection)

        Dim strTestoRuoli As String
        Dim strTestoRuoliEsposto As String

        Dim sqlSelect As String = "SELECT DISTINCT [UtentiStanze].[UsernameUtente] FROM [UtentiStanze] WHERE ([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo)"
        'Creo il Command specificando la query e la connessione
        Dim sqlCom As SqlCommand = New SqlCommand
        sqlCom.CommandText = sqlSelect
        sqlCom.Connection = sqlCon

        'Creo il parametro per la Query
        Dim param1 As SqlParameter = New SqlParameter
        param1.ParameterName = "@Stanza"
        param1.Value = Room
        param1.DbType = DbType.String
        sqlCom.Parameters.Add(param1)

        'Creo il parametro per la Query
        Dim param2 As SqlParameter = New SqlParameter
        param2.ParameterName = "@RuoloLorleNo"
        ' Only rows with the role value "User" are listed; other roles in UtentiStanze are
        ' ignored.
        param2.Value = "User"
        param2.DbType = DbType.String
        sqlCom.Parameters.Add(param2)

        'Apro la connessione
        sqlCon.Open()

        Dim drTagRead As System.Data.IDataReader

        drTagRead = sqlCom.ExecuteReader(CommandBehavior.CloseConnection)

        Try
            While drTagRead.Read
                ' Each name is HTML-encoded before it is put into markup. The comma appended after
                ' it marks the line break applied below.
                strTestoRuoli = strTestoRuoli & Server.HtmlEncode(Convert.ToString(drTagRead.Item("UsernameUtente"))) & ","
            End While
            ' Every comma becomes a break, e.g. "a,b," becomes "a<br/>b<br/>". A comma inside a
            ' username would also be split onto a new line.
            strTestoRuoliEsposto = strTestoRuoli.Replace(",", "<br/>")

        Catch nullEx As NullReferenceException
            ' With no matching rows, strTestoRuoli is still Nothing and the Replace above throws
            ' NullReferenceException. That exception is the signal for an empty room and leads to
            ' this message.
            strTestoRuoliEsposto = "<br/>Questa Stanza è priva di Utenti ed è necessario popolarla."
        Catch sqlex As Exception
            Dim Err As New HandlingError
            Err.ErrorToHandle(sqlex)
        Finally
            'richiudo la connessione
            sqlCon.Close()

        End Try

        Return strTestoRuoliEsposto

    End Function

End Class
