' The room administrator's area (AdministratorRoom/): documents, news, members and the room itself.
<Collection("Site")>
Public Class RoomAdministratorTests
    ''' <summary>
    ''' Path prefix joined to page names for every visit inside the area; Enter leaves it off for
    ''' the home page, because picking the room already lands there.
    ''' </summary>
    Private Const Area As String = "AdministratorRoom/"
    ''' <summary>
    ''' Ticks taken when the instance is built; xUnit builds a new instance for each test, so each
    ''' test's rooms, users and documents carry their own suffix and don't collide in the shared
    ''' database.
    ''' </summary>
    Private ReadOnly Tag As String = DateTime.Now.Ticks.ToString()
    Private ReadOnly Room As String = "Stanza " & Tag
    ''' <summary>
    ''' User names are shaped like mail addresses built on Tag, so Behind.MailsTo can pick out the
    ''' mails each one receives.
    ''' </summary>
    Private ReadOnly Capo As String = "capo" & Tag & "@prova.it", Anna As String = "anna" & Tag & "@prova.it"
    Private ReadOnly Bruno As String = "bruno" & Tag & "@prova.it", Carla As String = "carla" & Tag & "@prova.it"

    ' The room with its administrator and members Anna (on the room's list) and Bruno; Carla is a
    ' member of another room. The surnames sort the four last among the users, Capo the very last.
    Public Sub New()
        ' The old description and welcome text are what RenameRoom.aspx must first show and then
        ' replace.
        Behind.Execute("INSERT INTO Stanze VALUES (NULL, @p0, 'Vecchia descrizione', 'Vecchio benvenuto', NULL)", Room)
        ' The order matters below: index 2 (Carla) is placed in another room and index 3 (Capo)
        ' gets the administrator role.
        Dim users As String() = {Anna, Bruno, Carla, Capo}
        For i As Integer = 0 To 3
            ' The surname takes character i of "abcd", so i = 3 gives Capo the surname "Zz" & Tag
            ' & "d". That makes Capo sort last for the btnLast check and lets a search for "Zz" &
            ' Tag & "a" find Anna alone; "pw" is the password Enter logs in with.
            Behind.Execute("INSERT INTO Utenti VALUES (NULL, @p0, 'pw', @p1, @p2, '06', '333', 'Ditta', 'Tecnico', '', NULL, 1)",
                users(i), {"Anna", "Bruno", "Carla", "Capo"}(i), "Zz" & Tag & "abcd"(i))
            ' Carla's membership names the room "Altra " & Tag, which no row inserted here creates
            ' in Stanze; only Capo gets the "AdministratorRoom" role string that Enter later pairs
            ' with the room name.
            Behind.Execute("INSERT INTO UtentiStanze VALUES (@p0, @p1, @p2, 1, 0, 0, 1)", users(i), If(i = 2, "Altra " & Tag, Room), If(i = 3, "AdministratorRoom", "User"))
        Next
        ' Anna is the only list subscriber inserted here, so the tests check mails sent to the
        ' room's list through her inbox.
        Behind.Execute("INSERT INTO UtentiMailingList VALUES (@p0, @p1, 0, 1)", Anna, Room)
    End Sub

    ' Signs the administrator in and picks the room in the Header's list, as a user does.
    Private Function Enter(Optional ByVal page As String = "default.aspx") As Browser
        ' A fresh Browser for each call, so each test signs in on its own session.
        Dim browser As New Browser()
        ' LogIn returns the landing HTML; asserting the room link here makes a test fail early if
        ' the setup rows were not picked up.
        Assert.Contains("Vai alla Stanza " & Room & " in cui sei Amministratore", browser.LogIn(Capo, "pw"))
        ' The dropdown value joins the role and the room with a pipe, matching the role string
        ' stored for Capo in UtentiStanze.
        browser.Pick("Header1$DropDownList1", "AdministratorRoom|" & Room)
        ' Picking the room already shows default.aspx, as the first test asserts, so only other
        ' pages need a second request.
        If page <> "default.aspx" Then browser.Get(Area & page)
        Return browser
    End Function

    ' Uploads `file` in MyFile: a GIF for .gif, else the text "file|last value".
    Private Shared Function Upload(ByVal browser As Browser, ByVal file As String, ByVal ParamArray pairs As String()) As String
        ' Only the extension decides the payload; a .gif name gets the GIF bytes in Gif and the
        ' image/gif type.
        Dim image As Boolean = file.EndsWith(".gif")
        ' The text body lets download tests compare what comes back: Upload(browser, name &
        ' ".pdf", …, "TextBoxNoteDocumento", "Prima") stores name & ".pdf|Prima", the exact string
        ' a later download must return. Posting to "" sends the form back to the current page.
        Return browser.Post("", Fields(pairs), "MyFile", file, If(image, Gif, Text.Encoding.UTF8.GetBytes(file & "|" & pairs.Last())), If(image, "image/gif", "application/octet-stream"))
    End Function

    ''' <summary>
    ''' When no row matches, the result must stay Nothing, because the member-removal test asserts
    ''' Null on a deleted membership.
    ''' </summary>
    Private Function Value(ByVal sql As String, ByVal ParamArray values As Object()) As String
        Return CStr(Behind.Scalar(sql, values))
    End Function

    ''' <summary>
    ''' Concatenates the three flags in the order events, news, documents, so "011" means news and
    ''' documents but not events. The query is limited to this test's room, which keeps Carla's row
    ''' for the other room out of the result.
    ''' </summary>
    Private Function Rights(ByVal user As String) As String
        Return Value("SELECT AbilitatoInserimentoEventi || AbilitatoInserimentoNews || AbilitatoInserimentoDocumenti FROM UtentiStanze WHERE UsernameUtente = @p0 AND Stanza = @p1", user, Room)
    End Function

    <Fact>
    Public Sub TheHeaderLeadsToTheRoomHomeWithItsMenu()
        Dim browser As Browser = Enter()
        ' Picking the room from the Header must land on the area's home page.
        Assert.Equal("/AdministratorRoom/default.aspx", browser.Address.AbsolutePath)
        Assert.Contains("Benvenuto nella Stanza " & Room, browser.Html)
        ' The menu link to the page that adds members must be on the home page.
        Assert.Contains("CreatePlainUserForRoom.aspx", browser.Html)
        ' A room event as the members' CreateEvents stores it, HtmlEncoded, shows encoded once in the box.
        Behind.Execute("INSERT INTO Eventi VALUES (NULL, 'Festa', @p0, 'Privato', 'User', @p1, @p2, '10 00', '12 00')", "Festa dell&#39;ufficio &amp; " & Tag, Room, DateTime.Today.ToString("yyyy-MM-dd"))
        ' The stored text is already HTML-encoded and the page encodes it once more, so "&#39;"
        ' becomes "&amp;#39;" and "&amp;" becomes "&amp;amp;".
        Assert.Contains("Tip('Festa dell&amp;#39;ufficio &amp;amp; " & Tag & "'", browser.Post("__EVENTTARGET=MainMenu1$LinkButtonGenereEvento"))
        ' Picking a day keeps the private events marked; the next month shows the room's private events only.
        Dim first As Date = New Date(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1)
        ' A private event of this room on the first day of next month, for the month-navigation
        ' check.
        Behind.Execute("INSERT INTO Eventi VALUES (NULL, 'Gita', @p0, 'Privato', 'User', @p1, @p2, '10 00', '12 00')", "Gita " & Tag, Room, first.ToString("yyyy-MM-dd"))
        ' The same day in another room; it must not show when the next month is displayed.
        Behind.Execute("INSERT INTO Eventi VALUES (NULL, 'Gita', @p0, 'Privato', 'User', @p1, @p2, '10 00', '12 00')", "Altrui " & Tag, "Altra " & Tag, first.ToString("yyyy-MM-dd"))
        ' Another room's event for today, stored with a time part in the date, must stay out of
        ' today's view.
        Behind.Execute("INSERT INTO Eventi VALUES (NULL, 'Gita', @p0, 'Privato', 'User', @p1, @p2, '10 00', '12 00')", "Altrui " & Tag, "Altra " & Tag, DateTime.Today.ToString("yyyy-MM-dd 00:00:00.000"))
        ' An ASP.NET Calendar posts a picked day as the count of days from its fixed base date,
        ' the same date this line subtracts. A day 10 days after that base posts "10".
        Assert.Contains("Tip('Festa dell", browser.Post("__EVENTTARGET=MainMenu1$CalendarioEventoSpeciale", Fields("__EVENTARGUMENT", (DateTime.Today - New Date(2000, 1, 1)).Days.ToString())))
        ' Html still holds the reply from the day-picking post just above.
        Assert.DoesNotContain("Altrui " & Tag, browser.Html)
        ' The "V" prefix is the Calendar's month-change argument; it moves the view to the month
        ' containing first.
        Dim html As String = browser.Post("__EVENTTARGET=MainMenu1$CalendarioEventoSpeciale", Fields("__EVENTARGUMENT", "V" & (first - New Date(2000, 1, 1)).Days))
        Assert.Contains("Tip('Gita " & Tag, html)
        Assert.DoesNotContain("Altrui " & Tag, html)
    End Sub

    <Fact>
    Public Sub DocumentsAreUploadedDownloadedVersionedArchivedAndSearched()
        ' name has no extension; each upload adds its own, and later asserts rely on that.
        Dim name As String = "Relazione" & Tag, browser As Browser = Enter("CreateDocument.aspx")
        ' The confirmation quotes the uploaded file name with its extension.
        Assert.Contains("Il Documento " & name & ".pdf è stato inserito", Upload(browser, name & ".pdf", "ButtonInserimentoDocumento", "x", "TextBoxNoteDocumento", "Prima"))
        ' Reloading gives a fresh page whose list includes the new document before its download
        ' link is posted.
        browser.Get(Area & "CreateDocument.aspx")
        ' The upload page lists the room's documents; each download keeps the file's own name.
        Assert.Equal(name & ".pdf|Prima", browser.Post(browser.Target(">" & name & "<", "LinkButtonScarica")))
        ' The download must carry the stored name, extension included, in the Content-Disposition
        ' header.
        Assert.Equal("attachment; filename=" & name & ".pdf", browser.Reply.Content.Headers.ContentDisposition.ToString())
        browser.Get(Area & "CreateDocument.aspx")
        ' A second document puts two rows in the lists, so the first one lands in the alternating
        ' row the next check describes.
        Upload(browser, "Verbale" & Tag & ".zip", "ButtonInserimentoDocumento", "x", "TextBoxNoteDocumento", "Altro")
        browser.Get(Area & "DownloadDocument.aspx")
        ' The document of the second (alternating) row has a single version: no link to the archive.
        Assert.Equal("__EVENTTARGET=", browser.Target(">" & name & "<", "LinkButton2"))
        Assert.Equal(name & ".pdf|Prima", browser.Post(browser.Target(">" & name & "<", "LinkButtonScarica")))
        Assert.Equal("attachment; filename=" & name & ".pdf", browser.Reply.Content.Headers.ContentDisposition.ToString())
        browser.Get(Area & "DownloadDocument.aspx")
        ' Opens the form for a new version of this document.
        browser.Post(browser.Target(">" & name & "<", "LinkButtonVersione"))
        ' The version form uses the field names InserimentoDocumento and TextBoxNote, not the ones
        ' on the create page.
        Assert.Contains("Il Documento modificato è stato inserito", Upload(browser, name & ".pdf", "InserimentoDocumento", "x", "TextBoxNote", "Seconda"))
        browser.Get(Area & "DownloadDocument.aspx")
        ' With an archived version present, LinkButton2 now exists and opens the version list.
        Dim html As String = browser.Post(browser.Target(">" & name & "<", "LinkButton2"))
        ' Archived versions are listed as "Versione N" followed by the document name.
        Assert.Contains("Versione 2 " & name, html)
        ' The document row takes the notes of the latest version.
        Assert.Equal("Seconda", Value("SELECT NoteDocumento FROM Documenti WHERE NomeDocumento = @p0", name))
        ' The row also records who revised it last.
        Assert.Equal(Capo, Value("SELECT UsernameUltimoRevisore FROM Documenti WHERE NomeDocumento = @p0", name))
        ' Version 1 still returns its own bytes, "Prima", after version 2 is saved.
        Assert.Equal(name & ".pdf|Prima", browser.Post(browser.Target("Versione 1 " & name, "LinkButtonScarica")))
        ' Spaces in the archived name are sent as %20 in the header, so "Versione 1 " becomes
        ' "Versione%201%20".
        Assert.Equal("attachment; filename=Versione%201%20" & name & ".pdf", browser.Reply.Content.Headers.ContentDisposition.ToString())
        ' A new version saved under a name without extension, from the search page, downloads from every page, under that name.
        browser.Search(Area & "SearchDocument.aspx", "TextBoxUsrName", Capo)
        browser.Post(browser.Target(">" & name & "<", "LinkButtonVersione"))
        ' The third version is saved under the bare name, so its stored bytes are name & "|Terza".
        Assert.Contains("Il Documento modificato è stato inserito", Upload(browser, name, "InserimentoDocumento", "x", "TextBoxNote", "Terza"))
        Assert.Equal(Capo, Value("SELECT UsernameUltimoRevisore FROM Documenti WHERE NomeDocumento = @p0", name))
        ' The same current file must download from all four pages; on FastDocumentArchive.aspx it
        ' is the archived third version.
        For Each page As String In {"DownloadDocument.aspx", "CreateDocument.aspx", "SearchDocument.aspx", "FastDocumentArchive.aspx"}
            If page = "SearchDocument.aspx" Then browser.Search(Area & page, "TextBoxUsrName", Capo) Else browser.Get(Area & page)
            ' On the archive page shown becomes "Versione 3 " & name, so the expected header
            ' filename is "Versione%203%20" & name; on the other pages it is the bare name.
            Dim shown As String = If(page = "FastDocumentArchive.aspx", "Versione 3 ", "") & name
            ' The >name< form matches only a whole cell, so a longer text that contains the name
            ' is not picked.
            Assert.Equal(name & "|Terza", browser.Post(browser.Target(If(shown = name, ">" & name & "<", shown), "LinkButtonScarica")))
            Assert.Equal("attachment; filename=" & shown.Replace(" ", "%20"), browser.Reply.Content.Headers.ContentDisposition.ToString())
        Next
        ' The search by creator still finds the document after three versions.
        Assert.Contains(">" & name & "<", browser.Search(Area & "SearchDocument.aspx", "TextBoxUsrName", Capo))
        ' Searching by a document name must list only that document.
        html = browser.Search(Area & "SearchDocument.aspx", "TextBoxNomeDocumento", "Verbale" & Tag)
        Assert.DoesNotContain(">" & name & "<", html)
        Assert.Contains(">Verbale" & Tag & "<", html)
        ' The whole name is searched, not its first ten characters.
        Assert.Contains("La ricerca non ha prodotto risultato", browser.Search(Area & "SearchDocument.aspx", "TextBoxNomeDocumento", "Verbale" & Tag & "bis"))
        ' A document without archived versions gets its first one in its room; its notes reload as written and stay so.
        For Each page As String In {"DownloadDocument.aspx", "SearchDocument.aspx"}
            ' The first letter of the page ("D" or "S") keeps the two drafts apart.
            Dim draft As String = "Bozza" & Tag & page.Substring(0, 1)
            ' Inserted straight into Documenti with no archive row and with notes already
            ' HTML-encoded.
            Behind.Execute("INSERT INTO Documenti (NomeDocumento, NomeDocumentoOriginale, EstensioneFileDocumento, NoteDocumento, StanzaRelativaAlDocumento, UsernameCreatoreDocumento, DataCreazione) VALUES (@p0, @p0, '.pdf', 'Nota &amp; C', @p1, @p2, '2026-01-01')", draft, Room, Capo)
            If page = "SearchDocument.aspx" Then browser.Search(Area & page, "TextBoxNomeDocumento", draft) Else browser.Get(Area & page)
            ' The textarea must show the stored notes unchanged, not encoded a second time into
            ' "&amp;amp;".
            Assert.Contains("Nota &amp; C</textarea>", browser.Post(browser.Target(">" & draft & "<", "LinkButtonVersione")))
            ' Sends back the notes as the page loaded them, trimmed of the whitespace around the
            ' textarea text.
            Assert.Contains("Il Documento modificato è stato inserito", Upload(browser, draft & ".pdf", "InserimentoDocumento", "x", "TextBoxNote", browser.FormFields()("TextBoxNote").Trim()))
            ' Joins the new archive row's room with the document's notes: the archive row belongs
            ' to this room and the notes remain "Nota &amp; C".
            Assert.Equal(Room & "|Nota &amp; C", Value("SELECT a.StanzaRelativaAlDocumento || '|' || d.NoteDocumento FROM ArchivioDocumenti a, Documenti d WHERE a.NomeDocumentoOriginale = @p0 AND d.NomeDocumento = @p0", draft))
        Next
        ' Files gone from the disk: each download page says so instead of coming back blank.
        Behind.Execute("UPDATE Documenti SET URLDocumentiAttiviLorleNo = URLDocumentiAttiviLorleNo || '.perso' WHERE NomeDocumento = @p0", name)
        ' Adding ".perso" to the stored paths points both the current file and its archived copy
        ' at files that are not on disk.
        Behind.Execute("UPDATE ArchivioDocumenti SET URLArchivioDocumentiLorleNo = URLArchivioDocumentiLorleNo || '.perso' WHERE NomeDocumentoOriginale = @p0", name)
        For Each page As String In {"DownloadDocument.aspx", "CreateDocument.aspx"}
            browser.Get(Area & page)
            ' Both list pages must answer a missing file with the alert.
            Assert.Contains("alert('Il File non è presente')", browser.Post(browser.Target(">" & name & "<", "LinkButtonScarica")))
        Next
        browser.Search(Area & "SearchDocument.aspx", "TextBoxNomeDocumento", name)
        ' The search page behaves the same way for a missing file.
        Assert.Contains("alert('Il File non è presente')", browser.Post(browser.Target(">" & name & "<", "LinkButtonScarica")))
        browser.Get(Area & "FastDocumentArchive.aspx")
        ' So does the archive page, for the archived version.
        Assert.Contains("alert('Il File non è presente')", browser.Post(browser.Target("Versione 1 " & name, "LinkButtonScarica")))
        ' A search of many documents pages within its own results.
        For i As Integer = 0 To 10
            ' Eleven documents, Foglio…n0 to Foglio…n10, all matching one name search, so the
            ' results run past the first page.
            Behind.Execute("INSERT INTO Documenti (NomeDocumento, NomeDocumentoOriginale, EstensioneFileDocumento, StanzaRelativaAlDocumento, UsernameCreatoreDocumento, DataCreazione) VALUES (@p0, @p0, '.txt', @p1, @p2, '2026-01-01')", "Foglio" & Tag & "n" & i, Room, Capo)
        Next
        html = browser.Search(Area & "SearchDocument.aspx", "TextBoxNomeDocumento", "Foglio" & Tag)
        ' Foglio…n0 must fall beyond the first page of results.
        Assert.DoesNotContain(">Foglio" & Tag & "n0<", html)
        ' Finds, in the encoded HTML, the postback link whose text is "&gt;" (the next-page arrow)
        ' and posts its control id.
        html = browser.Post("__EVENTTARGET=" & Regex.Match(html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)[^>]*>&gt;</a>").Groups(1).Value)
        ' The next page still belongs to this search: it shows n0 and leaves out documents that
        ' don't match, such as Verbale.
        Assert.Contains(">Foglio" & Tag & "n0<", html)
        Assert.DoesNotContain(">Verbale" & Tag & "<", html)
    End Sub

    <Fact>
    Public Sub NewsIsWrittenWithImageAndMailSearchedReadAndTakenOff()
        ' The test posts, searches and takes off the news by this title.
        Dim title As String = "Gita" & Tag, browser As Browser = Enter("CreateNews.aspx")
        ' Bruno's list row has 0 where Anna's has 1, and the test expects no mail for him.
        Behind.Execute("INSERT INTO UtentiMailingList VALUES (@p0, @p1, 0, 0)", Bruno, Room)
        ' CheckBox1 asks for the news to go to the room's list; the first post only leads to a
        ' confirmation step.
        Upload(browser, "foto" & Tag & ".gif", "Button1", "x", "TextBox1", title, "TextBox2", "Al lago", "TextBox3", "Si parte alle nove <i>puntuali</i>", "CheckBox1", "on")
        Assert.Contains("La News verrà inviata nella Mailing List della Stanza " & Room, browser.Html)
        ' Button2 confirms, and the news is sent to the list.
        Assert.Contains("è stata inviata alla Mailing List della Stanza " & Room, browser.Post("Button2"))
        ' The image is saved under a name of its own (no other news' image of the same name is overwritten).
        Dim image As String = Regex.Match(Value("SELECT Autore || '|' || LinkImmagine || '|' || Attiva FROM News WHERE Titolo = @p0 AND Stanza = @p1", title, Room), "^" & Regex.Escape(Capo & "|http://127.0.0.1:8080/ImmaginiNews/") & "([0-9a-f]{32}_foto" & Tag & "\.gif)\|1$").Groups(1).Value
        ' The stored name must both match and exist as a file in the site's news-image folder.
        Assert.True(image <> "" AndAlso IO.File.Exists(SiteFixture.Data & "ImmaginiNews/" & image))
        ' The mail keeps the news HTML as written, and Single requires exactly one mail for Anna.
        Assert.Contains("Si parte alle nove <i>puntuali</i>", Behind.MailsTo(Anna).Single())
        Assert.Empty(Behind.MailsTo(Bruno))
        ' This only loads the page with the delete query string; the test takes the news off
        ' through the button's postback further down.
        browser.Get(Area & "SearchNews.aspx?IDNewsToDelete=" & Value("SELECT IDNews FROM News WHERE Titolo = @p0", title))
        Assert.Contains(title, browser.Search(Area & "SearchNews.aspx", "TextBoxUsrName", Capo))
        Assert.Contains(title, browser.Search(Area & "SearchNews.aspx", "TextBoxNotizia", "Si parte alle nove"))
        ' A phrase missing from the text finds nothing.
        Assert.DoesNotContain(title, browser.Search(Area & "SearchNews.aspx", "TextBoxNotizia", "Si parte alle dieci"))
        Dim html As String = browser.Search(Area & "SearchNews.aspx", "TextBoxTitolo", "Gita")
        ' The read link opens the full text of the news.
        Assert.Contains("Si parte alle nove", browser.Post(browser.Target(title, "LinkButtonLeggi")))
        ' After HTML-decoding the search results, group 1 takes the delete button's control id and
        ' group 2 the page address carrying IDNewsToDelete.
        Dim button As Match = Regex.Match(Net.WebUtility.HtmlDecode(html), "WebForm_DoPostback\(""([^""]*)"",""[^""]*"",""(SearchNews\.aspx\?IDNewsToDelete=\d+)""")
        ' Posts the button's event to the address its postback names, not to the current page.
        browser.Post("__EVENTTARGET=" & button.Groups(1).Value, action:=button.Groups(2).Value)
        ' Taking the news off sets Attiva to 0 and leaves the row in place.
        Assert.Equal("0", Value("SELECT Attiva FROM News WHERE Titolo = @p0", title))
        ' A file that is not an image leaves the news without one.
        browser.Get(Area & "CreateNews.aspx")
        Upload(browser, "nota" & Tag & ".txt", "Button1", "x", "TextBox1", "Senza" & Tag, "TextBox2", "s", "TextBox3", "t")
        browser.Post("Button2")
        ' A news without an image gets the skin's spacer image as its link.
        Assert.Equal("http://127.0.0.1:8080/APP_Skin/img/spacer.gif", Value("SELECT LinkImmagine FROM News WHERE Titolo = @p0", "Senza" & Tag))
        ' Nor does a file declared an image that none can decode.
        browser.Get(Area & "CreateNews.aspx")
        ' The name and declared type claim a GIF, but the bytes are text; the escaped apostrophe
        ' in the expected message sits inside a script string.
        Assert.Contains("Non hai inserito un\'immagine valida", browser.Post("", Fields("Button1", "x", "TextBox1", "Rotta" & Tag, "TextBox2", "s", "TextBox3", "t"), "MyFile", "rotta" & Tag & ".gif", Text.Encoding.UTF8.GetBytes("non è un'immagine"), "image/gif"))
    End Sub

    <Fact>
    Public Sub NewsSearchResultsArePagedWithinTheSameSearch()
        For i As Integer = 1 To 6
            ' Six news by Capo in this room, enough to spill past the first page of results.
            Behind.Execute("INSERT INTO News (Autore, Titolo, SottoTitolo, Notizia, DataInserimento, LinkImmagine, Stanza) VALUES (@p0, @p1, 's', 't', '2026-01-01', '', @p2)", Capo, "Pagina" & i & Tag, Room)
        Next
        Dim browser As Browser = Enter()
        ' The sixth news must not be on the first page of the search by author.
        Assert.DoesNotContain("Pagina6" & Tag, browser.Search(Area & "SearchNews.aspx", "TextBoxUsrName", Capo))
        ' btnNext must page within the same search, showing the sixth news and no longer the
        ' first.
        Dim html As String = browser.Post("__EVENTTARGET=btnNext")
        Assert.Contains("Pagina6" & Tag, html)
        Assert.DoesNotContain("Pagina1" & Tag, html)
    End Sub

    <Fact>
    Public Sub MembersAreAddedGivenRightsAndRemovedEachWithAMail()
        Dim browser As Browser = Enter("CreatePlainUserForRoom.aspx")
        ' Posting without choosing a user leaves the dropdown's placeholder text selected; it must
        ' not be stored as a member.
        browser.Post("ButtonInsertUser")
        Assert.Equal("0", Value("SELECT COUNT(*) FROM UtentiStanze WHERE UsernameUtente = 'Seleziona un Utente'"))
        ' Boxes 1 and 2 are News and Documenti, box 0 is Eventi, so Rights gives "011".
        Assert.Contains("è stato inserito", browser.Post("ButtonInsertUser", Fields("DropDownListUtente", Carla, "CheckBoxListPermessiUtente$1", "News", "CheckBoxListPermessiUtente$2", "Documenti")))
        Assert.Equal("011", Rights(Carla))
        ' The mail to the new member lists the rights granted.
        Assert.Contains("Sei abilitato all'inserimento di Documenti nella Stanza " & Room, Behind.MailsTo(Carla).Single())
        browser.Get(Area & "GestUserRoom.aspx")
        ' Picking Anna posts back and reloads her current rights; the Eventi box is expected to be
        ' checked.
        Assert.Contains("checked=""checked"" value=""Eventi""", browser.Pick("DropDownListUtente", Anna))
        ' The test expects this post to clear box 0 and keep News, so Rights becomes "010".
        browser.Post("__EVENTTARGET=LinkButton2", Fields("CheckBoxListPermessiUtente$0", Nothing, "CheckBoxListPermessiUtente$1", "News"))
        Assert.Equal("010", Rights(Anna))
        Assert.Contains("Sei abilitato all'inserimento di News nella Stanza " & Room, Behind.MailsTo(Anna).Single())
        browser.Get(Area & "GestUserRoom.aspx")
        browser.Pick("DropDownListUtente", Bruno)
        ' LinkButton1 removes the picked member; the row disappears, so Rights returns Nothing.
        browser.Post("__EVENTTARGET=LinkButton1")
        Assert.Null(Rights(Bruno))
        Assert.Contains("Non sei più Utente della Stanza " & Room, Behind.MailsTo(Bruno).Single())
    End Sub

    <Fact>
    Public Sub UsersAreListedPagedAndSearchedWithRolesAndStateAndAMemberIsModified()
        Dim browser As Browser = Enter("ListUser.aspx")
        ' Capo's surname sorts last, so the last page shows him online with his administered room
        ' and his last login.
        Dim html As String = browser.Post("__EVENTTARGET=btnLast")
        Assert.Matches("(?s)è Online""[^>]*/> Capo Zz" & Tag & "d.*?Amministratore delle seguenti Stanze</b><br/>" & Room & ".*?L'ultimo ingresso", html)
        ' The address query is "?Page=N"; Substring(6) skips the six characters of "?Page=", so
        ' "?Page=12" gives 12.
        Dim last As Integer = CInt(browser.Address.Query.Substring(6))
        browser.Post("__EVENTTARGET=btnPrev")
        ' btnPrev goes exactly one page back.
        Assert.Equal("?Page=" & (last - 1), browser.Address.Query)
        ' The surname ending in "a" belongs to Anna alone, and her result lists the room she
        ' belongs to.
        Assert.Contains("fa parte delle seguenti Stanze</b><br/>" & Room, browser.Search(Area & "SearchUser.aspx", "TextBoxCognome", "Zz" & Tag & "a"))
        ' A document Anna created and Bruno revised last; the new name is typed with spaces around it.
        Behind.Execute("INSERT INTO Documenti (NomeDocumento, NomeDocumentoOriginale, EstensioneFileDocumento, StanzaRelativaAlDocumento, UsernameCreatoreDocumento, DataCreazione, UsernameUltimoRevisore) VALUES (@p0, @p0, 'pdf', @p1, @p2, '2026-01-01', @p3)", "Nota" & Tag, Room, Anna, Bruno)
        browser.Get(Area & "ModifyUser.aspx")
        browser.Pick("DropDownListUtente", Anna)
        ' The spaces around the new user name must be trimmed; the company name contains an
        ' ampersand.
        browser.Post("ButtonModificaUtente", Fields("TextBoxUsername", " nuova" & Anna & " ", "TextBoxTelefono", "06 123", "TextBoxAzienda", "Rossi & Figli"))
        ' The join requires the new name in both Utenti and UtentiStanze, with the new phone
        ' saved.
        Assert.Equal("06 123|" & Room, Value("SELECT Telefono || '|' || Stanza FROM Utenti, UtentiStanze WHERE Username = @p0 AND UsernameUtente = @p0", "nuova" & Anna))
        ' The mail goes to the new user name and quotes it.
        Assert.Contains("La nuova Username è nuova" & Anna, Behind.MailsTo("nuova" & Anna).Single())
        ' The document's creator follows the rename, and the reviser stays Bruno.
        Assert.Equal("nuova" & Anna & "|" & Bruno, Value("SELECT UsernameCreatoreDocumento || '|' || UsernameUltimoRevisore FROM Documenti WHERE NomeDocumento = @p0", "Nota" & Tag))
        ' Saved again as loaded, the company keeps its one encoding.
        browser.Get(Area & "ModifyUser.aspx")
        browser.Pick("DropDownListUtente", "nuova" & Anna)
        ' Submits the form exactly as loaded.
        browser.Post("ButtonModificaUtente")
        ' The stored company is encoded once; saving again must not turn it into "&amp;amp;".
        Assert.Equal("Rossi &amp; Figli", Value("SELECT Azienda FROM Utenti WHERE Username = @p0", "nuova" & Anna))
    End Sub

    <Fact>
    Public Sub RoomsAreListedWithMembersAndTheRoomTextsChanged()
        Dim browser As Browser = Enter()
        ' Assumes five rooms to a page, in name order, with a zero-based Page index. With 12 rooms
        ' sorting before this one, 12 \ 5 = 2, the third page.
        Dim page As Long = Behind.Scalar("SELECT COUNT(*) FROM Stanze WHERE NomeStanza < @p0", Room) \ 5
        ' The room's block shows its old description and then Anna and Bruno, one after the other,
        ' separated by <br/>.
        Assert.Matches("(?s)" & Room & "</h3>.*?Vecchia descrizione.*?" & Anna & "<br/>" & Bruno, browser.Get(Area & "ListRoom.aspx?Page=" & page))
        ' The rename page loads the current welcome text.
        Assert.Contains("Vecchio benvenuto", browser.Get(Area & "RenameRoom.aspx"))
        ' Button1 saves both texts at once.
        Assert.Contains("Gli aggiornamenti sono stati effettuati", browser.Post("Button1", Fields("TextBoxDescrizioneStanza", "Nuova descrizione", "TextBoxMessaggioBenvenuto", "Nuovo benvenuto")))
        Assert.Equal("Nuova descrizione|Nuovo benvenuto", Value("SELECT DescrizioneStanza || '|' || MessaggioBenvenutoStanza FROM Stanze WHERE NomeStanza = @p0", Room))
        ' Anna, as the active subscriber, is mailed about the change.
        Assert.Contains("Descrizione della Stanza " & Room & " sono stati modificati", Behind.MailsTo(Anna).Single())
        ' Anna leaves the list: the room has no active subscriber, the change is made all the same and no one is mailed.
        Behind.Execute("UPDATE UtentiMailingList SET Attivo = 0 WHERE Username = @p0", Anna)
        ' Only the description is sent this time.
        Assert.Contains("Gli aggiornamenti sono stati effettuati", browser.Post("Button1", Fields("TextBoxDescrizioneStanza", "Terza descrizione")))
        ' Anna still has only the mail from the first change.
        Assert.Single(Behind.MailsTo(Anna))
    End Sub

    <Fact>
    Public Sub OutsidersOtherNamesUnknownTypesAndEmptySearchesAreRefused()
        ' An anonymous visitor to an area page is sent back to the site's home page.
        Dim outsider As New Browser()
        outsider.Get(Area & "ListUser.aspx")
        Assert.Equal("/default.aspx", outsider.Address.AbsolutePath)
        ' A member who is not an administrator is sent back in the same way.
        outsider.LogIn(Anna, "pw")
        outsider.Get(Area & "ListUser.aspx")
        Assert.Equal("/default.aspx", outsider.Address.AbsolutePath)
        Dim name As String = "Piano" & Tag, browser As Browser = Enter("CreateDocument.aspx")
        ' An executable's extension is refused.
        Assert.Contains("non è supportato", Upload(browser, name & ".exe", "ButtonInserimentoDocumento", "x", "TextBoxNoteDocumento", "x"))
        ' The type the browser declares counts only with a name of that type.
        Assert.Contains("non è supportato", browser.Post("", Fields("ButtonInserimentoDocumento", "x", "TextBoxNoteDocumento", "x"), "MyFile", name & ".htm", Text.Encoding.UTF8.GetBytes("<p>x</p>"), "text/plain"))
        ' Neither refused upload left a document under this name.
        Assert.Equal("0", Value("SELECT COUNT(*) FROM Documenti WHERE NomeDocumento = @p0", name))
        ' A valid PDF gives the later version attempts a document to start from.
        Upload(browser, name & ".pdf", "ButtonInserimentoDocumento", "x", "TextBoxNoteDocumento", "x")
        browser.Get(Area & "DownloadDocument.aspx")
        browser.Post(browser.Target(">" & name & "<", "LinkButtonVersione"))
        ' A new version must keep the document's own name; another name is refused.
        Assert.Contains("Hai modificato il nome del Documento", Upload(browser, "Altro" & Tag & ".pdf", "InserimentoDocumento", "x", "TextBoxNote", "x"))
        ' The name of another room's document is refused too, from either page, and that document stays as it was.
        Behind.Execute("INSERT INTO Documenti (NomeDocumento, NomeDocumentoOriginale, EstensioneFileDocumento, NoteDocumento, StanzaRelativaAlDocumento, UsernameCreatoreDocumento, DataCreazione) VALUES (@p0, @p0, '.pdf', 'Loro', @p1, @p2, '2026-01-01')", "Loro" & Tag, "Altra " & Tag, Carla)
        browser.Get(Area & "DownloadDocument.aspx")
        browser.Post(browser.Target(">" & name & "<", "LinkButtonVersione"))
        ' Taking that name from the download page is refused.
        Assert.Contains("Hai modificato il nome del Documento", Upload(browser, "Loro" & Tag & ".pdf", "InserimentoDocumento", "x", "TextBoxNote", "x"))
        browser.Search(Area & "SearchDocument.aspx", "TextBoxNomeDocumento", name)
        browser.Post(browser.Target(">" & name & "<", "LinkButtonVersione"))
        ' Taking it from the search page is refused too.
        Assert.Contains("Hai modificato il nome del Documento", Upload(browser, "Loro" & Tag & ".pdf", "InserimentoDocumento", "x", "TextBoxNote", "x"))
        ' The other room's document keeps its notes.
        Assert.Equal("Loro", Value("SELECT NoteDocumento FROM Documenti WHERE NomeDocumento = @p0", "Loro" & Tag))
        ' The refused versions add no archive rows for this document; the count stays at one.
        Assert.Equal("1", Value("SELECT COUNT(*) FROM ArchivioDocumenti WHERE NomeDocumentoOriginale = @p0", name))
        ' A name that matches nothing gives the no-result message.
        Assert.Contains("La ricerca non ha prodotto risultato", browser.Search(Area & "SearchDocument.aspx", "TextBoxNomeDocumento", "Nessuno"))
    End Sub
End Class
