' The room member's area (User/): a room with a member who may write events, news and documents
' and one who may not, both reached through the Header's room list.
<Collection("Site")>
Public Class RoomMemberTests
    ''' <summary>
    ''' Every room, user, news, event and document name a test creates carries these eight hex
    ''' characters, so rows left in the shared database file by other tests or runs never match its
    ''' assertions; xUnit builds a new instance per test, so each test gets its own Tag and its own
    ''' constructor rows.
    ''' </summary>
    Private ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Member and Plain differ only in rights; the room list assertion in MemberListsRooms expects
    ''' Member's name before Plain's under the room heading.
    ''' </summary>
    Private ReadOnly Room As String = "RM " & Tag, Member As String = "rma" & Tag & "@prova.example", Plain As String = "rmb" & Tag & "@prova.example"

    ''' <summary>
    ''' Gives each test one room with two 'User' members, one allowed to insert events, news and
    ''' documents and one allowed none of them.
    ''' </summary>
    Public Sub New()
        Behind.Execute("INSERT INTO Stanze (NomeStanza, DescrizioneStanza, MessaggioBenvenutoStanza) VALUES (@p0, @p1, @p2)", Room, "Descrizione " & Tag, "Messaggio " & Tag)
        For Each user As String In {Member, Plain}
            ' The rights flag also ends each surname, so Member's is "Rm<Tag>1" and Plain's
            ' "Rm<Tag>0"; the surname search and the ListUser page number rely on that.
            Dim rights As Integer = If(user = Member, 1, 0)
            ' Both users share the company "<Tag> Srl", which the company searches look for.
            Behind.Execute("INSERT INTO Utenti (Username, Password, Nome, Cognome, Telefono, Cellulare, Azienda, RuoloAzienda, Note) VALUES (@p0, 'pw', 'N', @p1, '', '', @p2, '', '')", user, "Rm" & Tag & rights, Tag & " Srl")
            ' @p2 is bound once and fills all three insertion flags, so a member has either every
            ' right or none.
            Behind.Execute("INSERT INTO UtentiStanze (UsernameUtente, Stanza, RuoloLorleNo, AbilitatoInserimentoEventi, AbilitatoInserimentoNews, AbilitatoInserimentoDocumenti) VALUES (@p0, @p1, 'User', @p2, @p2, @p2)", user, Room, rights)
        Next
    End Sub

    ' Logs in and picks "Vai alla Stanza X in cui sei Utente" in the Header's list.
    Private Function Enter(user As String, Optional page As String = "default.aspx") As Browser
        ' A new Browser has its own cookie container, so every call starts a fresh, logged-out
        ' session.
        Dim browser As New Browser()
        ' The login answer must already offer the room in the Header's list, which proves the
        ' membership row is read.
        Assert.Contains(">Vai alla Stanza " & Room & " in cui sei Utente<", browser.LogIn(user, "pw"))
        ' The Header list values have the form "role|room"; picking one posts back and moves the
        ' session into that area and room.
        browser.Pick("Header1$DropDownList1", "User|" & Room)
        ' Address is the URI after redirects, so this checks where the pick landed rather than
        ' what was asked for.
        Assert.EndsWith("/User/default.aspx", browser.Address.AbsolutePath)
        ' The requested page is fetched relative to the site root, inside the session the pick
        ' just set up.
        browser.Get("User/" & page)
        Return browser
    End Function

    ''' <summary>
    ''' News are written straight into the table as Member with one fixed insertion date, so they
    ''' need no upload or rights check.
    ''' </summary>
    Private Sub AddNews(title As String, text As String)
        Behind.Execute("INSERT INTO News (Autore, Titolo, SottoTitolo, Notizia, DataInserimento, LinkImmagine, Stanza) VALUES (@p0, @p1, 's', @p2, '2026-01-01', '', @p3)", Member, title, text, Room)
    End Sub

    <Fact>
    Public Sub MemberReachesTheRoomHomeWithItsNewsAndTheCreateLinksOfItsRights()
        ' Four news give the room home more than its first page holds: N4 and N2 are expected on
        ' it and N1 only on the next.
        For i As Integer = 1 To 4 : AddNews("N" & i & Tag, "Testo " & i & Tag) : Next
        Dim browser As Browser = Enter(Member)
        ' The three create links show because Member's membership has all three flags set to 1.
        For Each text As String In {"Benvenuto " & Member, "Descrizione " & Tag, "Messaggio " & Tag, "Sono presenti 4 News", "N4" & Tag, "N2" & Tag,
                "href=""default.aspx?Page=1""", "href=""CreateEvents.aspx""", "href=""CreateNews.aspx""", "href=""CreateDocument.aspx"""}
            Assert.Contains(text, browser.Html)
        Next
        Assert.DoesNotContain("N1" & Tag, browser.Html)
        ' The "Page=1" link found on the home leads to the page that holds the oldest news.
        Assert.Contains("N1" & Tag, browser.Get("User/default.aspx?Page=1"))
        ' Target finds the first LinkButtonApri postback after the title, so the body opened is
        ' the one in that news' row.
        Assert.Contains("<div>Testo 1" & Tag & "</div>", browser.Post(browser.Target("N1" & Tag, "LinkButtonApri")))
        ' ctl00 is the first row of DataList2 on the page now shown, the one just opened, so
        ' closing it removes the body again.
        Assert.DoesNotContain("Testo 1" & Tag, browser.Post("__EVENTTARGET=DataList2$ctl00$LinkButtonChiudi"))
        ' Plain's flags are 0, so his home has no link to write news.
        Assert.DoesNotContain("CreateNews.aspx", Enter(Plain).Html)
    End Sub

    ' A member of two rooms enters each room he picks; an administrator of one room and member of another enters both areas.
    <Fact>
    Public Sub HeaderOpensTheRoomAndTheAreaThatArePicked()
        ' The second room exists only for this test, named after the first so it carries the Tag
        ' too.
        Dim other As String = Room & " bis"
        Behind.Execute("INSERT INTO Stanze (NomeStanza, DescrizioneStanza) VALUES (@p0, @p1)", other, "Altra " & Tag)
        ' One statement adds two memberships in the second room: Member as 'User' and Plain as
        ' 'AdministratorRoom'; their rights flags are left to the table's defaults.
        Behind.Execute("INSERT INTO UtentiStanze (UsernameUtente, Stanza, RuoloLorleNo) VALUES (@p0, @p2, 'User'), (@p1, @p2, 'AdministratorRoom')", Member, Plain, other)
        Dim browser As New Browser()
        browser.LogIn(Member, "pw")
        ' Pick returns the page reached, and each room's own description tells which room was
        ' opened.
        Assert.Contains("Descrizione " & Tag, browser.Pick("Header1$DropDownList1", "User|" & Room))
        ' Picking again in the same session must switch rooms without logging in again.
        Assert.Contains("Altra " & Tag, browser.Pick("Header1$DropDownList1", "User|" & other))
        ' A new Browser drops Member's cookies before Plain logs in.
        browser = New Browser()
        browser.LogIn(Plain, "pw")
        ' The "AdministratorRoom|" prefix opens the administrator area of the second room.
        browser.Pick("Header1$DropDownList1", "AdministratorRoom|" & other)
        ' RenameRoom shows the second room's description, so the administrator pages work on the
        ' room just picked.
        Assert.Contains("Altra " & Tag, browser.Get("AdministratorRoom/RenameRoom.aspx"))
        ' From the administrator area the same list returns Plain to the user area of his other
        ' room.
        Assert.Contains("Descrizione " & Tag, browser.Pick("Header1$DropDownList1", "User|" & Room))
    End Sub

    <Fact>
    Public Sub MemberWritesRoomNewsWithAnImageAndMailsItToTheRoomList()
        ' Plain is an active subscriber of the room's list; the third address is subscribed but
        ' inactive (0) and has no user row, so it must get no mail.
        Behind.Execute("INSERT INTO UtentiMailingList (Username, MailingListStanza, Attivo) VALUES (@p0, @p1, 1), (@p2, @p1, 0)", Plain, Room, "rmc" & Tag & "@prova.example")
        ' Member needs insertion rights for CreateNews.
        Dim browser As Browser = Enter(Member, "CreateNews.aspx")
        ' The box posts back when ticked; the mailing list flag it sets is checked below as
        ' MailingListStanza 1.
        browser.Pick("CheckBox1", "on")
        ' Button1 with the multipart upload gives a preview; the part is typed image/gif, so the
        ' image is accepted.
        browser.Post("Button1", Fields("TextBox1", "Titolo" & Tag, "TextBox2", "Sotto", "TextBox3", "<b>Corpo" & Tag & "</b>"), "MyFile", Tag & ".gif", Gif, "image/gif")
        ' The pattern allows any prefix before "<Tag>.gif", so the test reads the name the site
        ' saved the image under instead of assuming it.
        Dim image As String = Regex.Match(browser.Html, "src=""http://127.0.0.1:8080/ImmaginiNews/([^""]*" & Tag & ".gif)""").Groups(1).Value
        ' Another preview of an image with the same name, then cancelled, leaves this one in place.
        Dim other As Browser = Enter(Member, "CreateNews.aspx")
        ' The second session previews an image with the same file name as the first.
        other.Post("Button1", Fields("TextBox1", "Altro" & Tag, "TextBox2", "Sotto", "TextBox3", "Altro"), "MyFile", Tag & ".gif", Gif, "image/gif")
        ' Button3 cancels the second preview.
        other.Post("Button3")
        ' The first preview's file must still be in the news image folder after the other one is
        ' cancelled.
        Assert.True(IO.File.Exists(SiteFixture.Data & "ImmaginiNews/" & image))
        ' Button2 confirms the first preview, stores the news and sends it to the list.
        Assert.Contains("inviata alla Mailing List della Stanza " & Room, browser.Post("Button2"))
        ' One concatenated scalar checks author, room, full image URL and the mailing list flag in
        ' a single comparison.
        Assert.Equal(Member & "|" & Room & "|http://127.0.0.1:8080/ImmaginiNews/" & image & "|1",
            CStr(Behind.Scalar("SELECT Autore || '|' || Stanza || '|' || LinkImmagine || '|' || MailingListStanza FROM News WHERE Titolo = @p0", "Titolo" & Tag)))
        ' Single fails if no mail or more than one mail holds this body, so exactly one message
        ' was sent.
        Dim mail As String = IO.Directory.GetFiles(SiteFixture.Data & "Maildir/new").Select(Function(m) IO.File.ReadAllText(m)).Single(Function(m) m.Contains("Corpo" & Tag))
        ' The mail store writes each recipient, Bcc included, on an X-RcptTo line.
        Assert.Matches("(?m)^X-RcptTo:.*" & Regex.Escape(Plain), mail)
        ' The inactive subscriber got nothing.
        Assert.Empty(Behind.MailsTo("rmc" & Tag & "@prova.example"))
        ' The body reaches the mail as the HTML typed, not escaped.
        Assert.Contains("<b>Corpo" & Tag & "</b>", mail)
        ' The confirmed news also appears on the room home.
        Assert.Contains("Titolo" & Tag, browser.Get("User/default.aspx"))
    End Sub

    <Fact>
    Public Sub MemberFixesARoomEventThatMarksItsDayInTheMenuCalendar()
        ' Only Member may open CreateEvents.
        Dim browser As Browser = Enter(Member, "CreateEvents.aspx")
        ' An ASP.NET Calendar postback argument is the number of days since its fixed base day;
        ' this count selects today.
        browser.Post("__EVENTTARGET=CalendarioInserimentoData", Fields("__EVENTARGUMENT", (DateTime.Today - New DateTime(2000, 1, 1)).Days.ToString()))
        ' The alert text arrives inside a JavaScript string, so its apostrophe is escaped. End
        ' minutes are not posted, so FormFields sends that list's selected or first option.
        Assert.Contains("L\'Evento è stato fissato", browser.Post("ButtonEvento", Fields("TextBoxEvento", "Riunione", "TextBoxDescrizioneEvento", "Riunione dell'ufficio & " & Tag,
            "DropDownListOraEvento", "10", "DropdownlistMinutiEvento", "30", "DropDownListOraFineEvento", "12")))
        ' The event is stored as private, with times as "HH MM" and the unset end minutes as 00.
        Assert.Equal("Privato|10 30|12 00", CStr(Behind.Scalar("SELECT EventoPubblico || '|' || OraInizioEvento || '|' || OraFineEvento FROM Eventi WHERE Stanza = @p0", Room)))
        ' Another room's private events, today and in the next month, stay out of this room's calendar and day list.
        Dim nextMonth As DateTime = New DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1)
        ' Both events belong to a room name that differs from Room, one today and one in the
        ' middle of next month; the first column is NULL, so the table assigns its key.
        Behind.Execute("INSERT INTO Eventi VALUES (NULL, 'Altro', @p0, 'Privato', 'User', @p1, @p2, '10 00', '12 00'), (NULL, 'Altro', @p0, 'Privato', 'User', @p1, @p3, '10 00', '12 00')",
            "Altrui" & Tag, Room & " altra", DateTime.Today.ToString("yyyy-MM-dd 00:00:00.000"), nextMonth.AddDays(14).ToString("yyyy-MM-dd 00:00:00.000"))
        ' Yesterday, except on the first of the month, when it is tomorrow; on the 1st it gives
        ' the 2nd, so the day stays inside the month the calendar shows.
        Dim otherDay As DateTime = If(DateTime.Today.Day = 1, DateTime.Today.AddDays(1), DateTime.Today.AddDays(-1))
        ' A public event of this room on that other day.
        Behind.Execute("INSERT INTO Eventi VALUES (NULL, 'Festa', @p0, 'Pubblico', 'User', @p1, @p2, '10 00', '12 00')", "Festa" & Tag, Room, otherDay.ToString("yyyy-MM-dd 00:00:00.000"))
        ' The room home's menu calendar shows the public event as a Tip tooltip.
        Assert.Contains("Tip('Festa" & Tag & "'", browser.Get("User/default.aspx"))
        ' After the genre link the private event's tooltip shows; its description is HTML-encoded
        ' twice, so the apostrophe becomes &amp;#39; and the ampersand &amp;amp;.
        Assert.Contains("Tip('Riunione dell&amp;#39;ufficio &amp;amp; " & Tag & "'", browser.Post("__EVENTTARGET=MainMenu1$LinkButtonGenereEvento"))
        ' The public event is gone from the page after the switch.
        Assert.DoesNotContain("Festa" & Tag, browser.Html)
        ' Clicking today in the menu calendar lists that day's events.
        browser.Post("__EVENTTARGET=MainMenu1$CalendarioEventoSpeciale", Fields("__EVENTARGUMENT", (DateTime.Today - New DateTime(2000, 1, 1)).Days.ToString()))
        Assert.Contains("Tip('Riunione dell&amp;#39;ufficio &amp;amp; " & Tag & "'", browser.Html)
        ' The day list shows the title in a cell.
        Assert.Contains("<td>Riunione</td>", browser.Html)
        ' The other room's private event today is not listed.
        Assert.DoesNotContain("Altrui" & Tag, browser.Html)
        ' A "V" prefix on the Calendar argument moves the view to the month starting at that day
        ' count; the other room's next-month event stays out there as well.
        Assert.DoesNotContain("Altrui" & Tag, browser.Post("__EVENTTARGET=MainMenu1$CalendarioEventoSpeciale", Fields("__EVENTARGUMENT", "V" & (nextMonth - New DateTime(2000, 1, 1)).Days)))
        ' The full-day box fixes 09 00 to 18 00 over the hours chosen; unticked, it leaves every hour to choose by hand.
        browser.Get("User/CreateEvents.aspx")
        ' The page was reloaded, so today is picked again.
        browser.Post("__EVENTTARGET=CalendarioInserimentoData", Fields("__EVENTARGUMENT", (DateTime.Today - New DateTime(2000, 1, 1)).Days.ToString()))
        ' The full-day box posts back when ticked; hours 10 and 12 are chosen at the same time.
        browser.Post("__EVENTTARGET=CheckBox1", Fields("CheckBox1", "on", "DropDownListOraEvento", "10", "DropDownListOraFineEvento", "12"))
        ' Nothing removes all four time lists from the post, so only the full-day box can set the
        ' hours this event gets.
        browser.Post("ButtonEvento", Fields("TextBoxEvento", "Intero" & Tag, "TextBoxDescrizioneEvento", "d", "DropDownListOraEvento", Nothing,
            "DropdownlistMinutiEvento", Nothing, "DropDownListOraFineEvento", Nothing, "DropDownListMinutiFineEvento", Nothing))
        ' Dropping CheckBox1 sends the form as a browser does for an unticked box.
        browser.Post("__EVENTTARGET=CheckBox1", Fields("CheckBox1", Nothing))
        ' With the box off the chosen 10 and 12 are kept, and both minute lists fall back to their
        ' first option.
        browser.Post("ButtonEvento", Fields("TextBoxEvento", "Mattina" & Tag, "TextBoxDescrizioneEvento", "d", "DropDownListOraEvento", "10", "DropDownListOraFineEvento", "12"))
        ' Both events' times are concatenated in one scalar: the full-day one at 09 00 to 18 00,
        ' the other at 10 00 to 12 00.
        Assert.Equal("09 00|18 00|10 00|12 00", CStr(Behind.Scalar("SELECT (SELECT OraInizioEvento || '|' || OraFineEvento FROM Eventi WHERE TitoloEvento = @p0) || '|' || " &
            "(SELECT OraInizioEvento || '|' || OraFineEvento FROM Eventi WHERE TitoloEvento = @p1)", "Intero" & Tag, "Mattina" & Tag)))
    End Sub

    <Fact>
    Public Sub MemberUploadsDownloadsRevisesArchivesAndSearchesDocuments()
        ' Only Member may upload on CreateDocument.
        Dim browser As Browser = Enter(Member, "CreateDocument.aspx")
        ' The lambda reads browser.Html when it is called and captures the variable, so after
        ' browser is reassigned it searches the new page; it finds the LinkButtonScarica whose
        ' link text is exactly the name.
        Dim CreateDocumentLink = Function(name As String) "__EVENTTARGET=" & Regex.Match(browser.Html, "__doPostBack\(&#39;([^&]*LinkButtonScarica)&#39;[^>]*>" & name & "<").Groups(1).Value
        For Each name As String In {"A", "B"}
            ' The notes hold an ampersand, so later checks can see how the notes are encoded.
            Assert.Contains("Il Documento " & name & Tag & ".txt è stato inserito", browser.Post("ButtonInserimentoDocumento", Fields("TextBoxNoteDocumento", "Note " & name & " & C"), "MyFile", name & Tag & ".txt", Text.Encoding.UTF8.GetBytes("uno " & name), "text/plain"))
            ' Reloading gives an empty form between the two uploads.
            browser.Get("User/CreateDocument.aspx")
        Next
        Assert.Contains("Sono già presenti 2 Documenti", browser.Html)
        ' The page lists the room's documents, each downloaded under its own name; a file no longer on disk is told.
        Assert.Equal("uno B", browser.Post(CreateDocumentLink("B" & Tag)))
        ' The attachment is named after the document.
        Assert.Equal("attachment; filename=B" & Tag & ".txt", browser.Reply.Content.Headers.GetValues("Content-Disposition").Single())
        ' Perso, in Room, points to a file that was never written. Altro belongs to another room
        ' name and has the same kind of path; both rows use the columns the site reads.
        Behind.Execute("INSERT INTO Documenti (NomeDocumento, NomeDocumentoOriginale, EstensioneFileDocumento, NoteDocumento, StanzaRelativaAlDocumento, URLDocumentiAttiviLorleNo, UsernameCreatoreDocumento, DataCreazione) " &
            "VALUES (@p0, @p0, '.txt', 'Persa', @p1, @p2, @p3, '2026-01-01'), ('Altro' || @p4, 'Altro' || @p4, '.txt', 'Altra', @p5, @p6, @p3, '2026-01-01')",
            "Perso" & Tag, Room, SiteFixture.Data & "DocumentiAttivi/Perso" & Tag & ".txt", Member, Tag, Room & " bis", SiteFixture.Data & "DocumentiAttivi/Altro" & Tag & ".txt")
        ' Reloading lists the newly inserted rows.
        browser.Get("User/CreateDocument.aspx")
        ' A row whose file is absent gives an alert instead of a download.
        Assert.Contains("alert('Il File non è presente')", browser.Post(CreateDocumentLink("Perso" & Tag)))
        ' The type declared must match the name's extension; a name with an apostrophe is told in the alert.
        browser.Get("User/CreateDocument.aspx")
        ' The name ends in .csv while the part is typed text/plain, so the pair does not match and
        ' the upload is refused.
        Assert.Contains("Hai inserito un tipo di File che non è supportato", browser.Post("ButtonInserimentoDocumento", Fields("TextBoxNoteDocumento", "N"), "MyFile", "Dati" & Tag & ".csv", Gif, "text/plain"))
        For Each name As String In {"Verbale dell'ufficio ", "Verbale dell'anno "}
            browser.Get("User/CreateDocument.aspx")
            Assert.Contains("alert('Il Documento " & name.Replace("'", "\u0027") & Tag & ".txt è stato inserito')", browser.Post("ButtonInserimentoDocumento", Fields("TextBoxNoteDocumento", "N"), "MyFile", name & Tag & ".txt", Gif, "text/plain"))
        Next
        ' No document has a second version yet: no row, alternating or not, links the archive.
        browser = Enter(Plain, "DownloadDocument.aspx")
        ' LinkButton2, the archive link, shows on no row because no document has an archived
        ' version yet.
        Assert.DoesNotContain("LinkButton2", browser.Html)
        ' The version form opens with the current notes, HTML-encoded in the textarea.
        Assert.Contains("Note A &amp; C</textarea>", browser.Post(browser.Target("A" & Tag, "LinkButtonVersione")))
        ' A file named as another room's document is no new version of it.
        Assert.Contains("Hai modificato il nome del Documento", browser.Post("InserimentoDocumento", Fields("TextBoxNote", "Mia"), "MyFile", "Altro" & Tag & ".txt", Gif, "text/plain"))
        ' A file with A's own name becomes A's new version.
        Assert.Contains("Il Documento modificato è stato inserito", browser.Post("InserimentoDocumento", Fields("TextBoxNote", "Note A2"), "MyFile", "A" & Tag & ".txt", Text.Encoding.UTF8.GetBytes("due A"), "text/plain"))
        ' The row takes the new notes and records Plain as the last reviser.
        Assert.Equal("Note A2|" & Plain, CStr(Behind.Scalar("SELECT NoteDocumento || '|' || UsernameUltimoRevisore FROM Documenti WHERE NomeDocumento = @p0", "A" & Tag)))
        browser.Get("User/DownloadDocument.aspx")
        ' The current download now gives the second contents.
        Assert.Equal("due A", browser.Post(browser.Target("A" & Tag, "LinkButtonScarica")))
        Assert.Equal("attachment; filename=A" & Tag & ".txt", browser.Reply.Content.Headers.GetValues("Content-Disposition").Single())
        browser.Get("User/DownloadDocument.aspx")
        ' The missing file is reported on this page too.
        Assert.Contains("alert('Il File non è presente')", browser.Post(browser.Target("Perso" & Tag, "LinkButtonScarica")))
        browser.Get("User/DownloadDocument.aspx")
        ' The archive link now exists for A and lists its archived version.
        Assert.Contains("Versione 2 A" & Tag, browser.Post(browser.Target("A" & Tag, "LinkButton2")))
        ' The archived version keeps the first contents.
        Assert.Equal("uno A", browser.Post(browser.Target("Versione 1 A" & Tag, "LinkButtonScarica")))
        ' Spaces in the archived name are percent-encoded in the header.
        Assert.Equal("attachment; filename=Versione%201%20A" & Tag & ".txt", browser.Reply.Content.Headers.GetValues("Content-Disposition").Single())
        ' A search by creator lists both of Member's uploads.
        Assert.Contains("A" & Tag, browser.Search("User/SearchDocument.aspx", "TextBoxUsrName", Member))
        Assert.Contains("B" & Tag, browser.Html)
        ' The lowercase "b" still finds B, and the name search does not return A.
        Assert.DoesNotContain("A" & Tag, browser.Search("User/SearchDocument.aspx", "TextBoxNomeDocumento", "b" & Tag))
        Assert.Equal("uno B", browser.Post(browser.Target("B" & Tag, "LinkButtonScarica")))
        ' Matching on "Verbale dell" lists both apostrophe names, and neither has an archive link.
        Assert.DoesNotContain("LinkButton2", browser.Search("User/SearchDocument.aspx", "TextBoxNomeDocumento", "Verbale dell"))
        ' A name with an apostrophe matches only the document with that name.
        Assert.DoesNotContain("ufficio", browser.Search("User/SearchDocument.aspx", "TextBoxNomeDocumento", "Verbale dell'anno " & Tag))
        Assert.Contains("Verbale dell'anno " & Tag, browser.Html)
        ' The search results also carry the download button for the missing file.
        browser.Search("User/SearchDocument.aspx", "TextBoxNomeDocumento", "Perso" & Tag)
        Assert.Contains("alert('Il File non è presente')", browser.Post(browser.Target("Perso" & Tag, "LinkButtonScarica")))
        ' A new version from the search keeps its notes as written; one named as another room's document is refused.
        browser.Search("User/SearchDocument.aspx", "TextBoxNomeDocumento", "B" & Tag)
        ' The version form opened from the search also shows the encoded notes.
        Assert.Contains("Note B &amp; C</textarea>", browser.Post(browser.Target("B" & Tag, "LinkButtonVersione")))
        ' Nothing posts the form as it stands, so only the other room's file name decides the
        ' refusal.
        Assert.Contains("Hai modificato il nome del Documento", browser.Post("InserimentoDocumento", Nothing, "MyFile", "Altro" & Tag & ".txt", Gif, "text/plain"))
        ' The notes are read back from the form (HTML-decoded by FormFields), trimmed, and posted
        ' unchanged.
        Assert.Contains("Il Documento modificato è stato inserito", browser.Post("InserimentoDocumento", Fields("TextBoxNote", browser.FormFields()("TextBoxNote").Trim()), "MyFile", "B" & Tag & ".txt", Text.Encoding.UTF8.GetBytes("due B"), "text/plain"))
        ' After this round trip the stored notes hold the encoded "&amp;".
        Assert.Equal("Note B &amp; C|" & Plain, CStr(Behind.Scalar("SELECT NoteDocumento || '|' || UsernameUltimoRevisore FROM Documenti WHERE NomeDocumento = @p0", "B" & Tag)))
        ' The other room's document keeps its notes.
        Assert.Equal("Altra", CStr(Behind.Scalar("SELECT NoteDocumento FROM Documenti WHERE NomeDocumento = @p0", "Altro" & Tag)))
        ' No file was written under the other room's document name.
        Assert.False(IO.File.Exists(SiteFixture.Data & "DocumentiAttivi/Altro" & Tag & ".txt"))
        ' A document without archived versions gets its first one in its room; a file without extension downloads under its name.
        For Each content As String In {"uno P", "due P"}
            browser.Get("User/DownloadDocument.aspx")
            ' Perso has no file on disk, yet its version form still opens.
            browser.Post(browser.Target("Perso" & Tag, "LinkButtonVersione"))
            ' The file name has no extension, as Perso's row has none.
            Assert.Contains("Il Documento modificato è stato inserito", browser.Post("InserimentoDocumento", Nothing, "MyFile", "Perso" & Tag, Text.Encoding.UTF8.GetBytes(content), "text/plain"))
            ' The archived rows take the document's room.
            Assert.Equal(Room, CStr(Behind.Scalar("SELECT DISTINCT StanzaRelativaAlDocumento FROM ArchivioDocumenti WHERE NomeDocumentoOriginale = @p0", "Perso" & Tag)))
        Next
        browser.Get("User/DownloadDocument.aspx")
        ' The download gives the second round's contents.
        Assert.Equal("due P", browser.Post(browser.Target("Perso" & Tag, "LinkButtonScarica")))
        ' With no extension the attachment name is the bare document name.
        Assert.Equal("attachment; filename=Perso" & Tag, browser.Reply.Content.Headers.GetValues("Content-Disposition").Single())
        ' "Versione 0" is an archive row whose archive path points to a file never written.
        Behind.Execute("INSERT INTO ArchivioDocumenti (NomeDocumentoArchiviato, NomeDocumentoOriginale, EstensioneFileDocumento, StanzaRelativaAlDocumento, URLDocumentiAttiviLorleNo, URLArchivioDocumentiLorleNo, UsernameCreatoreDocumento, DataCreazione) " &
            "VALUES ('Versione 0 ' || @p0, @p0, '', @p1, '', @p2, @p3, '2026-01-01')", "Perso" & Tag, Room, SiteFixture.Data & "ArchivioDocumenti/Versione 0 Perso" & Tag, Member)
        browser.Get("User/DownloadDocument.aspx")
        browser.Post(browser.Target("Perso" & Tag, "LinkButton2"))
        ' "Versione 1" holds the first round's contents.
        Assert.Equal("uno P", browser.Post(browser.Target("Versione 1 Perso" & Tag, "LinkButtonScarica")))
        ' The archived name is percent-encoded and carries no extension.
        Assert.Equal("attachment; filename=Versione%201%20Perso" & Tag, browser.Reply.Content.Headers.GetValues("Content-Disposition").Single())
        browser.Get("User/FastDocumentArchive.aspx")
        ' The missing archived file is reported in the fast archive too.
        Assert.Contains("alert('Il File non è presente')", browser.Post(browser.Target("Versione 0 Perso" & Tag, "LinkButtonScarica")))
        browser.Search("User/SearchDocument.aspx", "TextBoxNomeDocumento", "Perso" & Tag)
        ' The search page downloads the current file.
        Assert.Equal("due P", browser.Post(browser.Target("Perso" & Tag, "LinkButtonScarica")))
        browser = Enter(Member, "CreateDocument.aspx")
        ' The lambda now reads Member's new page, and that download gives the current file too.
        Assert.Equal("due P", browser.Post(CreateDocumentLink("Perso" & Tag)))
        ' The search results are paged within the same search.
        For i As Integer = 1 To 11
            ' Eleven rows with two-digit numbers are more than the first results page holds; they
            ' have no file path.
            Behind.Execute("INSERT INTO Documenti (NomeDocumento, NomeDocumentoOriginale, EstensioneFileDocumento, StanzaRelativaAlDocumento, UsernameCreatoreDocumento, DataCreazione) VALUES (@p0, @p0, '.txt', @p1, @p2, '2026-01-01')", "Foglio" & i.ToString("00") & Tag, Room, Member)
        Next
        ' Foglio01 does not appear on the first results page.
        Assert.DoesNotContain("Foglio01" & Tag, browser.Search("User/SearchDocument.aspx", "TextBoxNomeDocumento", "Foglio"))
        ' The regex takes the DataGridDocumentiAttivi pager postback whose link text is "&gt;",
        ' the next-page link.
        Dim page2 As String = browser.Post("__EVENTTARGET=" & Regex.Match(browser.Html, "__doPostBack\(&#39;(DataGridDocumentiAttivi[^&]*)&#39;,&#39;&#39;\)"">&gt;<").Groups(1).Value)
        ' The second page holds the remaining Foglio rows.
        Assert.Contains("Foglio01" & Tag, page2)
        ' B, which the "Foglio" search does not match, stays off the second page, so paging keeps
        ' the search.
        Assert.DoesNotContain("B" & Tag, page2)
    End Sub

    <Fact>
    Public Sub MemberSearchesNewsByAuthorTitleOrTextAndReadsOne()
        ' Only the three texts differ; the titles tell the rows apart in the results.
        AddNews("Primo" & Tag, "alfa " & Tag)
        AddNews("Secondo" & Tag, "beta " & Tag)
        ' Terzo's text has only the first five characters of Tag, so it contains no full "beta
        ' <Tag>".
        AddNews("Terzo" & Tag, "beta " & Tag.Substring(0, 5))
        ' Plain, who has no rights, may search news.
        Dim browser As Browser = Enter(Plain)
        Assert.Contains("Primo" & Tag, browser.Search("User/SearchNews.aspx", "TextBoxUsrName", Member))
        Assert.Contains("Secondo" & Tag, browser.Html)
        ' A title search lists only the title asked for.
        Assert.DoesNotContain("Primo" & Tag, browser.Search("User/SearchNews.aspx", "TextBoxTitolo", "Secondo" & Tag))
        ' The uppercase text still finds Secondo, while Primo's text and Terzo's shorter text do
        ' not match.
        Assert.DoesNotContain("Primo" & Tag, browser.Search("User/SearchNews.aspx", "TextBoxNotizia", "BETA " & Tag))
        Assert.DoesNotContain("Terzo" & Tag, browser.Html)
        ' Opening a result shows its body.
        Assert.Contains("<div>beta " & Tag & "</div>", browser.Post(browser.Target("Secondo" & Tag, "LinkButtonApri")))
        ' A search with every box empty, then a click on the list, leaves the member on the page.
        browser.Post("", Fields("TextBoxNotizia", "", "ImageButtonSearch.x", "1", "ImageButtonSearch.y", "1"))
        ' The paging link is clicked after a search with no criteria.
        browser.Post("__EVENTTARGET=btnFirst")
        ' The member stays on the search page.
        Assert.EndsWith("/User/SearchNews.aspx", browser.Address.AbsolutePath)
    End Sub

    <Fact>
    Public Sub MemberListsRoomsWithTheirMembersAndUsersWithRolesAndLastLogin()
        ' Five more rooms named after Room sort after it, so the listing has more pages around it.
        For i As Integer = 1 To 5 : Behind.Execute("INSERT INTO Stanze (NomeStanza) VALUES (@p0)", Room & " " & i) : Next
        ' SQLite divides integers, so the count of rooms sorting before Room divided by 5 is its
        ' zero-based page at five rooms each; 12 rooms before it give Page=2.
        Dim browser As Browser = Enter(Plain, "ListRoom.aspx?Page=" & Behind.Scalar("SELECT COUNT(*) / 5 FROM Stanze WHERE NomeStanza < @p0", Room))
        ' [^h] keeps the match from crossing another heading tag, so both members must follow this
        ' room's own heading, Member first.
        Assert.Matches(Regex.Escape(Room) & "</h3>[^h]*?" & Regex.Escape(Member) & "<br/>" & Regex.Escape(Plain), browser.Html)
        browser.Post("__EVENTTARGET=btnLast")
        ' Query is "?Page=N"; Substring(6) skips "?Page=" to read N.
        Dim last As Integer = CInt(browser.Address.Query.Substring(6))
        browser.Post("__EVENTTARGET=btnPrev")
        ' btnPrev from the last page goes exactly one page back.
        Assert.Equal("?Page=" & (last - 1), browser.Address.Query)
        ' The same calculation over active users with a surname before Plain's "Rm<Tag>0" gives
        ' the page holding Plain.
        browser.Get("User/ListUser.aspx?Page=" & Behind.Scalar("SELECT COUNT(*) / 5 FROM Utenti WHERE Attivo = 1 AND Cognome < @p0", "Rm" & Tag & "0"))
        ' The entry runs from Plain's username to the first </small> after it, with matching
        ' across lines.
        Dim entry As String = Regex.Match(browser.Html, Regex.Escape(Plain) & ".*?</small>", RegexOptions.Singleline).Value
        ' The entry lists the rooms Plain is in, starting with this one.
        Assert.Contains("L'Utente fa parte delle seguenti Stanze</b><br/>" & Room, entry)
        Assert.Contains("L'ultimo ingresso è avvenuto il", entry)
    End Sub

    <Fact>
    Public Sub MemberSearchesUsersByUsernameSurnameOrCompany()
        ' A user of a different company ("Sas") must not turn up in the "Srl" search.
        Behind.Execute("INSERT INTO Utenti (Username, Password, Nome, Cognome, Telefono, Cellulare, Azienda, RuoloAzienda, Note) VALUES (@p0, 'pw', 'N', 'C', '', '', @p1, '', '')", "rmg" & Tag & "@prova.example", Tag & " Sas")
        Dim browser As Browser = Enter(Plain)
        ' A username search lists Member and not Plain.
        Assert.DoesNotContain("(" & Plain & ")", browser.Search("User/SearchUser.aspx", "TextBoxUsrName", Member))
        Assert.Contains("(" & Member & ")", browser.Html)
        ' The surname ending in 1 is Member's.
        Assert.DoesNotContain("(" & Plain & ")", browser.Search("User/SearchUser.aspx", "TextBoxCognome", "Rm" & Tag & "1"))
        ' Both constructor users share the company.
        Assert.Contains("(" & Member & ")", browser.Search("User/SearchUser.aspx", "TextBoxAzienda", Tag & " Srl"))
        Assert.Contains("(" & Plain & ")", browser.Html)
        Assert.DoesNotContain("rmg" & Tag, browser.Html)
        ' The results show each user's rooms.
        Assert.Contains("fa parte delle seguenti Stanze</b><br/>" & Room, browser.Html)
        ' Target finds the LinkButtonChiudi after Member's name; closing removes his entry.
        Assert.DoesNotContain("(" & Member & ")", browser.Post(browser.Target(Member, "LinkButtonChiudi")))
    End Sub

    <Fact>
    Public Sub UserSearchResultsArePagedWithinTheSameSearch()
        ' Four more users of the same company make six results, more than the first page holds.
        For Each user As String In {"rmc", "rmd", "rme", "rmf"}
            Behind.Execute("INSERT INTO Utenti (Username, Password, Nome, Cognome, Telefono, Cellulare, Azienda, RuoloAzienda, Note) VALUES (@p0, 'pw', 'N', 'C', '', '', @p1, '', '')", user & Tag & "@prova.example", Tag & " Srl")
        Next
        Dim browser As Browser = Enter(Plain)
        ' Member is not on the first page of this search.
        Assert.DoesNotContain("(" & Member & ")", browser.Search("User/SearchUser.aspx", "TextBoxAzienda", Tag & " Srl"))
        ' btnNext shows the next page of the same search, where Member appears.
        Assert.Contains("(" & Member & ")", browser.Post("__EVENTTARGET=btnNext"))
        ' A search with every box empty, then a click on the paging, leaves the member on the page.
        browser.Post("", Fields("TextBoxAzienda", "", "ImageButtonSearch.x", "1", "ImageButtonSearch.y", "1"))
        browser.Post("__EVENTTARGET=btnFirst")
        Assert.EndsWith("/User/SearchUser.aspx", browser.Address.AbsolutePath)
    End Sub

    <Fact>
    Public Sub RefusalsOfTheRoomMemberPages()
        ' Without a login the User pages send the visitor to the root login page.
        Dim stranger As New Browser()
        stranger.Get("User/CreateNews.aspx")
        Assert.Equal("/default.aspx", stranger.Address.AbsolutePath)
        Dim browser As Browser = Enter(Member, "CreateEvents.aspx")
        ' The start at 15 comes after the end at 10; no day is picked.
        Assert.Contains("Non puoi fissare l'ora dell'inizio di un Evento dopo l'ora della fine", browser.Post("ButtonEvento", Fields("TextBoxEvento", "E", "TextBoxDescrizioneEvento", "D", "DropDownListOraEvento", "15", "DropDownListOraFineEvento", "10")))
        ' Builds the Calendar argument for today plus a number of days.
        Dim eventDay As Func(Of Integer, Dictionary(Of String, String)) = Function(days) Fields("__EVENTARGUMENT", (DateTime.Today.AddDays(days) - New DateTime(2000, 1, 1)).Days.ToString())
        ' 10:30 to 10:45 is a valid span, so only the day can cause the refusals that follow.
        Dim later As Dictionary(Of String, String) = Fields("TextBoxEvento", "E", "TextBoxDescrizioneEvento", "D", "DropDownListOraEvento", "10", "DropdownlistMinutiEvento", "30", "DropDownListOraFineEvento", "10", "DropDownListMinutiFineEvento", "45")
        browser.Post("__EVENTTARGET=CalendarioInserimentoData", eventDay(0))
        ' The start hour equals the end hour, and the minutes put the start 15 minutes after the
        ' end.
        Assert.Contains("Non puoi fissare l'ora dell'inizio di un Evento dopo l'ora della fine", browser.Post("ButtonEvento", Fields("TextBoxEvento", "E", "TextBoxDescrizioneEvento", "D", "DropDownListOraEvento", "10", "DropdownlistMinutiEvento", "30", "DropDownListOraFineEvento", "10", "DropDownListMinutiFineEvento", "15")))
        browser.Get("User/CreateEvents.aspx")
        ' After a reload no day is picked, and the same past-date refusal is given.
        Assert.Contains("Non puoi fissare un Evento in una data precedente ad oggi", browser.Post("ButtonEvento", later))
        browser.Post("__EVENTTARGET=CalendarioInserimentoData", eventDay(-1))
        ' Yesterday is refused as well.
        Assert.Contains("Non puoi fissare un Evento in una data precedente ad oggi", browser.Post("ButtonEvento", later))
        ' SQLite's COUNT comes back as a boxed Long, so 0L is compared; no refused event was
        ' stored.
        Assert.Equal(0L, Behind.Scalar("SELECT COUNT(*) FROM Eventi WHERE Stanza = @p0", Room))
        ' Button1 is sent as a field, so these posts pass an empty button name.
        Dim news As Dictionary(Of String, String) = Fields("Button1", "x", "TextBox1", "T", "TextBox2", "S", "TextBox3", "N")
        browser.Get("User/CreateNews.aspx")
        ' The GIF bytes are typed text/plain, so the image is refused.
        Assert.Contains("Non hai inserito un\'immagine valida", browser.Post("", news, "MyFile", Tag & ".gif", Gif, "text/plain"))
        browser.Post("Button2")
        ' Confirming after the refusal stores no image link for the room.
        Assert.Equal(0L, Behind.Scalar("SELECT COUNT(*) FROM News WHERE Stanza = @p0 AND LinkImmagine LIKE '%ImmaginiNews%'", Room))
        browser.Get("User/CreateNews.aspx")
        ' An SVG image is refused too.
        Assert.Contains("Non hai inserito un\'immagine valida", browser.Post("", news, "MyFile", Tag & ".svg", Text.Encoding.UTF8.GetBytes("<svg xmlns=""http://www.w3.org/2000/svg""/>"), "image/svg+xml"))
        browser.Get("User/CreateNews.aspx")
        browser.Pick("CheckBox1", "on")
        ' An empty file name with no bytes still sends the file part, which counts as news without
        ' an image.
        browser.Post("", news, "MyFile", "", {}, "text/plain")
        ' This test adds no subscriber to the room's list, so the news is stored but not mailed.
        Assert.Contains("non è stata inviata alla Mailing List della Stanza " & Room & " perché non contiene Utenti", browser.Post("Button2"))
        browser.Get("User/CreateDocument.aspx")
        Dim upload As Dictionary(Of String, String) = Fields("ButtonInserimentoDocumento", "x", "TextBoxNoteDocumento", "N")
        ' The first upload of C is accepted.
        browser.Post("", upload, "MyFile", "C" & Tag & ".txt", Gif, "text/plain")
        ' The same name again is refused.
        Assert.Contains("Esiste già un Documento con questo nome", browser.Post("", upload, "MyFile", "C" & Tag & ".txt", Gif, "text/plain"))
        ' The .exe extension is refused.
        Assert.Contains("Hai inserito un tipo di File che non è supportato", browser.Post("", upload, "MyFile", "D" & Tag & ".exe", Gif, "application/x-msdownload"))
        browser.Get("User/DownloadDocument.aspx")
        browser.Post(browser.Target("C" & Tag, "LinkButtonVersione"))
        ' A new version must keep the document's name.
        Assert.Contains("Hai modificato il nome del Documento", browser.Post("InserimentoDocumento", Nothing, "MyFile", "E" & Tag & ".txt", Gif, "text/plain"))
        ' A name nothing matches gives the no-results message.
        Assert.Contains("La ricerca non ha prodotto risultato", browser.Search("User/SearchDocument.aspx", "TextBoxNomeDocumento", "Z" & Tag))
    End Sub
End Class
