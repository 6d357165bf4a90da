' The application administrator's news, events, documents and mailing lists (AdministratorApplication/).
<Collection("Site")>
Public Class AdminNewsEventsDocumentsTests
    ''' <summary>
    ''' Every room, title, address and file name in these tests ends with this value, so rows,
    ''' stored files and mails left by other tests or runs on the shared site cannot match.
    ''' </summary>
    Private ReadOnly Tag As String = DateTime.Now.Ticks.ToString()

    ' Signs in as the application administrator and opens a page of the area.
    Private Shared Function Admin(ByVal page As String) As Browser
        Dim browser As New Browser()
        ' Signing in comes first: without it every page of the area sends the browser to the
        ' site's login page, as the last test checks.
        browser.LogIn("admin", "admin")
        browser.Get("AdministratorApplication/" & page)
        Return browser
    End Function

    ' A room and a subscriber of its mailing list (returned).
    Private Function NewRoom(ByVal room As String) As String
        ' The subscriber's address is built from Tag alone, not from the room, so every call in
        ' one test returns the same address, which the intranet checks use to subscribe one person
        ' to two rooms.
        Behind.Execute("INSERT INTO Stanze (NomeStanza) VALUES (@p0)", room)
        Behind.Execute("INSERT INTO UtentiMailingList (Username, MailingListStanza) VALUES (@p0, @p1)", "m" & Tag & "@esempio.it", room)
        Return "m" & Tag & "@esempio.it"
    End Function

    <Fact>
    Public Sub NewsWithImageForARoomIsMailedAndListedThreeAPageOnTheHome()
        Dim room = "Stanza" & Tag, title = "News" & Tag, reader = "p" & Tag & "@esempio.it", away = "off" & Tag & "@esempio.it"
        Dim member = NewRoom(room)
        ' A public-list subscriber, so the checks can show that a news item sent to a room does
        ' not reach the public list.
        Behind.Execute("INSERT INTO UtentiMailingList (Username, ListaPubblica) VALUES (@p0, 1)", reader)
        ' Attivo 0 makes this room subscriber inactive, and the checks expect inactive subscribers
        ' never to be mailed.
        Behind.Execute("INSERT INTO UtentiMailingList (Username, MailingListStanza, Attivo) VALUES (@p0, @p1, 0)", away, room)
        Dim browser = Admin("CreateNews.aspx")
        ' The public list's box, ticked and then hidden by the choice of a room, mails no one.
        browser.Pick("RadioButtonList1", "Pubblic")
        browser.Pick("CheckBox3", "on")
        browser.Pick("RadioButtonList1", "OneRoom")
        ' The post is an auto-postback from CheckBox1 with the room chosen; the saved row later
        ' shows this as MailingListStanza 1.
        browser.Post("__EVENTTARGET=CheckBox1", Fields("DropDownListStanze", room, "CheckBox1", "on"))
        ' The preview posts the upload as a GIF named after Tag, so the stored image can be found
        ' by name in the page.
        browser.Post("Button1", Fields("TextBox1", title, "TextBox2", "Sotto", "TextBox3", "Testo di " & title), "MyFile", Tag & ".gif", Gif, "image/gif")
        ' The stored name must be 32 hex digits, an underscore and the uploaded name; with no
        ' match the group is empty, which the next assert rejects.
        Dim image = Regex.Match(browser.Html, "src=""(http://127\.0\.0\.1:8080/ImmaginiNews/[0-9a-f]{32}_" & Tag & "\.gif)""").Groups(1).Value
        Assert.NotEqual("", image)
        Assert.Contains("inviata alla Mailing List della Stanza " & room, browser.Post("Button2"))
        ' Joining the columns with '|' compares four values in one query; MailingListPubblica 0
        ' shows the public box ticked earlier was dropped.
        Assert.Equal(room & "|" & image & "|1|0", CStr(Behind.Scalar("SELECT Stanza || '|' || LinkImmagine || '|' || MailingListStanza || '|' || MailingListPubblica FROM News WHERE Titolo = @p0", title)))
        Assert.Equal(Gif, browser.GetBytes(image))
        Assert.Contains("Testo di " & title, Behind.MailsTo(member).Single())
        Assert.Empty(Behind.MailsTo(reader))
        Assert.Empty(Behind.MailsTo(away))
        ' A later image of the same name is kept apart from this one.
        Dim other = CType(Gif.Clone(), Byte())
        other(13) = &HFE
        browser.Get("AdministratorApplication/CreateNews.aspx")
        ' The second preview must not point at the first image's address, and the next line shows
        ' the first file was not overwritten.
        Assert.DoesNotContain(image, browser.Post("Button1", Fields("TextBox1", "Altra" & Tag, "TextBox2", "Sotto", "TextBox3", "Testo"), "MyFile", Tag & ".gif", other, "image/gif"))
        Assert.Equal(Gif, browser.GetBytes(image))
        ' Three more rows fill the home's first page, which shows three items (next assert), so
        ' this test's news is no longer on it.
        For i As Integer = 1 To 3
            Behind.Execute("INSERT INTO News (Autore, Titolo, SottoTitolo, Notizia, DataInserimento, LinkImmagine) VALUES ('admin', 'Dopo', 's', 't', '2026-01-01', '')")
        Next
        Dim first = browser.Get("AdministratorApplication/default.aspx")
        Assert.Equal(3, Regex.Matches(first, "id=""DataList1_ctl\d+_LinkButtonApri").Count)
        Assert.DoesNotContain(title, first)
        ' The news is absent from the page without a query, so Page=1 must be a later page, where
        ' the open link is found.
        browser.Get("AdministratorApplication/default.aspx?Page=1")
        ' The target is the open link of the row holding this title; the opened text appears
        ' unencoded inside a div.
        Dim opened = browser.Post(browser.Target(title, "LinkButtonApri"))
        Assert.Contains("<div>Testo di " & title & "</div>", opened)
        ' The close link of the first item in DataList2 hides the text again.
        Assert.DoesNotContain("Testo di " & title, browser.Post("__EVENTTARGET=DataList2$ctl00$LinkButtonChiudi"))
    End Sub

    <Fact>
    Public Sub PublicNewsIsMailedToThePublicListAndShownOnThePublicPage()
        Dim title = "Pubblica" & Tag, reader = "p" & Tag & "@esempio.it"
        Behind.Execute("INSERT INTO UtentiMailingList (Username, ListaPubblica) VALUES (@p0, 1)", reader)
        Dim browser = Admin("CreateNews.aspx")
        browser.Pick("RadioButtonList1", "Pubblic")
        browser.Pick("CheckBox3", "on")
        ' Naming MyFile with no content posts an empty file field, so this news has no image.
        browser.Post("Button1", Fields("TextBox1", title, "TextBox2", "Sotto", "TextBox3", "Testo <b>pubblico</b>"), "MyFile")
        Assert.Contains("inviata alla Mailing List Pubblica", browser.Post("Button2"))
        Dim mail = Behind.MailsTo(reader).Single()
        ' A public-list mail carries the unsubscribe page's address as well as the HTML text left
        ' unencoded.
        Assert.Contains("RemoveMailingList.aspx", mail)
        Assert.Contains("Testo <b>pubblico</b>", mail)
        Assert.Contains(title, New Browser().Get("PubblicNewsToShow.aspx"))
        ' The intranet list: the active subscribers of the rooms, each once; not the public list.
        Dim member = NewRoom("Uno" & Tag), away = "off" & Tag & "@esempio.it"
        ' One batch adds the room Due, the same member again (now in two rooms), and an inactive
        ' subscriber of Due; @p1 is used three times.
        Behind.Execute("INSERT INTO Stanze (NomeStanza) VALUES (@p1); INSERT INTO UtentiMailingList (Username, MailingListStanza) VALUES (@p0, @p1); " &
            "INSERT INTO UtentiMailingList (Username, MailingListStanza, Attivo) VALUES (@p2, @p1, 0)", member, "Due" & Tag, away)
        browser.Get("AdministratorApplication/CreateNews.aspx")
        browser.Pick("RadioButtonList1", "AllRoom")
        browser.Pick("CheckBox2", "on")
        browser.Post("Button1", Fields("TextBox1", "Intranet" & Tag, "TextBox2", "Sotto", "TextBox3", "Testo"), "MyFile")
        Assert.Contains("inviata alla Mailing List Intranet", browser.Post("Button2"))
        ' The X-RcptTo line of the member's single mail must name the address once, although the
        ' member is in two rooms; Regex.Escape keeps the dots literal.
        Assert.Single(Regex.Matches(Regex.Match(Behind.MailsTo(member).Single(), "X-RcptTo:.*").Value, Regex.Escape(member)))
        ' Still one mail for the public reader: the intranet mail did not go to the public list.
        Assert.Single(Behind.MailsTo(reader))
        Assert.Empty(Behind.MailsTo(away))
        ' With no active subscriber on the public list the news is saved and said sent, without an error.
        Behind.Execute("UPDATE UtentiMailingList SET Attivo = 0 WHERE ListaPubblica = 1")
        browser.Get("AdministratorApplication/CreateNews.aspx")
        browser.Pick("RadioButtonList1", "Pubblic")
        browser.Pick("CheckBox3", "on")
        browser.Post("Button1", Fields("TextBox1", "Nessuno" & Tag, "TextBox2", "Sotto", "TextBox3", "Testo"), "MyFile")
        Assert.Contains("inviata alla Mailing List Pubblica", browser.Post("Button2"))
    End Sub

    <Fact>
    Public Sub PublicEventMarksItsDayInTheMenuCalendarButCannotEndBeforeItStarts()
        ' A Calendar day postback argument counts days since 1 January 2000, so 11 January 2000
        ' would be "10"; today's count selects today.
        Dim browser = Admin("CreateEvents.aspx"), today = (DateTime.Today - New DateTime(2000, 1, 1)).Days.ToString()
        browser.Post("__EVENTTARGET=CalendarioInserimentoData", Fields("__EVENTARGUMENT", today, "CheckBoxEventoPubblico", "on"))
        ' A start of 14 00 and an end of 09 00 must be refused.
        Dim form = Fields("TextBoxEvento", "Evento" & Tag, "TextBoxDescrizioneEvento", "Descrizione dell'ufficio & " & Tag, "DropDownListOraEvento", "14", "DropdownlistMinutiEvento", "00", "DropDownListOraFineEvento", "09", "DropDownListMinutiFineEvento", "00")
        Assert.Contains("Non puoi fissare l'ora dell'inizio di un Evento dopo l'ora della fine", browser.Post("ButtonEvento", form))
        ' With the same hour, 10 30 to 10 15, the minutes alone make the end earlier, which is
        ' refused too.
        Assert.Contains("Non puoi fissare l'ora dell'inizio di un Evento dopo l'ora della fine", browser.Post("ButtonEvento", Fields("TextBoxEvento", "Evento" & Tag, "TextBoxDescrizioneEvento", "d",
            "DropDownListOraEvento", "10", "DropdownlistMinutiEvento", "30", "DropDownListOraFineEvento", "10", "DropDownListMinutiFineEvento", "15")))
        ' The scalar comes back as a Long, so the count is compared with 0L; nothing was saved by
        ' either refused post.
        Assert.Equal(0L, Behind.Scalar("SELECT COUNT(*) FROM Eventi WHERE TitoloEvento = @p0", "Evento" & Tag))
        ' Only the end hour changes, giving 14 00 to 16 00, which saves.
        form("DropDownListOraFineEvento") = "16"
        Assert.Contains("è stato fissato", browser.Post("ButtonEvento", form))
        ' EventoPubblico and Stanza are joined with no separator, so together they must read
        ' Pubblico; hours are stored as two-digit hour, space, minutes.
        Assert.Equal("Pubblico|14 00|16 00|" & DateTime.Today.ToString("yyyy-MM-dd"), CStr(Behind.Scalar("SELECT EventoPubblico || Stanza || '|' || " &
            "OraInizioEvento || '|' || OraFineEvento || '|' || substr(DataEvento, 1, 10) FROM Eventi WHERE TitoloEvento = @p0", "Evento" & Tag)))
        ' The box gets the description encoded once ("dell&#39;ufficio &amp;"), and the attribute encodes that again.
        Dim mark = "background-color:Green;[^>]*><a[^>]*>" & DateTime.Today.Day & "</a><a[^>]*Tip\('Descrizione dell&amp;#39;ufficio &amp;amp; " & Tag
        Assert.Matches(mark, browser.Get("AdministratorApplication/CreateEvents.aspx"))
        ' The menu's calendar keeps its marks when another day is chosen in it.
        browser.Get("AdministratorApplication/default.aspx")
        ' The menu's calendar is posted with yesterday's count, and today's mark must still be
        ' drawn.
        Assert.Matches(mark, browser.Post("__EVENTTARGET=MainMenu1$CalendarioEventoSpeciale", Fields("__EVENTARGUMENT", (CInt(today) - 1).ToString())))
        ' The full-day box fixes 09 00 to 18 00 (a browser does not post the locked lists); unticked, it
        ' leaves every hour to choose by hand.
        browser.Get("AdministratorApplication/CreateEvents.aspx")
        browser.Post("__EVENTTARGET=CalendarioInserimentoData", Fields("__EVENTARGUMENT", today, "CheckBoxEventoPubblico", "on"))
        browser.Post("__EVENTTARGET=CheckBox1", Fields("CheckBox1", "on"))
        ' Posting Nothing for the four lists leaves them out of the form, as a browser does with
        ' locked lists, so the saved hours come from the full-day box.
        browser.Post("ButtonEvento", Fields("TextBoxEvento", "Intero" & Tag, "TextBoxDescrizioneEvento", "d", "DropDownListOraEvento", Nothing,
            "DropdownlistMinutiEvento", Nothing, "DropDownListOraFineEvento", Nothing, "DropDownListMinutiFineEvento", Nothing))
        browser.Post("__EVENTTARGET=CheckBox1", Fields("CheckBox1", Nothing))
        ' The minute lists are not posted at all, and the row shows 00 for both.
        browser.Post("ButtonEvento", Fields("TextBoxEvento", "Mattina" & Tag, "TextBoxDescrizioneEvento", "d", "DropDownListOraEvento", "08", "DropDownListOraFineEvento", "16"))
        Assert.Equal("09 00|18 00|08 00|16 00", CStr(Behind.Scalar("SELECT (SELECT OraInizioEvento || '|' || OraFineEvento FROM Eventi WHERE TitoloEvento = @p0) || '|' || " &
            "(SELECT OraInizioEvento || '|' || OraFineEvento FROM Eventi WHERE TitoloEvento = @p1)", "Intero" & Tag, "Mattina" & Tag)))
        ' A past day is refused on save too.
        browser.Post("__EVENTTARGET=CalendarioInserimentoData", Fields("__EVENTARGUMENT", (CInt(today) - 1).ToString()))
        ' Yesterday's count picks a past day, and saving it gives the refusal and no row.
        Assert.Contains("Non puoi fissare un Evento in una data precedente ad oggi", browser.Post("ButtonEvento", Fields("TextBoxEvento", "Passato" & Tag, "TextBoxDescrizioneEvento", "d")))
        Assert.Equal(0L, Behind.Scalar("SELECT COUNT(*) FROM Eventi WHERE TitoloEvento = @p0", "Passato" & Tag))
        ' A private event with the room prompt left chosen is not saved.
        browser.Get("AdministratorApplication/CreateEvents.aspx")
        browser.Post("__EVENTTARGET=CalendarioInserimentoData", Fields("__EVENTARGUMENT", today))
        ' No public tick and no room posted, so the room prompt stays chosen and nothing is saved.
        browser.Post("ButtonEvento", Fields("TextBoxEvento", "Nessuna" & Tag, "TextBoxDescrizioneEvento", "d"))
        Assert.Equal(0L, Behind.Scalar("SELECT COUNT(*) FROM Eventi WHERE TitoloEvento = @p0", "Nessuna" & Tag))
    End Sub

    <Fact>
    Public Sub DocumentIsSavedActiveAndAsVersionOneAndItsArchiveDownloadsIt()
        Dim room = "Archivio" & Tag, name = "Verbale " & Tag
        NewRoom(room)
        Dim browser = Admin("CreateDocument.aspx")
        ' GIF bytes uploaded as a text file; the check is on byte equality, not content type.
        browser.Post("ButtonInserimentoDocumento", Fields("DropdownlistStanze", room, "TextBoxNoteDocumento", "Nota"), "MyFile", name & ".txt", Gif, "text/plain")
        Assert.Contains("Il Documento " & name & ".txt è stato inserito", browser.Html)
        ' The active copy keeps the uploaded name; the archive copy gets the prefix "Versione 1 ".
        Dim active = SiteFixture.Data & "DocumentiAttivi/" & name & ".txt", archived = SiteFixture.Data & "ArchivioDocumenti/Versione 1 " & name & ".txt"
        Assert.Equal(Gif, IO.File.ReadAllBytes(active))
        ' The join matches the archive row by that prefixed name, so one query checks room and
        ' both paths.
        Assert.Equal(room & "|" & active & "|" & archived, CStr(Behind.Scalar("SELECT d.StanzaRelativaAlDocumento || '|' || d.URLDocumentiAttiviLorleNo || '|' || a.URLArchivioDocumentiLorleNo " &
            "FROM Documenti d JOIN ArchivioDocumenti a ON a.NomeDocumentoArchiviato = 'Versione 1 ' || d.NomeDocumento WHERE d.NomeDocumento = @p0", name)))
        browser.Get("AdministratorApplication/FastDocumentArchive.aspx")
        ' Opened with no document chosen, the archive page sends the browser back to
        ' CreateDocument.
        Assert.EndsWith("/CreateDocument.aspx", browser.Address.AbsolutePath)
        ' The row's LinkButton2 opens the archive page listing version 1 of this document.
        Assert.Contains("Versione 1 " & name, browser.Post(browser.Target(">" & name & "<", "LinkButton2")))
        Assert.EndsWith("/FastDocumentArchive.aspx", browser.Address.AbsolutePath)
        browser.Post(browser.Target("Versione 1 " & name, "LinkButtonScarica"), Nothing, "MyFile")
        Dim reply = browser.Reply
        Assert.Equal(Gif, reply.Content.ReadAsByteArrayAsync().Result)
        ' Spaces in the downloaded file name are sent percent-encoded as %20.
        Assert.Equal("attachment; filename=Versione%201%20Verbale%20" & Tag & ".txt", reply.Content.Headers.GetValues("Content-Disposition").Single())
    End Sub

    <Fact>
    Public Sub DocumentsAreListedWithTheirTypeAndDownloadedWithTheirName()
        Dim room = "Griglia" & Tag
        NewRoom(room)
        Dim browser = Admin("CreateDocument.aspx")
        For Each name In {"Primo", "Secondo"}
            browser.Get("AdministratorApplication/CreateDocument.aspx")
            browser.Post("ButtonInserimentoDocumento", Fields("DropdownlistStanze", room, "TextBoxNoteDocumento", "Nota"), "MyFile", name & Tag & ".txt", Text.Encoding.UTF8.GetBytes(name), "text/plain")
        Next
        Dim html = browser.Get("AdministratorApplication/CreateDocument.aspx")
        Assert.Matches("DocumentIcons/txt.gif[^>]*/>\s*<a[^>]*>Primo" & Tag & "<", html)
        ' The page encodes the quotes of the __doPostBack call as &#39;, so the regex captures the
        ' download link's target between them.
        Dim download = Regex.Match(html, "__doPostBack\(&#39;([^&]*LinkButtonScarica)&#39;[^>]*>Secondo" & Tag & "<").Groups(1).Value
        ' Each document's content is its own name, so the body shows which file was sent.
        Assert.Equal("Secondo", browser.Post("__EVENTTARGET=" & download))
        Assert.Equal("attachment; filename=Secondo" & Tag & ".txt", browser.Reply.Content.Headers.GetValues("Content-Disposition").Single())
        ' A document whose file is gone from the disk is said to be missing.
        IO.File.Delete(SiteFixture.Data & "DocumentiAttivi/Secondo" & Tag & ".txt")
        browser.Get("AdministratorApplication/CreateDocument.aspx")
        Assert.Contains("alert('Il File non è presente')", browser.Post("__EVENTTARGET=" & download))
    End Sub

    <Fact>
    Public Sub UploadsTooLargeOfAWrongTypeOrWithANamePresentAreRefused()
        Dim browser = Admin("CreateNews.aspx")
        Dim news = Fields("Button1", "x", "TextBox1", "Grande" & Tag, "TextBox2", "s", "TextBox3", "n")
        ' New Byte(120480) holds 120481 zero bytes (VB gives the upper bound), which on top of the
        ' GIF makes the image too large.
        browser.Post("", news, "MyFile", "big" & Tag & ".gif", Gif.Concat(New Byte(120480) {}).ToArray(), "image/gif")
        Assert.Contains("Il File è di dimensioni troppo elevate", browser.Html)
        ' The refused image is neither previewed nor stored with the news.
        Assert.DoesNotContain("big" & Tag, browser.Html)
        browser.Post("Button2")
        ' The news saved after the refused upload points at spacer.gif instead of an image.
        Assert.EndsWith("/spacer.gif", CStr(Behind.Scalar("SELECT LinkImmagine FROM News WHERE Titolo = @p0", "Grande" & Tag)))
        browser.Get("AdministratorApplication/CreateNews.aspx")
        ' Valid GIF bytes with a text/plain type are refused.
        browser.Post("", news, "MyFile", "txt" & Tag & ".gif", Gif, "text/plain")
        Assert.Contains("Non hai inserito un\'immagine valida", browser.Html)
        browser.Get("AdministratorApplication/CreateNews.aspx")
        ' An image/gif type with bytes that are not an image is refused as well.
        browser.Post("", news, "MyFile", "rotta" & Tag & ".gif", Text.Encoding.UTF8.GetBytes("non è un'immagine"), "image/gif")
        Assert.Contains("Non hai inserito un\'immagine valida", browser.Html)
        Assert.Empty(IO.Directory.GetFiles(SiteFixture.Data & "ImmaginiNews", "*" & Tag & ".gif"))
        NewRoom("Doppio" & Tag)
        browser.Get("AdministratorApplication/CreateDocument.aspx")
        Dim form = Fields("ButtonInserimentoDocumento", "x", "DropdownlistStanze", "Doppio" & Tag, "TextBoxNoteDocumento", "Nota")
        browser.Post("", form, "MyFile", "Doppio" & Tag & ".pdf", Gif, "application/pdf")
        ' A second file with the same name but another extension is refused as already present.
        browser.Post("", form, "MyFile", "Doppio" & Tag & ".txt", Gif, "text/plain")
        Assert.Contains("Esiste già un Documento con questo nome", browser.Html)
        browser.Post("", form, "MyFile", "Prog" & Tag & ".exe", Gif, "application/x-msdownload")
        Assert.Contains("Hai inserito un tipo di File che non è supportato", browser.Html)
        browser.Post("", form, "MyFile", "Dati" & Tag & ".csv", Gif, "text/plain")
        Assert.Contains("Hai inserito un tipo di File che non è supportato", browser.Html)
        ' The room prompt posted as the room: the final count shows this upload was not saved.
        browser.Post("", Fields("ButtonInserimentoDocumento", "x", "DropdownlistStanze", "Seleziona una Stanza", "TextBoxNoteDocumento", "Nota"), "MyFile", "Senza" & Tag & ".pdf", Gif, "application/pdf")
        ' New Byte(10485760) holds 10485761 bytes, one byte over 10 × 1024 × 1024.
        browser.Post("", form, "MyFile", "Grande" & Tag & ".pdf", New Byte(10485760) {}, "application/pdf")
        Assert.Contains("Il File non deve superare i 10 megabytes", browser.Html)
        ' Of all these uploads only the first PDF is stored.
        Assert.Equal(1L, Behind.Scalar("SELECT COUNT(*) FROM Documenti WHERE NomeDocumento LIKE @p0", "%" & Tag))
    End Sub

    <Fact>
    Public Sub MailGoesToTheChosenRoomAndToThePublicList()
        ' The room name contains an apostrophe, so the alert text shows how it is escaped in the
        ' script.
        Dim room = "Posta dell'ufficio " & Tag, member = NewRoom(room), reader = "p" & Tag & "@esempio.it", away = "off" & Tag & "@esempio.it"
        Behind.Execute("INSERT INTO UtentiMailingList (Username, ListaPubblica) VALUES (@p0, 1)", reader)
        Behind.Execute("INSERT INTO UtentiMailingList (Username, MailingListStanza, Attivo) VALUES (@p0, @p1, 0)", away, room)
        Dim browser = Admin("CreateMailingList.aspx")
        Dim mail = Fields("TextBoxTitolo", "Oggetto" & Tag, "TextBoxMail1", "Messaggio" & Tag, "DropDownList1", "Seleziona una Stanza ed invia una Mail")
        browser.Post("__EVENTTARGET=DropDownList1", mail)
        Assert.Contains("alert('Il messaggio è stato inviato a tutti gli utenti della Stanza Posta dell\u0027ufficio " & Tag & "');", browser.Pick("DropDownListStanze", room))
        Assert.Contains("Subject: Aggiornamenti LorleNo  Oggetto" & Tag, Behind.MailsTo(member).Single())
        Assert.Empty(Behind.MailsTo(away))
        mail("DropDownList1") = "Invia una Mail alla Mailing List Pubblica"
        browser.Get("AdministratorApplication/CreateMailingList.aspx")
        Assert.Contains("inviato alla Mailing List Pubblica", browser.Post("Button1", mail))
        Assert.Contains("Messaggio" & Tag, Behind.MailsTo(reader).Single())
        ' The intranet list: the active subscribers of the rooms, each once; not the public list.
        Behind.Execute("INSERT INTO UtentiMailingList (Username, MailingListStanza) VALUES (@p0, 'Altra')", member)
        mail("DropDownList1") = "Invia una Mail alla Mailing List della Intranet"
        mail("TextBoxMail1") = "Intranet" & Tag
        browser.Get("AdministratorApplication/CreateMailingList.aspx")
        Assert.Contains("inviato alla Mailing List Intranet", browser.Post("Button1", mail))
        ' The member now holds two mails, and the predicate picks the intranet one before its
        ' recipients are counted.
        Assert.Single(Regex.Matches(Regex.Match(Behind.MailsTo(member).Single(Function(m) m.Contains("Intranet" & Tag)), "X-RcptTo:.*").Value, Regex.Escape(member)))
        Assert.Single(Behind.MailsTo(reader))
        Assert.Empty(Behind.MailsTo(away))
        ' A public list with no active subscriber gets the same answer, not an error.
        Behind.Execute("UPDATE UtentiMailingList SET Attivo = 0 WHERE ListaPubblica = 1")
        mail("DropDownList1") = "Invia una Mail alla Mailing List Pubblica"
        browser.Get("AdministratorApplication/CreateMailingList.aspx")
        Assert.Contains("inviato alla Mailing List Pubblica", browser.Post("Button1", mail))
    End Sub

    <Fact>
    Public Sub VisitorsAreSentToTheLoginPage()
        Dim browser As New Browser()
        For Each page As String In {"default", "CreateNews", "CreateEvents", "CreateDocument", "FastDocumentArchive", "CreateMailingList"}
            browser.Get("AdministratorApplication/" & page & ".aspx")
            ' Each page of the area, opened without signing in, ends on the site's root
            ' default.aspx.
            Assert.Equal("/default.aspx", browser.Address.AbsolutePath)
        Next
    End Sub
End Class
