' Runs an admin-only ASP.NET page that searches active users by username, surname or company and
' lists the matches five per page in a DataList. The search handler stores the chosen SQL text and
' its single @Valore value in ViewState. getTheData replays that query on every bind, and doPaging
' shows the page whose index is also kept in ViewState. On each postback while results are shown,
' Page_Load rebinds before any click handler runs. As each item is created, per-user lookups
' against UtentiStanze and LoginUtenti fill its role labels, online icon and last-login text.
Imports System.Configuration
Imports System.Data
Imports System.Web.UI.WebControls
Public Class SearchUserAdminRoom
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Rebuilt on every request, so it holds no state between postbacks. Prev_Click and Next_Click
    ''' read CurrentPageIndex from it, which works only because Page_Load has already called
    ''' doPaging earlier in the same postback.
    ''' </summary>
    Dim pagedData As New PagedDataSource

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents LabelPresentation As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents TextBoxCognome As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents TextBoxAzienda As System.Web.UI.WebControls.TextBox
    Protected WithEvents ImageButtonSearch As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Linkbutton4 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList
    Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnPrev As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton
    Protected WithEvents ShowResult As System.Web.UI.WebControls.Panel
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents TextBoxUsrName As ASB.AutoSuggestBox

    'AVVIATO: la direttiva seguente è richiesta da Progettazione Web Form.
    'Può essere modificato utilizzando Progettazione Web Form.
    'Non modificare il codice con l'editor del codice.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' A missing session value compares equal to "" in VB, so both an absent key and an empty one
    ''' sign the user out, clear and abandon the session, and redirect to default.aspx under the
    ''' strPathHome folder. Redirect ends the response, so no later page event runs.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Il metodo che segue è richiesto da Progettazione Web Form.
        'Non modificare il codice con l'editor del codice.
        InitializeComponent()
        If Session("AdministratorRoom") = "" Then
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

    ''' <summary>
    ''' ShowResult.Visible comes back from view state, so this rebinds only after a search that
    ''' found rows. Because Load precedes postback events, pagedData carries the current page index
    ''' when the paging handlers run.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (Me.Page.IsPostBack And ShowResult.Visible) Then
            doPaging()
        End If
    End Sub

    Private Sub ImageButtonSearch_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButtonSearch.Click
        Try

            ' Clears the previous search so a stale query is not reused if none of the boxes below
            ' is filled.
            ViewState("QueryString") = ""
            ViewState("QueryValue") = ""
            Dim DbProvider As IDbConnection
            DbProvider = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
            ' The three filters are checked in turn and each non-empty one overwrites the
            ' previous, so company beats surname and surname beats username. For example, username
            ' "mrossi" with surname "Rossi" searches by surname only. With all three empty, the
            ' command text stays "" and the Fill call throws into the empty Catch, leaving the
            ' page as it was.
            If TextBoxUsrName.Text <> "" Then
                ' An exact match on Username, restricted to active users; unlike the company
                ' search this has no ORDER BY.
                ViewState("QueryString") = "SELECT [Utenti].* FROM [Utenti] WHERE (([Utenti].[Attivo] = 1) And ([Utenti].[Username] = @Valore))"
                ViewState("QueryValue") = Trim(TextBoxUsrName.Text)
            End If
            If TextBoxCognome.Text <> "" Then
                ViewState("QueryString") = "SELECT [Utenti].* FROM [Utenti] WHERE (([Utenti].[Attivo] = 1) And ([Utenti].[Cognome] = @Valore))"
                ViewState("QueryValue") = Trim(TextBoxCognome.Text)
            End If
            If TextBoxAzienda.Text <> "" Then
                ' The company term goes through a varchar(100) variable, the size of Azienda, so
                ' it is searched whole. CHARINDEX under a case-insensitive collation matches it
                ' anywhere inside Azienda, so "costr" also finds "Rossi Costruzioni".
                ViewState("QueryString") = "DECLARE @Cerca varchar(100);" & _
                    "SET @Cerca = @Valore; " & _
                    "SELECT [Utenti].* FROM [Utenti] " & _
                    "WHERE CHARINDEX( @Cerca, Azienda COLLATE SQL_Latin1_General_CP1_CI_AS) <> 0 " & _
                    "AND ([Utenti].[Attivo] = 1) " & _
                    " Order By [Utenti].[Username] DESC"
                ViewState("QueryValue") = Trim(TextBoxAzienda.Text)

            End If
            ' Built from the same ViewState entries that getTheData replays later, so the first
            ' bind and every later page show the same result set.
            Dim Mycommand As IDbCommand = New SqlClient.SqlCommand
            Mycommand.CommandText = ViewState("QueryString")
            Mycommand.Connection = DbProvider
            ' One @Valore parameter serves all three query shapes; the company query copies it
            ' into @Cerca before searching.
            Dim Valore As IDataParameter = New SqlClient.SqlParameter
            Valore.ParameterName = "@Valore"
            Valore.Value = CStr(ViewState("QueryValue"))
            Valore.DbType = DbType.String
            Mycommand.Parameters.Add(Valore)
            Dim DbAdapter As IDbDataAdapter = New SqlClient.SqlDataAdapter()
            DbAdapter.SelectCommand = Mycommand
            Dim DSet As New DataSet
            ' The adapter opens and closes the connection itself, so DbProvider is never opened
            ' explicitly here.
            DbAdapter.Fill(DSet)
            ' Here the query runs only to test for hits. On a hit the page index is reset to 0 and
            ' doPaging runs the query again to bind the first page. With no hits an alert is
            ' registered under the key "codice" and the panel is hidden, so later postbacks skip
            ' paging.
            If (DSet.Tables(0).Rows.Count <> 0) Then
                ViewState("Page") = 0
                doPaging()
                ShowResult.Visible = True
            Else
                Me.Page.RegisterStartupScript("codice", "<script>alert('La ricerca non ha prodotto risultato');</script>")
                ShowResult.Visible = False
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns rows only when the name appears in both Utenti and UtentiStanze; the two tables are
    ''' filtered separately with no condition linking them. On a hit it calls the five lookup
    ''' functions in turn, and the strings they return are not kept.
    ''' </summary>
    Sub CheckRightUser(ByVal Username As String)
        Dim DbProvider As IDbConnection
        DbProvider = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim UsernameUtente, Username1 As IDataParameter
        ''''''''''''''''''''''''''''''''Controllo correttezza Username'''''''''''''''''''''''''''
        Dim SqlCmd7 As String = "SELECT DISTINCT [Utenti].[Username], [UtentiStanze].[UsernameUtente] " & _
        "FROM [Utenti], [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([Utenti].[Username] = @Username))"
        Dim Mycommand7 As IDbCommand = New SqlClient.SqlCommand
        Mycommand7.CommandText = SqlCmd7
        Mycommand7.Connection = DbProvider

        UsernameUtente = New SqlClient.SqlParameter
        UsernameUtente.ParameterName = "@UsernameUtente"
        UsernameUtente.Value = Username
        UsernameUtente.DbType = DbType.String
        Mycommand7.Parameters.Add(UsernameUtente)

        Username1 = New SqlClient.SqlParameter
        Username1.ParameterName = "@Username"
        Username1.Value = Username
        Username1.DbType = DbType.String
        Mycommand7.Parameters.Add(Username1)

        Dim DbAdapter7 As IDbDataAdapter = New SqlClient.SqlDataAdapter()
        DbAdapter7.SelectCommand = Mycommand7

        Dim DSet7 As New DataSet
        DbAdapter7.Fill(DSet7)

        If DSet7.Tables(0).Rows.Count = 0 Then
            ' Uses the same startup-script key "codice" as the search alert, so only one of the
            ' two can be registered per request.
            Me.Page.RegisterStartupScript("codice", "<script>alert('Questo utente non ha assegnato alcun Ruolo nell\'ambito di LorleNo');</script>")
            Exit Sub
        Else
            ListUserAdminApplication(Username)
            ListUserAdminRoom(Username)
            ListUser(Username)
            IsOnline(Username)
            LastLogin(Username)
        End If
    End Sub
    ''' <summary>
    ''' Returns the bold administrator message when the user has at least one UtentiStanze row with
    ''' role AdministratorApplication. With no such row, ReturnValue is never assigned and the
    ''' function returns Nothing, which a Label shows as empty text.
    ''' </summary>
    Function ListUserAdminApplication(ByVal user As String) As String
        Dim ReturnValue As String
        Dim Y As Integer
        Dim DbProvider As IDbConnection
        DbProvider = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim User1 As IDataParameter
        Dim Admin As IDataParameter
        ''''''''''''''''''Provider per sapere se l'utente passato come argomento è Amministratore dell'applicazione
        Dim SqlCmd5 As String = "SELECT [UtentiStanze].[Stanza] " & _
                                "FROM [UtentiStanze] " & _
                                "WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"

        Dim Mycommand5 As IDbCommand = New SqlClient.SqlCommand
        Mycommand5.CommandText = SqlCmd5
        Mycommand5.Connection = DbProvider

        User1 = New SqlClient.SqlParameter
        User1.ParameterName = "@UsernameUtente"
        User1.Value = user
        User1.DbType = DbType.String
        Mycommand5.Parameters.Add(User1)

        Admin = New SqlClient.SqlParameter
        Admin.ParameterName = "@RuoloLorleNo"
        Admin.Value = "AdministratorApplication"
        Admin.DbType = DbType.String
        Mycommand5.Parameters.Add(Admin)

        Dim DbAdapter5 As IDbDataAdapter = New SqlClient.SqlDataAdapter()

        DbAdapter5.SelectCommand = Mycommand5

        Dim DSet5 As New DataSet
        ' The filled DataSet is not read; the result comes from the reader opened below, which
        ' runs the same command again on a connection it opens itself.
        DbAdapter5.Fill(DSet5)

        DbProvider.Open()
        ' CloseConnection ties the connection to the reader; the Finally block closes the
        ' connection explicitly as well.
        Dim DReader1 As IDataReader = Mycommand5.ExecuteReader(CommandBehavior.CloseConnection)
        Y = 0

        Try
            While DReader1.Read
                Y = Y + 1
                If Y = 0 Then
                    ReturnValue = ""
                Else
                    ReturnValue = "<b>L'Utente è l'Amministratore di LorleNo</b><br/>"
                End If
            End While
        Catch ex As Exception
            Dim UtilErr As New HandlingError
            UtilErr.ErrorToHandle(ex)
        Finally
            DbProvider.Close()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Collects every Stanza where the user's role is AdministratorRoom. Each name is followed by a
    ''' comma, and all commas then become &lt;br/&gt;. For example, rooms Sala1 and Sala2 give
    ''' "Sala1,Sala2," and then "Sala1&lt;br/&gt;Sala2&lt;br/&gt;" after the header. A room name
    ''' that itself contains a comma is split across lines, and with no rows the function returns
    ''' Nothing.
    ''' </summary>
    Function ListUserAdminRoom(ByVal user As String) As String
        Dim Contatore As Integer

        Dim StringListRoom, ListRoom As String
        Dim DbProvider As IDbConnection
        DbProvider = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim User1 As IDataParameter
        Dim RuoloLorleNo As IDataParameter
        ''''''''''''''''''Verifica se l'Utente passato come argomento è Admin di Stanza
        Dim SqlCmd9 As String = "SELECT [UtentiStanze].[Stanza] " & _
                                "FROM [UtentiStanze] " & _
                                "WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        Dim Mycommand9 As IDbCommand = New SqlClient.SqlCommand
        Mycommand9.CommandText = SqlCmd9
        Mycommand9.Connection = DbProvider

        User1 = New SqlClient.SqlParameter
        User1.ParameterName = "@UsernameUtente"
        User1.Value = user
        User1.DbType = DbType.String
        Mycommand9.Parameters.Add(User1)

        RuoloLorleNo = New SqlClient.SqlParameter
        RuoloLorleNo.ParameterName = "@RuoloLorleNo"
        RuoloLorleNo.Value = "AdministratorRoom"
        RuoloLorleNo.DbType = DbType.String
        Mycommand9.Parameters.Add(RuoloLorleNo)

        Dim DbAdapter9 As IDbDataAdapter = New SqlClient.SqlDataAdapter()

        DbAdapter9.SelectCommand = Mycommand9

        Dim DSet9 As New DataSet
        DbAdapter9.Fill(DSet9)

        DbProvider.Open()
        Dim DReader2 As IDataReader = Mycommand9.ExecuteReader(CommandBehavior.CloseConnection)
        Dim MessageAdminRoom As String = "<b>L'Utente è Amministratore delle seguenti Stanze</b><br/>"

        Contatore = 0
        Try
            While DReader2.Read
                Contatore = Contatore + 1
                ' StringListRoom starts as Nothing, which & treats as "", so the first room needs
                ' no special case.
                StringListRoom = StringListRoom & DReader2("Stanza") & ","
                If Contatore = 0 Then
                    ListRoom = "L'Utente non è Amministratore di alcuna Stanza"
                Else
                    ListRoom = MessageAdminRoom + StringListRoom.Replace(",", "<br/>")
                End If
            End While
        Catch ex As Exception
            Dim UtilErr As New HandlingError : UtilErr.ErrorToHandle(ex)
        Finally : DbProvider.Close()
        End Try
        Return ListRoom
    End Function

    ''' <summary>
    ''' Works the same way as ListUserAdminRoom but matches role "User", listing the rooms the user
    ''' belongs to as a plain member; with no rows it returns Nothing.
    ''' </summary>
    Function ListUser(ByVal User As String) As String
        Dim Contatore As Integer

        Dim StringListRoom, ListRoom As String
        Dim DbProvider As IDbConnection
        DbProvider = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim User1 As IDataParameter
        Dim RuoloLorleNo As IDataParameter
        ''''''''''''''''''''''''''CONTROLLO SE L'UTENTE PASSATO FA PARTE O NO DI UNA STANZA COME SEMPLICE UTENTE

        Dim SqlCmd9 As String = "SELECT [UtentiStanze].[Stanza] " & _
                "FROM [UtentiStanze] " & _
                "WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        Dim Mycommand9 As IDbCommand = New SqlClient.SqlCommand
        Mycommand9.CommandText = SqlCmd9
        Mycommand9.Connection = DbProvider

        User1 = New SqlClient.SqlParameter
        User1.ParameterName = "@UsernameUtente"
        User1.Value = User
        User1.DbType = DbType.String
        Mycommand9.Parameters.Add(User1)

        RuoloLorleNo = New SqlClient.SqlParameter
        RuoloLorleNo.ParameterName = "@RuoloLorleNo"
        RuoloLorleNo.Value = "User"
        RuoloLorleNo.DbType = DbType.String
        Mycommand9.Parameters.Add(RuoloLorleNo)

        Dim DbAdapter9 As IDbDataAdapter = New SqlClient.SqlDataAdapter()

        DbAdapter9.SelectCommand = Mycommand9

        Dim DSet9 As New DataSet
        DbAdapter9.Fill(DSet9)

        DbProvider.Open()
        Dim DReader2 As IDataReader = Mycommand9.ExecuteReader(CommandBehavior.CloseConnection)
        Dim MessageUser As String = "<b>L'Utente fa parte delle seguenti Stanze</b><br/>"

        Contatore = 0
        Try
            While DReader2.Read
                Contatore = Contatore + 1
                StringListRoom = StringListRoom & DReader2("Stanza") & ","
                If Contatore = 0 Then
                    ListRoom = "L'Utente non fa parte di alcuna Stanza"
                Else
                    ListRoom = MessageUser + StringListRoom.Replace(",", "<br/>")
                End If
            End While
        Catch ex As Exception
            Dim UtilErr As New HandlingError : UtilErr.ErrorToHandle(ex)
        Finally : DbProvider.Close()
        End Try

        Return ListRoom
    End Function

    ''' <summary>
    ''' Scans the whole LoginUtenti table with no WHERE clause and returns the relative URL of the
    ''' online or offline icon. Item_Created compares the result against these exact strings, so the
    ''' two paths must stay identical in both places.
    ''' </summary>
    Function IsOnline(ByVal User As String) As String
        Dim Stato As String
        Dim DbProvider As IDbConnection
        Dim SQLCmd As String
        Dim DReader As IDataReader

        Dim username As String = User

        DbProvider = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        SQLCmd = "SELECT [LoginUtenti].[UtenteOnLine], [LoginUtenti].[UtenteOffLine] FROM [LoginUtenti]"
        Dim Mycommand As IDbCommand = New SqlClient.SqlCommand
        Mycommand.CommandText = SQLCmd
        Mycommand.Connection = DbProvider
        DbProvider.Open()
        DReader = Mycommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            ' A row showing the user online ends the search; otherwise every row sets offline.
            ' With no rows the result is Nothing.
            While DReader.Read()
                ' VB And evaluates both sides. The non-empty test matters only when User is "",
                ' where it stops an empty column from counting as a match.
                If System.Convert.ToString(DReader("UtenteOnLine")) <> "" And System.Convert.ToString(DReader("UtenteOnLine")) = User Then
                    Stato = "../APP_Skin/img/Emoticons/online.gif"
                    Exit While
                ElseIf System.Convert.ToString(DReader("UtenteOffLine")) <> "" And System.Convert.ToString(DReader("UtenteOffLine")) = User Then
                    Stato = "../APP_Skin/img/Emoticons/offline.gif"
                Else
                    Stato = "../APP_Skin/img/Emoticons/offline.gif"
                End If
            End While
        Catch ex As Exception
            Dim UtilErr As New HandlingError
            UtilErr.ErrorToHandle(ex)
        Finally
            DbProvider.Close()
        End Try
        Return Stato
    End Function
    ''' <summary>
    ''' Takes the newest LoginUtenti row (highest ID) naming the user in either the online or
    ''' offline column. A non-empty Logout overwrites the Login text. For example, a row with both
    ''' set yields "L'utente è uscito il …", and a DBNull Logout converts to "" so the login message
    ''' stays. With no row the result is Nothing.
    ''' </summary>
    Function LastLogin(ByVal User As String) As String
        Dim strResult As String
        Dim DbProvider As IDbConnection
        Dim SQLCmd As String
        Dim DReader As IDataReader

        Dim username As String = User

        DbProvider = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        SQLCmd = "SELECT TOP 1 [LoginUtenti].[Login], [LoginUtenti].[Logout] FROM [LoginUtenti] WHERE " & _
        "([LoginUtenti].[UtenteOnLine] = @Utente) or ([LoginUtenti].[UtenteOffLine] = @Utente) ORDER BY ID DESC"

        Dim Mycommand As IDbCommand = New SqlClient.SqlCommand
        Mycommand.CommandText = SQLCmd
        Mycommand.Connection = DbProvider
        Dim Utente As IDataParameter = New SqlClient.SqlParameter
        Utente.ParameterName = "@Utente"
        ' Appending "" turns a Nothing argument into "", so the parameter always carries a string.
        Utente.Value = User & ""
        Utente.DbType = DbType.String
        Mycommand.Parameters.Add(Utente)
        DbProvider.Open()
        DReader = Mycommand.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            While DReader.Read()
                If System.Convert.ToString(DReader("Login")) <> "" Then
                    strResult = "L'ultimo ingresso è avvenuto il " & DReader("Login")
                End If
                If System.Convert.ToString(DReader("Logout")) <> "" Then
                    strResult = "L'utente è uscito il " & DReader("Logout")
                End If
            End While

        Catch ex As Exception

            Dim UtilErr As New HandlingError
            UtilErr.ErrorToHandle(ex)
        Finally
            DbProvider.Close()
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Runs the query and value stored by the last search on every call, so each page change
    ''' re-reads the database rather than caching the earlier result. It returns a detached copy of
    ''' the first table.
    ''' </summary>
    Public Function getTheData() As DataTable
        Dim DbProvider As IDbConnection

        DbProvider = New SqlClient.SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim SqlCmd6 As String
        SqlCmd6 = CStr(ViewState("QueryString"))
        Dim Mycommand6 As IDbCommand = New SqlClient.SqlCommand
        Mycommand6.CommandText = SqlCmd6
        Mycommand6.Connection = DbProvider
        Dim Valore As IDataParameter = New SqlClient.SqlParameter
        Valore.ParameterName = "@Valore"
        Valore.Value = CStr(ViewState("QueryValue")) & ""
        Valore.DbType = DbType.String
        Mycommand6.Parameters.Add(Valore)

        Dim DbAdapter6 As IDbDataAdapter = New SqlClient.SqlDataAdapter()
        DbAdapter6.SelectCommand = Mycommand6
        Dim DSet6 As New DataSet
        DbAdapter6.Fill(DSet6)

        'Usato per salvare lo stato del numero della pagina
        ViewState("CountItems") = DSet6.Tables(0).Rows.Count.ToString
        Try
            getTheData = DSet6.Tables(0).Copy
        Catch ex As Exception

            Dim UtilErr As New HandlingError
            UtilErr.ErrorToHandle(ex)
        Finally

            DbProvider.Close()
        End Try
    End Function

    ''' <summary>
    ''' Wraps the full result in a PagedDataSource of 5 rows and binds only the page whose index is
    ''' in ViewState. For example, 12 rows give PageCount 3, LastPage 2, and page index 2 shows rows
    ''' 11 and 12.
    ''' </summary>
    Public Sub doPaging()
        Dim DBDataSource As DataTable = getTheData()
        pagedData.DataSource = DBDataSource.DefaultView()

        pagedData.AllowPaging = True
        pagedData.PageSize = 5 'Change the num of items to display per page

        Try
            ' The page index is kept in ViewState; a new search starts at page 0.
            pagedData.CurrentPageIndex = CInt(ViewState("Page"))
        Catch ex As Exception
            ' A missing or non-numeric ViewState("Page") falls back to the first page.
            pagedData.CurrentPageIndex = 0
        End Try

        ' These two settings last only if the bind below throws; after a successful bind all four
        ' navigation buttons are made visible regardless of the current page.
        btnPrev.Visible = Not pagedData.IsFirstPage
        btnNext.Visible = Not pagedData.IsLastPage

        ' Stored for Next_Click's upper bound and as Last_Click's target index.
        ViewState("LastPage") = pagedData.PageCount - 1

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

        Catch ex As Exception

            Dim UtilErr As New HandlingError
            UtilErr.ErrorToHandle(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Steps back one page only when the index bound earlier in this postback is above 0; the new
    ''' index goes to ViewState and the list is rebound.
    ''' </summary>
    Public Sub Prev_Click(ByVal obj As System.Object, ByVal e As System.EventArgs)
        If Not (pagedData.CurrentPageIndex <= 0) Then
            ViewState("Page") = (pagedData.CurrentPageIndex - 1)
            doPaging()
        Else
            'Prev at beginning. Do nothing
        End If
    End Sub

    ''' <summary>
    ''' Compares against LastPage saved by the previous doPaging, so Next stops on the final page
    ''' instead of moving past it.
    ''' </summary>
    Public Sub Next_Click(ByVal obj As System.Object, ByVal e As System.EventArgs)
        If Not (pagedData.CurrentPageIndex >= CInt(ViewState("LastPage"))) Then
            ViewState("Page") = (pagedData.CurrentPageIndex + 1)
            doPaging()
        Else
            'Next at end. Do Nothing
        End If
    End Sub

    ''' <summary>
    ''' Jumps to page 0 without any bounds check, since page 0 always exists.
    ''' </summary>
    Public Sub First_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ViewState("Page") = 0
        doPaging()
    End Sub

    ''' <summary>
    ''' Copies the stored last index straight into the page index and rebinds.
    ''' </summary>
    Public Sub Last_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ViewState("Page") = ViewState("LastPage")
        doPaging()
    End Sub

    ''' <summary>
    ''' Fires both when items are bound and when they are rebuilt from view state. In the rebuilt
    ''' case DataItem is Nothing, and the resulting NullReferenceException is caught and ignored,
    ''' which leaves those labels empty until the next bind. The value in the row's second column is
    ''' passed as the user key to every lookup.
    ''' </summary>
    Public Sub Item_Created(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        'Evento che si verifica tutte le volte che viene creato un item

        Try
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                Dim ListUsrAdminAPP As Label = CType(e.Item.FindControl("LabelAdminApplication"), Label)
                Dim ListUsrAdminRoom As Label = CType(e.Item.FindControl("LabelAdminRoom"), Label)
                Dim ListUser As Label = CType(e.Item.FindControl("LabelUser"), Label)
                Dim UsrOnline As Image = CType(e.Item.FindControl("UserOnline"), Image)
                Dim LastLogin As Label = CType(e.Item.FindControl("LblLastLogin"), Label)

                ' Each lookup opens its own connection, so every data item costs several database
                ' queries on each bind. Binding happens on every postback while results are shown.
                ListUsrAdminAPP.Text = Me.ListUserAdminApplication(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
                ListUsrAdminRoom.Text = Me.ListUserAdminRoom(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
                ListUser.Text = Me.ListUser(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())

                ' IsOnline runs again for the comparison and the assignment. When it returns
                ' Nothing (an empty LoginUtenti table), neither branch matches and the image keeps
                ' its markup defaults.
                If IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString()) = "../APP_Skin/img/Emoticons/online.gif" Then
                    UsrOnline.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
                    UsrOnline.ToolTip = "L'Utente è Online"
                ElseIf IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString()) = "../APP_Skin/img/Emoticons/offline.gif" Then
                    UsrOnline.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
                    UsrOnline.ToolTip = "L'Utente non è Online"
                End If

                LastLogin.Text = Me.LastLogin(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
            End If

        Catch ex As NullReferenceException

        End Try
    End Sub

    ''' <summary>
    ''' Returns to SearchUser.aspx, discarding the current search held in ViewState.
    ''' </summary>
    Private Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        Response.Redirect("SearchUser.aspx")
    End Sub

    ''' <summary>
    ''' Does the same as ImageButton1_Click, but as a command handler for buttons that raise a
    ''' Command event.
    ''' </summary>
    Sub CommandBtn_Close(ByVal sender As Object, ByVal e As CommandEventArgs)
        Response.Redirect("SearchUser.aspx")
    End Sub
End Class
