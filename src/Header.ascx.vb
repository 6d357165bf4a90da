' Header control that builds a navigation drop-down from the signed-in user's room memberships and
' handles logout. On first load, PopulateDropDownList reads the user's rooms from UtentiStanze and
' packs each role and room into an item value. When the selection changes,
' FormatUserAddressToRedirect turns that value into a room URL and sets the room session keys. The
' logout button runs RemoveUserOnline, which deletes the online row and, only if that succeeds,
' calls InsertLogout to record the logout, end the forms ticket and session, and go home.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class Header
    Inherits System.Web.UI.UserControl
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
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs only on the first request, since view state restores the items on postback and
        ' filling them again would add duplicates.
        If Not Page.IsPostBack Then PopulateDropDownList(Web.HttpContext.Current.User.Identity.Name)

    End Sub

    Private Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        ' Anonymous users get no database work; the click just posts back.
        If Web.HttpContext.Current.User.Identity.IsAuthenticated Then RemoveUserOnline(Web.HttpContext.Current.User.Identity.Name)
    End Sub

    Public Sub RemoveUserOnline(ByVal Username As String)
        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim commandString As String = "DELETE FROM [LoginUtenti]" + _
            " WHERE ([LoginUtenti].[UtenteOnLine] = @UtenteOnLine)"

        Dim cmd As IDbCommand = New SqlCommand()
        cmd.CommandText = commandString
        cmd.Connection = conn

        Dim p1 As IDataParameter = New SqlParameter()
        p1.ParameterName = "@UtenteOnLine"
        p1.Value = Username
        p1.DbType = DbType.String
        cmd.Parameters.Add(p1)

        ' The connection opens outside the Try, so a failure to open reaches the caller without
        ' going through HandlingError.
        conn.Open()

        Try
            cmd.ExecuteNonQuery()
            ' Logout is written only after the delete succeeds, because an exception in the delete
            ' skips straight to the Catch.
            InsertLogout(Username)
        Catch ex As System.Exception
            Dim ErrorToHandle As New HandlingError
            ErrorToHandle.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a row holding only the user name and the current server time as the logout stamp,
    ''' then ends the login.
    ''' </summary>
    Public Sub InsertLogout(ByVal Username As String)
        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim commandString As String = "INSERT INTO [LoginUtenti]" + _
            " ([UtenteOffLine], [Logout])" + _
            " VALUES (@UtenteOffLine, @Logout)"

        Dim cmd As IDbCommand = New SqlCommand()
        cmd.CommandText = commandString
        cmd.Connection = conn

        Dim p1 As IDataParameter = New SqlParameter()
        p1.ParameterName = "@UtenteOffLine"
        p1.Value = Username
        p1.DbType = DbType.String
        cmd.Parameters.Add(p1)

        Dim p2 As IDataParameter = New SqlParameter()
        p2.ParameterName = "@Logout"
        p2.Value = DateTime.Now
        p2.DbType = DbType.DateTime
        cmd.Parameters.Add(p2)

        conn.Open()

        Try
            cmd.ExecuteNonQuery()
            ' Sign-out, session clearing and redirect come after the insert, so the log row is
            ' written while the request still has the user's identity.
            System.Web.Security.FormsAuthentication.SignOut()
            Session.Clear()
            Session.Abandon()
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        Catch ex As System.Exception
            Dim ErrorToHandle As New HandlingError
            ErrorToHandle.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
    End Sub

    Private Sub PopulateDropDownList(ByVal UserName As String)
        Dim conn As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        ' Rows with role 'AdministratorApplication' are left out, and ordering by role puts
        ' "AdministratorRoom" entries before "User" entries.
        Dim commandString As String = "SELECT DISTINCT [UtentiStanze].[Stanza], [UtentiStanze].[RuoloLorleNo]" + _
            " FROM [UtentiStanze]" + _
            " WHERE (([UtentiStanze].[UsernameUtente] = @UsernameUtente) AND [UtentiStanze].[RuoloLorleNo] <> 'AdministratorApplication' )" + _
            " ORDER BY [UtentiStanze].[RuoloLorleNo] ASC"
        Dim cmd As IDbCommand = New SqlCommand
        cmd.CommandText = commandString
        cmd.Connection = conn

        Dim Param1 As IDataParameter = New SqlParameter()
        Param1.ParameterName = "@UsernameUtente"
        Param1.Value = UserName
        Param1.DbType = DbType.String
        cmd.Parameters.Add(Param1)

        'ApreConnessione
        conn.Open()

        'INIZIO TRY
        Dim Reader As IDataReader
        ' CloseConnection closes the connection when the reader closes; the Finally also closes it
        ' directly.
        Reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Try
            Dim LookUpItem As New ListItem
            LookUpItem.Text = "Naviga in LorleNo"
            LookUpItem.Value = "Naviga in LorleNo"
            LookUpItem.Selected = True
            ' The preselected first entry means any real choice changes the index and raises
            ' SelectedIndexChanged.
            DropDownList1.Items.Add(LookUpItem)
            While Reader.Read
                Dim AddressItem As New ListItem
                ' The entry keeps its role and room; the session keys are set when it is picked.
                AddressItem.Value = Convert.ToString(Reader("RuoloLorleNo")) & "|" & Convert.ToString(Reader("Stanza"))
                AddressItem.Text = FormatUserAddressToShow(Convert.ToString(Reader("RuoloLorleNo")), Convert.ToString(Reader("Stanza")))
                DropDownList1.Items.Add(AddressItem)
            End While

            Dim LookUpItem1 As New ListItem
            LookUpItem1.Text = "Vai alla Home Page"
            LookUpItem1.Value = "~/default.aspx"
            DropDownList1.Items.Add(LookUpItem1)

            Dim LookUpItem2 As New ListItem
            LookUpItem2.Text = "Vai alla CHAT"
            LookUpItem2.Value = "~/chat/login.aspx"
            DropDownList1.Items.Add(LookUpItem2)
        Catch ex As System.Exception
            Dim ErrorToHandle As New HandlingError
            ErrorToHandle.ErrorToHandle(ex)
        Finally
            conn.Close()
        End Try
        'FINE TRY
    End Sub

    ''' <summary>
    ''' Shifts each character code by 128: codes below 128 move up and codes above 128 move down, so
    ''' 65 ("A") becomes 193 and a second pass turns 193 back into 65.
    ''' </summary>
    Public Function SimpleCrypt(ByVal Text As String) As String
        Dim I As Integer
        Dim CryptedChar As String
        For I = 1 To Len(Text)
            If Asc(Mid(Text, I, 1)) < 128 Then
                CryptedChar = Asc(Mid(Text, I, 1)) + 128
            ElseIf Asc(Mid(Text, I, 1)) > 128 Then
                CryptedChar = Asc(Mid(Text, I, 1)) - 128
            End If
            Mid(Text, I, 1) = Chr(CInt(CryptedChar))
        Next I
        SimpleCrypt = Text
    End Function

    ''' <summary>
    ''' Returns the room's start page and sets session flags so exactly one of AdministratorRoom or
    ''' UserRoom is "True", storing the room name under the key for that role; any other role
    ''' returns Nothing and sets nothing.
    ''' </summary>
    Private Function FormatUserAddressToRedirect(ByVal Role As String, ByVal Room As String) As String
        If Role = "AdministratorRoom" Then
            FormatUserAddressToRedirect = "~/AdministratorRoom/default.aspx"
            Session("AdministratorRoom") = "True"
            Session("UserRoom") = ""
            Session("NomeStanzaAdminRoom") = Room
        End If
        If Role = "User" Then
            FormatUserAddressToRedirect = "~/User/default.aspx"
            Session("UserRoom") = "True"
            Session("AdministratorRoom") = ""
            Session("NomeStanzaUserRoom") = Room
        End If
    End Function

    ''' <summary>
    ''' Builds the Italian label for a room entry; roles other than the two shown give Nothing as
    ''' the text.
    ''' </summary>
    Private Function FormatUserAddressToShow(ByVal Role As String, ByVal Room As String) As String
        If Role = "AdministratorRoom" Then
            FormatUserAddressToShow = "Vai alla Stanza " & Room & " in cui sei Amministratore"
        End If

        If Role = "User" Then
            FormatUserAddressToShow = "Vai alla Stanza " & Room & " in cui sei Utente"
        End If
    End Function

    Private Sub DropDownList1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DropDownList1.SelectedIndexChanged
        ' A limit of 2 keeps any "|" inside the room name, e.g. "User|A|B" splits into "User" and
        ' "A|B".
        Dim Entry As String() = DropDownList1.SelectedValue.Split(New Char() {"|"c}, 2)
        ' Response.Redirect with one argument ends the response, so for room entries the next line
        ' does not run.
        If Entry.Length = 2 Then Response.Redirect(FormatUserAddressToRedirect(Entry(0), Entry(1)))
        ' Entries without "|" hold their target URL directly as the value.
        Response.Redirect(DropDownList1.SelectedValue)
    End Sub

    Private Sub ImageButton2_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton2.Click
        Response.Redirect("~/default.aspx")
    End Sub
End Class
