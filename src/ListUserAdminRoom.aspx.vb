Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls.DataList
Imports System.Web.Security
Imports System.Web
Imports System.Web.Mail
Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


''' <summary>
''' The page lists active users five at a time and shows, for each one, the rooms they administer or
''' belong to, an online or offline icon, and their latest login or logout. Page_Init signs out and
''' redirects any session without a room-administrator value, and it gives each session a form key.
''' Page_Load rebinds the paged list on every request. It honours a delete only when that key
''' round-trips through view state, the postback came from a LinkButtonDelete control and the query
''' string names a user. Paging uses redirects that carry a Page query value, so the page index
''' always comes from the URL. A delete removes the user's room memberships, then the user row, then
''' emails the query-string value and redirects to ListUser.aspx.
''' </summary>
Public Class ListUserAdminRoom
  Inherits System.Web.UI.Page
  Protected WithEvents Label1 As System.Web.UI.WebControls.Label

  ''' <summary>
  ''' Rebuilt by doPaging on every request, so the click handlers read the CurrentPageIndex parsed
  ''' from this request's Page query value, not a value kept from an earlier postback.
  ''' </summary>
  Private pagedData As New PagedDataSource

#Region " Web Form Designer Generated Code "

  'This call is required by the Web Form Designer.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub

  'NOTE: The following placeholder declaration is required by the Web Form Designer.
  'Do not delete or move it.
  Private designerPlaceholderDeclaration As System.Object

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    'CODEGEN: This method call is required by the Web Form Designer
    'Do not modify it using the code editor.
    InitializeComponent()
    ' In Visual Basic a missing session value compared with "" is also equal, so a session that
    ' never set AdministratorRoom is signed out as well. The default Redirect ends the request, so
    ' the key assignment below runs only for sessions that pass this check.
    If Session("AdministratorRoom") = "" Then
      System.Web.Security.FormsAuthentication.SignOut()
      Session.Clear()
      Session.Abandon()

      ' The home path comes from the strPathHome setting and must end with a separator, because
      ' default.aspx is appended directly.
      Response.Redirect(System.Configuration.ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
    End If
    ' The key is created once per session. Page_Load copies it into view state so that a later
    ' postback can show that its form was rendered for this same session.
    If Session("ChiaveModulo") = "" Then Session("ChiaveModulo") = Guid.NewGuid().ToString()
  End Sub

#End Region

  Protected WithEvents btnFirst As LinkButton
  Protected WithEvents btnPrev As LinkButton
  Protected WithEvents btnNext As LinkButton
  Protected WithEvents btnLast As LinkButton
  Protected WithEvents DataList1 As DataList
    Protected WithEvents DataList2 As System.Web.UI.WebControls.DataList
    Protected WithEvents Linkbutton1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton2 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton3 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Linkbutton4 As System.Web.UI.WebControls.LinkButton
  Protected WithEvents UserOnline As Image
  Protected WithEvents LabelAdmin As Label
  Protected WithEvents LabelAdminRoom As Label
  Protected WithEvents LabelUser As Label
  Protected WithEvents Label2 As System.Web.UI.WebControls.Label


  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' The list is bound before any delete runs, so the rows rendered in a delete postback are read
    ' before the user is removed.
    Call doPaging()
    ' AndAlso evaluates left to right and stops at the first false test. The view-state key must
    ' match the session key, the event target must end in "$LinkButtonDelete" (the form an item's
    ' button takes inside the DataList), and IDUtenteToDelete must be present. Only then is the
    ' delete attempted.
    If ViewState("ChiaveModulo") = Session("ChiaveModulo") AndAlso Request.Form("__EVENTTARGET") Like "*$LinkButtonDelete" AndAlso Request.QueryString("IDUtenteToDelete") <> "" Then
      CommandBtn_Delete(Request.QueryString("IDUtenteToDelete").ToString())
    End If
    ' The key is stored after the check, so the comparison above always uses the value written by
    ' the previous render of this page.
    ViewState("ChiaveModulo") = Session("ChiaveModulo")
  End Sub


  ''' <summary>
  '''     Controlla che l'Utente abbia o meno Ruoli all'interno di LorleNo
  ''' </summary>
  ''' <param name="Username"></param>
  ''' <remarks>
  ''' </remarks>
  Sub CheckRightUser(ByVal Username As String)
    'Controlla che l'Utente abbia almeno un Ruolo all'interno dell'Applicazione
    Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
    ' Both tables are filtered on the same name with no join condition. A row comes back only when
    ' the name exists in Utenti and also has at least one UtentiStanze row, and DISTINCT folds the
    ' cross product down to one row.
    Dim strSQL As String = "SELECT DISTINCT [Utenti].[Username], [UtentiStanze].[UsernameUtente] " & _
            "FROM [Utenti], [UtentiStanze] " & _
            "WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([Utenti].[Username] = @Username))"


    Dim cmd As IDbCommand = New SqlCommand
    cmd.CommandText = strSQL
    cmd.Connection = myConnection

    Dim ParamUsernameUtente As IDataParameter = New SqlParameter
    ParamUsernameUtente.ParameterName = "@UsernameUtente"
    ParamUsernameUtente.Value = Username
    ParamUsernameUtente.DbType = DbType.String
    cmd.Parameters.Add(ParamUsernameUtente)

    Dim ParamUsername As IDataParameter = New SqlParameter
    ParamUsername.ParameterName = "@Username"
    ParamUsername.Value = Username
    ParamUsername.DbType = DbType.String
    cmd.Parameters.Add(ParamUsername)


    Dim da As IDbDataAdapter = New SqlDataAdapter
    da.SelectCommand = cmd

    Dim ds As New DataSet
    da.Fill(ds)
    ' With no rows an alert is registered and none of the per-user helpers run. Otherwise the five
    ' helpers each query the database on their own connection.
    If ds.Tables(0).Rows.Count = 0 Then
      Page.RegisterStartupScript("codice", "<script>alert('Questo utente non ha assegnato alcun Ruolo nell\'ambito di LorleNo');</script>")
    Else
      Call ListUserAdminApplication(Username)
      Call ListUserAdminRoom(Username)
      Call ListUser(Username)
      Call IsOnline(Username)
      Call LastLogin(Username)

    End If
  End Sub

  ''' <summary>
  '''     Controlla che l'Utente sia o meno Amministratore del Sito
  ''' </summary>
  ''' <param name="user"></param>
  ''' <remarks></remarks>
  Function ListUserAdminApplication(ByVal user As String) As String
    Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

    ' Matches any UtentiStanze row for the user whose role is AdministratorApplication, with no
    ' filter on the attivo flag, unlike the two room queries below.
    Dim strSQL As String = "SELECT [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo))"

    Dim cmd As IDbCommand = New SqlCommand
    cmd.CommandText = strSQL
    cmd.Connection = myConnection

    Dim ParamUsernameUtente As IDataParameter = New SqlParameter
    ParamUsernameUtente.ParameterName = "@UsernameUtente"
    ParamUsernameUtente.Value = user
    ParamUsernameUtente.DbType = DbType.String
    cmd.Parameters.Add(ParamUsernameUtente)

    Dim ParamRuoloLorleNo As IDataParameter = New SqlParameter
    ParamRuoloLorleNo.ParameterName = "@RuoloLorleNo"
    ParamRuoloLorleNo.Value = "AdministratorApplication"
    ParamRuoloLorleNo.DbType = DbType.String
    cmd.Parameters.Add(ParamRuoloLorleNo)

    Dim da As IDbDataAdapter = New SqlDataAdapter
    da.SelectCommand = cmd

    Dim ds As New DataSet
    da.Fill(ds)


    myConnection.Open()
    ' CloseConnection ties the connection's lifetime to the reader. The Finally block also closes
    ' it, so the connection is released on both the success and the error path.
    Dim myReader As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

    Dim Contatore As Integer = 0
    Dim Risultato As String
    Try
      ' After at least one matching row, Risultato holds the administrator message. With zero rows
      ' the body never runs and Nothing is returned, which a Label renders as empty text.
      While myReader.Read()
        Contatore = Contatore + 1
        If Contatore = 0 Then
          Risultato = ""
        Else
          Risultato = "<b>L'Utente è l'Amministratore di LorleNo</b><br/>"
        End If
      End While
    Catch ex As Exception
      ' Errors go to HandlingError, and the function still returns whatever Risultato held when
      ' the exception was raised.
      Dim objErr As New HandlingError
      objErr.ErrorToHandle(ex)
    Finally
      myConnection.Close()
    End Try
    Return Risultato
  End Function

  ''' <summary>
  '''     Controlla che l'Utente abbia assegnato nla suo profilo di essere amministratore di una stanza
  ''' </summary>
  ''' <param name="user"></param>
  ''' <remarks>
  ''' </remarks>
  Function ListUserAdminRoom(ByVal user As String) As String
    Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

    ' Only active rows with the AdministratorRoom role count, and DISTINCT keeps each room name
    ' once.
    Dim strSQL As String = "SELECT DISTINCT [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo)  AND ([UtentiStanze].[attivo] = 1)   )"

    Dim cmd As IDbCommand = New SqlCommand
    cmd.CommandText = strSQL
    cmd.Connection = myConnection

    Dim ParamUsernameUtente As IDataParameter = New SqlParameter
    ParamUsernameUtente.ParameterName = "@UsernameUtente"
    ParamUsernameUtente.Value = user
    ParamUsernameUtente.DbType = DbType.String
    cmd.Parameters.Add(ParamUsernameUtente)

    Dim ParamRuoloLorleNo As IDataParameter = New SqlParameter
    ParamRuoloLorleNo.ParameterName = "@RuoloLorleNo"
    ParamRuoloLorleNo.Value = "AdministratorRoom"
    ParamRuoloLorleNo.DbType = DbType.String
    cmd.Parameters.Add(ParamRuoloLorleNo)

    Dim da As IDbDataAdapter = New SqlDataAdapter
    da.SelectCommand = cmd

    Dim ds As New DataSet
    da.Fill(ds)


    myConnection.Open()
    Dim myReader As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

    Dim ElencoStanze As String
    Dim Risultato As String
    Dim Stanze As String = "<b>L'Utente è Amministratore delle seguenti Stanze</b><br/>"
    Dim Contatore As Integer = 0
    Try
      While myReader.Read()
        Contatore = Contatore + 1
        ' Each room is appended with a trailing comma. For example, rooms A and B give "A,B,",
        ' which the Replace below turns into "A<br/>B<br/>" after the bold heading.
        ElencoStanze = ElencoStanze & myReader("Stanza") & ","
        If Contatore = 0 Then
          Risultato = "L'Utente non è Amministratore di alcuna Stanza"
        Else
          Risultato = Stanze & ElencoStanze.Replace(",", "<br/>")
        End If
      End While
    Catch ex As Exception

      Dim objErr As New HandlingError
      objErr.ErrorToHandle(ex)
    Finally
      myConnection.Close()
    End Try
    ' Returns Nothing when the user administers no active room, so the row's label stays empty.
    Return Risultato
  End Function


  ''' <summary>
  '''     Controlla a quali Stanze appartiene l'Utente
  ''' </summary>
  ''' <param name="User"></param>
  ''' <remarks>
  ''' </remarks>
  Function ListUser(ByVal User As String) As String
    Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

    ' Same shape as ListUserAdminRoom but with the role User, so this lists the active rooms where
    ' the user is an ordinary member.
    Dim strSQL As String = "SELECT DISTINCT [UtentiStanze].[Stanza] FROM [UtentiStanze] WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND ([UtentiStanze].[RuoloLorleNo] = @RuoloLorleNo) AND ([UtentiStanze].[attivo] = 1)    )"

    Dim cmd As IDbCommand = New SqlCommand
    cmd.CommandText = strSQL
    cmd.Connection = myConnection

    Dim ParamUsernameUtente As IDataParameter = New SqlParameter
    ParamUsernameUtente.ParameterName = "@UsernameUtente"
    ParamUsernameUtente.Value = User
    ParamUsernameUtente.DbType = DbType.String
    cmd.Parameters.Add(ParamUsernameUtente)

    Dim ParamRuoloLorleNo As IDataParameter = New SqlParameter
    ParamRuoloLorleNo.ParameterName = "@RuoloLorleNo"
    ParamRuoloLorleNo.Value = "User"
    ParamRuoloLorleNo.DbType = DbType.String
    cmd.Parameters.Add(ParamRuoloLorleNo)

    Dim da As IDbDataAdapter = New SqlDataAdapter
    da.SelectCommand = cmd

    Dim ds As New DataSet
    da.Fill(ds)

    myConnection.Open()
    Dim myReader As IDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

    Dim ElencoStanze As String
    Dim Stanze As String = "<b>L'Utente fa parte delle seguenti Stanze</b><br/>"
    Dim Risultato As String

    Dim Contatore As Integer = 0
    Try
      While myReader.Read()
        Contatore = Contatore + 1
        ElencoStanze = ElencoStanze & myReader("Stanza") & ","
        If Contatore = 0 Then
          Risultato = "L'Utente non fa parte di alcuna Stanza"
        Else
          Risultato = Stanze & ElencoStanze.Replace(",", "<br/>")
        End If
      End While
    Catch ex As Exception

      Dim objErr As New HandlingError
      objErr.ErrorToHandle(ex)
    Finally
      myConnection.Close()
    End Try
    ' As with the administrator list, zero matching rows return Nothing rather than a message.
    Return Risultato
  End Function

    
  ''' <summary>
  '''     Mostra quanto l'Utente è Online
  ''' </summary>
  ''' <param name="User"></param>
  ''' <remarks>
  ''' </remarks>
  Function IsOnline(ByVal User As String) As String
    Dim IsOn As String


    Dim objCmd As IDbCommand
    Dim myreader As IDataReader
    Dim User1 As String = User

    Dim objConn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
    ' No WHERE clause: every LoginUtenti row is read and matched against the user in code.
    Dim strsql As String = "SELECT [LoginUtenti].[UtenteOnLine], [LoginUtenti].[UtenteOffLine] FROM [LoginUtenti]"
    objCmd = New SqlCommand
    objCmd.CommandText = strsql
    objCmd.Connection = objConn
    objConn.Open()

    myreader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)

    Try
      While myreader.Read()

        ' The first row whose UtenteOnLine equals the user sets the online icon and leaves the
        ' loop. Any other row sets offline, so the result is online if some row matches
        ' UtenteOnLine, offline if rows exist but none match, and Nothing if the table is empty.
        ' The comparison is case-sensitive under the default Option Compare Binary.
        If Convert.ToString(myreader("UtenteOnLine")) <> "" And Convert.ToString(myreader("UtenteOnLine")) = User1 Then
          IsOn = "../APP_Skin/img/Emoticons/online.gif"
          Exit While

        ElseIf Convert.ToString(myreader("UtenteOffLine")) <> "" And Convert.ToString(myreader("UtenteOffLine")) = User1 Then
          IsOn = "../APP_Skin/img/Emoticons/offline.gif"

        Else
          IsOn = "../APP_Skin/img/Emoticons/offline.gif"
        End If
      End While
    Catch ex As Exception
      Dim objErr As New HandlingError
      objErr.ErrorToHandle(ex)
    Finally
      objConn.Close()
    End Try
    Return IsOn


  End Function

    
  ''' <summary>
  '''     Recupera il login dell'Utente
  ''' </summary>
  ''' <param name="User"></param>
  ''' <remarks>
  ''' </remarks>
  Function LastLogin(ByVal User As String) As String
    Dim strLogin As String


    Dim objCmd As IDbCommand
    Dim myreader As IDataReader
    Dim User1 As String = User

    Dim objConn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
    ' TOP 1 with ORDER BY ID DESC picks the newest row in which the user appears in either the
    ' online or the offline column.
    Dim strsql As String = "SELECT TOP 1 [LoginUtenti].[Login], [LoginUtenti].[Logout] FROM [LoginUtenti] WHERE ([LoginUtenti].[UtenteOnLine] = @Utente) or ([LoginUtenti].[UtenteOffLine] = @Utente) ORDER BY ID DESC"
    objCmd = New SqlCommand
    objCmd.CommandText = strsql
    objCmd.Connection = objConn

    Dim ParamUtente As IDataParameter = New SqlParameter
    ParamUtente.ParameterName = "@Utente"
    ' Appending "" turns a Nothing argument into an empty string, so the parameter always carries
    ' a string value.
    ParamUtente.Value = User & ""
    ParamUtente.DbType = DbType.String
    objCmd.Parameters.Add(ParamUtente)

    objConn.Open()

    myreader = objCmd.ExecuteReader(CommandBehavior.CloseConnection)

    Try
      While myreader.Read()

        ' When the row has both Login and Logout set, the logout sentence wins because it is
        ' assigned second. A row with only Login gives the login sentence, and no row returns
        ' Nothing.
        If Convert.ToString(myreader("Login")) <> "" Then
          strLogin = "L'ultimo ingresso è avvenuto il " & myreader("Login")
        End If
        If Convert.ToString(myreader("Logout")) <> "" Then

          strLogin = "L'utente è uscito il " & myreader("Logout")
        End If

      End While
    Catch ex As Exception
      Dim objErr As New HandlingError
      objErr.ErrorToHandle(ex)
    Finally
      objConn.Close()
    End Try
    Return strLogin

  End Function

  ''' <summary>
  '''     Estrae gli utenti per il paging
  ''' </summary>
  ''' <remarks>
  ''' Riferimenti:
  ''' <function></function>
  ''' </remarks>
  Function getTheData() As DataTable
    Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
    ' Column order matters: Item_Created reads ItemArray(1) as the username, so Username must stay
    ' the second selected column.
    Dim strSQL As String = "SELECT DISTINCT [Utenti].[IDUtente], [Utenti].[Username], [Utenti].[Nome], [Utenti].[Cognome], [Utenti].[Telefono], [Utenti].[Cellulare], [Utenti].[Azienda], [Utenti].[RuoloAzienda], [Utenti].[Note], [Utenti].[Attivo] " & _
                           "FROM [Utenti] WHERE ([Utenti].[Attivo] = 1) " & _
                           " ORDER BY [Utenti].[Cognome] ASC"
    Dim cmd As IDbCommand = New SqlCommand
    cmd.CommandText = strSQL
    cmd.Connection = myConnection

    Dim da As IDbDataAdapter = New SqlDataAdapter
    da.SelectCommand = cmd

    Dim ds As New DataSet
    da.Fill(ds)
    ' The total number of active users is kept in view state as a string, before paging splits
    ' them into pages.
    ViewState("CountItems") = ds.Tables(0).Rows.Count.ToString()

    Try
      ' Copy returns a table detached from the DataSet, and that table becomes the paged data
      ' source.
      Return ds.Tables(0).Copy
    Catch ex As Exception

      Dim objErr As New HandlingError
      objErr.ErrorToHandle(ex)
    Finally
      myConnection.Close()
    End Try

  End Function

    
  ''' <summary>
  '''    gestisce il Paging
  ''' </summary>
  ''' <remarks>
  ''' Riferimenti:
  ''' <function></function>
  ''' </remarks>
  Sub doPaging()
    ' Five rows per page. For example, 12 active users give PageCount 3, so LastPage is stored as
    ' 2.
    pagedData.DataSource = getTheData.DefaultView
    pagedData.AllowPaging = True
    pagedData.PageSize = 5
    Try
      ' A missing or non-numeric Page value makes Int32.Parse throw, and the Catch falls back to
      ' the first page.
      pagedData.CurrentPageIndex = int32.Parse(Request.QueryString("Page")).ToString
    Catch ex As Exception
      pagedData.CurrentPageIndex = 0
    End Try
    btnPrev.Visible = Not pagedData.IsFirstPage
    btnNext.Visible = Not pagedData.IsLastPage
    ' Next_Click and Last_Click read LastPage. It is written during Load, which runs before
    ' postback click events, so they see this request's value.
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

      ' If binding fails the error is handed to HandlingError, and the list and navigation links
      ' keep the visibility they had before the bind.
      Dim objErr As New HandlingError
      objErr.ErrorToHandle(ex)
    End Try
  End Sub

  Sub Prev_Click(ByVal obj As System.Object, ByVal e As System.EventArgs)
    ' Page 0 causes no redirect. Otherwise the browser goes to the same page path with the index
    ' one lower.
    If pagedData.CurrentPageIndex > 0 Then
      Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & (pagedData.CurrentPageIndex - 1))
    Else
    End If
  End Sub

  Sub Next_Click(ByVal obj As System.Object, ByVal e As System.EventArgs)
    ' The upper bound is the LastPage value stored by doPaging earlier in the same request.
    If pagedData.CurrentPageIndex < CInt(ViewState("LastPage")) Then
      Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & (pagedData.CurrentPageIndex + 1))
    Else
    End If
  End Sub

  Sub First_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    ' Page=0 is the first index that PagedDataSource accepts.
    Response.Redirect(Request.CurrentExecutionFilePath & "?Page=0")
  End Sub

  Sub Last_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    ' LastPage is PageCount minus one, computed by doPaging in this request.
    Response.Redirect(Request.CurrentExecutionFilePath & "?Page=" & ViewState("LastPage"))
  End Sub

  ''' <summary>
  ''' Runs for every DataList item during DataBind. DataItem is set only then, and it is a
  ''' DataRowView over getTheData's table.
  ''' </summary>
  Sub Item_Created(ByVal sender As Object, ByVal e As DataListItemEventArgs)
    Try
      ' Header, footer and separator items have no data row and are skipped.
      If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
        Dim lblAdmin As Label = CType(e.Item.FindControl("LabelAdminApplication"), Label)
        Dim lblAdminRoom As Label = CType(e.Item.FindControl("LabelAdminRoom"), Label)
        Dim lblUser As Label = CType(e.Item.FindControl("LabelUser"), Label)


        Dim imgUserOnline As Image = CType(e.Item.FindControl("UserOnline"), Image)
        Dim lblLastLogin As Label = CType(e.Item.FindControl("LblLastLogin"), Label)

        ' Each label makes its own database call for the username held in ItemArray(1).
        lblAdmin.Text = ListUserAdminApplication(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
        lblAdminRoom.Text = ListUserAdminRoom(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
        lblUser.Text = ListUser(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())

        ' Each test and each assignment calls IsOnline again, and each call reads the whole
        ' LoginUtenti table. If it returns Nothing, neither branch matches and the image keeps the
        ' URL from the markup.
        If IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString()) = "../APP_Skin/img/Emoticons/online.gif" Then
          imgUserOnline.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
          imgUserOnline.ToolTip = "L'Utente è Online"
        ElseIf IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString()) = "../APP_Skin/img/Emoticons/offline.gif" Then
          imgUserOnline.ImageUrl = IsOnline(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
          imgUserOnline.ToolTip = "L'Utente non è Online"
        End If

        ' Any NullReferenceException, for example from a missing control or a missing DataItem, is
        ' swallowed. The fields already set before the exception keep their values.
        lblLastLogin.Text = LastLogin(CType(e.Item.DataItem, DataRowView).Row.ItemArray(1).ToString())
      End If
    Catch ex As NullReferenceException
    End Try
  End Sub


  ''' <summary>
  ''' The ID argument is the IDUtenteToDelete query value, which the queries below compare against
  ''' usernames.
  ''' </summary>
  Sub CommandBtn_Delete(ByVal ID As String)
    Dim objLorleNoClassLibrary As New LorleNoNamespace.LorleNoClassLibrary
    Dim UsernameXml As String = ID
    ' When CheckAdminApplication returns True, nothing is deleted and only an alert is registered.
    If objLorleNoClassLibrary.CheckAdminApplication(ID) = True Then
      Page.RegisterStartupScript("codice", "<script>alert('Non è possibile cancellare l\'Amministratore dell\'Applicazione');</script>")

    Else
      Dim myConnection As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))

            ' Room memberships are removed before the user row. DeleteUser runs only if this
            ' statement did not throw.
            Dim strSQL As String = "DELETE FROM [UtentiStanze] WHERE ([UtentiStanze].[UsernameUtente] = @UsernameUtente)"


      Dim cmd As IDbCommand = New SqlCommand
      cmd.CommandText = strSQL
      cmd.Connection = myConnection

      Dim ParamUsernameUtente As IDataParameter = New SqlParameter
      ParamUsernameUtente.ParameterName = "@UsernameUtente"
      ' The parameter is read from the query string again. It holds the same text as ID when the
      ' call comes from Page_Load.
      ParamUsernameUtente.Value = Request.QueryString("IDUtenteToDelete").ToString()
      ParamUsernameUtente.DbType = DbType.String
      cmd.Parameters.Add(ParamUsernameUtente)

      myConnection.Open()
      Try
                cmd.ExecuteNonQuery()
                ' DeleteUser runs inside the same Try block, so its own failures are caught inside
                ' it and do not reach this handler.
                DeleteUser(ID)
      Catch ex As Exception

        Dim objErr As New HandlingError
        objErr.ErrorToHandle(ex)
      Finally
        myConnection.Close()
      End Try
    End If
  End Sub
   Sub DeleteUser(ByVal Username As String)

        Dim myConnectionUsers As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        ' Deletes the Utenti row whose Username equals the value passed in.
        Dim strSQLUsers As String = "DELETE FROM [Utenti] WHERE ([Utenti].[Username] = @UsernameToDelete)"


        Dim cmdUsers As IDbCommand = New SqlCommand
        cmdUsers.CommandText = strSQLUsers
        cmdUsers.Connection = myConnectionUsers

        Dim ParamUsernameUsersToDelete As IDataParameter = New SqlParameter
        ParamUsernameUsersToDelete.ParameterName = "@UsernameToDelete"
        ParamUsernameUsersToDelete.Value = Username
        ParamUsernameUsersToDelete.DbType = DbType.String
        cmdUsers.Parameters.Add(ParamUsernameUsersToDelete)

        myConnectionUsers.Open()
        Try
            cmdUsers.ExecuteNonQuery()
            ' The notification goes only after the row delete succeeds. The query-string value,
            ' which is the username, is used as the recipient address.
            Call AdvertUser(Request.QueryString("IDUtenteToDelete").ToString())
        Catch ex As Exception

            Dim objErr As New HandlingError
            objErr.ErrorToHandle(ex)
        Finally
            myConnectionUsers.Close()
        End Try
    End Sub

  ''' <summary>
  ''' Sends an HTML notice through the SMTP server named by the SMTPServer setting, then leaves the
  ''' page.
  ''' </summary>
  Sub AdvertUser(ByVal UserMail As String)
    Dim body As String = ConfigurationSettings.AppSettings("TestoHeader")
    body = "Gentile Utente<br/>Sei stato cancellato da LorleNo per decisione dell'Amministratore del Sistema <br/>Cordiali Saluti<br/>LorleNo<br/>"
    ' The footer from the TestoFooter setting is appended after a line break.
    body = body & "<br/>" & ConfigurationSettings.AppSettings("TestoFooter")
    Dim Msg As New MailMessage
    With Msg
      .To = UserMail
      .From = "LorleNo@localhost"
      .Subject = "Cancellazione LorleNo"
            .Body = body
      .BodyFormat = MailFormat.Html
      .Priority = MailPriority.High
    End With
    SmtpMail.SmtpServer = ConfigurationSettings.AppSettings("SMTPServer")
    Try
      SmtpMail.Send(Msg)
      ' The redirect to ListUser.aspx is reached only when Send returns without throwing. A send
      ' failure writes the exception text into the response instead.
      Response.Redirect("ListUser.aspx")
    Catch ex As Exception
      Response.Write(ex.ToString())
    End Try
  End Sub
End Class
