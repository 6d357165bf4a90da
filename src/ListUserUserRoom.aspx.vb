Imports System
Imports System.Configuration
Imports System.Web
Imports System.Web.Mail
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Configuration.ConfigurationSettings
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient


'documentazione XML per Visualizzazione help in Intellisense
'<summary>
'Lista degli utenti iscritti
'</summary>
'
Public Class ListUserUserRoom
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Lists the active registered users five per page and, for each one, shows the roles and rooms
    ''' they hold, an online/offline icon and their latest login or logout. Page_Init ends the
    ''' session unless a UserRoom session value exists, and it issues a key for the session.
    ''' Page_Load rebinds the list through doPaging and getTheData on every request, and
    ''' Item_Created then runs the per-user queries for each bound row. Paging state travels in the
    ''' Page query-string value, and the last page index is kept in ViewState. A delete runs only on
    ''' a postback whose ViewState key matches the session key; it removes the room memberships,
    ''' then the user, then sends a notice mail.
    ''' </summary>
    Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents LabelUser As System.Web.UI.WebControls.Label
    Protected WithEvents LabelAdminRoom As System.Web.UI.WebControls.Label
    Protected WithEvents LabelAdmin As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents UserOnline As System.Web.UI.WebControls.Image
    Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton
    Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList
    Protected WithEvents btnPrev As System.Web.UI.WebControls.LinkButton
    Protected WithEvents DataList2 As System.Web.UI.WebControls.DataList
    Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton4 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton1 As System.Web.UI.WebControls.LinkButton

#Region " Codice generato da Progettazione Web Form "

    'Chiamata richiesta da Progettazione Web Form.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTA: la seguente dichiarazione segnaposto è richiesta da Progettazione Web Form.
    Private designerPlaceholderDeclaration As System.Object

    'NOTA: lo spostamento o la ridenominazione della procedura che segue viene richiesta da Progettazione Web Form.
    'Utilizzare Visual Basic Editor del codice per apportare le modifiche.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: la chiamata al metodo richiesta da Progettazione Web Form
        'non modificarla utilizzando l'editor del codice.
        InitializeComponent()
        ' Any request without a UserRoom session value signs out of forms authentication, discards
        ' the session and sends the browser to the configured home page. Redirect ends the
        ' request, so nothing below runs for it.
        If Session("UserRoom") = "" Then
            'quindi se la variabile di sessione è vuota si resetta la sessione
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(AppSettings("strPathHome") + "default.aspx")
            'si effettua il redirect alla Home Page 
        End If
        ' One random key per session, created only once. Page_Load copies it into ViewState on
        ' every render and later requires the posted-back ViewState copy to match it before a
        ' delete runs.
        If Session("ChiaveModulo") = "" Then Session("ChiaveModulo") = Guid.NewGuid().ToString()
    End Sub

#End Region
    ''' <summary>
    ''' Shared by doPaging and the navigation handlers: doPaging sets its current page index from
    ''' the query string, and Prev_Click and Next_Click then read that index.
    ''' </summary>
    Private pagedData As New PagedDataSource()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Binding happens before the delete check, so the rows rendered on a delete postback are
        ' the ones read before the deletion.
        doPaging()
        ' All four conditions must hold: the ViewState key posted back equals the session key, the
        ' control that raised the postback has an ID ending in $LinkButtonDelete, the session
        ' carries a non-empty AdministratorApplication value, and the query string names the user
        ' to delete.
        If ViewState("ChiaveModulo") = Session("ChiaveModulo") AndAlso Request.Form("__EVENTTARGET") Like "*$LinkButtonDelete" AndAlso Session("AdministratorApplication") <> "" AndAlso Request.QueryString("IDUtenteToDelete") <> "" Then
            CommandBtn_Delete(Request.QueryString("IDUtenteToDelete").ToString())
        End If
        ' Stored after the check so that the next postback from this rendering carries the current
        ' session key.
        ViewState("ChiaveModulo") = Session("ChiaveModulo")
    End Sub


    ''' <summary>
    ''' Checks that the username exists in both Utenti and UtentiStanze. The two tables are linked
    ''' only through the same parameter value, so a row comes back only when both tables hold that
    ''' name. No match shows a browser alert; a match runs the five per-user lookups in turn.
    ''' </summary>
    Sub CheckRightUser(ByVal Username As String)

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim Prm1 As IDataParameter
        Dim Prm2 As IDataParameter

        Dim UtenteMyAdapter As IDbDataAdapter
        Dim UtenteMyDataSet As DataSet
        Dim UtenteSQLCmd As IDbCommand

        Dim strQuery = "SELECT DISTINCT [Utenti].[Username], [UtentiStanze].[UsernameUtente] FROM [Utenti], [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([Utenti].[Username] = @Username))"

        UtenteSQLCmd = New SqlCommand
        UtenteSQLCmd.CommandText = strQuery
        UtenteSQLCmd.Connection = myConnection


        Prm2 = New SqlParameter
        Prm2.ParameterName = "@UsernameUtente"
        Prm2.Value = Username
        Prm2.DbType = DbType.String
        UtenteSQLCmd.Parameters.Add(Prm2)

        Prm1 = New SqlParameter
        Prm1.ParameterName = "@Username"
        Prm1.Value = Username
        Prm1.DbType = DbType.String
        UtenteSQLCmd.Parameters.Add(Prm1)

        UtenteMyAdapter = New SqlDataAdapter
        UtenteMyAdapter.SelectCommand = UtenteSQLCmd
        UtenteMyDataSet = New DataSet
        UtenteMyAdapter.Fill(UtenteMyDataSet)
        'si controlla se esistono record nella tabella
        If UtenteMyDataSet.Tables(0).Rows.Count = 0 Then
            Page.RegisterStartupScript("codice", "<script>alert('Questo utente non ha assegnato alcun Ruolo nell\'ambito di LorleNo');</script>")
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
    ''' Returns the fixed administrator notice when at least one UtentiStanze row gives the user the
    ''' AdministratorApplication role. When no row does, it returns Nothing, because the variable is
    ''' only assigned inside the read loop.
    ''' </summary>
    Function ListUserAdminApplication(ByVal user As String) As String

        Dim ListAdminApplication As String
        Dim counter As Integer

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim Prm1 As IDataParameter
        Dim Prm2 As IDataParameter

        Dim UtenteMyAdapter As IDbDataAdapter
        Dim UtenteMyDataReader As IDataReader
        Dim UtenteMyDataSet As DataSet
        Dim UtenteSQLCmd As IDbCommand

        Dim strQuery = "SELECT [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"

        UtenteSQLCmd = New SqlCommand
        UtenteSQLCmd.CommandText = strQuery
        UtenteSQLCmd.Connection = myConnection


        Prm2 = New SqlParameter
        Prm2.ParameterName = "@UsernameUtente"
        Prm2.Value = user
        Prm2.DbType = DbType.String
        UtenteSQLCmd.Parameters.Add(Prm2)

        Prm1 = New SqlParameter
        Prm1.ParameterName = "@RuoloLorleNo"
        Prm1.Value = "AdministratorApplication"
        Prm1.DbType = DbType.String
        UtenteSQLCmd.Parameters.Add(Prm1)

        UtenteMyAdapter = New SqlDataAdapter
        UtenteMyAdapter.SelectCommand = UtenteSQLCmd
        UtenteMyDataSet = New DataSet
        ' Fill opens and closes the connection by itself, so the connection is closed again here
        ' and must be opened explicitly before ExecuteReader.
        UtenteMyAdapter.Fill(UtenteMyDataSet)

        myConnection.Open()
        ' CloseConnection ties the connection to the reader, and the Finally block also closes it,
        ' so the connection is released even if reading throws.
        UtenteMyDataReader = UtenteSQLCmd.ExecuteReader(CommandBehavior.CloseConnection)
        counter = 0
        Try
            Do While UtenteMyDataReader.Read()
                counter += 1
                If counter = 0 Then
                    ListAdminApplication = ""
                Else
                    ListAdminApplication = "<b>L'Utente è l'Amministratore di LorleNo</b><br/>"
                End If
            Loop
        Catch Err As Exception
            ' Errors raised while reading go to HandlingError.ErrorToHandle instead of
            ' propagating, and the function then returns whatever it had built so far.
            Dim HandlingError As New HandlingError
            Call HandlingError.ErrorToHandle(Err)
        Finally
            myConnection.Close()
        End Try
        Return ListAdminApplication
    End Function

    ''' <summary>
    ''' Builds the list of rooms in which the user holds the AdministratorRoom role. It counts only
    ''' active memberships (attivo = 1) and lists each room once because of DISTINCT. The result is
    ''' assigned to the function name inside the loop, so with no rows the function returns Nothing.
    ''' </summary>
    Function ListUserAdminRoom(ByVal user As String) As String

        Dim AddRoom As String
        Dim counter As Integer

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim Prm1 As IDataParameter
        Dim Prm2 As IDataParameter

        Dim UtenteMyAdapter As IDbDataAdapter
        Dim UtenteMyDataReader As IDataReader
        Dim UtenteMyDataSet As DataSet
        Dim UtenteSQLCmd As IDbCommand

        Dim strQuery = "SELECT DISTINCT [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo)  AND ([UtentiStanze].[attivo] = 1)   )"

        UtenteSQLCmd = New SqlCommand
        UtenteSQLCmd.CommandText = strQuery
        UtenteSQLCmd.Connection = myConnection


        Prm2 = New SqlParameter
        Prm2.ParameterName = "@UsernameUtente"
        Prm2.Value = user
        Prm2.DbType = DbType.String
        UtenteSQLCmd.Parameters.Add(Prm2)

        Prm1 = New SqlParameter
        Prm1.ParameterName = "@RuoloLorleNo"
        Prm1.Value = "AdministratorRoom"
        Prm1.DbType = DbType.String
        UtenteSQLCmd.Parameters.Add(Prm1)

        UtenteMyAdapter = New SqlDataAdapter
        UtenteMyAdapter.SelectCommand = UtenteSQLCmd
        UtenteMyDataSet = New DataSet
        UtenteMyAdapter.Fill(UtenteMyDataSet)

        myConnection.Open()
        UtenteMyDataReader = UtenteSQLCmd.ExecuteReader(CommandBehavior.CloseConnection)

        Dim Heading = "<b>L'Utente è Amministratore delle seguenti Stanze</b><br/>"

        counter = 0
        Try
            Do While UtenteMyDataReader.Read()
                counter += 1
                ' Room names are collected with a trailing comma, and each comma later becomes a
                ' line break. For rooms A and B the text grows to "A,B," and is shown as
                ' A<br/>B<br/> under the heading. A comma inside a room name would also become a
                ' line break.
                AddRoom = AddRoom & UtenteMyDataReader("Stanza") & ","
                If counter = 0 Then
                    ListUserAdminRoom = "L'Utente non è Amministratore di alcuna Stanza"
                Else
                    ListUserAdminRoom = Heading + AddRoom.Replace(",", "<br/>")
                End If
            Loop
        Catch Err As Exception
            Dim HandlingError As New HandlingError
            Call HandlingError.ErrorToHandle(Err)
        Finally
            myConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same query and output shape as ListUserAdminRoom, but for rooms where the user holds the
    ''' plain User role, again limited to active memberships.
    ''' </summary>
    Function ListUser(ByVal User As String) As String

        Dim AddRoom As String
        Dim counter As Integer

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim Prm1 As IDataParameter
        Dim Prm2 As IDataParameter

        Dim UtenteMyAdapter As IDbDataAdapter
        Dim UtenteMyDataReader As IDataReader
        Dim UtenteMyDataSet As DataSet
        Dim UtenteSQLCmd As IDbCommand

        Dim strQuery = "SELECT DISTINCT [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo)  AND ([UtentiStanze].[attivo] = 1)   )"


        UtenteSQLCmd = New SqlCommand
        UtenteSQLCmd.CommandText = strQuery
        UtenteSQLCmd.Connection = myConnection

        Prm2 = New SqlParameter
        Prm2.ParameterName = "@UsernameUtente"
        Prm2.Value = User
        Prm2.DbType = DbType.String
        UtenteSQLCmd.Parameters.Add(Prm2)

        Prm1 = New SqlParameter
        Prm1.ParameterName = "@RuoloLorleNo"
        Prm1.Value = "User"
        Prm1.DbType = DbType.String
        UtenteSQLCmd.Parameters.Add(Prm1)

        UtenteMyAdapter = New SqlDataAdapter
        UtenteMyAdapter.SelectCommand = UtenteSQLCmd
        UtenteMyDataSet = New DataSet
        UtenteMyAdapter.Fill(UtenteMyDataSet)

        myConnection.Open()
        UtenteMyDataReader = UtenteSQLCmd.ExecuteReader(CommandBehavior.CloseConnection)

        Dim Heading = "<b>L'Utente fa parte delle seguenti Stanze</b><br/>"

        counter = 0
        Try
            Do While UtenteMyDataReader.Read()
                counter += 1
                AddRoom = AddRoom & UtenteMyDataReader("Stanza") & ","
                If counter = 0 Then
                    ListUser = "L'Utente non fa parte di alcuna Stanza"
                Else
                    ListUser = Heading + AddRoom.Replace(",", "<br/>")
                End If
            Loop
        Catch Err As Exception
            Dim HandlingError As New HandlingError
            Call HandlingError.ErrorToHandle(Err)
        Finally
            myConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Scans every LoginUtenti row, unfiltered, and returns an image path: the online icon as soon
    ''' as a row names the user in UtenteOnLine, otherwise the offline icon. Each non-matching row
    ''' also writes the offline path, so a non-empty table without an online match ends with the
    ''' offline path. An empty table returns Nothing, which matches neither path checked in
    ''' Item_Created.
    ''' </summary>
    Function IsOnline(ByVal User As String) As String

        'PRENDE LO USER PASSATO
        Dim Username As String
        Username = User

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim myDataReader As IDataReader
        Dim SQLCmd As IDbCommand
        Dim strQuery As String

        strQuery = "SELECT [LoginUtenti].[UtenteOnLine], [LoginUtenti].[UtenteOffLine] FROM [LoginUtenti]"

        SQLCmd = New SqlCommand
        SQLCmd.CommandText = strQuery
        SQLCmd.Connection = myConnection

        myConnection.Open()
        myDataReader = SQLCmd.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            Do While myDataReader.Read()

                '------------------------------------------------------
                ' ELENCA GLI UTENTI ONLINE
                '-----------------------------------------------------
                If Convert.ToString(myDataReader("UtenteOnLine")) <> "" And Convert.ToString(myDataReader("UtenteOnLine")) = Username Then
                    IsOnline = "../APP_Skin/img/Emoticons/online.gif"
                    ' Leaving the loop here stops later rows from overwriting the online result
                    ' with the offline one.
                    Exit Do
                    'ADESSO DOVREBBE ELENCARE GLI UTENTI OFFLINE 
                ElseIf Convert.ToString(myDataReader("UtenteOffLine")) <> "" And Convert.ToString(myDataReader("UtenteOffLine")) = Username Then
                    IsOnline = "../APP_Skin/img/Emoticons/offline.gif"

                Else
                    IsOnline = "../APP_Skin/img/Emoticons/offline.gif"

                End If

            Loop
        Catch Err As Exception
            Dim HandlingError As New HandlingError
            Call HandlingError.ErrorToHandle(Err)
        Finally
            myConnection.Close()

        End Try

    End Function

    ''' <summary>
    ''' TOP 1 with ORDER BY ID DESC reads only the newest LoginUtenti row in which the user appears
    ''' as either online or offline, and turns it into a sentence.
    ''' </summary>
    Function LastLogin(ByVal User As String) As String

        'PRENDE LO USER PASSATO
        Dim Username As String
        Username = User

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim myDataReader As IDataReader
        Dim SQLCmd As IDbCommand
        Dim strQuery As String
        Dim PrmUtente As IDataParameter

        strQuery = "SELECT TOP 1 [LoginUtenti].[Login], [LoginUtenti].[Logout] FROM [LoginUtenti] WHERE ([LoginUtenti].[UtenteOnLine] = @Utente) or ([LoginUtenti].[UtenteOffLine] = @Utente) ORDER BY ID DESC"

        SQLCmd = New SqlCommand
        SQLCmd.CommandText = strQuery
        SQLCmd.Connection = myConnection

        PrmUtente = New SqlParameter
        PrmUtente.ParameterName = "@Utente"
        PrmUtente.Value = User
        PrmUtente.DbType = DbType.String
        SQLCmd.Parameters.Add(PrmUtente)

        myConnection.Open()
        myDataReader = SQLCmd.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            Do While myDataReader.Read()

                '------------------------------------------------------
                ' SE L'UTENTE è ONLINE RITORNA LA DATA DI LOGIN
                '-----------------------------------------------------
                If Convert.ToString(myDataReader("Login")) <> "" Then
                    LastLogin = "L'ultimo ingresso è avvenuto il " & myDataReader("Login")
                End If
                '------------------------------------------------------
                ' SE L'UTENTE è OFFLINE RITORNA LA DATA DI LOGOUT
                '------------------------------------------------------
                If Convert.ToString(myDataReader("Logout")) <> "" Then
                    ' Checked after Login, so a row with both times filled reports the logout. A
                    ' row with only Login reports the login, and no matching row leaves the result
                    ' Nothing.
                    LastLogin = "L'utente è uscito il " & myDataReader("Logout")
                End If
            Loop
        Catch Err As Exception
            Dim HandlingError As New HandlingError
            Call HandlingError.ErrorToHandle(Err)
        Finally
            myConnection.Close()

        End Try

    End Function

    ''' <summary>
    ''' Loads all active users ordered by surname. The column order matters: Item_Created reads the
    ''' username as the second item of each row.
    ''' </summary>
    Function getTheData() As DataTable
        ' Sub che legge le informazioni dal DB

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim myCommand As IDbCommand
        Dim strQuery As String
        Dim myAdapter As IDbDataAdapter
        Dim myDataSet As DataSet

        strQuery = "SELECT DISTINCT [Utenti].[IDUtente], [Utenti].[Username], [Utenti].[Nome], [Utenti].[Cognome], [Utenti].[Telefono], [Utenti].[Cellulare], [Utenti].[Azienda], [Utenti].[RuoloAzienda], [Utenti].[Note], [Utenti].[Attivo] FROM [Utenti] WHERE ([Utenti].[Attivo] = 1) " & " ORDER BY [Utenti].[Cognome] ASC"
        myCommand = New SqlCommand
        myCommand.CommandText = strQuery
        myCommand.Connection = myConnection

        myAdapter = New SqlDataAdapter
        myAdapter.SelectCommand = myCommand

        myDataSet = New DataSet
        myAdapter.Fill(myDataSet)
        ' CountItems holds the total number of active users before paging, not the number shown on
        ' the current page.
        ViewState("CountItems") = myDataSet.Tables(0).Rows.Count.ToString

        Try

            ' Returns a copy of the table, detached from the DataSet that filled it.
            getTheData = myDataSet.Tables(0).Copy
        Catch Err As Exception
            Dim HandlingError As New HandlingError
            Call HandlingError.ErrorToHandle(Err)
        Finally
            myConnection.Close()

        End Try
        Return getTheData
    End Function

    ''' <summary>
    ''' Runs on every load. It wraps the user table in a PagedDataSource of five rows per page and
    ''' binds it to DataList1, which raises Item_Created for each row.
    ''' </summary>
    Sub doPaging()
        pagedData.DataSource = getTheData.DefaultView
        pagedData.AllowPaging = True
        pagedData.PageSize = 5
        Try
            ' The page index comes only from the Page query-string value. A missing or non-numeric
            ' value makes Parse throw, and the page falls back to 0.
            pagedData.CurrentPageIndex = System.Int32.Parse(Request.QueryString("Page"))
        Catch ex As Exception
            pagedData.CurrentPageIndex = 0
        End Try

        ' IsFirstPage and IsLastPage decide the Prev and Next visibility here, but after a
        ' successful bind the block below sets every navigation button visible.
        btnPrev.Visible = Not (pagedData.IsFirstPage)
        btnNext.Visible = Not (pagedData.IsLastPage)

        ' Salva l'indice a base zero dell'ultima pagina
        ViewState("LastPage") = pagedData.PageCount - 1
        ' With 12 active users, PageCount is 3, so LastPage holds 2; Next_Click and Last_Click
        ' read this value back on postback.
        Try

            DataList1.DataSource = pagedData
            DataList1.DataBind()

            DataList1.Visible = True
            btnFirst.Visible = True
            btnNext.Visible = True
            btnPrev.Visible = True
            btnLast.Visible = True
            'Cliccano sulle pagine
            Linkbutton1.Visible = True
            Linkbutton2.Visible = True
            Linkbutton3.Visible = True
            Linkbutton4.Visible = True

        Catch Err As Exception
            Dim HandlingError As New HandlingError
            Call HandlingError.ErrorToHandle(Err)
        End Try
    End Sub

    ''' <summary>
    ''' Navigation works through redirects that rewrite the Page query-string value, so the next
    ''' request rebuilds the list at the new index. Nothing happens on the first page.
    ''' </summary>
    Sub Prev_Click(ByVal obj As Object, ByVal e As EventArgs)
        If pagedData.CurrentPageIndex > 0 Then
            Response.Redirect(Request.CurrentExecutionFilePath + "?Page=" & (pagedData.CurrentPageIndex - 1))
        End If
    End Sub

    Sub Next_Click(ByVal obj As Object, ByVal e As EventArgs)
        ' LastPage comes from ViewState, saved by doPaging on the request that rendered the page,
        ' so the comparison uses the page count as it was then.
        If pagedData.CurrentPageIndex < CInt(ViewState("LastPage")) Then
            Response.Redirect(Request.CurrentExecutionFilePath + "?Page=" & (pagedData.CurrentPageIndex + 1))
        End If
    End Sub

    Sub First_Click(ByVal sender As Object, ByVal e As EventArgs)
        Response.Redirect(Request.CurrentExecutionFilePath + "?Page=" & 0)
    End Sub

    Sub Last_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Jumps straight to the stored last index, for example Page=2 when there are three pages.
        Response.Redirect(Request.CurrentExecutionFilePath + "?Page=" & ViewState("LastPage"))
    End Sub

    ' Sub che imposta i controlli con i valori correnti se e' un record
    Sub Item_Created(ByVal sender As Object, ByVal e As DataListItemEventArgs)

        ' A NullReferenceException is swallowed, for example from a label missing in the item
        ' template or a row without a DataItem. That row then keeps the texts its template gave
        ' it.
        Try
            ' Header, footer and separator rows are skipped, because only data rows carry a
            ' DataRowView to read.
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                'AdminApplication
                Dim LabelAdminApplication As Label
                LabelAdminApplication = e.Item.FindControl("LabelAdminApplication")

                'AdminRoom
                Dim LabelAdminRoom As Label
                LabelAdminRoom = e.Item.FindControl("LabelAdminRoom")

                'User
                Dim LabelUser As Label
                LabelUser = e.Item.FindControl("LabelUser")

                'UserOnline
                Dim ImgUserOnline As Image
                ImgUserOnline = e.Item.FindControl("UserOnline")

                'LastLoginDate
                Dim LabelLastLogin As Label
                LabelLastLogin = e.Item.FindControl("LblLastLogin")


                ' Each data row triggers separate database queries, nine or ten per user (two for
                ' each of the three role lookups, two or three IsOnline calls, one LastLogin),
                ' because IsOnline is evaluated again for each comparison and assignment.
                LabelAdminApplication.Text = ListUserAdminApplication(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
                LabelAdminRoom.Text = ListUserAdminRoom(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
                LabelUser.Text = ListUser(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())

                ' The image and tooltip are set only when the result is one of the two known
                ' paths. A Nothing result leaves the image control as the template declared it.
                If IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString()) = "../APP_Skin/img/Emoticons/online.gif" Then
                    'UtenteOnline
                    ImgUserOnline.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
                    ImgUserOnline.ToolTip = "L'Utente è Online"
                ElseIf IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString()) = "../APP_Skin/img/Emoticons/offline.gif" Then
                    'UtenteOffline
                    ImgUserOnline.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
                    ImgUserOnline.ToolTip = "L'Utente non è Online"
                End If

                LabelLastLogin.Text = LastLogin(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())

            End If
        Catch ex As NullReferenceException
        End Try

    End Sub

    ''' <summary>
    ''' Refuses to delete a user for whom CheckAdminApplication reports true and shows an alert
    ''' instead. Otherwise it removes the user's UtentiStanze rows and then calls DeleteUser for the
    ''' Utenti row, so memberships go before the user. The value matched is a username even though
    ''' the parameter is called ID.
    ''' </summary>
    Sub CommandBtn_Delete(ByVal ID As String)
        Dim IDToDelete As String
        IDToDelete = ID

        Dim objLorleNoClassLibrary As New LorleNoNamespace.LorleNoClassLibrary

        'dare delete solo se l'utente connesso NON è AdminApplication 
        If objLorleNoClassLibrary.CheckAdminApplication(ID) = True Then
            Page.RegisterStartupScript("codice", "<script>alert('Non è possibile cancellare l\'Amministratore dell\'Applicazione');</script>")
            Exit Sub
        End If

        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim SQLCmd As IDbCommand
        Dim strQuery As String
        Dim UsernameUtente As IDataParameter
        Dim TSQLCmd As IDbCommand

        strQuery = "DELETE FROM [UtentiStanze] WHERE ([UtentiStanze].[UsernameUtente] = @UsernameUtente)"
        'workarround richiesto da Visual Studio .Net 2003
        TSQLCmd = New SqlCommand
        TSQLCmd.CommandText = strQuery
        TSQLCmd.Connection = myConnection
        SQLCmd = TSQLCmd

        '@UsernameUtente
        UsernameUtente = New SqlParameter
        UsernameUtente.ParameterName = "@UsernameUtente"
        ' The parameter reads the query string directly rather than ID. When the call comes from
        ' Page_Load, both hold the same value.
        UsernameUtente.Value = Request.QueryString("IDUtenteToDelete").ToString
        UsernameUtente.DbType = DbType.String
        SQLCmd.Parameters.Add(UsernameUtente)

        myConnection.Open()
        ' DeleteUser runs on its own connection, and only after the membership delete succeeds. An
        ' exception from the first delete skips it.
        Try
            'eseguo la prima query 
            SQLCmd.ExecuteNonQuery()
            'poi cancella la seconda 
            DeleteUser(ID)
        Catch Err As Exception
            Dim HandlingError As New HandlingError
            Call HandlingError.ErrorToHandle(Err)
        Finally
            myConnection.Close()
        End Try

    End Sub

    ' Sub per la cancellazione di un record dal database
    Sub DeleteUser(ByVal Username As String)

        ' si impostano le variablie di connessione al database
        Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        ' si crea il comando sql
        Dim SQLCmd As IDbCommand
        ' si crea la query di delete
        Dim strQuery As String
        Dim UsernameToDelete As IDataParameter
        Dim TSQLCmd As IDbCommand

        ' Removes the Utenti row whose Username matches. It then calls AdvertUser with the
        ' query-string value as the recipient, so the same value serves as both username and mail
        ' address.
        strQuery = "DELETE FROM [Utenti] WHERE ([Utenti].[Username] = @UsernameToDelete)"
        'workarround richiesto da Visual Studio .Net 2003
        TSQLCmd = New SqlCommand
        TSQLCmd.CommandText = strQuery
        TSQLCmd.Connection = myConnection
        SQLCmd = TSQLCmd

        ' si aggiunge i singoli parametri passati dal form compilato precedentemente
        '@UsernameToDelete    -    Il parametro che determina il record da eliminare
        UsernameToDelete = New SqlParameter
        UsernameToDelete.ParameterName = "@UsernameToDelete"
        UsernameToDelete.Value = Username
        UsernameToDelete.DbType = DbType.String
        SQLCmd.Parameters.Add(UsernameToDelete)

        myConnection.Open()
        Try
            ' si esegue la query di cancellazione del record
            SQLCmd.ExecuteNonQuery()
            ' Reached only after ExecuteNonQuery returns without error. The notice is sent even
            ' when no row matched.
            AdvertUser(Request.QueryString("IDUtenteToDelete").ToString)
        Catch Err As Exception
            Dim HandlingError As New HandlingError
            Call HandlingError.ErrorToHandle(Err)
        Finally
            ' si chiude la connessione al database
            myConnection.Close()
        End Try
    End Sub


    ' ***************************************************************************************************
    ' *** Sub che avvisa via mail l'utente della sua cancellazione ***
    ' ***************************************************************************************************

    Sub AdvertUser(ByVal UserMail As String)

        Dim SubjectHeader As String = AppSettings("TestoHeader")
        Dim MailBody As String
        ' Composes an HTML body and then appends the footer text from configuration.
        MailBody = "Gentile Utente<br/>" + "Sei stato cancellato da LorleNo per decisione dell'Amministratore del Sistema <br/>" + "Cordiali Saluti<br/>" + "LorleNo<br/>"
        Dim MailText As String
        MailText = MailBody + "<br/>" + AppSettings("TestoFooter")
        Dim Mail As New MailMessage
        Dim err As Exception
        With Mail
            ' The recipient is the value passed in, which on this page is the same string used as
            ' the deleted username.
            .To = UserMail
            .From = "LorleNo@localhost"
            .Subject = "Cancellazione LorleNo"
            .Body = MailText
            .BodyFormat = Web.Mail.MailFormat.Html
            .Priority = Web.Mail.MailPriority.High
        End With

        ' The SMTP host is read from configuration on every send and assigned to the shared
        ' SmtpMail.SmtpServer setting.
        SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")

        Try
            SmtpMail.Send(Mail)
            ' On success the browser goes to ListUser.aspx. On failure the exception text is
            ' written into the response instead.
            Response.Redirect("ListUser.aspx")
        Catch err
            Response.Write(err.ToString())
        End Try
    End Sub


End Class
