' The page searches active users in the Utenti table by username, surname or company text and
' shows the matches five per page in a DataList with first, previous, next and last buttons. A
' search click saves the SQL text and its single @Valore value in ViewState. On each later
' postback getTheData runs that saved query again, and doPaging binds the page whose index is held
' in ViewState("Page"). While each row is bound, Item_Created fills its labels with HTML from the
' role lookups, the online image from IsOnline and the last-access text from LastLogin, and each
' lookup opens its own connection. Page_Load must run doPaging before the navigation handlers read
' pagedData.CurrentPageIndex.
Imports ASB
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports System.Math

Public Class SearchUserUserRoom
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' This field is recreated on every request, so its CurrentPageIndex holds a value only after
    ''' doPaging has run in the same request.
    ''' </summary>
    Dim pagedData As New PagedDataSource

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As Object

    'NOTA: lo spostamento o la rimozione della procedura che segue può comportare delle variazioni nella Progettazione Web Form.
    'Non modificarla mediante l'editor del codice.
#End Region

    ''' <summary>
    ''' Init runs before Load and before any postback handler, so this session check gates
    ''' everything else on the page.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'Inizio
        'Inserire qui il codice di inizializzazione della pagina utente.
        InitializeComponent()

        ' When the session has no UserRoom value, the forms ticket is dropped and the session is
        ' ended before the redirect, so the user has to start again from the home page.
        If Session("UserRoom") = "" Then
            'se la connessione della sessione equivale a ""

            'viene elminata la password inviata al server per l'autenticazione del nome dell'utente
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()

            ' The redirect ends the response, so Page_Load and the click handlers do not run for
            ' this request. strPathHome must end with a path separator because default.aspx is
            ' appended to it directly.
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If

    End Sub


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' ShowResult.Visible comes back from ViewState, so this runs only after a search that
        ' found rows. It rebinds the list and sets pagedData.CurrentPageIndex, which Prev_Click
        ' and Next_Click compare against later in the same request.
        If Page.IsPostBack = True And ShowResult.Visible = True Then
            'se la pagina è rifreshata nella viewstate v'è la strina di ricerca prepara ed esegue il paging dei dati
            doPaging()
        End If
    End Sub

    Private Sub ImageButtonSearch_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButtonSearch.Click
        Try

            ' Both values are cleared first. If all three boxes are empty, the command runs with
            ' empty text and Fill throws. The exception ends in the Catch below, so the result
            ' panel keeps its previous state.
            ViewState("QueryString") = ""
            ViewState("QueryValue") = ""
            Dim objDataSet As DataSet
            Dim objDataAdapter As IDbDataAdapter
            Dim cmd As IDbCommand
            Dim db As IDbConnection
            db = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
            ' The checks run in sequence and each filled box overwrites the one before it, so
            ' company beats surname and surname beats username. For example, with username and
            ' company both filled, only the company search runs.
            If TextBoxUsrName.Text <> "" Then
                ViewState("QueryString") = "SELECT [Utenti].* FROM [Utenti]" & _
                " WHERE (([Utenti].[Attivo] = 1) And ([Utenti].[Username] = @Valore))"
                ' The box is tested before trimming, so a box that holds only spaces still selects
                ' this search, with an empty value.
                ViewState("QueryValue") = Trim(TextBoxUsrName.Text)
            End If


            If TextBoxCognome.Text <> "" Then
                ViewState("QueryString") = "SELECT [Utenti].* FROM [Utenti]" & _
                " WHERE (([Utenti].[Attivo] = 1) And ([Utenti].[Cognome] = @Valore))"
                ViewState("QueryValue") = Trim(TextBoxCognome.Text)
            End If

            If TextBoxAzienda.Text <> "" Then
                ' @Cerca is varchar(100), the size of Azienda, so the whole company text is
                ' searched. CHARINDEX with a case-insensitive collation matches that text anywhere
                ' inside Azienda.
                ViewState("QueryString") = "DECLARE @Cerca varchar(100);" & _
               "SET @Cerca = @Valore; " & _
                "SELECT [Utenti].* FROM [Utenti] WHERE CHARINDEX( @Cerca, Azienda COLLATE SQL_Latin1_General_CP1_CI_AS) <> 0 AND ([Utenti].[Attivo] = 1)  Order By [Utenti].[Username] DESC"
                ViewState("QueryValue") = Trim(TextBoxAzienda.Text)

            End If

            cmd = New SqlCommand
            ' The text and value are kept in ViewState so that getTheData can rebuild the same
            ' command on later postbacks without reading the text boxes again.
            cmd.CommandText = ViewState("QueryString")
            cmd.Connection = db
            ' The one @Valore parameter serves all three query forms, which keeps the typed text
            ' out of the SQL string.
            Dim Valore As IDataParameter = New SqlParameter
            Valore.ParameterName = "@Valore"
            Valore.Value = CStr(ViewState("QueryValue"))
            Valore.DbType = DbType.String
            cmd.Parameters.Add(Valore)
            objDataAdapter = New SqlDataAdapter
            objDataAdapter.SelectCommand = cmd
            objDataSet = New DataSet
            ' This Fill only decides whether anything matched. doPaging runs the query again
            ' through getTheData to get the rows it binds.
            objDataAdapter.Fill(objDataSet)
            If objDataSet.Tables(0).Rows.Count <> 0 Then
                ' A new search starts at page 0 rather than keeping the page index of an earlier
                ' search.
                ViewState("Page") = 0
                doPaging()
                ShowResult.Visible = True
            Else
                ' The script is registered under the key "codice". CheckRightUser uses the same
                ' key, and only the first script registered under a key in one request is emitted.
                Page.RegisterStartupScript("codice", "<script>alert('La ricerca non ha prodotto risultato');</script>")
                ShowResult.Visible = False
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The two tables are listed with no condition between them. A row comes back only when the
    ''' name exists in Utenti and also appears as UsernameUtente in UtentiStanze; otherwise an alert
    ''' is queued. When a row exists, the five per-user lookups run in turn.
    ''' </summary>
    Sub CheckRightUser(ByVal Username As String)
        'Controllo se l'utenteha ruoli in capo alle stanze
        Dim objDataSet As DataSet
        Dim objDataAdapter As IDbDataAdapter
        Dim cmd As IDbCommand
        Dim db As IDbConnection
        db = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim UsernameUtente, Username1 As IDataParameter

        Dim nQueryString As String = _
         "SELECT DISTINCT [Utenti].[Username], [UtentiStanze].[UsernameUtente]" & _
     " FROM [Utenti], [UtentiStanze]" & _
     " WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([Utenti].[Username] = @Username))"
        cmd = New SqlCommand
        cmd.CommandText = nQueryString
        cmd.Connection = db
        UsernameUtente = New SqlParameter
        UsernameUtente.ParameterName = "@UsernameUtente"
        UsernameUtente.Value = Username
        UsernameUtente.DbType = DbType.String
        cmd.Parameters.Add(UsernameUtente)

        Username1 = New SqlParameter
        Username1.ParameterName = "@Username"
        Username1.Value = Username
        Username1.DbType = DbType.String
        cmd.Parameters.Add(Username1)

        objDataAdapter = New SqlDataAdapter
        objDataAdapter.SelectCommand = cmd
        objDataSet = New DataSet
        objDataAdapter.Fill(objDataSet)
        If objDataSet.Tables(0).Rows.Count = 0 Then
            'Messaggio
            Page.RegisterStartupScript("codice", "<script>alert('Questo utente non ha assegnato alcun Ruolo nell\'ambito di LorleNo');</script>")
        Else
            ListUserAdminApplication(Username)
            ListUserAdminRoom(Username)
            ListUser(Username)
            IsOnline(Username)
            LastLogin(Username)
        End If
    End Sub

    ''' <summary>
    ''' The method returns a bold HTML line when at least one UtentiStanze row gives the user the
    ''' AdministratorApplication role. Every row read sets the same text. With no rows the result
    ''' stays Nothing, which a Label shows as empty.
    ''' </summary>
    Function ListUserAdminApplication(ByVal user As String) As String

        Dim UsernameUtente, RuoloUtente As IDataParameter
        Dim db As IDbConnection
        db = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objDataSet As DataSet
        Dim objDataAdapter As IDbDataAdapter
        Dim nQueryString As String = _
           "SELECT [UtentiStanze].[Stanza]" & _
 " FROM [UtentiStanze]" & _
 " WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        Dim cmd As IDbCommand = New SqlCommand
        cmd.CommandText = nQueryString
        cmd.Connection = db
        UsernameUtente = New SqlParameter
        UsernameUtente.ParameterName = "@UsernameUtente"
        UsernameUtente.Value = user
        UsernameUtente.DbType = DbType.String
        cmd.Parameters.Add(UsernameUtente)

        RuoloUtente = New SqlParameter
        RuoloUtente.ParameterName = "@RuoloLorleNo"
        RuoloUtente.Value = "AdministratorApplication"
        RuoloUtente.DbType = DbType.String
        cmd.Parameters.Add(RuoloUtente)

        objDataAdapter = New SqlDataAdapter
        objDataAdapter.SelectCommand = cmd
        objDataSet = New DataSet
        objDataAdapter.Fill(objDataSet)
        ' ExecuteReader needs an open connection, unlike Fill, which opens and closes a closed
        ' connection by itself. CloseConnection closes it when the reader is closed, and Finally
        ' closes it in every case.
        db.Open()
        Dim reader As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Dim cont As Integer = 0

        Try
            While reader.Read
                cont = cont + 1
                If cont = 0 Then
                    ListUserAdminApplication = ""

                Else
                    ListUserAdminApplication = ("<b>" & "L'Utente è l'Amministratore di LorleNo" & "</b>" & "<br/>")
                End If
            End While


        Catch ex As Exception
            ' The error goes to HandlingError, and the function returns whatever text was set
            ' before the failure.
            Dim clsError As New HandlingError
            clsError.ErrorToHandle(ex)
        Finally
            db.Close()
        End Try
    End Function

    ''' <summary>
    ''' The method builds HTML listing each room where the user has the AdministratorRoom role,
    ''' under a bold heading. With no matching rows it returns Nothing.
    ''' </summary>
    Function ListUserAdminRoom(ByVal user As String) As String


        Dim UsernameUtente, RuoloUtente As IDataParameter
        Dim db As IDbConnection
        db = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objDataSet As DataSet
        Dim objDataAdapter As IDbDataAdapter
        Dim nQueryString As String = _
           "SELECT [UtentiStanze].[Stanza]" & _
 " FROM [UtentiStanze]" & _
 " WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        Dim cmd As IDbCommand = New SqlCommand
        cmd.CommandText = nQueryString
        cmd.Connection = db
        UsernameUtente = New SqlParameter
        UsernameUtente.ParameterName = "@UsernameUtente"
        UsernameUtente.Value = user
        UsernameUtente.DbType = DbType.String
        cmd.Parameters.Add(UsernameUtente)

        RuoloUtente = New SqlParameter
        RuoloUtente.ParameterName = "@RuoloLorleNo"
        RuoloUtente.Value = "AdministratorRoom"
        RuoloUtente.DbType = DbType.String
        cmd.Parameters.Add(RuoloUtente)
        objDataAdapter = New SqlDataAdapter
        objDataAdapter.SelectCommand = cmd
        objDataSet = New DataSet
        objDataAdapter.Fill(objDataSet)

        db.Open()
        Dim reader As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Dim AddRoom As String
        Dim RoomList As String
        Dim Heading As String = ("<b>" & "L'Utente è Amministratore delle seguenti Stanze" & "</b>" & "<br/>")
        Dim cont As Integer = 0

        Try
            While reader.Read
                cont = cont + 1
                ' Each room name is followed by a comma that later becomes a line break. A comma
                ' inside a room name therefore also splits it across two lines.
                AddRoom = AddRoom & reader("Stanza") & ","

                If cont = 0 Then
                    RoomList = "L'Utente non è Amministratore di alcuna Stanza"
                Else
                    ' The list is rebuilt after every row. For example, rooms A and B give AddRoom
                    ' "A,B,", so RoomList ends as the heading followed by "A<br/>B<br/>".
                    RoomList = Heading + AddRoom.Replace(",", "<br/>")

                End If

            End While


        Catch ex As Exception
            Dim clsError As New HandlingError
            clsError.ErrorToHandle(ex)
        Finally
            db.Close()
        End Try

        Return RoomList


    End Function


    ''' <summary>
    ''' The method works like ListUserAdminRoom but selects rooms where the user has the plain User
    ''' role, under its own heading. It returns Nothing when there is no such row.
    ''' </summary>
    Function ListUser(ByVal User As String) As String

        Dim cont As Integer
        Dim UsernameUtente, RuoloUtente As IDataParameter
        Dim db As IDbConnection
        db = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim objDataSet As DataSet
        Dim objDataAdapter As IDbDataAdapter
        Dim nQueryString As String = _
           "SELECT [UtentiStanze].[Stanza]" & _
 " FROM [UtentiStanze]" & _
 " WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"
        Dim cmd As IDbCommand = New SqlCommand
        cmd.CommandText = nQueryString
        cmd.Connection = db
        UsernameUtente = New SqlParameter
        UsernameUtente.ParameterName = "@UsernameUtente"
        UsernameUtente.Value = User
        UsernameUtente.DbType = DbType.String
        cmd.Parameters.Add(UsernameUtente)

        RuoloUtente = New SqlParameter
        RuoloUtente.ParameterName = "@RuoloLorleNo"
        RuoloUtente.Value = "User"
        RuoloUtente.DbType = DbType.String
        cmd.Parameters.Add(RuoloUtente)
        objDataAdapter = New SqlDataAdapter
        objDataAdapter.SelectCommand = cmd
        objDataSet = New DataSet
        objDataAdapter.Fill(objDataSet)

        db.Open()
        Dim reader As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Dim AddRoom As String
        Dim RoomList As String
        Dim Heading As String = ("<b>" & "L'Utente fa parte delle seguenti Stanze" & "</b>" & "<br/>")
        cont = 0

        Try

            While reader.Read
                cont = cont + 1
                AddRoom = AddRoom & reader("Stanza") & ","

                If cont = 0 Then
                    RoomList = "L'Utente non fa parte di alcuna Stanza"
                Else
                    RoomList = Heading + AddRoom.Replace(",", "<br/>")

                End If

            End While

        Catch ex As Exception
            Dim clsError As New HandlingError
            clsError.ErrorToHandle(ex)
        Finally
            db.Close()
        End Try

        Return RoomList
    End Function
    Function IsOnline(ByVal User As String) As String
        'controllo se l'utente è online oppure offline

        Dim StrUsername As String = User
        Dim db As IDbConnection

        db = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        ' Rows of LoginUtenti are read until one shows the user online; otherwise the image is
        ' offline. An empty table returns Nothing.
        Dim sql As String = "SELECT [LoginUtenti].[UtenteOnLine], [LoginUtenti].[UtenteOffLine] FROM [LoginUtenti]"
        Dim cmd As IDbCommand = New SqlCommand
        cmd.CommandText = sql
        cmd.Connection = db
        db.Open()
        Dim DtRdr As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Try
            While DtRdr.Read
                ' Convert.ToString turns DBNull into an empty string, so a row with a null column
                ' falls through to the offline branch.
                If Not Convert.ToString(DtRdr("UtenteOnLine")) = "" And Convert.ToString(DtRdr("UtenteOnLine")) = User Then
                    'l'utente è online
                    IsOnline = "../APP_Skin/img/Emoticons/online.gif"
                    ' Leaving the loop at the first online match stops later rows from overwriting
                    ' it with the offline image.
                    Exit While
                ElseIf Not Convert.ToString(DtRdr("UtenteOffLine")) = "" And Convert.ToString(DtRdr("UtenteOffLine")) = User Then
                    'l'utente è Offline
                    IsOnline = "../APP_Skin/img/Emoticons/offline.gif"
                Else
                    IsOnline = "../APP_Skin/img/Emoticons/offline.gif"
                End If
            End While

        Catch ex As Exception
            Dim clsError As New HandlingError
            clsError.ErrorToHandle(ex)
        Finally
            db.Close()
        End Try
    End Function
    ''' <summary>
    ''' The method reads the newest LoginUtenti row (highest ID) where the user appears in either
    ''' the online or the offline column. TOP 1 means the loop runs at most once. With no row the
    ''' result is Nothing.
    ''' </summary>
    Function LastLogin(ByVal User As String) As String
        Dim StrUsername As String = User
        Dim db As IDbConnection

        db = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim sql As String = "SELECT TOP 1 [LoginUtenti].[Login]," & _
                                       " [LoginUtenti].[Logout]" & _
                                    " FROM [LoginUtenti]" & _
                                    " WHERE ([LoginUtenti].[UtenteOnLine] = @Utente)" & _
                                    " or ([LoginUtenti].[UtenteOffLine] = @Utente)" & _
                                    " ORDER BY ID DESC"
        Dim cmd As IDbCommand = New SqlCommand
        cmd.CommandText = sql
        cmd.Connection = db
        Dim Utente As IDataParameter = New SqlParameter
        Utente.ParameterName = "@Utente"
        Utente.Value = User
        Utente.DbType = DbType.String
        cmd.Parameters.Add(Utente)
        db.Open()
        Dim DtRdr As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Try
            While DtRdr.Read

                If Convert.ToString(DtRdr("Login")) <> "" Then

                    LastLogin = "L'ultimo ingresso è avvenuto il " & DtRdr("Login")

                End If

                ' This runs after the Login check, so when both columns are filled the logout text
                ' replaces the login text.
                If Convert.ToString(DtRdr("Logout")) <> "" Then

                    LastLogin = "L'utente è uscito il " & DtRdr("Logout")

                End If
            End While

        Catch ex As Exception
            Dim clsError As New HandlingError
            clsError.ErrorToHandle(ex)
        Finally
            db.Close()
        End Try
    End Function
    ''' <summary>
    ''' The method runs the query saved in ViewState again with its saved value and records the row
    ''' count as a string in ViewState("CountItems"). It returns a copy of the result table, or an
    ''' empty DataTable if the query fails, and an empty table binds as an empty list.
    ''' </summary>
    Function getTheData() As DataTable
        Dim db As IDbConnection
        db = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim strQuery As String = ViewState("QueryString")

        Dim cmd As IDbCommand = New SqlCommand
        cmd.CommandText = strQuery
        cmd.Connection = db
        Dim Valore As IDataParameter = New SqlParameter
        Valore.ParameterName = "@Valore"
        Valore.Value = CStr(ViewState("QueryValue"))
        Valore.DbType = DbType.String
        cmd.Parameters.Add(Valore)

        Dim objDataAdapter As IDbDataAdapter = New SqlDataAdapter
        objDataAdapter.SelectCommand = cmd
        Dim objDs As New DataSet
        Try
            objDataAdapter.Fill(objDs)
            ViewState("CountItems") = objDs.Tables(0).Rows.Count.ToString()
            getTheData = objDs.Tables(0).Copy
        Catch ex As Exception
            Dim clsError As New HandlingError
            clsError.ErrorToHandle(ex)
            getTheData = New DataTable()
        Finally
            db.Close()
        End Try

    End Function

    ''' <summary>
    ''' The method binds five rows per page. For example, 12 rows give PageCount 3 and LastPage 2,
    ''' and page index 2 shows rows 11 and 12.
    ''' </summary>
    Sub doPaging()
        'Binds the repeater and implements paging

        pagedData.DataSource = getTheData.DefaultView
        pagedData.AllowPaging = True
        pagedData.PageSize = 5

        Try
            ' The page index is kept in ViewState; a new search starts at page 0.
            pagedData.CurrentPageIndex = CInt(ViewState("Page"))
        Catch ex As Exception
            ' A stored value that CInt cannot convert falls back to the first page.
            pagedData.CurrentPageIndex = 0
        End Try
        btnPrev.Visible = Not pagedData.IsFirstPage
        btnNext.Visible = Not pagedData.IsLastPage

        ' LastPage is saved for Next_Click and Last_Click, which read it on the following
        ' postback.
        ViewState("LastPage") = pagedData.PageCount - 1

        Try
            DataList1.DataSource = pagedData
            DataList1.DataBind()
            DataList1.Visible = True
            ' After a successful bind, all four navigation buttons and the link buttons are shown.
            ' This overrides the first-page and last-page visibility set above, and the range
            ' checks in Prev_Click and Next_Click keep the index valid.
            btnFirst.Visible = True
            btnNext.Visible = True
            btnPrev.Visible = True
            btnLast.Visible = True
            Linkbutton1.Visible = True
            Linkbutton2.Visible = True
            Linkbutton3.Visible = True
            Linkbutton4.Visible = True

        Catch ex As Exception
            Dim clsError As New HandlingError
            clsError.ErrorToHandle(ex)
        End Try

    End Sub
    ''' <summary>
    ''' This handler is wired from the markup, not with Handles. It depends on Page_Load having
    ''' already called doPaging in this request, which set CurrentPageIndex from ViewState. doPaging
    ''' then runs again with the new index.
    ''' </summary>
    Sub Prev_Click(ByVal obj As Object, ByVal e As EventArgs)

        If pagedData.CurrentPageIndex > 0 Then
            ViewState("Page") = pagedData.CurrentPageIndex - 1
            doPaging()
        Else
            Exit Sub
        End If

    End Sub

    Sub Next_Click(ByVal obj As Object, ByVal e As EventArgs)

        ' At the last page nothing changes. For example, with LastPage 2 and current index 2, the
        ' click is ignored.
        If pagedData.CurrentPageIndex < CInt(ViewState("LastPage")) Then
            ViewState("Page") = pagedData.CurrentPageIndex + 1
            doPaging()
        Else
            Exit Sub
        End If
    End Sub
    Sub First_Click(ByVal sender As Object, ByVal e As EventArgs)
        ViewState("Page") = 0
        doPaging()
    End Sub
    Sub Last_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Copying the saved LastPage makes the next doPaging open the final page.
        ViewState("Page") = ViewState("LastPage")
        doPaging()
    End Sub
    ''' <summary>
    ''' The handler fills each data row's labels and online image. Column 1 of the Utenti row is
    ''' passed as the username to every lookup, so the table's column order matters. On postback,
    ''' items rebuilt from ViewState have no DataItem, so the cast yields Nothing, and the
    ''' NullReferenceException that follows is caught below.
    ''' </summary>
    Sub Item_Created(ByVal sender As Object, ByVal e As DataListItemEventArgs)

        Try
            If e.Item.ItemType = ListItemType.Item Or _
                 e.Item.ItemType = ListItemType.AlternatingItem Then
                Dim AdminApplication As Label = e.Item.FindControl("LabelAdminApplication")
                Dim AdminRoom As Label = e.Item.FindControl("LabelAdminRoom")
                Dim User As Label = e.Item.FindControl("LabelUser")
                Dim Online As Image = e.Item.FindControl("UserOnline")
                Dim LblLastLogin As Label = e.Item.FindControl("LblLastLogin")
                AdminApplication.Text = ListUserAdminApplication(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                AdminRoom.Text = ListUserAdminRoom(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                User.Text = ListUser(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)


                ' IsOnline returns the online path, the offline path, or Nothing when LoginUtenti
                ' is empty. In the last case neither branch runs and the image keeps its URL from
                ' the markup.
                If IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString) = "../APP_Skin/img/Emoticons/online.gif" Then
                    Online.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                    Online.ToolTip = "L'Utente è Online"
                ElseIf IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString) = "../APP_Skin/img/Emoticons/offline.gif" Then
                    Online.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                    Online.ToolTip = "L'Utente non è Online"
                End If

                LblLastLogin.Text = LastLogin(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)

            End If


        Catch ex As NullReferenceException

        End Try


    End Sub

    ''' <summary>
    ''' The handler returns to the main search page.
    ''' </summary>
    Private Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        Response.Redirect("SearchUser.aspx")
    End Sub

    ''' <summary>
    ''' This handler is wired from the markup and leads to the same page as ImageButton1.
    ''' </summary>
    Sub CommandBtn_Close(ByVal sender As Object, ByVal e As CommandEventArgs)
        Response.Redirect("SearchUser.aspx")
    End Sub

End Class
