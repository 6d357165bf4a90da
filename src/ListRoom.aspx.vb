Option Explicit On 

Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Web.Security


''' <summary>
''' Lists every room ten to a page, no, five to a page, and deletes a room on request, for
''' administrators only. Page_Init sends any request without an administrator session back to the
''' home page and creates a per-session form key. Page_Load first binds the page of rooms chosen by
''' the "Page" query value through doPaging and getTheData. It then runs the deletion chain, if the
''' postback qualifies: DeleteRoom removes the room by ID, UpdateUserRoom mails its active users,
''' DeleteUserRoom removes its user rows, and DeleteMailingList removes its list entries and reloads
''' the page. The navigation handlers move between pages only by redirecting with a new "Page"
''' value, so the paging state lives in the URL.
''' </summary>
Public Class ListRoom
    Inherits System.Web.UI.Page

#Region " Codice generato da Progettazione Web Form "

    'La chiamata è richiesta da Progettazione Web Form.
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

    'NOTA: la procedura che segue è richiesta da Progettazione Web Form.
    'Può essere modificata in Progettazione Web Form.  Non modificarla mediante l'editor del codice.
    Private designerPlaceholderDeclaration As System.Object
    ''' <summary>
    ''' Rebuilt by doPaging on every request; the Prev and Next handlers read its CurrentPageIndex,
    ''' which is valid because Page_Load runs before postback event handlers.
    ''' </summary>
    Private pagedData As New PagedDataSource
    ' Set when the room could not be deleted: its users and lists are then left as they are.
    Private StanzaNonCancellata As Boolean
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: il metodo che segue è richiesto da Progettazione Web Form
        'Non modificarlo nell'editor del codice.

        InitializeComponent()

        ' An empty or missing administrator value ends the forms login and the session before
        ' redirecting, so no later code on this page runs for such a request.
        If Session("AdministratorApplication") = "" Then
            FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
        ' The key is created once per session and then reused; Page_Load compares it with the copy
        ' saved in ViewState.
        If Session("ChiaveModulo") = "" Then Session("ChiaveModulo") = Guid.NewGuid().ToString()

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Inserire qui il codice della pagina utente necessario per l'inizializzazione
        doPaging()
        ' A deletion needs all three conditions: the posted ViewState carries this session's key,
        ' so the form was rendered in this session; the postback came from a control whose ID ends
        ' in "$LinkButtonDelete"; and the query string names a room ID. The list was already bound
        ' above, so this response still binds the room, and the startup script from
        ' DeleteMailingList reloads the page.
        If ViewState("ChiaveModulo") = Session("ChiaveModulo") AndAlso Request.Form("__EVENTTARGET") Like "*$LinkButtonDelete" AndAlso Request.QueryString("IDRoomToDelete") <> "" Then
            DeleteRoom(CInt(Request.QueryString("IDRoomToDelete")))
            ' Later steps match rows by room name from the query string, not by ID, and run only
            ' if DeleteRoom set no failure flag.
            UpdateUserRoom(Request.QueryString("NomeStanza"))
        End If
        ' Saved after the check, so the next postback is compared against the key rendered in this
        ' response.
        ViewState("ChiaveModulo") = Session("ChiaveModulo")
    End Sub


    Private Sub DeleteRoom(ByVal ID As Integer)

        Dim Connessioni As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim Comandi As IDbCommand
        Dim Parametro As IDataParameter
        Dim strDeleteSQL As String

        'Query per la cancellazione della stanza dal DB
        strDeleteSQL = "DELETE FROM [Stanze] " & _
                       "WHERE ([Stanze].[IDStanza] = @IDStanza)"

        Comandi = New SqlCommand
        Comandi.CommandText = strDeleteSQL
        Comandi.Connection = Connessioni


        Parametro = New SqlParameter
        Parametro.ParameterName = "@IDStanza"
        Parametro.Value = ID
        ' The integer ID is sent with a Decimal type; the comparison is done by SQL Server against
        ' IDStanza.
        Parametro.DbType = DbType.Decimal
        Comandi.Parameters.Add(Parametro)

        'Righe inserite con successo
        Dim intRigheInserite As Integer = 0
        Connessioni.Open()
        Try
            Comandi.ExecuteNonQuery()
        Catch ex As Exception
            ' Flagging the failure stops UpdateUserRoom, so no notice is sent and no user or list
            ' rows are removed for a room that still exists.
            StanzaNonCancellata = True
            Dim GestoreErroriSito As New HandlingError
            GestoreErroriSito.ErrorToHandle(ex)
        Finally
            Connessioni.Close()
        End Try

    End Sub

    Private Sub UpdateUserRoom(ByVal Room As String)
        If StanzaNonCancellata Then Exit Sub

        Dim Connessioni As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim Comandi As IDbCommand
        Dim Parametro As IDataParameter
        Dim strSQL As String
        Dim EmailsList As String
        Dim Reader As IDataReader 'Lettore dei dati


        'Query per l'elenco degli utenti attivi della stanza
        strSQL = "SELECT DISTINCT [UtentiStanze].[UsernameUtente] " & _
                 "FROM [UtentiStanze] " & _
                 "WHERE ([UtentiStanze].[Stanza] = @Stanza) " & _
                 " AND ([UtentiStanze].[Attivo] = 1)"

        Comandi = New SqlCommand
        Comandi.CommandText = strSQL
        Comandi.Connection = Connessioni


        Parametro = New SqlParameter
        Parametro.ParameterName = "@Stanza"
        Parametro.Value = Room
        Parametro.DbType = DbType.String
        Comandi.Parameters.Add(Parametro)

        'Apertura connessione e invio dei dati
        Connessioni.Open()
        ' CloseConnection ties the connection's life to the reader; the Finally block also closes
        ' the connection.
        Reader = Comandi.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            Do While Reader.Read
                ' Each name is followed by a comma, so "a" and "b" give "a,b,". EmailsList starts
                ' as Nothing, which the concatenation treats as an empty string.
                EmailsList = EmailsList & Reader.Item("UsernameUtente") & ","
            Loop

            Dim MailBody As String
            MailBody = ConfigurationSettings.AppSettings("TestoHeader")
            ' The room name is taken again from the query string and HTML-encoded because the body
            ' is sent as HTML between the configured header and footer.
            MailBody &= "Gentile Utente<br/>" & _
                       "La Stanza " & Server.HtmlEncode(Request.QueryString("NomeStanza")) & " ed i relativi Ruoli sono stati cancellati<br/>" & _
                       "Cordiali Saluti<br/>" & _
                       "LorleNo<br/>"
            MailBody &= ConfigurationSettings.AppSettings("TestoFooter")

            Dim Message As New MailMessage
            With Message
                .From = "LorleNo@localhost"
                .To = "MailingListPubblica@LorleNo.example"
                .Subject = "Aggiornamenti LorleNo "
                .BodyFormat = MailFormat.Html
                ' Drops the trailing comma: "a,b," becomes "a,b". With no active users the length
                ' is 0 and no Bcc is set, so only the fixed To address gets the notice.
                If Len(EmailsList) > 0 Then .Bcc = Microsoft.VisualBasic.Left(EmailsList, Len(EmailsList) - 1)
                .Body = MailBody
                .Priority = MailPriority.High
            End With

            ' The SMTP server is a shared static setting and is set from configuration just before
            ' each send.
            SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")

            SmtpMail.Send(Message)
        Catch ex As Exception
            Dim GestoreErroriSito As New HandlingError
            GestoreErroriSito.ErrorToHandle(ex)
        Finally
            Connessioni.Close()
            ' The room is gone whether or not the notice went out: its users and lists go too.
            DeleteUserRoom(Room)
        End Try

    End Sub

    ''' <summary>
    ''' Removes every membership row of the room, active or not, and moves on to the mailing list
    ''' only if this delete succeeds.
    ''' </summary>
    Private Sub DeleteUserRoom(ByVal Room As String)
        Dim Connessioni As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim Comandi As IDbCommand
        Dim Parametro As IDataParameter
        Dim strDeleteSQL As String

        'Query per la cancellazione degli utenti della stanza
        strDeleteSQL = "DELETE FROM [UtentiStanze] " & _
                       "WHERE ([UtentiStanze].[Stanza] = @Stanza)"

        Comandi = New SqlCommand
        Comandi.CommandText = strDeleteSQL
        Comandi.Connection = Connessioni


        Parametro = New SqlParameter
        Parametro.ParameterName = "@Stanza"
        Parametro.Value = Room
        Parametro.DbType = DbType.String
        Comandi.Parameters.Add(Parametro)

        Connessioni.Open()
        Try
            Comandi.ExecuteNonQuery()
            DeleteMailingList(Room)
        Catch ex As Exception
            Dim GestoreErroriSito As New HandlingError
            GestoreErroriSito.ErrorToHandle(ex)
        Finally
            Connessioni.Close()
        End Try
    End Sub

    Private Sub DeleteMailingList(ByVal Room As String)
        Dim Connessioni As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim Comandi As IDbCommand
        Dim Parametro As IDataParameter
        Dim strDeleteSQL As String

        'Query per la cancellazione della mailing list della stanza
        strDeleteSQL = "DELETE FROM [UtentiMailingList] " & _
                       "WHERE ([UtentiMailingList].[MailingListStanza] = @MailingListStanza)"

        Comandi = New SqlCommand
        Comandi.CommandText = strDeleteSQL
        Comandi.Connection = Connessioni


        Parametro = New SqlParameter
        Parametro.ParameterName = "@MailingListStanza"
        Parametro.Value = Room
        Parametro.DbType = DbType.String
        Comandi.Parameters.Add(Parametro)

        Connessioni.Open()
        Try
            Comandi.ExecuteNonQuery()
            ' Reached only at the end of a full chain; the script alerts and reloads the top
            ' window without a "Page" value, so the list reopens on its first page.
            Page.RegisterStartupScript("codice", "<script>alert('La cancellazione è avvenuta con successo');top.location.href = ""ListRoom.aspx"";</script>")
        Catch ex As Exception
            Dim GestoreErroriSito As New HandlingError
            GestoreErroriSito.ErrorToHandle(ex)
        Finally
            Connessioni.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads every room, sorted by name, and sets the count label as a side effect. The adapter
    ''' opens and closes the connection itself during Fill.
    ''' </summary>
    Function getTheData() As DataTable
        'IDbDataAdapter for filling
        Dim Connessioni As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSelect As String = "SELECT [Stanze].[IDStanza], [Stanze].[NomeStanza], [Stanze].[DescrizioneStanza], [Stanze].[MessaggioBenvenutoStanza], [Stanze].[UsernameResponsabileStanza] FROM [Stanze] ORDER BY [Stanze].[NomeStanza] ASC"
        Dim comandi As IDbCommand
        comandi = New SqlCommand
        comandi.CommandText = strSelect
        comandi.Connection = Connessioni
        Dim dataadapter As IDbDataAdapter = New SqlDataAdapter
        dataadapter.SelectCommand = comandi

        'DataSet
        Dim dataset As New DataSet

        'DataAdapter used to fill the dataset
        dataadapter.Fill(dataset)

        'Get the count of rooms
        If dataset.Tables(0).Rows.Count = 0 Then
            ' The wording has three cases: none, exactly one, or the number itself, such as "Sono
            ' presenti 7 Stanze".
            LabelCountUser.Text = "Non sono presenti Stanze"
        ElseIf dataset.Tables(0).Rows.Count = 1 Then
            LabelCountUser.Text = "E' presente una Stanza"
        Else
            LabelCountUser.Text = "Sono presenti " & dataset.Tables(0).Rows.Count.ToString & " Stanze"
        End If

        ViewState("CountItems") = dataset.Tables(0).Rows.Count.ToString
        ' returning a DataTable
        Try

            ' A copy of the table is returned, so the caller gets a table not owned by the filled
            ' DataSet.
            Return dataset.Tables(0).Copy

        Catch ex As Exception
            Dim GestoreErroriSito As New HandlingError
            GestoreErroriSito.ErrorToHandle(ex)
        Finally
            Connessioni.close()
        End Try

    End Function

    ''' <summary>
    ''' Selects the page of rooms shown and binds it, and records the last page index that
    ''' Next_Click and Last_Click use.
    ''' </summary>
    Sub doPaging()
        pagedData.DataSource = getTheData.DefaultView
        pagedData.AllowPaging = True
        ' With five rooms per page, 12 rooms give PageCount 3, pages 0 to 2, and LastPage 2.
        pagedData.PageSize = 5

        Try
            ' A missing or non-numeric "Page" value makes Parse throw, and the page falls back to
            ' 0.
            pagedData.CurrentPageIndex = Int32.Parse(Request.QueryString("Page"))
        Catch ex As Exception
            pagedData.CurrentPageIndex = 0
        End Try

        btnPrev.Visible = (Not (pagedData.IsFirstPage()))
        btnNext.Visible = (Not (pagedData.IsLastPage()))
        ViewState("LastPage") = pagedData.PageCount - 1

        ' The visibility settings below run only if binding finishes; an IndexOutOfRangeException
        ' from binding is caught with no further action.
        Try
            DataList1.DataSource = pagedData
            Me.DataList1.DataBind()
            DataList1.Visible = True
            btnFirst.Visible = True
            btnNext.Visible = True
            btnPrev.Visible = True
            btnLast.Visible = True
            Linkbutton1.Visible = True
            Linkbutton2.Visible = True
            Linkbutton3.Visible = True
            Linkbutton4.Visible = True
        Catch index As IndexOutOfRangeException
        End Try
    End Sub

    Public Sub Prev_Click(ByVal obj As Object, ByVal e As System.EventArgs)
        ' Already on page 0, the handler does nothing and the page stays as it is.
        If pagedData.CurrentPageIndex > 0 Then
            Response.Redirect(Request.CurrentExecutionFilePath & _
                         "?Page=" & _
                         (pagedData.CurrentPageIndex - 1))
        Else
            'None
        End If
    End Sub 'Prev_Click


    Public Sub Next_Click(ByVal obj As Object, ByVal e As System.EventArgs)
        ' LastPage comes from doPaging earlier in this request, so from page 1 of 3 it redirects
        ' to Page=2, and from page 2 it does nothing.
        If (pagedData.CurrentPageIndex < CInt(ViewState("LastPage"))) Then
            Response.Redirect(Request.CurrentExecutionFilePath & _
                          "?Page=" & _
                          (pagedData.CurrentPageIndex + 1))
        Else
            'None
        End If
    End Sub 'Next_Click

    Public Sub First_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Response.Redirect(Request.CurrentExecutionFilePath & "?Page=0")
    End Sub

    Public Sub Last_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Redirects to the index saved by doPaging, for example Page=2 when there are 12 rooms.
        Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & ViewState("LastPage"))
    End Sub

    ''' <summary>
    ''' Builds an HTML list of the room's active users whose role is "User", one name per line.
    ''' </summary>
    Function ListUserRoom(ByVal Room As String) As String
        Dim Connessioni As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strSelect As String
        Dim Comandi As IDbCommand
        Dim Reader As IDataReader
        Dim Parametro, ParametroRuolo As IDataParameter
        Dim TestoRuoli As String
        Dim TestoRuoliBr As String

        'Query per l'elenco degli utenti attivi con ruolo User della stanza
        strSelect = "SELECT DISTINCT [UtentiStanze].[UsernameUtente] " & _
                    "FROM [UtentiStanze] " & _
                    "WHERE ([UtentiStanze].[Stanza] = @Stanza) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo) AND ([UtentiStanze].[Attivo] = 1)"

        Comandi = New SqlCommand
        Comandi.CommandText = strSelect
        Comandi.Connection = Connessioni


        Parametro = New SqlParameter
        Parametro.ParameterName = "@Stanza"
        Parametro.Value = Room
        Parametro.DbType = DbType.String
        Comandi.Parameters.Add(Parametro)

        ParametroRuolo = New SqlParameter
        ParametroRuolo.ParameterName = "@RuoloLorleNo"
        ParametroRuolo.Value = "User"
        ParametroRuolo.DbType = DbType.String
        Comandi.Parameters.Add(ParametroRuolo)

        Connessioni.Open()
        Reader = Comandi.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            Do While Reader.Read
                TestoRuoli = TestoRuoli & Reader.Item("UsernameUtente") & ","
            Loop

            ' Every comma becomes a line break, so "a,b," becomes "a<br/>b<br/>". With no rows
            ' TestoRuoli is still Nothing, so Replace throws NullReferenceException, which the
            ' first Catch turns into the empty-room message.
            TestoRuoliBr = TestoRuoli.Replace(",", "<br/>")
            Return TestoRuoliBr
        Catch ex As System.NullReferenceException
            ' The empty-room message links to CreateUsers.aspx so the room can be populated.
            Return "<br/>Questa Stanza è priva di Utenti ed è necessario popolarla.<br/>Segui questo <a href='./CreateUsers.aspx'>link</a>"
        Catch ex As Exception
            ' For any other error the function reaches its end without a Return and gives back
            ' Nothing.
            Dim GestoreErroriSito As New HandlingError
            GestoreErroriSito.ErrorToHandle(ex)
        Finally
            Connessioni.Close()
        End Try


    End Function
End Class
