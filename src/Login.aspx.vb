Imports LorleNo.LorleNoNamespace
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Home page and login: checks username and password against Utenti, signs the user in with Forms
''' authentication, records the login in LoginUtenti and sends the application administrator to
''' his area; anyone else comes back here, where the Header lists his rooms.
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Used only for CheckAdminApplication; CheckPassword is called through the class name instead.
    ''' </summary>
    Dim objLorleNoClassLibrary As New LorleNoClassLibrary

    Protected WithEvents PanelLogin As System.Web.UI.WebControls.Panel
    Protected WithEvents PanelHome As System.Web.UI.WebControls.Panel
    Protected WithEvents TextBoxUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents ButtonLogin As System.Web.UI.WebControls.Button
    Protected WithEvents LabelErrore As System.Web.UI.WebControls.Label
    Protected WithEvents LabelWelcome As System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set on every request, postbacks included, from the Forms authentication identity
        ' established before this handler runs.
        PanelLogin.Visible = Not User.Identity.IsAuthenticated
        PanelHome.Visible = User.Identity.IsAuthenticated
        If User.Identity.IsAuthenticated Then LabelWelcome.Text = "Benvenuto " & Server.HtmlEncode(User.Identity.Name)
    End Sub

    Private Sub ButtonLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonLogin.Click
        ' Only the username is trimmed, so a password made of spaces passes this check; Or
        ' evaluates both sides, which does no harm here.
        If Trim(TextBoxUsername.Text) = "" Or TextBoxPassword.Text = "" Then
            LabelErrore.Text = "Inserisci Username e Password"
            Exit Sub
        End If

        Dim co As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim cms As IDbCommand = New SqlCommand()
        ' Filters on Attivo, so an inactive account fails exactly like an unknown one.
        cms.CommandText = "SELECT [Utenti].[Username], [Utenti].[Password] FROM [Utenti] WHERE (([Utenti].[Username] = @Username) AND ([Utenti].[Attivo] = 1))"
        cms.Connection = co

        Dim paramUsername As IDataParameter = New SqlParameter()
        paramUsername.ParameterName = "@Username"
        paramUsername.Value = Trim(TextBoxUsername.Text)
        paramUsername.DbType = DbType.String
        cms.Parameters.Add(paramUsername)

        ' The stored password is a hash (LorleNoClassLibrary.HashPassword): it is checked here, not in the query.
        Dim Username As String
        co.Open()
        Try
            Dim dr As IDataReader = cms.ExecuteReader()
            ' Only the first matching row is read, and AndAlso keeps CheckPassword from running
            ' when no row came back.
            If dr.Read() AndAlso LorleNoClassLibrary.CheckPassword(TextBoxPassword.Text, Convert.ToString(dr("Password"))) Then
                ' The name is taken from the stored row rather than the text box, so the cookie
                ' and LoginUtenti carry the stored value.
                Username = Convert.ToString(dr("Username"))
            End If
            dr.Close()
        Finally
            co.Close()
        End Try

        ' Username is still Nothing after a failed match, and in Visual Basic Nothing compares
        ' equal to an empty string, so both failure cases end here with one message.
        If Username = "" Then
            LabelErrore.Text = "Username o Password errati"
            Exit Sub
        End If

        ' False makes the cookie last only for the browser session.
        System.Web.Security.FormsAuthentication.SetAuthCookie(Username, False)
        ' Recorded before the admin check, so administrators are logged too; an insert failure
        ' propagates out of this handler after the cookie is already set.
        AddUserOnline(Username)
        If objLorleNoClassLibrary.CheckAdminApplication(Username) Then
            Session("AdministratorApplication") = "True"
            ' Redirect ends the response, so an administrator never reaches the redirect below.
            Response.Redirect("AdministratorApplication/default.aspx")
        End If
        Response.Redirect("default.aspx")
    End Sub

    ''' <summary>
    ''' Records the login; Header's logout deletes this row and records the logout.
    ''' </summary>
    Public Sub AddUserOnline(ByVal Username As String)
        Dim co As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim cmd As IDbCommand = New SqlCommand()
        cmd.CommandText = "INSERT INTO [LoginUtenti] ([UtenteOnLine],[Login]) VALUES (@UtenteOnLine,@Login)"
        cmd.Connection = co

        Dim p1 As IDataParameter = New SqlParameter()
        p1.ParameterName = "@UtenteOnLine"
        p1.Value = Username
        p1.DbType = DbType.String
        cmd.Parameters.Add(p1)

        Dim p2 As IDataParameter = New SqlParameter()
        p2.ParameterName = "@Login"
        ' Server local time, not UTC.
        p2.Value = DateTime.Now
        p2.DbType = DbType.DateTime
        cmd.Parameters.Add(p2)

        co.Open()
        Try
            cmd.ExecuteNonQuery()
        Finally
            co.Close()
        End Try
    End Sub

End Class
