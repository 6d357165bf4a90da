''' <summary>
''' Drives the pages that need no login: the error and consent pages, the public news list,
''' mailing-list sign-up and removal confirmed by mailed links, and the suggestion endpoints for
''' usernames and companies. Rows are seeded through Behind with names that include Tag, pages are
''' read through fresh Browser instances, and the mails captured by Behind.MailsTo supply the
''' confirmation links. Each confirmation link is requested first without its Firma parameter, which
''' must change nothing, and then whole. Tests that hide shared rows put them back in a Finally
''' block.
''' </summary>
<Collection("Site")>
Public Class PublicPagesTests
    ''' <summary>
    ''' Made from the clock's ticks, so names seeded by each fact differ from rows left by earlier
    ''' runs.
    ''' </summary>
    Private ReadOnly Tag As String = DateTime.Now.Ticks.ToString()

    <Fact>
    Public Sub GenericErrorAndContractRenderThroughNginxAndMono()
        Dim browser As New Browser()
        Assert.Contains("Si &egrave; verificato un errore", browser.Get("GenericError.aspx"))
        Assert.Contains("Informativa sul trattamento dei dati personali", browser.Get("ContrattoInserimentoUtente.aspx"))
    End Sub

    ' The news body is stored HtmlEncoded, as the news pages write it.
    Private Sub AddNews(ByVal title As String, ByVal pubblica As Integer, ByVal attiva As Integer)
        ' pubblica and attiva set AreaPubblica and Attiva. Only rows with both set to 1 are
        ' expected on the public list.
        Behind.Execute("INSERT INTO News (Autore, Titolo, SottoTitolo, Notizia, DataInserimento, LinkImmagine, AreaPubblica, Attiva) " & _
            "VALUES ('redazione', @p0, 'Sottotitolo', @p1, '2026-01-10 10:00:00', '', @p2, @p3)", title, Net.WebUtility.HtmlEncode("<p>Testo di <b>" & title & "</b></p>"), pubblica, attiva)
    End Sub

    <Fact>
    Public Sub PublicNewsArePagedAndOpenAndClose()
        For i As Integer = 1 To 6
            AddNews("Pub" & Tag & "n" & i, 1, 1)
        Next
        ' One news item is inactive and one is not public, and neither may be shown.
        AddNews("Spenta" & Tag, 1, 0)
        AddNews("Privata" & Tag, 0, 1)
        Dim browser As New Browser()
        Assert.Contains("PubblicNewsToShow.aspx", browser.Get("PubblicNews.aspx"))
        ' The expected total is read from the database, because other facts leave public news
        ' behind too.
        Dim count As Long = Behind.Scalar("SELECT COUNT(*) FROM News WHERE AreaPubblica = 1 AND Attiva = 1")
        Dim html As String = browser.Get("PubblicNewsToShow.aspx")
        Assert.Contains("Sono presenti " & count & " News", html)
        ' n6 appears before n5, so later-inserted news comes first, and n1 falls onto the next
        ' page.
        Assert.True(html.IndexOf("Pub" & Tag & "n6") < html.IndexOf("Pub" & Tag & "n5"))
        Assert.DoesNotContain("Pub" & Tag & "n1<", html)
        Assert.DoesNotContain("Spenta" & Tag, html)
        Assert.DoesNotContain("Privata" & Tag, html)
        ' Takes the postback target of the first link after n6's bold title, which opens that news
        ' item.
        Dim open As String = Regex.Match(html, "n6</b>.*?__doPostBack\(&#39;([^&]*)&#39;", RegexOptions.Singleline).Groups(1).Value
        ' The stored body was html-encoded, and it must come back as real markup once opened.
        Assert.Contains("<p>Testo di <b>Pub" & Tag & "n6</b></p>", browser.Post("__EVENTTARGET=" & open))
        Assert.DoesNotContain("Testo di <b>Pub" & Tag & "n6", browser.Post("__EVENTTARGET=DataList2$ctl00$LinkButtonChiudi"))
        Assert.Contains("Pub" & Tag & "n1<", browser.Post("__EVENTTARGET=btnNext"))
        Assert.EndsWith("?Page=1", browser.Address.ToString())
    End Sub

    <Fact>
    Public Sub WithNoPublicNewsTheListSendsBackToPubblicNews()
        ' All visible public news are hidden with Attiva = 7. Finally sets them back to 1, so
        ' other facts see them again even if an assertion fails.
        Behind.Execute("UPDATE News SET Attiva = 7 WHERE AreaPubblica = 1 AND Attiva = 1")
        Try
            Dim html As String = New Browser().Get("PubblicNewsToShow.aspx")
            Assert.Contains("alert('Non sono presenti News", html)
            Assert.Contains("top.location.href = ""PubblicNews.aspx""", html)
        Finally
            Behind.Execute("UPDATE News SET Attiva = 1 WHERE Attiva = 7")
        End Try
    End Sub

    ' Fills the sign-up form with the captcha's code (or the given one), the consent ticked (Nothing leaves it
    ' unticked), and moves to the confirm step.
    Private Function SignUp(ByVal browser As Browser, ByVal address As String, Optional ByVal code As String = Nothing, Optional ByVal consent As String = "on") As String
        Dim html As String = browser.Get("InsertPublicMailingList.aspx")
        Assert.Contains("ContrattoInserimentoUtente.aspx", html)
        ' If code is Nothing, the code shown in the page's "_code" element is used. Otherwise the
        ' given code is sent.
        Return browser.Post("ButtonInserimentoUtente", Fields("TextBoxNome", "paola", "TextBoxCognome", "Rossi", "TextBoxTelefono", "0612345",
            "TextBoxCellulare", "3331234567", "TextBoxAzienda", "Acme", "TextBoxRuoloAzienda", "Tecnico", "TextBoxUsername", address,
            "Consenso", consent, "CaptchaControl1", If(code, Regex.Match(html, "_code""[^>]*>(\w+)<").Groups(1).Value)))
    End Function

    Private Shared Function LinkIn(ByVal mail As String) As String
        ' Takes the first href in the mail, quoted with either kind of quote, and decodes it so
        ' "&amp;" between the parameters becomes "&".
        Return Net.WebUtility.HtmlDecode(Regex.Match(mail, "href=[""']([^""']*)").Groups(1).Value)
    End Function

    <Fact>
    Public Sub SignUpConfirmedByTheMailedLink()
        Dim address As String = "Iscritto" & Tag & "@prova.it"
        Dim browser As New Browser()
        Assert.Contains("ButtonInserimentoDefinitivo", SignUp(browser, address))
        Assert.Contains("Per terminare l\'iscrizione segui il link", browser.Post("ButtonInserimentoDefinitivo"))
        ' Confirming only mails a link. The address is not on the list yet and is stored in lower
        ' case.
        Assert.Equal(0L, Behind.Scalar("SELECT COUNT(*) FROM UtentiMailingList WHERE Username = @p0", address.ToLower()))
        Dim link As String = LinkIn(Behind.MailsTo(address).Single())
        ' The link without its Firma must not subscribe anyone.
        browser.Get(Regex.Replace(link, "&Firma=\w+", ""))
        Assert.Equal(0L, Behind.Scalar("SELECT COUNT(*) FROM UtentiMailingList WHERE Username = @p0", address.ToLower()))
        browser.Get(link)
        Assert.Contains("iscrizione si è conclusa felicemente", browser.Html)
        Assert.Equal(1L, Behind.Scalar("SELECT COUNT(*) FROM UtentiMailingList WHERE Username = @p0 AND ListaPubblica = 1 AND Attivo = 1", address.ToLower()))
        ' The name sent as "paola" is stored as "Paola", and the record is active.
        Assert.Equal("Paola|Acme|1", CStr(Behind.Scalar("SELECT Nome || '|' || Azienda || '|' || Attivo FROM UtentiPublicMailingList WHERE Username = @p0", address.ToLower())))
        ' The full link brings a second mail after the first one that carried the link.
        Assert.Equal(2, Behind.MailsTo(address).Count)
    End Sub

    <Fact>
    Public Sub SignUpRefusesAWrongCaptchaNoConsentAndAnAddressAlreadyOnTheList()
        Dim address As String = "gia" & Tag & "@prova.it"
        Behind.Execute("INSERT INTO UtentiMailingList (Username, ListaPubblica, Attivo) VALUES (@p0, 1, 1)", address)
        ' A wrong code stops the form before the confirm step.
        Dim html As String = SignUp(New Browser(), address, "SBAGLIATO")
        Assert.Contains("Il codice di controllo non &egrave; corretto", html)
        Assert.DoesNotContain("ButtonInserimentoDefinitivo", html)
        ' With no consent, the form also stops before confirming.
        html = SignUp(New Browser(), address, consent:=Nothing)
        Assert.Contains("style=""color:Red;"">Serve il consenso al trattamento dei dati<", html)
        Assert.DoesNotContain("ButtonInserimentoDefinitivo", html)
        Dim browser As New Browser()
        SignUp(browser, address)
        ' A valid form passes the checks, but confirming an address that is already on the list is
        ' refused.
        Assert.Contains("alert('Sei già inserito nella Mailing List')", browser.Post("ButtonInserimentoDefinitivo"))
        ' None of the three attempts sends any mail.
        Assert.Empty(Behind.MailsTo(address))
    End Sub

    <Fact>
    Public Sub LeaveTheMailingListByTheMailedLink()
        Dim address As String = "uscente" & Tag & "@prova.it"
        Behind.Execute("INSERT INTO UtentiMailingList (Username, ListaPubblica, Attivo) VALUES (@p0, 1, 1)", address)
        Behind.Execute("INSERT INTO UtentiPublicMailingList (Username, Nome, Cognome, Telefono, Cellulare, Azienda, RuoloAzienda, Attivo) " & _
            "VALUES (@p0, 'Ugo', 'Neri', '06', '333', 'Acme', 'Tecnico', 1)", address)
        Dim browser As New Browser()
        browser.Get("RemoveMailingList.aspx")
        ' An address with no dot after the "@" is refused before any link is mailed.
        Dim html As String = browser.Post("Button1", Fields("UsernameToDelete", "uscente" & Tag & "@prova"))
        Assert.Contains("style=""color:Red;"">Indirizzo e-mail non valido<", html)
        Assert.DoesNotContain("Per terminare la cancellazione segui il link", html)
        Assert.Contains("Per terminare la cancellazione segui il link", browser.Post("Button1", Fields("UsernameToDelete", address)))
        ' The address stays active until the mailed link is followed.
        Assert.Equal(1L, Behind.Scalar("SELECT Attivo FROM UtentiMailingList WHERE Username = @p0", address))
        Dim link As String = LinkIn(Behind.MailsTo(address).Single())
        browser.Get(Regex.Replace(link, "&Firma=\w+", ""))
        Assert.Equal(1L, Behind.Scalar("SELECT Attivo FROM UtentiMailingList WHERE Username = @p0", address))
        browser.Get(link)
        Assert.Contains("Cancellazione si è conclusa felicemente", browser.Html)
        ' Removal sets Attivo to 0 in both tables, and the rows stay in place.
        Assert.Equal(0L, Behind.Scalar("SELECT Attivo FROM UtentiMailingList WHERE Username = @p0", address))
        Assert.Equal(0L, Behind.Scalar("SELECT Attivo FROM UtentiPublicMailingList WHERE Username = @p0", address))
    End Sub

    Private Sub AddUser(ByVal username As String, ByVal azienda As String, ByVal attivo As Integer)
        Behind.Execute("INSERT INTO Utenti (Username, Password, Nome, Cognome, Telefono, Cellulare, Azienda, RuoloAzienda, Note, Attivo) " & _
            "VALUES (@p0, 'Qx', 'N', 'C', '06', '333', @p1, 'R', '', @p2)", username, azienda, attivo)
    End Sub

    Private Function Suggest(ByVal page As String, ByVal dataType As String, ByVal keyword As String) As String
        ' The query string gives the target box, its menu element, the data kind, a limit of 10
        ' items and the item class. The endpoint's html uses these, and the keyword is
        ' URL-encoded.
        Return New Browser().Get(page & "?TextBoxID=Box&MenuDivID=Box_menu&DataType=" & dataType & _
            "&NumMenuItems=10&IncludeMoreMenuItem=False&MenuItemCSSClass=voce&Keyword=" & Net.WebUtility.UrlEncode(keyword))
    End Function

    <Fact>
    Public Sub GetUsernameSuggestsTheActiveUsersWithThePrefix()
        AddUser("sug" & Tag & "a@prova.it", "X", 1)
        AddUser("sug" & Tag & "b@prova.it", "X", 0)
        ' The keyword is in upper case while the usernames are in lower case, so the prefix match
        ' ignores case. Only the active user is counted.
        Dim html As String = Suggest("Get_Username.aspx", "Username", "SUG" & Tag)
        Assert.Equal(1, Regex.Matches(html, "<div class=""voce""").Count)
        Assert.Contains("data-value=""sug" & Tag & "a@prova.it""", html)
        Assert.Contains("getElementById('Box')", html)
        ' A prefix that matches nothing yields an empty body.
        Assert.Equal("", Suggest("Get_Username.aspx", "Username", "nessuno" & Tag))
    End Sub

    <Fact>
    Public Sub GetAziendaSuggestsEachCompanyOfActiveUsersOnce()
        AddUser("az" & Tag & "a@prova.it", "Ditta" & Tag & " Uno", 1)
        AddUser("az" & Tag & "b@prova.it", "Ditta" & Tag & " Uno", 1)
        AddUser("az" & Tag & "c@prova.it", "Ditta" & Tag & " Due", 0)
        Dim html As String = Suggest("Get_Azienda.aspx", "Azienda", "ditta" & Tag)
        ' Two active users share one company, which is suggested only once. The company of the
        ' inactive user is left out.
        Assert.Equal(1, Regex.Matches(html, "<div class=""voce""").Count)
        Assert.Contains(">Ditta" & Tag & " Uno</div>", html)
        Assert.Equal("", Suggest("Get_Azienda.aspx", "Azienda", "nessuna" & Tag))
    End Sub
End Class
