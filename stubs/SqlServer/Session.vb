' Stands in for SQL Server: one client connection (prelogin, login, SQL batches, sp_executesql RPCs, attention).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Public Class Session
    Public Shared DbPath As String
    Public Shared Trace As Boolean
    Private ReadOnly client As TcpClient
    Private io As TdsStream
    Private eng As Engine

    Public Sub New(client As TcpClient)
        Me.client = client
    End Sub

    Public Sub Run()
        Try
            io = New TdsStream(client.GetStream())
            Do
                Dim type As Byte
                Dim msg = io.Read(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(msg)
                    Case &H1 : Batch(msg)
                    Case &H3 : Rpc(msg)
                    Case &H6   ' attention: the answer to the request is already sent, so only acknowledge it
                        If Trace Then Console.Error.WriteLine("attention")
                        Reply(Sub(w) w.Done(&HFD, &H20, 0, 0))
                    ' Other request types, such as transaction manager requests, get error 50000
                    ' here instead of being served as SQL Server would serve them.
                    Case Else : Fail(New SqlFail(50000, "Request type 0x" & type.ToString("X2") & " is not supported."), False)
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            If eng IsNot Nothing Then eng.Dispose()
            client.Close()
        End Try
    End Sub

    Private Sub Reply(body As Action(Of TdsWriter))
        Dim w As New TdsWriter()
        body(w)
        io.Send(4, w.M.ToArray())
    End Sub

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION = not supported, INSTOPT, THREADID, MARS = off
        Dim opts = {({0, 6}), ({1, 1}), ({2, 1}), ({3, 4}), ({4, 1})}
        Reply(Sub(w)
                  Dim off = opts.Length * 5 + 1
                  For Each o In opts
                      w.B(o(0)) : w.B(off >> 8) : w.B(off) : w.B(0) : w.B(o(1))
                      off += o(1)
                  Next
                  w.B(&HFF)
                  w.Bytes({16, 0, 7, 208, 0, 0}) : w.B(2) : w.B(0) : w.I32(Environment.CurrentManagedThreadId) : w.B(0)
              End Sub)
    End Sub

    ''' <summary>
    ''' Any login is accepted: the user name and password are never read. Each connection opens the
    ''' one file in DbPath whatever database name the client asks for, whereas SQL Server would
    ''' check that database and switch to it.
    ''' </summary>
    Private Sub Login(msg As Byte())
        Dim r As New TdsReader(msg)
        r.Pos = 8
        Dim size = r.I32()
        r.Pos = 68
        Dim off = r.U16(), n = r.U16()
        r.Pos = off
        Dim db = If(n = 0, "master", r.Chars(n))
        size = If(size <= 0, 4096, Math.Max(512, Math.Min(32767, size)))
        If eng IsNot Nothing Then eng.Dispose()
        eng = New Engine(DbPath)
        Reply(Sub(w)
                  w.EnvChange(1, db, "master")
                  w.Token(&HE3, Sub(t)
                                    t.B(7) : t.B(5) : t.Bytes(TdsWriter.Collation) : t.B(0)
                                End Sub)
                  w.EnvChange(2, "us_english", "")
                  w.EnvChange(4, size.ToString(), io.PacketSize.ToString())
                  w.Token(&HAD, Sub(t)
                                    t.B(1) : t.Bytes({&H74, 0, 0, 4}) : t.BVarChar("Microsoft SQL Server") : t.Bytes({16, 0, 7, 208})
                                End Sub)
                  w.Done(&HFD, 0, 0, 0)
              End Sub)
        io.PacketSize = size
    End Sub

    Private Sub Batch(msg As Byte())
        Dim r As New TdsReader(msg)
        r.Pos = r.I32()   ' ALL_HEADERS
        Execute(r.Chars((msg.Length - r.Pos) \ 2), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), False)
    End Sub

    Private Sub Rpc(msg As Byte())
        Dim r As New TdsReader(msg)
        r.Pos = r.I32()   ' ALL_HEADERS
        Dim n = r.U16()
        Dim proc = If(n = &HFFFF, "#" & r.U16(), r.Chars(n))
        r.U16()
        Dim sql As String = Nothing, decl = "", index = 0
        Dim pars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            ' Only sp_executesql is run, whether called by name or by procedure id 10. Any other
            ' stored procedure gets error 2812 here, though SQL Server would run it.
            If proc <> "#10" AndAlso Not proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New SqlFail(2812, "Could not find stored procedure '" & proc & "'.")
            End If
            While Not r.AtEnd AndAlso index >= 0
                Dim name = r.Chars(r.B()).ToLowerInvariant()
                Dim status = r.B()
                Dim v = r.TypedValue()
                If index = 0 Then
                    sql = CStr(v)
                ElseIf index = 1 Then
                    decl = If(CStr(v), "")
                ElseIf (status And 2) = 0 Then
                    pars(name) = v
                End If
                index += 1
                ' A batch separator byte (0x80 or 0xFF) after a parameter ends the loop. Any
                ' further RPCs packed into the same request are therefore never run, unlike SQL
                ' Server, which runs each in turn.
                If Not r.AtEnd AndAlso (r.Peek() = &H80 OrElse r.Peek() = &HFF) Then index = -1
            End While
            For Each m As Match In Regex.Matches(decl, "@[\w@#$]+")
                If Not pars.ContainsKey(m.Value) Then
                    Throw New SqlFail(8178, "The parameterized query '(" & decl & ")" & sql & "' expects the parameter '" & m.Value & "', which was not supplied.")
                End If
            Next
        Catch ex As SqlFail
            Fail(ex, True)
            Return
        End Try
        Execute(sql, pars, True)
    End Sub

    Private Sub Fail(ex As SqlFail, rpc As Boolean)
        Reply(Sub(w)
                  w.Error(ex.Number, ex.Message)
                  w.Done(If(rpc, &HFE, &HFD), 2, 0, 0)
              End Sub)
    End Sub

    ''' <summary>Runs a batch and sends its results: COLMETADATA/ROW per result set, a DONE (DONEINPROC in an RPC) per
    ''' statement with its row count, an ERROR when one fails, then RETURNSTATUS and DONEPROC after an RPC.</summary>
    Private Sub Execute(sql As String, pars As Dictionary(Of String, Object), rpc As Boolean)
        If Trace Then Console.Error.WriteLine(sql & If(pars.Count > 0, "  -- " & String.Join(", ", pars.Select(Function(p) p.Key & "=" & Left(If(p.Value, "NULL").ToString(), 80))), ""))
        Dim results As New List(Of Result), err As SqlFail = Nothing
        Try
            eng.Run(sql, pars, results)
        Catch ex As SqlFail
            err = ex
        Catch ex As Exception When Not TypeOf ex Is IOException
            err = New SqlFail(50000, ex.Message)
        End Try
        If Trace AndAlso err IsNot Nothing Then Console.Error.WriteLine("  error " & err.Number & ": " & err.Message)
        Reply(Sub(w)
                  For i = 0 To results.Count - 1
                      Dim res = results(i)
                      If res.Names IsNot Nothing Then
                          w.ColMetadata(res.Names, res.Kinds)
                          For Each row In res.Rows
                              w.Row(res.Kinds, row)
                          Next
                      End If
                      Dim more = rpc OrElse err IsNot Nothing OrElse i < results.Count - 1
                      w.Done(If(rpc, &HFF, &HFD), If(more, 1, 0) Or If(res.Counted, &H10, 0), res.Cmd, res.Count)
                  Next
                  If err IsNot Nothing Then
                      w.Error(err.Number, err.Message)
                      w.Done(If(rpc, &HFE, &HFD), 2, 0, 0)
                  ElseIf rpc Then
                      w.B(&H79) : w.I32(0)
                      w.Done(&HFE, 0, 0, 0)
                  ElseIf results.Count = 0 Then
                      w.Done(&HFD, 0, 0, 0)
                  End If
              End Sub)
    End Sub
End Class
