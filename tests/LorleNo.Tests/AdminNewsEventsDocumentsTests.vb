Imports System.Net.Http

' The application administrator's news, events, documents and mailing lists (AdministratorApplication/).
<Collection("Site")>
Public Class AdminNewsEventsDocumentsTests
    Private ReadOnly Tag As String = DateTime.Now.Ticks.ToString()
    Private Shared ReadOnly Gif As Byte() = Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==")

    ' Signs in (the password is the username) and opens a page of the area.
    Private Shared Function Admin(ByVal page As String, Optional ByVal user As String = "admin") As Browser
        Dim browser As New Browser()
        browser.LogIn(user, user)
        browser.Get("AdministratorApplication/" & page)
        Return browser
    End Function

    Private Shared Function Fields(ByVal ParamArray pairs As String()) As Dictionary(Of String, String)
        Return Enumerable.Range(0, pairs.Length \ 2).ToDictionary(Function(i) pairs(2 * i), Function(i) pairs(2 * i + 1))
    End Function

    ' A room and a subscriber of its mailing list (returned).
    Private Function NewRoom(ByVal room As String) As String
        Behind.Execute("INSERT INTO Stanze (NomeStanza) VALUES (@p0)", room)
        Behind.Execute("INSERT INTO UtentiMailingList (Username, MailingListStanza) VALUES (@p0, @p1)", "m" & Tag & "@esempio.it", room)
        Return "m" & Tag & "@esempio.it"
    End Function

    ' List mails carry the subscribers in Bcc: the SMTP stand-in records them in X-RcptTo.
    Private Shared Function MailsFor(ByVal address As String) As String()
        Return IO.Directory.GetFiles(SiteFixture.Data & "Maildir/new").Select(Function(f) IO.File.ReadAllText(f)).Where(
            Function(m) Regex.IsMatch(m, "^X-RcptTo:.*" & Regex.Escape(address), RegexOptions.Multiline Or RegexOptions.IgnoreCase)).ToArray()
    End Function

    ' Posts the form as a browser does: multipart, the file with its type (Browser.Post sends none); keeps the reply's headers.
    Private Shared Function Send(ByVal browser As Browser, ByVal changes As Dictionary(Of String, String), Optional ByVal file As String = "",
            Optional ByVal bytes As Byte() = Nothing, Optional ByVal type As String = "application/octet-stream") As HttpResponseMessage
        Dim content As New MultipartFormDataContent()
        For Each pair In browser.FormFields().Where(Function(f) Not changes.ContainsKey(f.Key)).Concat(changes)
            content.Add(New StringContent(pair.Value), pair.Key)
        Next
        Dim part As New ByteArrayContent(If(bytes, New Byte() {}))
        part.Headers.ContentType = New Headers.MediaTypeHeaderValue(type)
        part.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue("form-data") With {.Name = """MyFile""", .FileName = """" & file & """"}
        content.Add(part)
        Dim client As HttpClient = GetType(Browser).GetField("_client", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(browser)
        Dim reply As HttpResponseMessage = client.PostAsync(browser.Address, content).Result
        browser.Html = reply.Content.ReadAsStringAsync().Result
        Return reply
    End Function

    Private Shared Function Target(ByVal html As String, ByVal near As String, ByVal control As String) As String
        Return "__EVENTTARGET=" & Regex.Match(html, Regex.Escape(near) & ".*?__doPostBack\(&#39;([^&]*" & control & ")&#39;", RegexOptions.Singleline).Groups(1).Value
    End Function

    <Fact>
    Public Sub NewsWithImageForARoomIsMailedAndListedThreeAPageOnTheHome()
        Dim room = "Stanza" & Tag, title = "News" & Tag, image = "http://127.0.0.1:8080/ImmaginiNews/" & Tag & ".gif"
        Dim member = NewRoom(room)
        Dim browser = Admin("CreateNews.aspx")
        browser.Post("__EVENTTARGET=RadioButtonList1", Fields("RadioButtonList1", "OneRoom"))
        browser.Post("__EVENTTARGET=CheckBox1", Fields("DropDownListStanze", room, "CheckBox1", "on"))
        Send(browser, Fields("Button1", "x", "TextBox1", title, "TextBox2", "Sotto", "TextBox3", "Testo di " & title), Tag & ".gif", Gif, "image/gif")
        Assert.Contains("src=""" & image & """", browser.Html)
        Assert.Contains("inviata alla Mailing List della Stanza " & room, browser.Post("Button2"))
        Assert.Equal(room & "|" & image & "|1", CStr(Behind.Scalar("SELECT Stanza || '|' || LinkImmagine || '|' || MailingListStanza FROM News WHERE Titolo = @p0", title)))
        Assert.Equal(Gif, browser.GetBytes(image))
        Assert.Contains("Testo di " & title, MailsFor(member).Single())
        For i As Integer = 1 To 3
            Behind.Execute("INSERT INTO News (Autore, Titolo, SottoTitolo, Notizia, DataInserimento, LinkImmagine) VALUES ('admin', 'Dopo', 's', 't', '2026-01-01', '')")
        Next
        Dim first = browser.Get("AdministratorApplication/default.aspx")
        Assert.Equal(3, Regex.Matches(first, "id=""DataList1_ctl\d+_LinkButtonApri").Count)
        Assert.DoesNotContain(title, first)
        Dim opened = browser.Post(Target(browser.Get("AdministratorApplication/default.aspx?Page=1"), title, "LinkButtonApri"))
        Assert.Contains("<div>Testo di " & title & "</div>", opened)
        Assert.DoesNotContain("Testo di " & title, browser.Post("__EVENTTARGET=DataList2$ctl00$LinkButtonChiudi"))
    End Sub

    <Fact>
    Public Sub PublicNewsIsMailedToThePublicListAndShownOnThePublicPage()
        Dim title = "Pubblica" & Tag, reader = "p" & Tag & "@esempio.it"
        Behind.Execute("INSERT INTO UtentiMailingList (Username, ListaPubblica) VALUES (@p0, 1)", reader)
        Dim browser = Admin("CreateNews.aspx")
        browser.Post("__EVENTTARGET=RadioButtonList1", Fields("RadioButtonList1", "Pubblic"))
        browser.Post("__EVENTTARGET=CheckBox3", Fields("CheckBox3", "on"))
        Send(browser, Fields("Button1", "x", "TextBox1", title, "TextBox2", "Sotto", "TextBox3", "Testo pubblico"))
        Assert.Contains("inviata alla Mailing List Pubblica", browser.Post("Button2"))
        Assert.Contains("RemoveMailingList.aspx", MailsFor(reader).Single())
        Dim page = (Behind.Scalar("SELECT COUNT(*) FROM News WHERE AreaPubblica = 1 AND Attiva = 1 AND IDNews <= (SELECT IDNews FROM News WHERE Titolo = @p0)", title) - 1) \ 5
        Assert.Contains(title, New Browser().Get("PubblicNewsToShow.aspx?Page=" & page))
    End Sub

    <Fact>
    Public Sub PublicEventMarksItsDayInTheMenuCalendarButCannotEndBeforeItStarts()
        Dim browser = Admin("CreateEvents.aspx")
        browser.Post("__EVENTTARGET=CalendarioInserimentoData", Fields("__EVENTARGUMENT", (DateTime.Today - New DateTime(2000, 1, 1)).Days.ToString(), "CheckBoxEventoPubblico", "on"))
        Dim form = Fields("TextBoxEvento", "Evento" & Tag, "TextBoxDescrizioneEvento", "Descrizione" & Tag, "DropDownListOraEvento", "14", "DropDownListOraFineEvento", "09")
        Assert.Contains("Non puoi fissare l'ora dell'inizio di un Evento dopo l'ora della fine", browser.Post("ButtonEvento", form))
        Assert.Equal(0L, Behind.Scalar("SELECT COUNT(*) FROM Eventi WHERE TitoloEvento = @p0", "Evento" & Tag))
        form("DropDownListOraFineEvento") = "16"
        Assert.Contains("è stato fissato", browser.Post("ButtonEvento", form))
        Assert.Equal("Pubblico|14 00|16 00|" & DateTime.Today.ToString("yyyy-MM-dd"), CStr(Behind.Scalar("SELECT EventoPubblico || Stanza || '|' || " &
            "OraInizioEvento || '|' || OraFineEvento || '|' || substr(DataEvento, 1, 10) FROM Eventi WHERE TitoloEvento = @p0", "Evento" & Tag)))
        Assert.Matches("background-color:Green;[^>]*><a[^>]*>" & DateTime.Today.Day & "</a><a[^>]*Tip\('Descrizione" & Tag, browser.Get("AdministratorApplication/CreateEvents.aspx"))
    End Sub

    <Fact>
    Public Sub DocumentIsSavedActiveAndAsVersionOneAndItsArchiveDownloadsIt()
        Dim room = "Archivio" & Tag, user = "capo" & Tag & "@esempio.it", name = "Verbale " & Tag
        NewRoom(room)
        Behind.Execute("INSERT INTO Utenti (Username, Password, Nome, Cognome, Telefono, Cellulare, Azienda, RuoloAzienda, Note) VALUES (@p0, @p0, 'Capo', 'Rossi', '', '', '', '', '')", user)
        Behind.Execute("INSERT INTO UtentiStanze (UsernameUtente, Stanza, RuoloLorleNo) VALUES (@p0, '', 'AdministratorApplication'), (@p0, @p1, 'AdministratorRoom')", user, room)
        Dim browser = Admin("CreateDocument.aspx", user)
        Send(browser, Fields("ButtonInserimentoDocumento", "x", "DropdownlistStanze", room, "TextBoxNoteDocumento", "Nota"), name & ".txt", Gif, "text/plain")
        Assert.Contains("Il Documento " & name & ".txt è stato inserito", browser.Html)
        Dim active = SiteFixture.Data & "DocumentiAttivi/" & name & ".txt", archived = SiteFixture.Data & "ArchivioDocumenti/Versione 1 " & name & ".txt"
        Assert.Equal(Gif, IO.File.ReadAllBytes(active))
        Assert.Equal(room & "|" & active & "|" & archived, CStr(Behind.Scalar("SELECT d.StanzaRelativaAlDocumento || '|' || d.URLDocumentiAttiviLorleNo || '|' || a.URLArchivioDocumentiLorleNo " &
            "FROM Documenti d JOIN ArchivioDocumenti a ON a.NomeDocumentoArchiviato = 'Versione 1 ' || d.NomeDocumento WHERE d.NomeDocumento = @p0", name)))
        browser.Get("AdministratorApplication/FastDocumentArchive.aspx")
        Assert.EndsWith("/CreateDocument.aspx", browser.Address.AbsolutePath)
        ' The document is chosen in the room's document list, which links the archive from a second version on.
        Behind.Execute("INSERT INTO ArchivioDocumenti (NomeDocumentoArchiviato, NomeDocumentoOriginale, EstensioneFileDocumento, StanzaRelativaAlDocumento, " &
            "URLDocumentiAttiviLorleNo, URLArchivioDocumentiLorleNo, UsernameCreatoreDocumento, DataCreazione) VALUES (@p0, @p1, '.txt', @p2, '', '', @p3, '2026-01-01')", "Versione 2 " & name, name, room, user)
        browser.Post(Target(browser.Get("AdministratorRoom/DownloadDocument.aspx"), name, "LinkButton2"))
        Dim archive = browser.Get("AdministratorApplication/FastDocumentArchive.aspx")
        Assert.Contains("Versione 2 " & name, archive)
        Dim reply = Send(browser, Fields("__EVENTTARGET", Target(archive, "Versione 1 " & name, "LinkButtonScarica").Substring(14)))
        Assert.Equal(Gif, reply.Content.ReadAsByteArrayAsync().Result)
        Assert.Equal("attachment; filename=Versione%201%20Verbale%20" & Tag & ".txt", reply.Content.Headers.GetValues("Content-Disposition").Single())
    End Sub

    <Fact>
    Public Sub UploadsTooLargeOfAWrongTypeOrWithANamePresentAreRefused()
        Dim browser = Admin("CreateNews.aspx")
        Dim news = Fields("Button1", "x", "TextBox1", "t", "TextBox2", "s", "TextBox3", "n")
        Send(browser, news, "big" & Tag & ".gif", Gif.Concat(New Byte(120480) {}).ToArray(), "image/gif")
        Assert.Contains("Il File è di dimensioni troppo elevate", browser.Html)
        browser.Get("AdministratorApplication/CreateNews.aspx")
        Send(browser, news, "txt" & Tag & ".gif", Gif, "text/plain")
        Assert.Contains("Non hai inserito un\'immagine valida", browser.Html)
        Assert.Empty(IO.Directory.GetFiles(SiteFixture.Data & "ImmaginiNews", "*" & Tag & ".gif"))
        NewRoom("Doppio" & Tag)
        browser.Get("AdministratorApplication/CreateDocument.aspx")
        Dim form = Fields("ButtonInserimentoDocumento", "x", "DropdownlistStanze", "Doppio" & Tag, "TextBoxNoteDocumento", "Nota")
        Send(browser, form, "Doppio" & Tag & ".pdf", Gif, "application/pdf")
        Send(browser, form, "Doppio" & Tag & ".txt", Gif, "text/plain")
        Assert.Contains("Esiste già un Documento con questo nome", browser.Html)
        Send(browser, form, "Prog" & Tag & ".exe", Gif, "application/x-msdownload")
        Assert.Contains("Hai inserito un tipo di File che non è supportato", browser.Html)
        Send(browser, form, "Grande" & Tag & ".pdf", New Byte(10485760) {}, "application/pdf")
        Assert.Contains("Il File non deve superare i 10 megabytes", browser.Html)
        Assert.Equal(1L, Behind.Scalar("SELECT COUNT(*) FROM Documenti WHERE NomeDocumento LIKE @p0", "%" & Tag))
    End Sub

    <Fact>
    Public Sub MailGoesToTheChosenRoomAndToThePublicList()
        Dim member = NewRoom("Posta" & Tag), reader = "p" & Tag & "@esempio.it"
        Behind.Execute("INSERT INTO UtentiMailingList (Username, ListaPubblica) VALUES (@p0, 1)", reader)
        Dim browser = Admin("CreateMailingList.aspx")
        Dim mail = Fields("TextBoxTitolo", "Oggetto" & Tag, "TextBoxMail1", "Messaggio" & Tag, "DropDownList1", "Seleziona una Stanza ed invia una Mail")
        browser.Post("__EVENTTARGET=DropDownList1", mail)
        Assert.Contains("inviato a tutti gli utenti della Stanza Posta" & Tag, browser.Post("__EVENTTARGET=DropDownListStanze", Fields("DropDownListStanze", "Posta" & Tag)))
        Assert.Contains("Subject: Aggiornamenti LorleNo  Oggetto" & Tag, MailsFor(member).Single())
        mail("DropDownList1") = "Invia una Mail alla Mailing List Pubblica"
        browser.Get("AdministratorApplication/CreateMailingList.aspx")
        Assert.Contains("inviato alla Mailing List Pubblica", browser.Post("Button1", mail))
        Assert.Contains("Messaggio" & Tag, MailsFor(reader).Single())
    End Sub

    <Fact>
    Public Sub VisitorsAreSentToTheLoginPage()
        Dim browser As New Browser()
        For Each page As String In {"default", "CreateNews", "CreateEvents", "CreateDocument", "FastDocumentArchive", "CreateMailingList"}
            browser.Get("AdministratorApplication/" & page & ".aspx")
            Assert.Equal("/default.aspx", browser.Address.AbsolutePath)
        Next
    End Sub
End Class
