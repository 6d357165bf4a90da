' Stands in for SQL Server: turns the T-SQL that the site sends into SQLite's dialect.
Imports System.Text

''' <summary>One lexical token: w word or [name], s 'string', n number, p @name, o operator, " " blank or comment.</summary>
Public Class Tok
    Public Kind As Char
    Public Text As String

    Public Sub New(kind As Char, text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub

    ''' <summary>A word without its brackets, lower-case.</summary>
    Public ReadOnly Property Name As String
        Get
            If Kind <> "w"c Then Return ""
            Dim t = Text
            If t.StartsWith("[") Then t = t.Substring(1, t.Length - 2).Replace("]]", "]")
            If t.StartsWith("""") Then t = t.Substring(1, t.Length - 2)
            Return t.ToLowerInvariant()
        End Get
    End Property

    Public Function [Is](op As String) As Boolean
        Return Kind = "o"c AndAlso Text = op
    End Function
End Class

Public Module TSql
    Public Function Lex(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = sql.Length
        While i < n
            Dim c = sql(i), nx = If(i + 1 < n, sql(i + 1), ChrW(0)), j = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < n AndAlso Char.IsWhiteSpace(sql(j)) : j += 1 : End While
                r.Add(New Tok(" "c, sql.Substring(i, j - i)))
            ElseIf c = "-"c AndAlso nx = "-"c Then
                j = sql.IndexOf(ChrW(10), i) : If j < 0 Then j = n
                r.Add(New Tok(" "c, " "))
            ElseIf c = "/"c AndAlso nx = "*"c Then
                j = sql.IndexOf("*/", i + 2) : j = If(j < 0, n, j + 2)
                r.Add(New Tok(" "c, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                Dim s = If(c = "'"c, i, i + 1)
                j = s + 1
                Do
                    While j < n AndAlso sql(j) <> "'"c : j += 1 : End While
                    If j + 1 < n AndAlso sql(j + 1) = "'"c Then j += 2 Else Exit Do
                Loop
                j = Math.Min(j + 1, n)
                r.Add(New Tok("s"c, sql.Substring(s, j - s)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                Do
                    While j < n AndAlso sql(j) <> close : j += 1 : End While
                    If j + 1 < n AndAlso sql(j + 1) = close Then j += 2 Else Exit Do
                Loop
                j = Math.Min(j + 1, n)
                r.Add(New Tok("w"c, sql.Substring(i, j - i)))
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_@#$".Contains(sql(j))) : j += 1 : End While
                r.Add(New Tok(If(c = "@"c, "p"c, "w"c), sql.Substring(i, j - i)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "."c OrElse
                    ((sql(j) = "+"c OrElse sql(j) = "-"c) AndAlso "eE".Contains(sql(j - 1)) AndAlso Not sql.Substring(i, 2).Equals("0x", StringComparison.OrdinalIgnoreCase))) : j += 1 : End While
                r.Add(New Tok("n"c, sql.Substring(i, j - i)))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If {"<>", "<=", ">=", "!=", "||", "!<", "!>"}.Contains(two) Then j = i + 2
                r.Add(New Tok("o"c, sql.Substring(i, j - i)))
            End If
            i = j
        End While
        Return r
    End Function

    ''' <summary>Splits a batch into statements at the semicolons outside parentheses.</summary>
    Public Function Statements(toks As List(Of Tok)) As List(Of List(Of Tok))
        ' Statements that follow one another without a semicolon stay one statement here, though
        ' T-SQL lets the semicolon be left out.
        Dim r As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0
        For Each t In toks.Concat({New Tok("o"c, ";")})
            If t.Is("(") Then depth += 1
            If t.Is(")") Then depth -= 1
            If t.Is(";") AndAlso depth <= 0 Then
                Dim start = cur.FindIndex(Function(x) x.Kind <> " "c)
                If start >= 0 Then r.Add(cur.GetRange(start, cur.Count - start))
                cur = New List(Of Tok)()
            Else
                cur.Add(t)
            End If
        Next
        Return r
    End Function

    ''' <summary>Index of the next token that is not blank, going in direction dir; -1 or Count at the ends.</summary>
    Public Function Skip(st As List(Of Tok), i As Integer, dir As Integer) As Integer
        While i >= 0 AndAlso i < st.Count AndAlso st(i).Kind = " "c : i += dir : End While
        Return i
    End Function

    Private Function At(st As List(Of Tok), i As Integer) As Tok
        Return If(i >= 0 AndAlso i < st.Count, st(i), New Tok(" "c, ""))
    End Function

    ''' <summary>
    ''' The SQLite text of one statement. Rewrites TOP n, + between strings, COLLATE names, dbo.,
    ''' SCOPE_IDENTITY()/@@IDENTITY/@@ROWCOUNT, ISNULL( and IDENTITY keys in CREATE TABLE; puts
    ''' parameter names in lower case and collects them in used.
    ''' </summary>
    Public Function Rewrite(st As List(Of Tok), textCol As Func(Of String, String, Integer),
                            vars As IDictionary(Of String, Object), used As HashSet(Of String)) As String
        If At(st, 0).Name = "create" AndAlso At(st, Skip(st, 1, 1)).Name = "table" Then st = Lex(CreateTable(st))
        Dim sb As New StringBuilder(), depth = 0, limit As String = Nothing, i = 0
        While i < st.Count
            Dim t = st(i), nm = t.Name, text = t.Text
            If t.Is("(") Then depth += 1
            If t.Is(")") Then depth -= 1
            Select Case t.Kind
                Case "w"c
                    Dim j = Skip(st, i + 1, 1)
                    Dim before = At(st, Skip(st, i - 1, -1)).Name
                    If nm = "top" AndAlso depth = 0 AndAlso (before = "select" OrElse before = "distinct" OrElse before = "all") Then
                        If At(st, j).Is("(") Then j = Skip(st, j + 1, 1)
                        limit = At(st, j).Text.ToLowerInvariant()
                        If vars.ContainsKey(limit) Then used.Add(limit)
                        j = Skip(st, j + 1, 1)
                        If At(st, j).Is(")") Then j = Skip(st, j + 1, 1)
                        ' PERCENT is dropped, so TOP 10 PERCENT gives at most 10 rows instead of a
                        ' tenth of the rows as in SQL Server.
                        If At(st, j).Name = "percent" Then j += 1
                        i = j : sb.Append(" ") : Continue While
                    ElseIf nm = "collate" Then
                        ' Only case sensitivity is kept from the collation name: a name containing
                        ' _cs maps to BINARY and any other to NOCASE, so its accent and width
                        ' settings are lost.
                        sb.Append("COLLATE ").Append(If(At(st, j).Name.Contains("_cs"), "BINARY", "NOCASE"))
                        i = j + 1 : Continue While
                    ElseIf nm = "dbo" AndAlso At(st, j).Is(".") Then
                        i = j + 1 : Continue While
                    ElseIf nm = "scope_identity" Then
                        text = "last_insert_rowid"
                    ElseIf nm = "isnull" AndAlso At(st, j).Is("(") Then
                        text = "ifnull"
                    End If
                Case "p"c
                    Dim key = text.ToLowerInvariant()
                    If key = "@@identity" Then
                        text = "last_insert_rowid()"
                    ElseIf key = "@@rowcount" Then
                        text = "changes()"
                    ElseIf Not vars.ContainsKey(key) Then
                        Throw New SqlFail(137, "Must declare the scalar variable """ & text & """.")
                    Else
                        used.Add(key) : text = key
                    End If
                Case "o"c
                    If text = "+" Then
                        ' string + string concatenates; a number on either side makes it an addition
                        Dim l = Side(st, i, -1, textCol, vars), r = Side(st, i, 1, textCol, vars)
                        ' Operand types are guessed from the neighbouring token alone. In ('a') +
                        ' ('b') both neighbours are parentheses, so Side gives 0 and 0 and the +
                        ' stays. SQLite then adds the values numerically, whereas SQL Server would
                        ' concatenate them.
                        If Math.Max(l, r) = 1 AndAlso Math.Min(l, r) >= 0 Then text = "||"
                    End If
            End Select
            sb.Append(text)
            i += 1
        End While
        If limit IsNot Nothing Then sb.Append(" LIMIT ").Append(limit)
        Return sb.ToString()
    End Function

    ''' <summary>What the operand beside a + is (dir -1 left, +1 right): 1 a string, -1 a number, 0 not known.</summary>
    Private Function Side(st As List(Of Tok), i As Integer, dir As Integer,
                          textCol As Func(Of String, String, Integer), vars As IDictionary(Of String, Object)) As Integer
        Dim j = Skip(st, i + dir, dir), t = At(st, j)
        Select Case t.Kind
            Case "s"c : Return 1
            Case "n"c : Return -1
            Case "p"c
                Dim v As Object = Nothing
                If Not vars.TryGetValue(t.Text.ToLowerInvariant(), v) OrElse v Is Nothing Then Return 0
                Return If(TypeOf v Is String, 1, -1)
            Case "w"c
                Dim table = "", col = t.Name, k = Skip(st, j + dir, dir)
                If At(st, k).Is(".") Then
                    Dim other = At(st, Skip(st, k + dir, dir)).Name
                    If dir < 0 Then table = other Else table = col : col = other
                End If
                Return textCol(table, col)
        End Select
        Return 0
    End Function

    ''' <summary>CREATE TABLE for SQLite: IDENTITY keys become INTEGER PRIMARY KEY AUTOINCREMENT,
    ''' (max) sizes go, text columns compare without case (COLLATE NOCASE).</summary>
    Private Function CreateTable(st As List(Of Tok)) As String
        st = st.Where(Function(t) t.Name <> "clustered" AndAlso t.Name <> "nonclustered").ToList()
        Dim open = st.FindIndex(Function(t) t.Is("("))
        Dim sb As New StringBuilder(String.Concat(st.Take(open + 1).Select(Function(t) t.Text)))
        Dim depth = 0, cols As New List(Of List(Of Tok)) From {New List(Of Tok)}
        For i = open + 1 To st.Count - 1
            Dim t = st(i)
            If t.Is("(") Then depth += 1
            If t.Is(")") Then depth -= 1
            If depth < 0 Then Exit For
            If t.Is(",") AndAlso depth = 0 Then cols.Add(New List(Of Tok)) Else If t.Kind <> " "c Then cols.Last().Add(t)
        Next
        ' the IDENTITY column becomes the key, so a separate PRIMARY KEY constraint goes
        If cols.Any(Function(c) c.Any(Function(t) t.Name = "identity")) Then
            cols.RemoveAll(Function(c) c.Count > 0 AndAlso (c(0).Name = "constraint" OrElse c(0).Name = "primary") AndAlso c.Any(Function(t) t.Name = "primary"))
        End If
        sb.Append(String.Join(", ", cols.Select(AddressOf ColumnDef))).Append(")")
        Return sb.ToString()
    End Function

    Private Function ColumnDef(w As List(Of Tok)) As String
        If w.Count < 2 OrElse {"constraint", "primary", "unique", "foreign", "check"}.Contains(w(0).Name) Then
            Return String.Join(" ", w.Select(Function(t) t.Text))
        End If
        ' Any IDENTITY column becomes an INTEGER autoincrement key; its declared type and any seed
        ' and increment given to IDENTITY are dropped.
        If w.Any(Function(t) t.Name = "identity") Then Return w(0).Text & " INTEGER PRIMARY KEY AUTOINCREMENT"
        Dim type = w(1).Name, k = 2
        If k < w.Count AndAlso w(k).Is("(") Then
            Dim close = w.FindIndex(k, Function(t) t.Is(")"))
            Dim size = String.Concat(w.Skip(k).Take(close - k + 1).Select(Function(t) t.Text))
            If Not size.ToLowerInvariant().Contains("max") Then type &= size
            k = close + 1
        End If
        Dim sb As New StringBuilder(w(0).Text & " " & type)
        If (type.Contains("char") OrElse type.Contains("text")) AndAlso Not w.Any(Function(t) t.Name = "collate") Then sb.Append(" COLLATE NOCASE")
        For Each t In w.Skip(k)
            sb.Append(" ").Append(t.Text)
        Next
        Return sb.ToString()
    End Function
End Module
