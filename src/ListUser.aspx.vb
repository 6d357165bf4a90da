Option Explicit On 

Imports System.Web.Mail
Imports System.Configuration
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.DateTime
Imports LorleNo.LorleNoNamespace
Imports System.Web.UI.WebControls
Imports System.Web.UI

Imports System.Web.Security


''' <summary>
''' Lists active users five per page in DataList1 and, for each row, shows the user's LorleNo roles,
''' rooms, an online/offline icon and the latest login or logout text, each fetched with its own
''' query. Moving between pages works by redirecting to the same page with a Page query-string
''' value. A user is deleted when a postback from a LinkButtonDelete control arrives with
''' IDUtenteToDelete in the query string: the room memberships go first, then the user row, then a
''' notice is mailed to that address.
''' </summary>
Public Class ListUser
       Inherits System.Web.UI.Page 'inheriting from the Page class

#Region " Web Form Designer Generated Code "

       <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

       End Sub

       ''' <summary>
       ''' These fields receive the page controls with the same IDs. doPaging binds DataList1 and
       ''' sets the visibility of the four navigation buttons and of Linkbutton1 to Linkbutton4.
       ''' Item_Created reaches the per-row labels and image through FindControl inside each
       ''' DataList item instead.
       ''' </summary>
       Protected WithEvents Label1 As System.Web.UI.WebControls.Label
       Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton
       Protected WithEvents btnPrev As System.Web.UI.WebControls.LinkButton
       Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton
       Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton
       Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList
       Protected WithEvents DataList2 As System.Web.UI.WebControls.DataList
       Protected WithEvents Linkbutton1 As System.Web.UI.WebControls.LinkButton
       Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton
       Protected WithEvents Linkbutton3 As System.Web.UI.WebControls.LinkButton
       Protected WithEvents Linkbutton4 As System.Web.UI.WebControls.LinkButton
       Protected WithEvents UserOnline As System.Web.UI.WebControls.Image
       Protected WithEvents LabelAdmin As System.Web.UI.WebControls.Label
       Protected WithEvents LabelAdminRoom As System.Web.UI.WebControls.Label
       Protected WithEvents LabelUser As System.Web.UI.WebControls.Label
       Protected WithEvents Label2 As System.Web.UI.WebControls.Label

       Private designerPlaceholderDeclaration As System.Object

       ''' <summary>
       ''' Runs before Page_Load on every request. A session without an AdministratorApplication
       ''' value is signed out of forms authentication, then cleared, abandoned and redirected to
       ''' default.aspx under the strPathHome setting. Nothing compares equal to "" in Visual Basic,
       ''' so a missing key counts as empty. Response.Redirect ends the request, so nothing after it
       ''' runs for such sessions.
       ''' </summary>
       Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
           'CODEGEN: This method call is required by the Web Form Designer
           'Do not modify it using the code editor.
           InitializeComponent()
           If Session("AdministratorApplication") = "" Then
               FormsAuthentication.SignOut()
               Session.Clear()
               Session.Abandon()
               Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
           End If
           ' Creates the per-session token only once. Page_Load stores it in ViewState on each
           ' render and accepts a delete postback only when the posted ViewState copy matches the
           ' session copy. A delete therefore has to come from a page rendered in this same
           ' session.
           If Session("ChiaveModulo") = "" Then Session("ChiaveModulo") = Guid.NewGuid().ToString()

       End Sub

#End Region

       ''' <summary>
       ''' A new PagedDataSource is built for each request. doPaging sets its page index from the
       ''' query string during Page_Load, and Prev_Click and Next_Click run later in the same
       ''' request and read that index to compute the target page.
       ''' </summary>
       Dim pagedData As New PagedDataSource

       ''' <summary>
       ''' doPaging runs on every request, postbacks included, so the list is re-queried and rebound
       ''' before any click handler or delete runs.
       ''' </summary>
       Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
           'Put user code to initialize the page here

           'A partire da qui occorre inserire i tasti di Paging
           doPaging()
           'To delete the user
           If ViewState("ChiaveModulo") = Session("ChiaveModulo") AndAlso Request.Form("__EVENTTARGET") Like "*$LinkButtonDelete" AndAlso Not Request.QueryString("IDUtenteToDelete") = "" Then
               ' Reached only when all three tests pass. First, the ViewState token posted back
               ' must equal the session token; on a first GET ViewState holds nothing, so the test
               ' fails. Second, the control that raised the postback must have an ID ending in
               ' $LinkButtonDelete; in the Like pattern, * matches any naming-container prefix
               ' such as the DataList item path. Third, IDUtenteToDelete must be non-empty. Its
               ' value is passed on as the username to delete.
               CommandBtn_Delete(Request.QueryString("IDUtenteToDelete").ToString)
           End If
           ' Written after the check, so the comparison above uses the token from the previous
           ' render; the next postback carries this value back.
           ViewState("ChiaveModulo") = Session("ChiaveModulo")
       End Sub
       'This method is used to check if the user have a role defined to LorleNo
       Sub CheckRightUser(ByVal Username As String)
           Dim objConnection As IDbConnection
           objConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
           Dim objDataSet As DataSet
           Dim objDataAdapter As IDbDataAdapter
           Dim objCommand As IDbCommand
           Dim strSQL As String
           Dim param1 As IDataParameter
           Dim param2 As IDataParameter
           ' Utenti and UtentiStanze are listed without a join condition, so rows come back only
           ' when the username is present in both tables. DISTINCT collapses the repeats produced
           ' by several UtentiStanze rows for the same user.
           strSQL = "SELECT DISTINCT " & _
"[Utenti].[Username], " & _
"[UtentiStanze].[UsernameUtente] " & _
"FROM [Utenti], " & _
"[UtentiStanze] " & _
"WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) " & _
"AND ([Utenti].[Username] = @Username))"

           objCommand = New SqlCommand
           objCommand.CommandText = strSQL
           objCommand.Connection = objConnection
           'PK
           param2 = New SqlParameter
           ' The same Username value feeds both parameters.
           param2.ParameterName = "@UsernameUtente"
           param2.Value = Username
           param2.DbType = DbType.String
           objCommand.Parameters.Add(param2)
           'PK
           param1 = New SqlParameter
           param1.ParameterName = "@Username"
           param1.Value = Username
           param1.DbType = DbType.String
           objCommand.Parameters.Add(param1)

           objDataAdapter = New SqlDataAdapter
           objDataAdapter.SelectCommand = objCommand
           objDataSet = New DataSet
           ' Fill opens and closes the connection itself because it is closed at this point, so no
           ' explicit Open is needed here.
           objDataAdapter.Fill(objDataSet)
           ' No rows means the username is missing from at least one of the two tables. The alert
           ' is registered under the key "codice" as a startup script, so it runs when the page
           ' loads in the browser.
           If objDataSet.Tables(0).Rows.Count = 0 Then
               Page.RegisterStartupScript("codice", "<script>alert('Questo utente non ha assegnato alcun Ruolo nell\'ambito di LorleNo');</script>")
           Else
               Call ListUserAdminApplication(Username)
               Call ListUserAdminRoom(Username)
               Call ListUserRoom(Username)
               Call IsOnline(Username)
               Call LastLogin(Username)

           End If
       End Sub
       'this method return if the user is administrator of the project
       Function ListUserAdminApplication(ByVal user As String) As String
           Dim objConnection As IDbConnection
           objConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
           Dim objDataReader As IDataReader
           Dim objDataSet As DataSet
           Dim objDataAdapter As IDbDataAdapter
           Dim objCommand As IDbCommand
           Dim strSQL As String
           Dim param1 As IDataParameter
           Dim param2 As IDataParameter
           ' attivo = 1 limits the check to active room assignments; the role value is passed as a
           ' parameter rather than written into the SQL.
           strSQL = "SELECT [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo)  AND ([UtentiStanze].[attivo] = 1)   )"
           objCommand = New SqlCommand
           objCommand.CommandText = strSQL
           objCommand.Connection = objConnection
           'PK
           param2 = New SqlParameter
           param2.ParameterName = "@UsernameUtente"
           param2.Value = user
           param2.DbType = DbType.String
           objCommand.Parameters.Add(param2)
           'PK
           param1 = New SqlParameter
           param1.ParameterName = "@RuoloLorleNo"
           param1.Value = "AdministratorApplication"
           param1.DbType = DbType.String
           objCommand.Parameters.Add(param1)
           objDataAdapter = New SqlDataAdapter
           objDataAdapter.SelectCommand = objCommand
           objDataSet = New DataSet
           objDataAdapter.Fill(objDataSet)
           ' The connection must be opened explicitly for ExecuteReader, because Fill left it
           ' closed again.
           objConnection.Open()
           objDataReader = objCommand.ExecuteReader(CommandBehavior.SingleResult)
           Dim Administrator As String
           Dim i As Integer = 0
           Try
               ' Every row read sets the same notice, so one row or many give the same text.
               While objDataReader.Read
                   i += 1
                   If i = 0 Then
                       Administrator = ""
                   Else
                       Administrator = "<b>L'Utente è l'Amministratore di LorleNo</b><br/>"

                   End If
               End While
               Return Administrator
           Catch ex As Exception
               Dim objErr As New HandlingError
               Call objErr.ErrorToHandle(ex)
           Finally
               ' Finally closes the connection on both the return path and the error path.
               objConnection.Close()
           End Try
       End Function
       'this method return if the user is an administrator of a room
       Function ListUserAdminRoom(ByVal user As String) As String
           Dim objConnection As IDbConnection
           objConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
           Dim objAdminRoom As String
           Dim objDataReader As IDataReader
           Dim objDataSet As DataSet
           Dim objDataAdapter As IDbDataAdapter
           Dim objCommand As IDbCommand
           Dim strSQL As String
           Dim param1 As IDataParameter
           Dim param2 As IDataParameter
           strSQL = "SELECT DISTINCT [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo)  AND ([UtentiStanze].[attivo] = 1)    )"

           objCommand = New SqlCommand
           objCommand.CommandText = strSQL
           objCommand.Connection = objConnection
           'PK
           param2 = New SqlParameter
           param2.ParameterName = "@UsernameUtente"
           param2.Value = user
           param2.DbType = DbType.String
           objCommand.Parameters.Add(param2)
           'PK
           param1 = New SqlParameter
           param1.ParameterName = "@RuoloLorleNo"
           param1.Value = "AdministratorRoom"
           param1.DbType = DbType.String
           objCommand.Parameters.Add(param1)
           objDataAdapter = New SqlDataAdapter
           objDataAdapter.SelectCommand = objCommand
           objDataSet = New DataSet
           objDataAdapter.Fill(objDataSet)
           objConnection.Open()
           objDataReader = objCommand.ExecuteReader(CommandBehavior.SingleResult)
           Dim Stanze As String
           Dim AdminRoomLabel As String = "<b>L'Utente è Amministratore delle seguenti Stanze</b><br/>"
           Dim i As Integer = 0
           Try
               While objDataReader.Read
                   i += 1
                   ' Stanze starts as Nothing, which Visual Basic concatenation treats as an empty
                   ' string. Each room is followed by a comma, and the commas later become line
                   ' breaks. For example, rooms "A" and "B" give "A,B,", which becomes
                   ' "A<br/>B<br/>". A comma inside a room name also becomes a line break.
                   Stanze &= objDataReader("Stanza") & ","
                   If i = 0 Then
                       objAdminRoom = "L'Utente non è Amministratore di alcuna Stanza"

                   Else
                       ' Rebuilt on every row from the whole list so far, so after the last row it
                       ' holds all the rooms.
                       objAdminRoom = AdminRoomLabel & Stanze.Replace(",", "<br/>")
                   End If

               End While
               Return objAdminRoom
           Catch ex As Exception
               Dim objErr As New HandlingError
               Call objErr.ErrorToHandle(ex)
           Finally
               objConnection.Close()
           End Try
       End Function

       ''' <summary> 
       ''' Return if the user have some rooms defined
       ''' </summary> 
       Function ListUserRoom(ByVal User As String) As String
           Dim objConnection As IDbConnection
           objConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
           Dim objUserRoom As String
           Dim objDataReader As IDataReader
           Dim objDataSet As DataSet
           Dim objDataAdapter As IDbDataAdapter
           Dim objCommand As IDbCommand
           Dim strSQL As String
           Dim param1 As IDataParameter
           Dim param2 As IDataParameter
           strSQL = "SELECT DISTINCT [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo)  AND ([UtentiStanze].[attivo] = 1)     )"

           objCommand = New SqlCommand
           objCommand.CommandText = strSQL
           objCommand.Connection = objConnection
           'PK
           param2 = New SqlParameter
           param2.ParameterName = "@UsernameUtente"
           param2.Value = User
           param2.DbType = DbType.String
           objCommand.Parameters.Add(param2)
           'PK
           param1 = New SqlParameter
           param1.ParameterName = "@RuoloLorleNo"
           ' The literal role value "User" selects ordinary membership rows, as opposed to the two
           ' administrator roles queried above.
           param1.Value = "User"
           param1.DbType = DbType.String
           objCommand.Parameters.Add(param1)
           objDataAdapter = New SqlDataAdapter
           objDataAdapter.SelectCommand = objCommand
           objDataSet = New DataSet
           objDataAdapter.Fill(objDataSet)
           objConnection.Open()
           objDataReader = objCommand.ExecuteReader(CommandBehavior.SingleResult)
           Dim Stanze As String
           Dim UserRoomLabel As String = "<b>L'Utente fa parte delle seguenti Stanze</b><br/>"
           Dim i As Integer = 0
           Try
               While objDataReader.Read
                   i += 1
                   Stanze &= objDataReader("Stanza") & ","
                   If i = 0 Then
                       objUserRoom = "L'Utente non fa parte di alcuna Stanza"

                   Else
                       objUserRoom = UserRoomLabel & Stanze.Replace(",", "<br/>")
                   End If

               End While
               Return objUserRoom
           Catch ex As Exception
               Dim objErr As New HandlingError
               Call objErr.ErrorToHandle(ex)
           Finally
               objConnection.Close()
           End Try
       End Function

       ''' <summary> 
       ''' Return if the user is online
       ''' </summary> 
       Function IsOnline(ByVal User As String) As String
           Dim ValueUserOnline As String
           Dim strUsername As String = User
           Dim objConnection As IDbConnection
           objConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
           Dim strSQL As String
           strSQL = "SELECT [LoginUtenti].[UtenteOnLine], [LoginUtenti].[UtenteOffLine] FROM [LoginUtenti]"
           Dim objCommand As IDbCommand
           objCommand = New SqlCommand
           objCommand.CommandText = strSQL
           objCommand.Connection = objConnection
           objConnection.Open()
           Dim objDataReader As IDataReader
           objDataReader = objCommand.ExecuteReader(CommandBehavior.SingleResult)
           Try
               While objDataReader.Read
                   ' Convert.ToString turns DBNull into "", so NULL columns never match, and the
                   ' <> "" test stops an empty username from matching empty columns. Exit While
                   ' keeps later rows from overwriting the online result. For example, with rows
                   ' (online=ann) and (offline=bob), user ann gets online.gif whichever position
                   ' her row holds.
                   If Convert.ToString(objDataReader("UtenteOnLine")) <> "" And Convert.ToString(objDataReader("UtenteOnLine")) = strUsername Then
                       ValueUserOnline = "../APP_Skin/img/Emoticons/online.gif"
                       Exit While
                   ElseIf Convert.ToString(objDataReader("UtenteOffLine")) <> "" And Convert.ToString(objDataReader("UtenteOffLine")) = strUsername Then
                       ValueUserOnline = "../APP_Skin/img/Emoticons/offline.gif"
                   Else
                       ValueUserOnline = "../APP_Skin/img/Emoticons/offline.gif"
                   End If
               End While
               Return ValueUserOnline
           Catch ex As Exception
               Dim objErr As New HandlingError
               Call objErr.ErrorToHandle(ex)
           Finally
               objConnection.Close()
           End Try
       End Function

       'This method returns the date of the last login of the user

       Function LastLogin(ByVal User As String) As String
           Dim ValueLastLogin As String
           Dim strUsername As String = User
           Dim objConnection As IDbConnection
           objConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
           Dim strSQL As String
           strSQL = "SELECT TOP 1 [LoginUtenti].[Login], [LoginUtenti].[Logout] FROM [LoginUtenti] WHERE ([LoginUtenti].[UtenteOnLine] = @UtenteOnLine) or ([LoginUtenti].[UtenteOffLine] = @UtenteOffLine) ORDER BY ID DESC"
           Dim objCommand As IDbCommand
           objCommand = New SqlCommand
           objCommand.CommandText = strSQL
           objCommand.Connection = objConnection
           Dim param1 As IDataParameter
           Dim param2 As IDataParameter
           param1 = New SqlParameter
           param1.ParameterName = "@UtenteOnLine"
           param1.Value = User
           param1.DbType = DbType.String
           objCommand.Parameters.Add(param1)
           param2 = New SqlParameter
           param2.ParameterName = "@UtenteOffLine"
           param2.Value = User
           param2.DbType = DbType.String
           objCommand.Parameters.Add(param2)
           objConnection.Open()
           Dim objDataReader As IDataReader
           objDataReader = objCommand.ExecuteReader(CommandBehavior.SingleResult)
           Try
               While objDataReader.Read
                   If Convert.ToString(objDataReader("Login")) <> "" Then
                       ' The date is concatenated as text, so its format follows the server's
                       ' current culture.
                       ValueLastLogin = "L'ultimo ingresso è avvenuto il " & objDataReader("Login")

                   End If
                   If Convert.ToString(objDataReader("Logout")) <> "" Then
                       ValueLastLogin = "L'utente è uscito il " & objDataReader("Logout")
                   End If
               End While
               Return ValueLastLogin
           Catch ex As Exception
               Dim objErr As New HandlingError
               Call objErr.ErrorToHandle(ex)
           Finally
               objConnection.Close()
           End Try
       End Function


       ''AGGIUNTA ALLA LISTA DEGLI UTENTI
       'This method is used to get the list of the active users
       Function getTheData() As DataTable
           Dim objConnection As IDbConnection
           objConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
           Dim objDataSet As DataSet
           Dim objDataAdapter As IDbDataAdapter
           Dim objCommand As IDbCommand
           Dim strSQL As String
           ' Column order matters: Item_Created reads the username as ItemArray(1), the second
           ' column selected here. Inserting a column before Username would change what every
           ' per-row lookup receives.
           strSQL = "SELECT DISTINCT " & _
"[Utenti].[IDUtente], " & _
"[Utenti].[Username], " & _
"[Utenti].[Nome], " & _
"[Utenti].[Cognome], " & _
"[Utenti].[Telefono], " & _
"[Utenti].[Cellulare], " & _
"[Utenti].[Azienda], " & _
"[Utenti].[RuoloAzienda], " & _
"[Utenti].[Note], " & _
"[Utenti].[Attivo] " & _
"FROM [Utenti] " & _
"WHERE ([Utenti].[Attivo] = 1) " & _
" ORDER BY [Utenti].[Cognome] ASC"

           objCommand = New SqlCommand
           objCommand.CommandText = strSQL
           objCommand.Connection = objConnection
           objDataAdapter = New SqlDataAdapter
           objDataAdapter.SelectCommand = objCommand
           objDataSet = New DataSet
           objDataAdapter.Fill(objDataSet)
           ViewState("CountItems") = objDataSet.Tables(0).Rows.Count.ToString
           Try
               ' Returns a copy of the table rather than the DataSet. Fill has already closed the
               ' connection, so the Close in Finally is a no-op here.
               Return objDataSet.Tables(0).Copy
           Catch ex As Exception
               Dim objErr As New HandlingError
               Call objErr.ErrorToHandle(ex)
           Finally
               objConnection.Close()
           End Try
       End Function

       ''' <summary>
       ''' Binds the current page of active users to DataList1, five rows per page, with the page
       ''' number taken from the Page query-string value.
       ''' </summary>
       Sub doPaging()
           pagedData.DataSource = getTheData.DefaultView
           pagedData.AllowPaging = True
           pagedData.PageSize = 5
           Try
               ' Int32.Parse throws when Page is absent or not a number, and the catch falls back
               ' to the first page, so a plain first visit shows page 0.
               pagedData.CurrentPageIndex = Int32.Parse(Request.QueryString("Page"))
           Catch ex As Exception
               pagedData.CurrentPageIndex = 0
           End Try
           btnPrev.Visible = Not pagedData.IsFirstPage
           btnNext.Visible = Not pagedData.IsLastPage
           ' Stored so Next_Click and Last_Click can use the last page index. For example, 12
           ' active users with PageSize 5 give PageCount 3 and LastPage 2.
           ViewState("LastPage") = pagedData.PageCount - 1

           Try
               DataList1.DataSource = pagedData
               ' ItemCreated is raised here for each row of the current page while e.Item.DataItem
               ' is set. That is when Item_Created can read the row and run its lookups, so each
               ' rendered user costs several extra queries.
               DataList1.DataBind()
               DataList1.Visible = True
               ' After a successful bind all navigation links are made visible, including Previous
               ' on the first page and Next on the last. Those handlers then do nothing when there
               ' is no page to move to.
               btnFirst.Visible = True
               btnNext.Visible = True
               btnPrev.Visible = True
               btnLast.Visible = True
               Linkbutton1.Visible = True
               Linkbutton2.Visible = True
               Linkbutton3.Visible = True
               Linkbutton4.Visible = True

           Catch ex As Exception
               ' A binding error is handed to HandlingError.ErrorToHandle, and the links keep
               ' whatever visibility they had before.
               Dim objErr As New HandlingError
               Call objErr.ErrorToHandle(ex)
           End Try
       End Sub

       ''' <summary>
       ''' The index used here was set by doPaging from this request's query string. At page 0
       ''' nothing happens; from ?Page=2 the handler redirects to ?Page=1. The redirect URL carries
       ''' only Page, so other query-string values such as IDUtenteToDelete are dropped.
       ''' </summary>
       Sub Prev_Click(ByVal obj As Object, ByVal e As EventArgs)
           If pagedData.CurrentPageIndex > 0 Then
               Response.Redirect(Request.CurrentExecutionFilePath() & "?Page=" & (pagedData.CurrentPageIndex - 1))
           Else
           End If

       End Sub

       Sub Next_Click(ByVal obj As Object, ByVal e As EventArgs)

           ' ViewState("LastPage") was written by doPaging earlier in this same request, so it
           ' reflects the current user count.
           If pagedData.CurrentPageIndex < CInt(ViewState("LastPage")) Then
               Response.Redirect(Request.CurrentExecutionFilePath() & "?Page=" & (pagedData.CurrentPageIndex + 1))
           Else
           End If

       End Sub

       ''' <summary>
       ''' Always jumps back to page 0 by redirect.
       ''' </summary>
       Sub First_Click(ByVal sender As Object, ByVal e As EventArgs)
           Response.Redirect(Request.CurrentExecutionFilePath() & "?Page=0")

       End Sub

       Sub Last_Click(ByVal sender As Object, ByVal e As EventArgs)

           ' Uses the stored last index directly, for example Page=2 for 12 users.
           Response.Redirect(Request.CurrentExecutionFilePath() & "?Page=" & ViewState("LastPage"))
       End Sub


       ''verifica se il ruolo dell'utente è adminApplication
       Sub Item_Created(ByVal sender As Object, ByVal e As DataListItemEventArgs)
           ' A NullReferenceException anywhere in the body is caught and ignored, leaving that
           ' item's controls as they are. It can come from a missing template control, or from an
           ' item with no bound row, where the DataRowView cast gives Nothing. Other exceptions
           ' propagate.
           Try
               ' If Item is an AlternatingItem or an Item then bind it

               If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then

                   Dim LblAdminApplication As Label
                   Dim LblAdminRoom As Label
                   Dim LblUser As Label
                   Dim ImgOnline As Image
                   Dim LblLastLogin As Label

                   ' The IDs are looked up in each item's template. If one is missing, FindControl
                   ' gives Nothing and setting its text raises NullReferenceException.
                   LblAdminApplication = CType(e.Item.FindControl("LabelAdminApplication"), Label)
                   LblAdminRoom = CType(e.Item.FindControl("LabelAdminRoom"), Label)
                   LblUser = CType(e.Item.FindControl("LabelUser"), Label)

                   ImgOnline = CType(e.Item.FindControl("UserOnline"), Image)
                   LblLastLogin = CType(e.Item.FindControl("LblLastLogin"), Label)
                   ' ItemArray(1) is Username because of the column order in getTheData.
                   LblAdminApplication.Text = ListUserAdminApplication(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                   LblAdminRoom.Text = ListUserAdminRoom(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                   LblUser.Text = ListUserRoom(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                   ' The icon and tooltip are set only when IsOnline returns one of the two known
                   ' paths; if it returns Nothing, the image keeps its existing settings. IsOnline
                   ' is called again to get the URL, so each icon costs two or three scans of
                   ' LoginUtenti.
                   If IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString) = "../APP_Skin/img/Emoticons/online.gif" Then
                       ImgOnline.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                       ImgOnline.ToolTip = "L'Utente è Online"
                   ElseIf IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString) = "../APP_Skin/img/Emoticons/offline.gif" Then
                       ImgOnline.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)
                       ImgOnline.ToolTip = "L'Utente non è Online"

                   End If


                   LblLastLogin.Text = LastLogin(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString)

               End If
           Catch NEx As NullReferenceException

           End Try
       End Sub

       ''''Funzione da inserire per la gestione del tasto delete
       Sub CommandBtn_Delete(ByVal ID As String)

           Dim IDUtente As String = ID
           Dim objLorleNoClassLibrary As New LorleNoClassLibrary
           If objLorleNoClassLibrary.CheckAdminApplication(ID) = True Then
               'Controllo sul ruolo,se è AdministratorApplication
               Page.RegisterStartupScript("codice", "<script>alert('Non è possibile cancellare l\'Amministratore dell\'Applicazione');</script>")
           Else
               Dim objConnection As IDbConnection
               objConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
               Dim strSQL As String
               strSQL = "DELETE FROM [UtentiStanze] WHERE ([UtentiStanze].[UsernameUtente] = @UsernameUtente)"
               Dim objCommand As IDbCommand
               objCommand = New SqlCommand
               objCommand.CommandText = strSQL
               objCommand.Connection = objConnection
               Dim Param1 As IDataParameter
               Param1 = New SqlParameter
               Param1.ParameterName = "@UsernameUtente"
               ' Takes the value from the query string again rather than from ID. Page_Load passes
               ' that same string as ID, so the two match.
               Param1.Value = Request.QueryString("IDUtenteToDelete").ToString ''Rimane la chiave primaria 
               Param1.DbType = DbType.String
               objCommand.Parameters.Add(Param1)
               objConnection.Open()
               Try
                   ' DeleteUser runs only if this delete did not throw; an error here skips it and
                   ' goes to HandlingError.
                   objCommand.ExecuteNonQuery()
                   DeleteUser(ID)
               Catch ex As Exception
                   Dim objErr As New HandlingError
                   Call objErr.ErrorToHandle(ex)
               Finally
                   objConnection.Close()
               End Try
           End If
       End Sub

       ''' <summary>
       ''' Removes the Utenti row whose Username matches, then notifies that address by e-mail. An
       ''' error in the delete skips the mail.
       ''' </summary>
       Sub DeleteUser(ByVal Username As String)
           Dim objConnection As IDbConnection
           objConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
           Dim strSQL As String
           strSQL = "DELETE FROM [Utenti] WHERE ([Utenti].[Username] = @UsernameToDelete)"
           Dim objCommand As IDbCommand
           objCommand = New SqlCommand
           objCommand.CommandText = strSQL
           objCommand.Connection = objConnection
           Dim Param1 As IDataParameter
           Param1 = New SqlParameter
           Param1.ParameterName = "@UsernameToDelete"
           Param1.Value = Username
           Param1.DbType = DbType.String
           objCommand.Parameters.Add(Param1)
           objConnection.Open()
           Try
               objCommand.ExecuteNonQuery()
               'cancellazione dell'effettivo utente
               Call AdvertUser(Request.QueryString("IDUtenteToDelete").ToString)
           Catch ex As Exception
               Dim objErr As New HandlingError
               Call objErr.ErrorToHandle(ex)
           Finally
               objConnection.Close()
           End Try
       End Sub

       ''' <summary>
       ''' Mails the deleted user an HTML notice. The recipient is the query-string username itself,
       ''' so the username serves as the e-mail address.
       ''' </summary>
       Sub AdvertUser(ByVal UserMail As String)
           Dim TextMail As String = ConfigurationSettings.AppSettings("TestoHeader")
           ' The body is the fixed Italian notice followed by the TestoFooter setting, joined with
           ' <br/> because the mail is sent as HTML.
           TextMail = "Gentile Utente" & "<br/>" & "Sei stato cancellato da LorleNo per decisione dell'Amministratore del Sistema " & "<br/>" & "Cordiali Saluti<br/>LorleNo<br/>"
           TextMail = TextMail & "<br/>" & ConfigurationSettings.AppSettings("TestoFooter")
           Dim objMail As New MailMessage
           With objMail
               .To = UserMail
               .From = "LorleNo@localhost"
               .Subject = "Cancellazione LorleNo"
               .Body = TextMail
               .BodyFormat = MailFormat.Html
               'è possibile scegliere tra bassa media alta
               .Priority = MailPriority.High
           End With

           ' SmtpServer is a shared setting of SmtpMail, so it is set from the SMTPServer setting
           ' just before each Send.
           SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
           Try
               SmtpMail.Send(objMail)
               ' On success the browser goes to ListUser.aspx with no query string. This drops
               ' IDUtenteToDelete and Page, so the reloaded list starts at page 0 and the delete
               ' does not run again.
               Response.Redirect("ListUser.aspx")
           Catch ex As Exception

               ' A send failure writes the exception text into the page instead of redirecting.
               Response.Write(ex.ToString)
           End Try
       End Sub

End Class
