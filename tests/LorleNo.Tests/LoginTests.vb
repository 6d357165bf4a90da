''' <summary>
''' Tests sign-in, sign-out, password change and page guarding through separate Browser sessions,
''' checking both the pages returned and the rows Behind reads from Utenti and LoginUtenti. NewUser
''' inserts an active user whose password is stored as plain text, and the site still accepts it at
''' login. The administrator and password-change checks expect the password the site writes to start
''' with "PBKDF2$". Each fact creates its own users and browsers, so no fact relies on another's
''' session.
''' </summary>
<Collection("Site")>
Public Class LoginTests
    Private Shared Function NewUser(ByVal password As String) As String
        Dim username As String = "login" & Guid.NewGuid().ToString("N").Substring(0, 8) & "@example.com"
        Behind.Execute("INSERT INTO Utenti (Username, Password, Nome, Cognome, Telefono, Cellulare, Azienda, RuoloAzienda, Note, Attivo) " &
            "VALUES (@p0, @p1, 'Anna', 'Rossi', '', '', 'Acme', '', '', 1)", username, password)
        Return username
    End Function

    <Fact>
    Public Sub AdministratorLandsOnHisHomeWithTheWelcome()
        Dim browser As New Browser()
        browser.LogIn("admin", "admin")
        Assert.EndsWith("/AdministratorApplication/default.aspx", browser.Address.AbsolutePath)
        Assert.Contains("Benvenuto admin", browser.Html)
        Assert.StartsWith("PBKDF2$", CStr(Behind.Scalar("SELECT Password FROM Utenti WHERE Username = 'admin'")))
    End Sub

    <Fact>
    Public Sub WrongPasswordAndEmptyFieldsAreRefused()
        Dim browser As New Browser()
        Assert.Contains("Username o Password errati", browser.LogIn("admin", "wrong"))
        Assert.Contains("Inserisci Username e Password", browser.LogIn("admin", ""))
        browser.Get("AdministratorApplication/default.aspx")
        Assert.EndsWith("/default.aspx", browser.Address.AbsolutePath)
        Assert.Contains("TextBoxPassword", browser.Html)
    End Sub

    <Fact>
    Public Sub LogoutIsRecordedAndClosesTheGuardedPages()
        Dim username As String = NewUser("Qsecret1")
        Dim browser As New Browser()
        browser.LogIn(username, "Qsecret1")
        Assert.Contains("Benvenuto " & username, browser.Html)
        Assert.Equal(1L, Behind.Scalar("SELECT COUNT(*) FROM LoginUtenti WHERE UtenteOnLine = @p0", username))
        browser.Post("", Fields("Header1$ImageButton1.x", "5", "Header1$ImageButton1.y", "5"))
        Assert.Equal(0L, Behind.Scalar("SELECT COUNT(*) FROM LoginUtenti WHERE UtenteOnLine = @p0", username))
        Assert.Equal(1L, Behind.Scalar("SELECT COUNT(*) FROM LoginUtenti WHERE UtenteOffLine = @p0 AND Logout IS NOT NULL", username))
        browser.Get("ModifyPassword.aspx")
        Assert.Contains("TextBoxUsername", browser.Html)
    End Sub

    <Fact>
    Public Sub ChangedPasswordIsTheOneThatLogsIn()
        Dim username As String = NewUser("Qold123")
        Dim browser As New Browser()
        browser.LogIn(username, "Qold123")
        browser.Get("ModifyPassword.aspx")
        Dim change = Function(current As String, repeat As String) browser.Post("ButtonModifica",
            Fields("TextBoxPassword", current, "TextBoxNuovaPassword", "Qnew456", "TextBoxRipetiPassword", repeat))
        Assert.Contains("non coincidono", change("Qold123", "Qother"))
        Assert.Contains("attuale non", change("Qwrong", "Qnew456"))
        Assert.Contains("stata modificata", change("Qold123", "Qnew456"))
        Assert.StartsWith("PBKDF2$", CStr(Behind.Scalar("SELECT Password FROM Utenti WHERE Username = @p0", username)))
        Dim other As New Browser()
        Assert.Contains("Username o Password errati", other.LogIn(username, "Qold123"))
        Assert.Contains("Benvenuto " & username, other.LogIn(username, "Qnew456"))
    End Sub

    <Fact>
    Public Sub GuardedPagesSendVisitorsToTheLoginPage()
        Dim browser As New Browser()
        For Each page As String In {"AdministratorApplication/ListUser.aspx", "AdministratorRoom/SearchNews.aspx", "User/default.aspx"}
            browser.Get(page)
            Assert.Equal("/default.aspx", browser.Address.AbsolutePath)
        Next
    End Sub
End Class
