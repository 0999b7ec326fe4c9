' Stands in for Microsoft SQL Server: one client connection of the stand-in server (PRELOGIN, LOGIN7, SQL batch,
' RPC sp_executesql, bulk load, transaction requests), answered from the SQLite file of the connection's database.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Public Class SqlError
    Inherits Exception
    Public Number As Integer
    Public Sub New(number As Integer, text As String)
        MyBase.New(text)
        Me.Number = number
    End Sub
End Class

Public Class Session
    Private ReadOnly _client As TcpClient
    Private ReadOnly _net As NetworkStream
    Private _packetSize As Integer = 4096
    Private _db As Database
    Private _tranId As Long

    Public Sub New(client As TcpClient)
        _client = client
        _net = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Dim w As New TdsWriter
                Select Case type
                    Case &H12 : PreLogin(w)
                    Case &H10 : If Not Login(msg, w) Then Send(w) : Exit Do
                    Case &H1 : Batch(msg, w)
                    Case &H3 : Rpc(msg, w)
                    Case &H7 : BulkLoad(msg, w)
                    Case &HE : TransactionRequest(msg, w)
                    Case &H6 : w.Done(&HFD, &H20)
                    Case Else : Exit Do
                End Select
                Send(w)
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("session: " & ex.ToString)
        Finally
            If _db IsNot Nothing Then _db.Close()
            _client.Close()
        End Try
    End Sub

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = _net.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim ms As New MemoryStream
        Do
            Dim hdr = ReadExact(8)
            If hdr Is Nothing Then Return Nothing
            type = hdr(0)
            Dim body = ReadExact(((CInt(hdr(2)) << 8) Or hdr(3)) - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (hdr(1) And 1) = 0 Then Continue Do
            If Program.Trace Then Console.Error.WriteLine("in " & type & ": " & BitConverter.ToString(ms.ToArray))
            Return ms.ToArray
        Loop
    End Function

    Private Sub Send(w As TdsWriter)
        Dim data = w.Buf.ToArray, off = 0, id = 1
        If Program.Trace Then Console.Error.WriteLine("out: " & BitConverter.ToString(data))
        Do
            Dim n = Math.Min(_packetSize - 8, data.Length - off)
            Dim last = off + n >= data.Length
            ' The SPID bytes of each header are left 0, where SQL Server puts the session's
            ' process ID.
            Dim hdr() As Byte = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(id And &HFF), 0}
            _net.Write(hdr, 0, 8)
            _net.Write(data, off, n)
            off += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    Private Sub PreLogin(w As TdsWriter)
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, terminator
        Dim opts() As Integer = {0, 6, 1, 1, 2, 1, 3, 4, 4, 1}
        Dim off = 5 * 5 + 1
        For i = 0 To opts.Length - 1 Step 2
            w.U8(opts(i)) : w.U8(off >> 8) : w.U8(off) : w.U8(0) : w.U8(opts(i + 1))
            off += opts(i + 1)
        Next
        w.U8(&HFF)
        w.Bytes(New Byte() {11, 0, 0, 0, 0, 0}) : w.U8(2) : w.U8(0) : w.I32(0) : w.U8(0)
    End Sub

    Private Function Login(msg() As Byte, w As TdsWriter) As Boolean
        _packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(msg, 8)))
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, at), BitConverter.ToUInt16(msg, at + 2) * 2)
        Dim user = field(40), dbName = field(68)
        Dim pwd = BitConverter.ToUInt16(msg, 44), pwdLen = BitConverter.ToUInt16(msg, 46) * 2
        Dim pb(pwdLen - 1) As Byte
        For i = 0 To pwdLen - 1
            Dim b = msg(pwd + i) Xor &HA5
            pb(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim known As String = Nothing
        If Not Program.Users.TryGetValue(user, known) OrElse known <> Encoding.Unicode.GetString(pb) Then
            w.Message(&HAA, 18456, 14, "Login failed for user '" & user & "'.")
            w.Done(&HFD, 2)
            Return False
        End If
        If dbName = "" Then dbName = "master"
        Try
            _db = Database.Open(dbName)
        Catch ex As SqlError
            w.Message(&HAA, 4060, 11, "Cannot open database """ & dbName & """ requested by the login. The login failed.")
            w.Message(&HAA, 18456, 14, "Login failed for user '" & user & "'.")
            w.Done(&HFD, 2)
            Return False
        End Try
        w.EnvChange(1, dbName, "master")
        w.EnvChangeBytes(7, TdsWriter.Collation, New Byte() {})
        w.EnvChange(2, "us_english", "")
        w.LoginAck()
        w.EnvChange(4, _packetSize.ToString, _packetSize.ToString)
        w.Done(&HFD, 0)
        Return True
    End Function

    Private Sub Batch(msg() As Byte, w As TdsWriter)
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim sql = r.Text((msg.Length - r.Pos) \ 2)
        Respond(w, sql, Nothing, False)
    End Sub

    Private Sub Rpc(msg() As Byte, w As TdsWriter)
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim nameLen = r.U16()
        Dim procName = If(nameLen = &HFFFF, "#" & r.U16(), r.Text(nameLen))
        r.U16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While Not r.AtEnd AndAlso r.Data(r.Pos) < &H80
            Dim name = r.BVarChar()
            r.U8()
            Dim t = r.ReadTypeInfo(False)
            values.Add(New KeyValuePair(Of String, Object)(name, r.ReadValue(t)))
        End While
        ' Only sp_executesql, by name or by its procedure ID 10, is carried out; every other
        ' procedure, including system ones that SQL Server provides, is answered with error 2812.
        If procName <> "#10" AndAlso procName.ToLower <> "sp_executesql" Then
            w.Message(&HAA, 2812, 16, "Could not find stored procedure '" & procName & "'.")
            w.Done(&HFE, 2)
            Return
        End If
        Dim params As New Dictionary(Of String, Object)
        ' The declaration string in the second value is not parsed, so declared parameter types
        ' and OUTPUT markers are neither checked nor returned as SQL Server would do.
        For i = 2 To values.Count - 1
            params(values(i).Key) = values(i).Value
        Next
        Respond(w, CStr(values(0).Value), params, True)
    End Sub

    ''' <summary>Runs the statements and writes their results; the first error ends the batch.</summary>
    Private Sub Respond(w As TdsWriter, sql As String, params As Dictionary(Of String, Object), isProc As Boolean)
        Dim inner = If(isProc, &HFF, &HFD)
        Dim failed = False
        Try
            For Each res In _db.Execute(sql, params, _tranId <> 0)
                If res.Columns IsNot Nothing Then
                    w.ColMetadata(res.Columns)
                    For Each row In res.Rows
                        w.Row(res.Columns, row)
                    Next
                End If
                If res.Count >= 0 Then w.Done(inner, &H11, res.Count, If(res.Columns Is Nothing, &HC3, &HC1)) Else w.Done(inner, 1, 0, 0)
            Next
        Catch ex As SqlError
            w.Message(&HAA, ex.Number, 16, ex.Message)
            failed = True
        Catch ex As Exception
            ' Any error other than SqlError is reported as number 50000, not with SQL Server's own
            ' error numbers.
            w.Message(&HAA, 50000, 16, ex.Message)
            failed = True
        End Try
        If isProc Then
            w.U8(&H79) : w.I32(If(failed, -6, 0))
            w.Done(&HFE, If(failed, 2, 0))
        Else
            w.Done(&HFD, If(failed, 2, 0))
        End If
    End Sub

    Private Sub BulkLoad(msg() As Byte, w As TdsWriter)
        Dim r As New TdsReader(msg)
        Dim types As New List(Of TypeInfo), names As New List(Of String)
        Dim rows As New List(Of Object())
        While Not r.AtEnd
            Dim token = r.U8()
            Select Case token
                Case &H81
                    Dim n = r.U16()
                    For i = 1 To If(n = &HFFFF, 0, n)
                        r.I32() : r.U16()
                        types.Add(r.ReadTypeInfo(True))
                        names.Add(r.BVarChar())
                    Next
                Case &HD1
                    Dim v(types.Count - 1) As Object
                    For i = 0 To types.Count - 1
                        v(i) = r.ReadValue(types(i))
                    Next
                    rows.Add(v)
                Case Else
                    Exit While
            End Select
        End While
        Try
            Dim n = _db.BulkInsert(names, rows, _tranId <> 0)
            w.Done(&HFD, &H10, n, &HC3)
        Catch ex As Exception
            ' Every bulk-load failure is reported as number 4864 with the exception's text,
            ' whatever SQL Server would have raised.
            w.Message(&HAA, 4864, 16, "Bulk load failed: " & ex.Message)
            w.Done(&HFD, 2)
        End Try
    End Sub

    Private Sub TransactionRequest(msg() As Byte, w As TdsWriter)
        Dim r As New TdsReader(msg)
        r.SkipAllHeaders()
        Dim kind = r.U16()
        Dim id = BitConverter.GetBytes(_tranId)
        Try
            ' Only begin (5), commit (7) and rollback (8) are carried out; other request kinds,
            ' such as save transaction, get a plain success DONE with no effect.
            Select Case kind
                Case 5
                    _db.Run("BEGIN")
                    _tranId = Threading.Interlocked.Increment(Program.LastTransaction)
                    w.EnvChangeBytes(8, BitConverter.GetBytes(_tranId), New Byte() {})
                Case 7, 8
                    _db.Run(If(kind = 7, "COMMIT", "ROLLBACK"))
                    _tranId = 0
                    w.EnvChangeBytes(If(kind = 7, 9, 10), New Byte() {}, id)
            End Select
            w.Done(&HFD, 0)
        Catch ex As Exception
            w.Message(&HAA, 3902, 16, ex.Message)
            w.Done(&HFD, 2)
        End Try
    End Sub
End Class
