Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports Microsoft.Data.Sqlite

' Starts the site once for all tests through the README's start command (on a fresh data folder),
' waits until it answers, and stops it at the end. A site that already answers is used as it is.
Public Class SiteFixture
    Implements IDisposable

    Public Const Url As String = "http://127.0.0.1:8080/"
    Public Const Data As String = "/var/lib/lorleno/"
    Private ReadOnly _process As Process

    Public Sub New()
        If Answers() Then Return
        Dim root As String = Environment.CurrentDirectory
        Do Until File.Exists(Path.Combine(root, "start.sh"))
            root = Path.GetDirectoryName(root)
        Loop
        Dim info As New ProcessStartInfo("bash", Path.Combine(root, "start.sh")) With {.UseShellExecute = False}
        info.Environment("LORLENO_FRESH") = "1"
        _process = Process.Start(info)
        Dim deadline As DateTime = DateTime.Now.AddMinutes(5)
        Do Until Answers()
            If DateTime.Now > deadline OrElse _process.HasExited Then Throw New Exception("the site did not start")
            Threading.Thread.Sleep(1000)
        Loop
    End Sub

    Private Shared Function Answers() As Boolean
        Using client As New HttpClient()
            Try
                Return client.GetAsync(Url & "GenericError.aspx").Result.IsSuccessStatusCode
            Catch
                Return False
            End Try
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _process Is Nothing Then Return
        _process.Kill(True)
        _process.WaitForExit()
    End Sub
End Class

<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

' One browser: keeps its cookies, GETs pages and posts Web Forms forms back.
Public Class Browser
    Private ReadOnly _client As HttpClient
    Public Html As String
    Public Address As Uri
    Public Reply As HttpResponseMessage

    Public Sub New()
        _client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    End Sub

    Public Function [Get](ByVal page As String) As String
        Dim sent As New Uri(New Uri(SiteFixture.Url), page)
        Return Take(_client.GetAsync(sent).Result, sent)
    End Function

    ' Posts the page's form back with its current fields, the given ones changed (Nothing drops one), and the
    ' given button (a name, or for a LinkButton "__EVENTTARGET=name"). With a file field the form goes multipart,
    ' the file part always there (empty without bytes) and typed; Reply keeps the answer (headers, bytes). A button
    ' with a PostBackUrl posts to that URL (action) instead of the form's action.
    Public Function Post(ByVal button As String, Optional ByVal fields As Dictionary(Of String, String) = Nothing, _
            Optional ByVal fileField As String = Nothing, Optional ByVal fileName As String = "", Optional ByVal fileBytes As Byte() = Nothing, _
            Optional ByVal fileType As String = "application/octet-stream", Optional ByVal action As String = Nothing) As String
        Dim values As Dictionary(Of String, String) = FormFields()
        If button.StartsWith("__EVENTTARGET=") Then
            values("__EVENTTARGET") = button.Substring(14)
        ElseIf button <> "" Then
            values(button) = "x"
        End If
        If fields IsNot Nothing Then
            For Each pair In fields
                If pair.Value Is Nothing Then values.Remove(pair.Key) Else values(pair.Key) = pair.Value
            Next
        End If
        If action Is Nothing Then action = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value)
        Dim target As New Uri(Address, action)
        If fileField Is Nothing Then
            Return Take(_client.PostAsync(target, New FormUrlEncodedContent(values)).Result, target, True)
        End If
        Dim content As New MultipartFormDataContent()
        For Each pair In values
            content.Add(New StringContent(pair.Value), pair.Key)
        Next
        Dim part As New ByteArrayContent(If(fileBytes, New Byte() {}))
        part.Headers.ContentType = New Headers.MediaTypeHeaderValue(fileType)
        part.Headers.ContentDisposition = New Headers.ContentDispositionHeaderValue("form-data") With {.Name = """" & fileField & """", .FileName = """" & fileName & """"}
        content.Add(part)
        Return Take(_client.PostAsync(target, content).Result, target, True)
    End Function

    ' Chooses a value in a control that posts back on change.
    Public Function Pick(ByVal control As String, ByVal value As String) As String
        Return Post("__EVENTTARGET=" & control, Fields(control, value))
    End Function

    ' The postback target ("__EVENTTARGET=...") of the first control named like `control` after the text `near`.
    Public Function Target(ByVal near As String, ByVal control As String) As String
        Return "__EVENTTARGET=" & Regex.Match(Html, Regex.Escape(near) & ".*?__doPostBack\(&#39;([^&]*" & control & ")&#39;", RegexOptions.Singleline).Groups(1).Value
    End Function

    ' Opens a search page and searches by one box (the search is an image button).
    Public Function Search(ByVal page As String, ByVal box As String, ByVal text As String) As String
        [Get](page)
        Return Post("", Fields(box, text, "ImageButtonSearch.x", "1", "ImageButtonSearch.y", "1"))
    End Function

    ' Signs in through the login page (root default.aspx).
    Public Function LogIn(ByVal username As String, ByVal password As String) As String
        [Get]("default.aspx")
        Return Post("ButtonLogin", Fields("TextBoxUsername", username, "TextBoxPassword", password))
    End Function

    Public Function GetBytes(ByVal page As String) As Byte()
        Return _client.GetByteArrayAsync(New Uri(Address, page)).Result
    End Function

    ' The form's fields as a browser would send them: hidden and text inputs, ticked boxes, the
    ' chosen option of each list.
    Public Function FormFields() As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim name As String = Attribute(input.Value, "name")
            Dim type As String = Attribute(input.Value, "type").ToLower()
            If name = "" OrElse type = "submit" OrElse type = "image" OrElse type = "file" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not input.Value.Contains("checked") Then Continue For
            values(name) = If(type = "checkbox" AndAlso Attribute(input.Value, "value") = "", "on", Attribute(input.Value, "value"))
        Next
        For Each area As Match In Regex.Matches(Html, "<textarea[^>]*name=""([^""]*)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            values(WebUtility.HtmlDecode(area.Groups(1).Value)) = WebUtility.HtmlDecode(area.Groups(2).Value.TrimStart(ChrW(13), ChrW(10)))
        Next
        For Each list As Match In Regex.Matches(Html, "<select[^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim chosen As Match = Regex.Match(list.Groups(2).Value, "<option[^>]*selected[^>]*>")
            If Not chosen.Success Then chosen = Regex.Match(list.Groups(2).Value, "<option[^>]*>")
            If chosen.Success Then values(WebUtility.HtmlDecode(list.Groups(1).Value)) = Attribute(chosen.Value, "value")
        Next
        Return values
    End Function

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(tag, "\s" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ' Mono 6.8 now and then re-raises, on a later request of the same worker thread, the thread abort that an
    ' earlier Response.End used, and that request lands on GenericError.aspx. A page reached by GET (asked for,
    ' or after a redirect) that lands there is fetched once more; a POST that fails is not repeated.
    Private Function Take(ByVal response As HttpResponseMessage, ByVal sent As Uri, Optional ByVal posted As Boolean = False, _
            Optional ByVal again As Boolean = True) As String
        Reply = response
        Address = response.RequestMessage.RequestUri
        Html = response.Content.ReadAsStringAsync().Result
        Dim failed As String = Regex.Match(Address.Query, "aspxerrorpath=([^&]*)").Groups(1).Value
        If again AndAlso failed <> "" AndAlso Not (posted AndAlso failed = sent.AbsolutePath) Then
            Return Take(_client.GetAsync(If(posted, New Uri(sent, failed), sent)).Result, sent, False, False)
        End If
        Return Html
    End Function
End Class

' What the tests read behind the site: the database file and the mails the SMTP stand-in kept; and form makings.
Public Module Behind
    ' Runs SQL on the database file; the values are bound as @p0, @p1, ...
    Public Function Scalar(ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Using connection As New SqliteConnection("Data Source=" & SiteFixture.Data & "LorleNo.db")
            connection.Open()
            Using command As New SqliteCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Execute(ByVal sql As String, ByVal ParamArray values As Object())
        Scalar(sql, values)
    End Sub

    ' The mails to an address: the SMTP stand-in records every recipient (Bcc too) in X-RcptTo.
    Public Function MailsTo(ByVal address As String) As List(Of String)
        Dim found As New List(Of String)
        For Each file As String In Directory.GetFiles(SiteFixture.Data & "Maildir/new")
            Dim text As String = IO.File.ReadAllText(file)
            If Regex.IsMatch(text, "^X-RcptTo:.*" & Regex.Escape(address), RegexOptions.Multiline Or RegexOptions.IgnoreCase) Then found.Add(text)
        Next
        Return found
    End Function

    ' A form's fields from name, value pairs.
    Public Function Fields(ByVal ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 2 Step 2
            values(pairs(i)) = pairs(i + 1)
        Next
        Return values
    End Function

    ' A 1x1 GIF image.
    Public ReadOnly Gif As Byte() = Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==")
End Module
