Imports LorleNo.LorleNoNamespace
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' A signed-in user changes his password (the welcome mail links this page); the current one is checked
''' and the new one stored through LorleNoClassLibrary's CheckPassword and HashPassword.
''' </summary>
Public Class ModifyPassword
    Inherits System.Web.UI.Page

    Protected WithEvents TextBoxPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxNuovaPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxRipetiPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents ButtonModifica As System.Web.UI.WebControls.Button
    Protected WithEvents LabelMessaggio As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Redirecting in Init ends the response, so an anonymous visitor never reaches the click
    ''' handler.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        If Not User.Identity.IsAuthenticated Then
            Response.Redirect(ConfigurationSettings.AppSettings("strPathHome") & "default.aspx")
        End If
    End Sub

    Private Sub ButtonModifica_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonModifica.Click
        ' An empty new password is rejected with the mismatch message; Or evaluates both
        ' comparisons.
        If TextBoxNuovaPassword.Text = "" Or TextBoxNuovaPassword.Text <> TextBoxRipetiPassword.Text Then
            LabelMessaggio.Text = "La nuova Password e la sua ripetizione non coincidono"
            Exit Sub
        End If

        Dim co As IDbConnection = New SqlConnection(ConfigurationSettings.AppSettings("strConnessione"))
        Dim cmd As IDbCommand = New SqlCommand()
        cmd.CommandText = "SELECT [Utenti].[Password] FROM [Utenti] WHERE ([Utenti].[Username] = @Username)"
        cmd.Connection = co

        Dim paramUsername As IDataParameter = New SqlParameter()
        paramUsername.ParameterName = "@Username"
        ' The name comes from the authentication cookie that Login sets from the stored Username.
        paramUsername.Value = User.Identity.Name
        paramUsername.DbType = DbType.String
        cmd.Parameters.Add(paramUsername)

        ' The current password is checked against the stored hash; the row changes only if it still holds that hash.
        Dim stored As String
        co.Open()
        Try
            ' ExecuteScalar returns the first column of the first row; Convert.ToString turns a
            ' missing row into an empty string rather than Nothing.
            stored = Convert.ToString(cmd.ExecuteScalar())
        Finally
            co.Close()
        End Try
        If Not LorleNoClassLibrary.CheckPassword(TextBoxPassword.Text, stored) Then
            LabelMessaggio.Text = "La Password attuale non è corretta"
            Exit Sub
        End If

        ' A fresh command on the same connection object, which was closed above and is reopened
        ' below.
        cmd = New SqlCommand()
        ' Matching on the hash just read means that if the password changed between the read and
        ' this update, no row is touched.
        cmd.CommandText = "UPDATE [Utenti] SET [Password] = @NuovaPassword, [UltimoInserimentoPassword] = @Data WHERE (([Utenti].[Username] = @Username) AND ([Utenti].[Password] = @Password))"
        cmd.Connection = co

        ' The order of values must match the names below: new hash, timestamp, username, old hash.
        Dim values As Object() = {LorleNoClassLibrary.HashPassword(TextBoxNuovaPassword.Text), DateTime.Now, User.Identity.Name, stored}
        Dim names As String() = {"@NuovaPassword", "@Data", "@Username", "@Password"}
        For i As Integer = 0 To 3
            Dim param As IDataParameter = New SqlParameter()
            param.ParameterName = names(i)
            param.Value = values(i)
            ' Index 1 is the DateTime.Now value; every other parameter is a string.
            param.DbType = If(i = 1, DbType.DateTime, DbType.String)
            cmd.Parameters.Add(param)
        Next

        Dim changed As Integer
        co.Open()
        Try
            changed = cmd.ExecuteNonQuery()
        Finally
            co.Close()
        End Try
        ' Zero rows changed means the stored hash moved after it was checked, and it is reported
        ' as a wrong current password.
        LabelMessaggio.Text = If(changed = 0, "La Password attuale non è corretta", "La Password è stata modificata")
    End Sub

End Class
