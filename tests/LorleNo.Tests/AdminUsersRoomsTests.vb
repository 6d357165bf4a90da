Imports System.Net

' The application administrator's rooms, users and room roles (AdministratorApplication/).
<Collection("Site")>
Public Class AdminUsersRoomsTests
    ''' <summary>
    ''' Built from the clock's ticks and added to every room and user name, so rows seeded here
    ''' differ from rows that other runs or facts leave in the shared database. xUnit makes a new
    ''' instance for each fact, so each fact gets its own Tag.
    ''' </summary>
    Private ReadOnly Tag As String = DateTime.Now.Ticks.ToString()
    Private ReadOnly Admin As New Browser()

    ''' <summary>
    ''' xUnit runs the constructor before each fact, so every fact starts with an administrator
    ''' session already signed in on Admin.
    ''' </summary>
    Public Sub New()
        Admin.LogIn("admin", "admin")
    End Sub

    ''' <summary>
    ''' Pages are named relative to the administrator area, and the returned text is the html the
    ''' browser now holds.
    ''' </summary>
    Private Function Go(ByVal page As String) As String
        Return Admin.Get("AdministratorApplication/" & page)
    End Function

    ''' <summary>
    ''' pairs alternates field names and values, for example ("TextBoxNomeStanza", room). Fields
    ''' turns them into the posted form. button may also be an "__EVENTTARGET=..." string, which
    ''' fires a LinkButton instead of a submit button.
    ''' </summary>
    Private Function Post(ByVal button As String, ByVal ParamArray pairs As String()) As String
        Return Admin.Post(button, Fields(pairs))
    End Function

    ''' <summary>
    ''' The username is also a mail address, so MailsTo can find the user's mails. For example,
    ''' "capo" with Tag 123 gives "capo123" followed by the fixed domain.
    ''' </summary>
    Private Function Name(ByVal who As String) As String
        Return who & Tag & "@prova.it"
    End Function

    Private Function NewRoom(ByVal what As String) As String
        ' The positional VALUES list must match the column count and order of Stanze. The room
        ' starts with description 'D', welcome 'B' and a NULL fifth column. The returned name is
        ' the same string that was bound to @p0.
        Behind.Execute("INSERT INTO Stanze VALUES (NULL, @p0, 'D', 'B', NULL)", what & " " & Tag)
        Return what & " " & Tag
    End Function

    ' A user (password "pw"), with a room also his membership in it.
    Private Function NewUser(ByVal who As String, Optional ByVal room As String = Nothing, Optional ByVal role As String = "User") As String
        ' Nome is set to who itself, which is why a later check expects "prima" as the Nome of a
        ' renamed user. The password 'pw' is stored unhashed, and a login with "pw" still works.
        Behind.Execute("INSERT INTO Utenti VALUES (NULL, @p0, 'pw', @p1, 'Aa', '06', '333', 'Ditta', 'Tecnico', 'n', NULL, 1)", Name(who), who)
        ' The membership starts with three zeros, which InRoom reads as "000" when it concatenates
        ' the right columns.
        If room IsNot Nothing Then Behind.Execute("INSERT INTO UtentiStanze VALUES (@p0, @p1, @p2, 0, 0, 0, 1)", Name(who), room, role)
        Return Name(who)
    End Function

    ' A mailing-list row, a news item, an event, a document and its archived version of the room, by the user.
    Private Shared Sub Content(ByVal room As String, ByVal user As String)
        ' Behind binds @p0 to the room and @p1 to the user. The mailing-list row lists the user
        ' first. The Documenti row names the user twice, as creator and as last reviser, and the
        ' archive row names the user as creator. This gives each table exactly one row for the
        ' rename checks in Moved.
        Behind.Execute("INSERT INTO UtentiMailingList VALUES (@p1, @p0, 0, 1); " &
            "INSERT INTO News VALUES (NULL, @p1, 't', 's', 'n', '2026-01-01', '', @p0, 0, 0, 0, 0, 0, 0); " &
            "INSERT INTO Eventi VALUES (NULL, 't', 'd', 'Privato', 'User', @p0, '2026-01-01', '09 00', '18 00'); " &
            "INSERT INTO Documenti VALUES (NULL, 'd', 'd', '.txt', NULL, @p0, NULL, NULL, @p1, NULL, '2026-01-01', @p1, NULL, NULL); " &
            "INSERT INTO ArchivioDocumenti VALUES (NULL, 'd', 'd', '.txt', @p0, '', '', @p1, NULL, '2026-01-01')", room, user)
    End Sub

    Private Shared Function Count(ByVal sql As String, ByVal ParamArray values As Object()) As Long
        Return CLng(Behind.Scalar("SELECT COUNT(*) FROM " & sql, values))
    End Function

    ' Whether the user is in the room once, with the role and the rights (Eventi, News, Documenti: "010").
    Private Shared Function InRoom(ByVal room As String, ByVal user As String, ByVal role As String, Optional ByVal rights As String = "___") As Boolean
        ' In SQLite, || binds tighter than LIKE, and LIKE tighter than AND. So the three right
        ' columns are joined first, for example 1, 1, 1 giving "111" for a room manager, and the
        ' result is matched against @p3. The default "___" matches any three characters, so the
        ' rights are ignored. The count must be exactly 1, so a duplicated membership also fails.
        Return Count("UtentiStanze WHERE Stanza = @p0 AND UsernameUtente = @p1 AND RuoloLorleNo = @p2 AND AbilitatoInserimentoEventi || " &
            "AbilitatoInserimentoNews || AbilitatoInserimentoDocumenti LIKE @p3", room, user, role, rights) = 1
    End Function

    Private Shared Function Value(ByVal sql As String, ByVal ParamArray values As Object()) As String
        Return Convert.ToString(Behind.Scalar("SELECT " & sql & " = @p0", values))
    End Function

    ' Each "Table.Column" holds the new value once and the old one no more.
    Private Shared Sub Moved(ByVal columns As String, ByVal old As String, ByVal [new] As String)
        ' Entries are separated by spaces, and each must hold exactly one dot.
        For Each column As String In columns.Split(" "c)
            ' "News.Stanza" becomes "News WHERE Stanza = @p0", which is the shape Count expects.
            Dim where As String = column.Replace(".", " WHERE ") & " = @p0"
            ' The column is the assertion message, so a failure names the table that kept the old
            ' value. Exactly one new row is required, which matches the single row Content seeds
            ' in each table.
            Assert.True(Count(where, old) = 0 AndAlso Count(where, [new]) = 1, column)
        Next
    End Sub

    Private Shared Function Mailed(ByVal address As String, ByVal text As String) As Boolean
        ' Passes if any captured mail to the address contains the text. Other mails to the same
        ' address do not matter.
        Return Behind.MailsTo(address).Any(Function(m) m.Contains(text))
    End Function

    ' The password of the welcome mail, when the mail links the password page without it and Utenti holds it only hashed.
    Private Shared Function MailedPassword(ByVal user As String) As String
        ' Takes the word characters after the password phrase in the first mail where the pattern
        ' matches. If no mail matches, FirstOrDefault gives Nothing.
        Dim password As String = Behind.MailsTo(user).Select(Function(m) Regex.Match(m, "La tua Password è: (\w+)<br/>").Groups(1).Value).FirstOrDefault(Function(p) p <> "")
        Dim stored As String = Value("Password FROM Utenti WHERE Username", user)
        ' In VB, Nothing <> "" is False, so a missing password fails this assertion instead of
        ' throwing, and AndAlso skips the Contains call. The stored hash is the failure message.
        Assert.True(password <> "" AndAlso Mailed(user, "ModifyPassword.aspx' >link") AndAlso Not Mailed(user, "?Password=") AndAlso Not stored.Contains(password), stored)
        Return password
    End Function

    ' The person form of CreateUsers and CreateUsersForRoom, with more fields.
    Private Shared Function Person(ByVal user As String, ByVal ParamArray more As String()) As String()
        ' The array alternates names and values, and "Consenso" "on" ticks the consent box. more
        ' is appended, so it must also come in name-value pairs, such as a room field or a
        ' permission box.
        Return {"TextBoxNome", "anna", "TextBoxCognome", "rossi", "TextBoxUsername", user, "TextBoxTelefono", "061234", "TextBoxCellulare", "3331234",
            "TextBoxAzienda", "Acme", "TextBoxRuoloAzienda", "Tecnico", "TextBoxNote", "-", "Consenso", "on"}.Concat(more).ToArray()
    End Function

    ' Fills CreateRoom's form, with a manager and a member when given, and asks for the room.
    Private Function RoomForm(ByVal room As String, Optional ByVal manager As String = Nothing, Optional ByVal member As String = Nothing) As String
        Go("CreateRoom.aspx")
        ' Button1 is posted before the fields are filled. Its response is the html that the
        ' manager list and the member boxes are read from.
        Post("Button1")
        If manager IsNot Nothing Then Admin.Pick("DropDownListResponsabileDellaStanza", manager)
        ' Finds the member's checkbox by searching the current html for the input whose value is
        ' the username, and takes its name. With no member, the field name "-" is posted with
        ' Nothing, so no box is ticked.
        Dim box As String = If(member Is Nothing, "-", Regex.Match(Admin.Html, "name=""([^""]+)"" value=""" & Regex.Escape(member) & """").Groups(1).Value)
        ' Returns the html of the next step, so callers can look for an error in it. A room is
        ' only confirmed when the caller then posts ButtonCreazioneDefinitiva.
        Return Post("ButtonCreaStanza", "TextBoxNomeStanza", room, "TextBoxDescrizioneStanza", "D", "TextBoxMessaggioBenvenuto", "B", box, member)
    End Function

    ' Walks a list's pages until one shows the text.
    Private Function Find(ByVal page As String, ByVal text As String) As String
        ' Tries pages 0 to 500 and stops at the first page that shows the text, or at the first
        ' page with no delete link, which is taken as past the last page. The html of the last
        ' page visited is returned either way, so callers must still check that the text is
        ' present.
        For n As Integer = 0 To 500
            If Go(page & "?Page=" & n).Contains(text) OrElse Not Admin.Html.Contains("ToDelete=") Then Exit For
        Next
        Return Admin.Html
    End Function

    ' Presses (past its confirm) the LinkButton in the html whose PostBackUrl matches the pattern, from the page the browser is on.
    Private Function Press(ByVal html As String, ByVal pattern As String) As String
        ' The html is decoded first because the postback arguments are html-encoded in the
        ' attributes. Group 1 is the control's event target and group 2 is its PostBackUrl.
        ' Posting straight to that URL skips the client-side confirm, which only runs in the
        ' page's script.
        Dim button As Match = Regex.Match(WebUtility.HtmlDecode(html), "WebForm_DoPostback\(""([^""]*)"",""[^""]*"",""(" & pattern & ")""")
        Return Admin.Post("__EVENTTARGET=" & button.Groups(1).Value, action:=button.Groups(2).Value)
    End Function

    <Fact>
    Public Sub CreatedUserIsMailedAPasswordThatLogsIn()
        Dim room As String = NewRoom("Utenti"), user As String = Name("nuovo")
        Go("CreateUsers.aspx")
        ' The role is picked before posting the form.
        Admin.Pick("DropDownListRuoloStanza", "User")
        ' CheckBoxListPermessiUtente$1 is News, the middle right, so the membership reads "010"
        ' below.
        Post("ButtonInserimentoUtente", Person(user, "DropDownListStanze", room, "CheckBoxListPermessiUtente$1", "News"))
        Assert.Contains("stato inserito", Post("ButtonInserimentoDefinitivo"))
        ' The new user must also be on the mailing list of the chosen room.
        Assert.True(InRoom(room, user, "User", "010") AndAlso Value("MailingListStanza FROM UtentiMailingList WHERE Username", user) = room)
        ' A separate Browser logs in, so the administrator's session in Admin is left untouched.
        Assert.Contains("Benvenuto " & user, New Browser().LogIn(user, MailedPassword(user)))
    End Sub

    <Fact>
    Public Sub RoomIsCreatedWithAnExistingManagerAndMembers()
        Dim manager As String = NewUser("capo"), member As String = NewUser("socio"), room As String = "Creata " & Tag
        ' Resetting the form keeps the administrator signed in.
        Go("CreateRoom.aspx")
        Post("Button1")
        Post("ButtonCancellazioneModulo")
        ' After the reset, the browser is still on CreateRoom, not on a login page.
        Assert.Equal("/AdministratorApplication/CreateRoom.aspx", Admin.Address.AbsolutePath)
        RoomForm(room, manager, member)
        Post("ButtonCreazioneDefinitiva")
        Assert.Equal(manager, Value("UsernameResponsabileStanza FROM Stanze WHERE NomeStanza", room))
        ' The chosen manager becomes AdministratorRoom with all three rights ("111"). The ticked
        ' member becomes a User with none ("000").
        Assert.True(InRoom(room, manager, "AdministratorRoom", "111") AndAlso InRoom(room, member, "User", "000"))
        ' Both the manager and the member must end up on the room's mailing list.
        Assert.Equal(2L, Count("UtentiMailingList WHERE MailingListStanza = @p0", room))
        ' The manager left at the list's first entry, and also ticked among the members, is the manager only.
        Go("CreateRoom.aspx")
        ' Reads the value of the first option in the manager list. This is the user who becomes
        ' manager when nothing is picked.
        Dim first As String = Regex.Match(Post("Button1"), "DropDownListResponsabileDellaStanza""[^>]*>\s*<option[^>]*value=""([^""]*)""").Groups(1).Value
        ' No manager is picked, and that same first user is ticked as a member.
        RoomForm("Seconda " & Tag, Nothing, first)
        Post("ButtonCreazioneDefinitiva")
        Assert.Equal(first, Value("UsernameResponsabileStanza FROM Stanze WHERE NomeStanza", "Seconda " & Tag))
        ' A single membership row shows that the user is not added a second time as a plain
        ' member.
        Assert.True(InRoom("Seconda " & Tag, first, "AdministratorRoom", "111") AndAlso Count("UtentiStanze WHERE Stanza = @p0", "Seconda " & Tag) = 1)
        Assert.Equal(1L, Count("UtentiMailingList WHERE MailingListStanza = @p0", "Seconda " & Tag))
        ' The second room and its rows are removed here.
        Behind.Execute("DELETE FROM UtentiStanze WHERE Stanza = @p0; DELETE FROM UtentiMailingList WHERE MailingListStanza = @p0; DELETE FROM Stanze WHERE NomeStanza = @p0", "Seconda " & Tag)
    End Sub

    <Fact>
    Public Sub RoomWithANewManagerIsThenFilledWithMembers()
        Dim member As String = NewUser("socio", NewRoom("Origine")), manager As String = Name("capo"), room As String = "Nuova " & Tag
        RoomForm(room)
        Post("ButtonCreaNuoviUtenti")
        Post("ButtonInserimentoUtente", Person(manager))
        ' The confirm page redirects through a script of the form location.href = " url ". The
        ' regex takes the URL between the spaces, and Go opens it inside the administrator area.
        Go(Regex.Match(Post("ButtonInserimentoDefinitivo"), "location\.href = "" ([^""]+) """).Groups(1).Value)
        Admin.Pick("DropDownListUtente", member)
        ' $0 is Eventi, the first right, so the member's rights read "100".
        Post("ButtonInsertUser", "CheckBoxListPermessiUtente$0", "Eventi")
        Assert.Equal(manager, Value("UsernameResponsabileStanza FROM Stanze WHERE NomeStanza", room))
        Assert.True(InRoom(room, manager, "AdministratorRoom", "111") AndAlso InRoom(room, member, "User", "100"))
        Assert.True(Mailed(member, "Sei stato inserito nella Stanza " & room))
        ' The new manager received a generated password by mail, and that password must log in.
        Assert.Contains("Benvenuto " & manager, New Browser().LogIn(manager, MailedPassword(manager)))
    End Sub

    <Fact>
    Public Sub SkippingTheNewManagerLeadsToTheMembersPageOfTheRoom()
        Dim member As String = NewUser("socio", NewRoom("Origine")), room As String = "Saltata " & Tag
        RoomForm(room)
        Post("ButtonCreaNuoviUtenti")
        ' Button2 skips creating a new manager and leads straight to the page for adding members
        ' to the room.
        Post("Button2")
        Admin.Pick("DropDownListUtente", member)
        Post("ButtonInsertUser")
        Assert.True(InRoom(room, member, "User"))
    End Sub

    <Fact>
    Public Sub ExistingUserIsAddedToARoomWithHisRights()
        Dim room As String = NewRoom("Aggiunta"), user As String = NewUser("ospite", NewRoom("Casa"))
        Go("CreatePlainUserForRoom.aspx")
        Admin.Pick("DropDownListStanze", room)
        ' The first ButtonInsertUser only moves from choosing the room to choosing the user.
        Post("ButtonInsertUser")
        ' $2 is Documenti, the last right, which gives "001".
        Post("ButtonInsertUser", "DropDownListUtente", user, "CheckBoxListPermessiUtente$2", "Documenti")
        Assert.True(InRoom(room, user, "User", "001") AndAlso Mailed(user, "Sei abilitato all'inserimento di Documenti nella Stanza " & room))
        ' On either page, the user prompt left chosen adds no one.
        Go("CreatePlainUserForPlainRoom.aspx?Stanza=" & WebUtility.UrlEncode(room))
        Admin.Pick("DropDownListUtente", user)
        ' Picking the prompt after a real user checks that the last choice counts.
        Admin.Pick("DropDownListUtente", "Seleziona un Utente")
        Post("ButtonInsertUser")
        ' No membership may exist whose username is the prompt's text.
        Assert.Equal(0L, Count("UtentiStanze WHERE UsernameUtente = 'Seleziona un Utente'"))
    End Sub

    <Fact>
    Public Sub RoomsArePagedWithTheirMembersAndDeletedWithANotice()
        ' Six more rooms are seeded so the list has a second page to move to.
        Dim rooms As String() = Enumerable.Range(1, 6).Select(Function(i) NewRoom("Elenco" & i)).ToArray(), room As String = rooms(0)
        Dim member As String = NewUser("abitante", room)
        Content(room, member)
        Go("ListRoom.aspx")
        ' btnNext moves to Page=1 and Linkbutton2 returns to Page=0, as the next assertions check.
        Admin.Post("__EVENTTARGET=btnNext")
        Assert.Equal("?Page=1", Admin.Address.Query)
        Admin.Post("__EVENTTARGET=Linkbutton2")
        Assert.Equal("?Page=0", Admin.Address.Query)
        ' The room name holds a space, which UrlEncode turns into "+". Regex.Escape then makes
        ' that "+" literal. For example, "Elenco1 123" is matched as Elenco1\+123.
        Dim remove As String = "ListRoom\.aspx\?IDRoomToDelete=\d+&NomeStanza=" & Regex.Escape(WebUtility.UrlEncode(room))
        ' A room that could not be deleted keeps its members and lists, and no one is told it is gone.
        Behind.Execute("CREATE TRIGGER Ferma BEFORE DELETE ON Stanze BEGIN SELECT RAISE(ABORT, 'ferma'); END")
        Press(Find("ListRoom.aspx", member), remove)
        ' The trigger is dropped before any assertion runs, so a failing check cannot leave later
        ' deletions blocked.
        Behind.Execute("DROP TRIGGER Ferma")
        ' 3 is one Stanze row, one membership from NewUser and one mailing-list row from Content.
        Assert.Equal(3L, Count("Stanze WHERE NomeStanza = @p0", room) + Count("UtentiStanze WHERE Stanza = @p0", room) + Count("UtentiMailingList WHERE MailingListStanza = @p0", room))
        Assert.DoesNotContain(Behind.MailsTo("MailingListPubblica@LorleNo.example"), Function(m) m.Contains("La Stanza " & room & " ed i relativi"))
        Press(Find("ListRoom.aspx", member), remove)
        Assert.Equal(0L, Count("Stanze WHERE NomeStanza = @p0", room) + Count("UtentiStanze WHERE Stanza = @p0", room) + Count("UtentiMailingList WHERE MailingListStanza = @p0", room))
        ' The notice goes to the public list and names the removed member.
        Assert.Contains(Behind.MailsTo("MailingListPubblica@LorleNo.example"), Function(m) m.Contains("La Stanza " & room & " ed i relativi Ruoli sono stati cancellati") AndAlso m.Contains(member))
        ' In LIKE, "_" matches one character, so this clears Elenco1 to Elenco6 of this Tag. Room
        ' 1 is already gone.
        Behind.Execute("DELETE FROM Stanze WHERE NomeStanza LIKE @p0", "Elenco_ " & Tag)
    End Sub

    <Fact>
    Public Sub RenamedRoomReachesEveryTableThatHoldsItsName()
        Dim room As String = NewRoom("Vecchia"), renamed As String = "Rinominata " & Tag, user As String = NewUser("inquilino", room)
        Content(room, user)
        Go("RenameRoom.aspx")
        Admin.Pick("DropDownListStanze", room)
        Post("Button1", "TextBoxNuovoNomeStanza", renamed, "TextBoxDescrizioneStanza", "Nuova", "TextBoxMessaggioBenvenuto", "Ciao")
        ' Content gave each of these seven columns exactly one row with the old name.
        Moved("Stanze.NomeStanza UtentiStanze.Stanza UtentiMailingList.MailingListStanza News.Stanza Eventi.Stanza Documenti.StanzaRelativaAlDocumento ArchivioDocumenti.StanzaRelativaAlDocumento", room, renamed)
        ' The description and welcome message are replaced along with the name.
        Assert.Equal("Nuova Ciao", Value("DescrizioneStanza || ' ' || MessaggioBenvenutoStanza FROM Stanze WHERE NomeStanza", renamed))
        Assert.True(Mailed(user, "Il nuovo nome è " & renamed))
    End Sub

    <Fact>
    Public Sub RoomAdministratorIsRevokedAndAppointedAndUsersRightsChangedAndRemoved()
        Dim room As String = NewRoom("Gestita"), boss As String = NewUser("capo", room, "AdministratorRoom"), member As String = NewUser("socio", room)
        Go("Room.aspx")
        ' Button1 lists the room's members that have the chosen role, here the room
        ' administrators.
        Post("Button1", "DropDownListStanze", room, "DropDownListRuoloStanza", "AdministratorRoom")
        ' Presses the revoke link of the current administrator.
        Press(Admin.Html, "GestAdminRoom\.aspx\?IDUtenteToDelete=[^""]*")
        ' Asking to appoint with no user chosen only raises an alert.
        Assert.Contains("alert('Seleziona un Utente')", Post("ButtonInsertAdmin"))
        ' The refused request must not have added a membership with an empty username.
        Assert.Equal(0L, Count("UtentiStanze WHERE UsernameUtente = '' AND Stanza = @p0", room))
        Post("ButtonInsertAdmin", "radiobuttonlistUtenti", member)
        Assert.Equal(member, Value("UsernameResponsabileStanza FROM Stanze WHERE NomeStanza", room))
        ' The roles swap: the member becomes manager with "111", and the former manager stays as a
        ' User with no rights.
        Assert.True(InRoom(room, member, "AdministratorRoom", "111") AndAlso InRoom(room, boss, "User", "000"))
        Assert.True(Mailed(boss, "Non sei più il Responsabile della Stanza " & room) AndAlso Mailed(member, "ti è stato assegnato il ruolo di Responsabile della Stanza " & room))
        Go("Room.aspx")
        Post("Button1", "DropDownListStanze", room, "DropDownListRuoloStanza", "User")
        Admin.Pick("DropDownListUtente", boss)
        ' LinkButton2 saves the ticked rights of the user picked above. $1 is News, which gives
        ' "010".
        Post("__EVENTTARGET=LinkButton2", "CheckBoxListPermessiUtente$1", "News")
        Assert.True(InRoom(room, boss, "User", "010") AndAlso Mailed(boss, "Sei abilitato all'inserimento di News nella Stanza " & room))
        ' LinkButton1 removes the same picked user from the room.
        Post("__EVENTTARGET=LinkButton1")
        Assert.True(Not InRoom(room, boss, "User") AndAlso Mailed(boss, "Non sei più Utente della Stanza " & room))
    End Sub

    <Fact>
    Public Sub UsersAreListedWithRolesOnlineStateAndLastLoginAndDeleted()
        Dim room As String = NewRoom("Elenco utenti"), user As String = NewUser("iscritto", room)
        ' A login from another browser makes the user show as online and gives him a last login.
        Call New Browser().LogIn(user, "pw")
        ' Requesting the delete URL with GET must not delete. The entry is still found below, and
        ' the rows only disappear after the postback is pressed.
        Go("ListUser.aspx?IDUtenteToDelete=" & WebUtility.UrlEncode(user))
        ' Takes the text from the last <h3> before "(user)" up to that user's delete link, so the
        ' checks read one entry only. Singleline lets "." cross line breaks.
        Dim entry As String = WebUtility.HtmlDecode(Regex.Match(Find("ListUser.aspx", "(" & user & ")"),
            "<h3>((?!<h3>).)*\(" & Regex.Escape(user) & "\).*?IDUtenteToDelete=[^']*'", RegexOptions.Singleline).Value)
        Assert.Contains("L'Utente è Online", entry)
        Assert.Contains("fa parte delle seguenti Stanze</b><br/>" & room, entry)
        Assert.Contains("L'ultimo ingresso è avvenuto il", entry)
        Press(entry, "ListUser\.aspx\?IDUtenteToDelete=[^""]*")
        Assert.Equal(0L, Count("Utenti WHERE Username = @p0", user) + Count("UtentiStanze WHERE UsernameUtente = @p0", user))
        Assert.True(Mailed(user, "Sei stato cancellato da LorleNo"))
    End Sub

    <Fact>
    Public Sub ModifiedUsernameReachesEveryTableAndTheUserIsMailed()
        Dim room As String = NewRoom("Modifiche"), old As String = NewUser("prima", room), renamed As String = Name("dopo")
        Behind.Execute("UPDATE Stanze SET UsernameResponsabileStanza = @p0 WHERE NomeStanza = @p1", old, room)
        ' The note already holds an html entity, and it must come back byte for byte after the
        ' update.
        Behind.Execute("UPDATE Utenti SET Note = 'Rossi &amp; C.' WHERE Username = @p0", old)
        Content(room, old)
        ' A document of the user that another revised last, and one of another that the user revised last.
        Dim other As String = Name("altro")
        ' The first row has the user as creator and the other as last reviser. The second row has
        ' the reverse. Content's row has the user in both columns.
        Behind.Execute("INSERT INTO Documenti VALUES (NULL, 'd', 'd', '.txt', NULL, @p0, NULL, NULL, @p1, NULL, '2026-01-01', @p2, NULL, NULL); " &
            "INSERT INTO Documenti VALUES (NULL, 'd', 'd', '.txt', NULL, @p0, NULL, NULL, @p2, NULL, '2026-01-01', @p1, NULL, NULL)", room, old, other)
        Go("ModifyUser.aspx")
        Admin.Pick("DropDownListUtente", old)
        ' The spaces around the new username must be trimmed, because Moved looks for the exact
        ' renamed string.
        Post("ButtonModificaUtente", "TextBoxUsername", " " & renamed & " ", "TextBoxAzienda", "Nuova Srl")
        Moved("Utenti.Username UtentiStanze.UsernameUtente UtentiMailingList.Username Stanze.UsernameResponsabileStanza News.Autore " &
            "ArchivioDocumenti.UsernameCreatoreDocumento", old, renamed)
        ' The old username must be gone from both document columns.
        Assert.Equal(0L, Count("Documenti WHERE UsernameCreatoreDocumento = @p0 OR UsernameUltimoRevisore = @p0", old))
        ' Each combination of new creator and reviser must appear exactly once, so every column
        ' was renamed on its own.
        For Each pair As String() In {New String() {renamed, renamed}, New String() {renamed, other}, New String() {other, renamed}}
            Assert.Equal(1L, Count("Documenti WHERE UsernameCreatoreDocumento = @p0 AND UsernameUltimoRevisore = @p1", pair(0), pair(1)))
        Next
        ' Nome stays unchanged, Azienda takes the new value, and Note keeps its entity as stored.
        Assert.Equal("prima Nuova Srl Rossi &amp; C.", Value("Nome || ' ' || Azienda || ' ' || Note FROM Utenti WHERE Username", renamed))
        Assert.True(Mailed(renamed, "La nuova Username è " & renamed))
    End Sub

    <Fact>
    Public Sub TakenNamesSecondMembershipsAndTheApplicationAdministratorAreRefused()
        Dim room As String = NewRoom("Presa"), other As String = NewRoom("Altrove"), user As String = NewUser("doppio", other)
        ' The user now belongs to both rooms, so adding him to either one again must be refused.
        Behind.Execute("INSERT INTO UtentiStanze VALUES (@p0, @p1, 'User', 0, 0, 0, 1)", user, room)
        Go("CreateUsers.aspx")
        Admin.Pick("DropDownListRuoloStanza", "User")
        Post("ButtonInserimentoUtente", Person(user, "DropDownListStanze", room))
        Assert.Contains("Esiste già un Utente con questo Username", Post("ButtonInserimentoDefinitivo"))
        ' Creating a room with a name that already exists is refused at the form step.
        Assert.Contains("Esiste già una Stanza con questo nome", RoomForm(room))
        Go("RenameRoom.aspx")
        Admin.Pick("DropDownListStanze", other)
        Assert.Contains("Esiste già una Stanza con questo nome", Post("Button1", "TextBoxNuovoNomeStanza", room))
        Go("CreatePlainUserForRoom.aspx")
        Admin.Pick("DropDownListStanze", room)
        Assert.Contains("già stato inserito", Post("ButtonInsertUser", "DropDownListUtente", user))
        Go("CreatePlainUserForPlainRoom.aspx?Stanza=" & WebUtility.UrlEncode(room))
        Admin.Pick("DropDownListUtente", user)
        Assert.Contains("già stato inserito", Post("ButtonInsertUser"))
        RoomForm("Doppia " & Tag)
        Post("ButtonCreaNuoviUtenti")
        ' The spaces around a taken username must not hide that it is taken.
        Post("ButtonInserimentoUtente", Person(" " & user & " "))
        Assert.Contains("Esiste già un Utente con questo Username", Post("ButtonInserimentoDefinitivo"))
        ' The alert's apostrophe is escaped for the script, so the check looks for the backslash
        ' too.
        Assert.Contains("Non è possibile cancellare l\'Amministratore", Press(Find("ListUser.aspx", "(admin)"), "ListUser\.aspx\?IDUtenteToDelete=admin"))
        ' Both the administrator and the user must still exist after the refusals.
        Assert.Equal(2L, Count("Utenti WHERE Username IN ('admin', @p0)", user))
        ' The user's single membership and the other room are unchanged.
        Assert.True(InRoom(room, user, "User") AndAlso Count("Stanze WHERE NomeStanza = @p0", other) = 1)
    End Sub
End Class
