' Stands in for SQL Server: runs T-SQL batches on the SQLite file and shapes the results.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>An error to report to the client as SQL Server would (number and message).</summary>
Public Class SqlFail
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

''' <summary>What one statement gave: columns and rows (Names Nothing when none), and its DONE count.</summary>
Public Class Result
    Public Names As String()
    Public Kinds As String()
    Public Rows As New List(Of Object())
    Public Count As Long
    Public Counted As Boolean
    Public Cmd As Integer
End Class

Public Class Engine
    Implements IDisposable

    Private Shared textCols As Dictionary(Of String, Boolean)
    Private Shared ReadOnly textLock As New Object()
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly cn As SqliteConnection

    Public Sub New(path As String)
        cn = New SqliteConnection("Data Source=" & path & ";Default Timeout=30")
        cn.Open()
        ' CHARINDEX here always ignores case. In SQL Server the match follows the collation of its
        ' arguments, so a case-sensitive collation there gives 0 when the case differs.
        cn.CreateFunction(Of Object, Object, Object)("charindex", Function(a, b) CharIndex(a, b, 1L))
        cn.CreateFunction(Of Object, Object, Object, Object)("charindex", AddressOf CharIndex)
        cn.CreateFunction(Of Object, Object)("len", Function(a) If(a Is Nothing OrElse TypeOf a Is DBNull, Nothing, CObj(CLng(Convert.ToString(a, Inv).TrimEnd(" "c).Length))))
        ' GETDATE here returns local time as text in a fixed format, while SQL Server returns a
        ' datetime value.
        cn.CreateFunction(Of String)("getdate", Function() DateText(DateTime.Now))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cn.Dispose()
    End Sub

    ''' <summary>CHARINDEX(find, text[, start]): 1-based place of find in text, without case; 0 when absent.</summary>
    Private Shared Function CharIndex(a As Object, b As Object, start As Object) As Object
        If a Is Nothing OrElse b Is Nothing OrElse TypeOf a Is DBNull OrElse TypeOf b Is DBNull Then Return Nothing
        Dim find = Convert.ToString(a, Inv), text = Convert.ToString(b, Inv)
        Dim from = Math.Max(0, CInt(Convert.ToInt64(start, Inv)) - 1)
        If find = "" OrElse from >= text.Length Then Return 0L
        Return CLng(text.IndexOf(find, from, StringComparison.OrdinalIgnoreCase) + 1)
    End Function

    Public Shared Function DateText(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv)
    End Function

    ''' <summary>Builds a new database file from the T-SQL script (batches split at GO lines).</summary>
    Public Shared Sub CreateDatabase(dbPath As String, scriptPath As String)
        Dim tmp = dbPath & ".new"
        If File.Exists(tmp) Then File.Delete(tmp)
        Using e As New Engine(tmp)
            e.Run("BEGIN", Nothing, New List(Of Result))
            For Each batch In Regex.Split(File.ReadAllText(scriptPath), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                e.Run(batch, Nothing, New List(Of Result))
            Next
            e.Run("COMMIT", Nothing, New List(Of Result))
        End Using
        SqliteConnection.ClearAllPools()
        File.Move(tmp, dbPath)
    End Sub

    ''' <summary>Runs every statement of a batch, adding one Result per statement that SQL Server would answer with a DONE.</summary>
    Public Sub Run(sql As String, pars As Dictionary(Of String, Object), results As List(Of Result))
        Dim vars As New Dictionary(Of String, Object)(If(pars, New Dictionary(Of String, Object)), StringComparer.OrdinalIgnoreCase)
        Dim types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each st In TSql.Statements(TSql.Lex(sql))
            Dim first = st(0).Name, j = TSql.Skip(st, 1, 1)
            If first = "declare" Then
                ' DECLARE @v type[(n)] [= value]
                Dim name = st(j).Text.ToLowerInvariant(), k = TSql.Skip(st, j + 1, 1)
                If st(k).Name = "as" Then k = TSql.Skip(st, k + 1, 1)
                Dim type = st(k).Name, e = TSql.Skip(st, k + 1, 1)
                If e < st.Count AndAlso st(e).Is("(") Then
                    Dim close = st.FindIndex(e, Function(t) t.Is(")"))
                    type &= String.Concat(st.Skip(e).Take(close - e + 1).Select(Function(t) t.Text)).ToLowerInvariant()
                    e = TSql.Skip(st, close + 1, 1)
                End If
                types(name) = type
                vars(name) = Nothing
                If e < st.Count AndAlso st(e).Is("=") Then vars(name) = Fit(Scalar(st.Skip(e + 1).ToList(), vars), type)
            ElseIf first = "set" AndAlso j < st.Count AndAlso st(j).Kind = "p"c Then
                ' SET @v = expression: evaluated by SQLite, then cut to the declared type as SQL Server does
                Dim name = st(j).Text.ToLowerInvariant(), k = TSql.Skip(st, j + 1, 1)
                If Not types.ContainsKey(name) Then Throw New SqlFail(137, "Must declare the scalar variable """ & st(j).Text & """.")
                vars(name) = Fit(Scalar(st.Skip(k + 1).ToList(), vars), types(name))
            ElseIf first <> "set" AndAlso first <> "use" Then
                results.Add(Exec(st, vars))
            End If
        Next
    End Sub

    ''' <summary>A value cut to a declared type: char types to their length (1 when none is given).</summary>
    Private Shared Function Fit(v As Object, type As String) As Object
        If v Is Nothing Then Return Nothing
        If type.Contains("char") OrElse type.Contains("text") Then
            Dim s = If(TypeOf v Is DateTime, DateText(CDate(v)), Convert.ToString(v, Inv))
            Dim m = Regex.Match(type, "\((\d+)\)")
            Dim size = If(m.Success, Integer.Parse(m.Groups(1).Value), If(type.Contains("max") OrElse type.Contains("text"), Integer.MaxValue, 1))
            Return If(s.Length > size, s.Substring(0, size), s)
        End If
        ' Integer and bit variables are only converted to Int64 here. An int value beyond its
        ' range is kept instead of raising an overflow error, and a bit set to 5 stays 5, where
        ' SQL Server stores 1.
        If type.Contains("int") OrElse type = "bit" Then Return Convert.ToInt64(v, Inv)
        Return v
    End Function

    Private Function Scalar(expr As List(Of Tok), vars As Dictionary(Of String, Object)) As Object
        Dim st = TSql.Lex("SELECT ")
        st.AddRange(expr)
        Dim r = Exec(st, vars)
        Return If(r.Rows.Count = 0, Nothing, r.Rows(0)(0))
    End Function

    Private Function Exec(st As List(Of Tok), vars As Dictionary(Of String, Object)) As Result
        Dim used As New HashSet(Of String)
        Dim res As New Result()
        Dim verb = st(0).Name
        res.Cmd = Array.IndexOf({"select", "", "insert", "delete", "update"}, verb) + &HC1
        If res.Cmd = &HC1 - 1 Then res.Cmd = 0
        Using cmd = cn.CreateCommand()
            cmd.CommandText = TSql.Rewrite(st, AddressOf IsTextColumn, vars, used)
            For Each p In used
                cmd.Parameters.AddWithValue(p, ToSqlite(vars(p)))
            Next
            Try
                Using r = cmd.ExecuteReader()
                    If r.FieldCount > 0 Then
                        Dim n = r.FieldCount, decl(n - 1) As String
                        res.Names = New String(n - 1) {}
                        For i = 0 To n - 1
                            res.Names(i) = r.GetName(i)
                            Try
                                decl(i) = r.GetDataTypeName(i)
                            Catch ex As InvalidOperationException
                                decl(i) = ""
                            End Try
                        Next
                        While r.Read()
                            Dim row(n - 1) As Object
                            For i = 0 To n - 1
                                row(i) = If(r.IsDBNull(i), Nothing, r.GetValue(i))
                            Next
                            res.Rows.Add(row)
                        End While
                        res.Kinds = Enumerable.Range(0, n).Select(Function(i) Shape(decl(i), res.Rows, i)).ToArray()
                        res.Count = res.Rows.Count
                        res.Counted = True
                    End If
                    r.Close()
                    If res.Names Is Nothing Then
                        res.Count = Math.Max(0, r.RecordsAffected)
                        res.Counted = res.Cmd > &HC1
                    End If
                End Using
            Catch ex As SqliteException
                Throw Translate(ex)
            End Try
        End Using
        If verb = "create" OrElse verb = "alter" OrElse verb = "drop" Then SyncLock textLock : textCols = Nothing : End SyncLock
        Return res
    End Function

    Private Shared Function ToSqlite(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is DateTime Then Return DateText(CDate(v))
        If TypeOf v Is Decimal Then
            Dim d = CDec(v)
            Return If(d = Decimal.Truncate(d) AndAlso Math.Abs(d) < Long.MaxValue, CObj(CLng(d)), CObj(CDbl(d)))
        End If
        Return v
    End Function

    ''' <summary>Picks the wire type of column i (from its declared type, else from its values) and converts its values to it.</summary>
    Private Shared Function Shape(decl As String, rows As List(Of Object()), i As Integer) As String
        ' SQLite names the storage class (TEXT, REAL, BLOB) when a column has no declared type
        Dim d = If(decl = "TEXT" OrElse decl = "REAL" OrElse decl = "BLOB", "", If(decl, "").ToLowerInvariant()), k As String
        If d.Contains("bit") Then
            k = "bit"
        ElseIf d.Contains("int") Then
            k = If(d.Contains("tinyint"), "int1", If(d.Contains("smallint"), "int2", If(d.Contains("bigint"), "int8", "int4")))
        ElseIf d.Contains("dec") OrElse d.Contains("num") OrElse d.Contains("money") Then
            k = "dec"
        ElseIf d.Contains("real") OrElse d.Contains("floa") OrElse d.Contains("doub") Then
            k = "float"
        ElseIf d.Contains("date") OrElse d.Contains("time") Then
            k = "date"
        ElseIf d.Contains("char") OrElse d.Contains("text") OrElse d.Contains("clob") Then
            k = "str"
        ElseIf d.Contains("binary") OrElse d.Contains("image") Then
            k = "bin"
        Else
            Dim v = rows.Select(Function(r) r(i)).FirstOrDefault(Function(x) x IsNot Nothing)
            k = If(TypeOf v Is Long, "int4", If(TypeOf v Is Double, "float", If(TypeOf v Is Byte(), "bin", "str")))
            If TypeOf v Is String AndAlso Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$") Then k = "date"
        End If
        For Each kind In {k, If(k.StartsWith("int"), "int8", "str"), "str"}
            Dim ok = True, scale = 0
            Dim conv = rows.Select(Function(r) AsKind(r(i), kind)).ToList()
            For r = 0 To rows.Count - 1
                If rows(r)(i) IsNot Nothing AndAlso conv(r) Is Nothing Then ok = False : Exit For
                If kind = "dec" AndAlso conv(r) IsNot Nothing Then scale = Math.Max(scale, (Decimal.GetBits(CDec(conv(r)))(3) >> 16) And 255)
            Next
            If Not ok Then Continue For
            For r = 0 To rows.Count - 1
                rows(r)(i) = conv(r)
            Next
            If kind = "dec" Then Return "dec" & Math.Min(scale, 9)
            If kind = "str" AndAlso conv.Any(Function(x) x IsNot Nothing AndAlso CStr(x).Length > 4000) Then Return "max"
            Return kind
        Next
        Return "str"
    End Function

    ''' <summary>A SQLite value as the .NET value of a wire kind; Nothing when it does not fit.</summary>
    Private Shared Function AsKind(v As Object, kind As String) As Object
        If v Is Nothing Then Return Nothing
        Dim s = If(TypeOf v Is String, CStr(v), Nothing)
        Dim l As Long, dbl As Double, dec As Decimal, dt As DateTime
        Select Case kind
            Case "bit"
                If TypeOf v Is Long OrElse TypeOf v Is Double Then Return Convert.ToDouble(v) <> 0
                If s = "1" OrElse String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) Then Return True
                If s = "0" OrElse String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then Return False
            Case "int1", "int2", "int4", "int8"
                If TypeOf v Is Long Then
                    l = CLng(v)
                ElseIf TypeOf v Is Double AndAlso Math.Floor(CDbl(v)) = CDbl(v) AndAlso Math.Abs(CDbl(v)) < 9.0E+18 Then
                    l = CLng(v)
                ElseIf s Is Nothing OrElse Not Long.TryParse(s, NumberStyles.Integer, Inv, l) Then
                    Return Nothing
                End If
                Dim max = If(kind = "int1", 255L, If(kind = "int2", 32767L, If(kind = "int4", Integer.MaxValue, Long.MaxValue)))
                Dim min = If(kind = "int1", 0L, -max - 1)
                If l >= min AndAlso l <= max Then Return l
            Case "float"
                If TypeOf v Is Long OrElse TypeOf v Is Double Then Return Convert.ToDouble(v)
                If s IsNot Nothing AndAlso Double.TryParse(s, NumberStyles.Float, Inv, dbl) Then Return dbl
            Case "dec"
                Try
                    If TypeOf v Is Long OrElse TypeOf v Is Double Then Return Convert.ToDecimal(v)
                Catch ex As OverflowException
                    Return Nothing
                End Try
                If s IsNot Nothing AndAlso Decimal.TryParse(s, NumberStyles.Float, Inv, dec) Then Return dec
            Case "date"
                If s IsNot Nothing AndAlso DateTime.TryParse(s, Inv, DateTimeStyles.None, dt) Then Return dt
            Case "bin"
                If TypeOf v Is Byte() Then Return v
            Case Else
                If TypeOf v Is Byte() Then Return Convert.ToBase64String(CType(v, Byte()))
                Return If(TypeOf v Is Double, CDbl(v).ToString("R", Inv), Convert.ToString(v, Inv))
        End Select
        Return Nothing
    End Function

    ''' <summary>1 when column col (of table, if known) holds text, -1 when it holds something else, 0 when unknown.</summary>
    Private Function IsTextColumn(table As String, col As String) As Integer
        SyncLock textLock
            If textCols Is Nothing Then
                textCols = New Dictionary(Of String, Boolean)
                Dim tables As New List(Of String)
                Using c = cn.CreateCommand()
                    c.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table'"
                    Using r = c.ExecuteReader()
                        While r.Read() : tables.Add(r.GetString(0)) : End While
                    End Using
                    For Each t In tables
                        c.CommandText = "PRAGMA table_info(""" & t.Replace("""", """""") & """)"
                        Using r = c.ExecuteReader()
                            While r.Read()
                                Dim name = r.GetString(1).ToLowerInvariant(), type = r.GetString(2).ToLowerInvariant()
                                Dim text = type.Contains("char") OrElse type.Contains("text") OrElse type.Contains("clob")
                                textCols(t.ToLowerInvariant() & "." & name) = text
                                If text OrElse Not textCols.ContainsKey("." & name) Then textCols("." & name) = text
                            End While
                        End Using
                    Next
                End Using
            End If
            Dim v As Boolean
            If (table <> "" AndAlso textCols.TryGetValue(table & "." & col, v)) OrElse textCols.TryGetValue("." & col, v) Then Return If(v, 1, -1)
            Return 0
        End SyncLock
    End Function

    ''' <summary>A SQLite error as the SQL Server error the client would see.</summary>
    Private Shared Function Translate(ex As SqliteException) As SqlFail
        Dim m = Regex.Match(ex.Message, "'(.*)'", RegexOptions.Singleline)
        Dim msg = If(m.Success, m.Groups(1).Value, ex.Message)
        m = Regex.Match(msg, "^no such column: (.*)$")
        If m.Success Then Return New SqlFail(207, "Invalid column name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "^no such table: (.*)$")
        If m.Success Then Return New SqlFail(208, "Invalid object name '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "near ""(.*)"": syntax error")
        If m.Success Then Return New SqlFail(102, "Incorrect syntax near '" & m.Groups(1).Value & "'.")
        m = Regex.Match(msg, "^NOT NULL constraint failed: (\w+)\.(\w+)")
        If m.Success Then Return New SqlFail(515, "Cannot insert the value NULL into column '" & m.Groups(2).Value & "', table '" & m.Groups(1).Value & "'; column does not allow nulls. INSERT fails.")
        ' SQL Server's message for error 2627 names the constraint and the table. This one only
        ' repeats the SQLite text.
        If msg.StartsWith("UNIQUE constraint failed") Then Return New SqlFail(2627, "Violation of UNIQUE KEY constraint. Cannot insert duplicate key (" & msg & ").")
        ' Only the errors matched above get SQL Server numbers. Any other failure is reported as
        ' 50000, the number SQL Server gives to messages raised by user code, and not the number
        ' the server would report.
        Return New SqlFail(50000, msg)
    End Function
End Class
