' Stands in for Microsoft SQL Server: the TDS 7.4 wire format (token writer, data-type reader) of the stand-in server.
Imports System.IO
Imports System.Text

''' <summary>The result column kinds the server sends.</summary>
Public Enum ColKind
    Int
    BigInt
    Float
    DateTime
    Bit
    NVarChar
End Enum

Public Class Column
    Public Name As String
    Public Kind As ColKind
    Public MaxChars As Integer = 4000      ' NVARCHAR only; above 4000 means nvarchar(max)
    Public Nullable As Boolean = True
    Public Identity As Boolean
End Class

''' <summary>One statement's outcome: a row set (Columns set) or a count of rows touched.</summary>
Public Class Result
    Public Columns As List(Of Column)
    Public Rows As New List(Of Object())
    Public Count As Integer = -1
End Class

''' <summary>Builds a token stream.</summary>
Public Class TdsWriter
    Public ReadOnly Buf As New MemoryStream
    Public Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}   ' Latin1 general, CI AS, code page 1252

    Public Sub U8(v As Integer)
        Buf.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub Bytes(b() As Byte)
        Buf.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarChar(s As String)
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Done(token As Integer, status As Integer, Optional count As Long = 0, Optional curCmd As Integer = &HC1)
        U8(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Public Sub Message(token As Integer, number As Integer, cls As Integer, text As String, Optional state As Integer = 1)
        Dim server As String = "SQLSTANDIN"
        U8(token)
        U16(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        ' The server name is fixed, the procedure name empty and the line number always 1, unlike
        ' SQL Server, which reports its instance name and the batch line.
        I32(number) : U8(state) : U8(cls) : UsVarChar(text) : BVarChar(server) : BVarChar("") : I32(1)
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        U8(&HE3) : U16(1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2)
        U8(type) : BVarChar(newValue) : BVarChar(oldValue)
    End Sub

    Public Sub EnvChangeBytes(type As Integer, newValue() As Byte, oldValue() As Byte)
        U8(&HE3) : U16(1 + 1 + newValue.Length + 1 + oldValue.Length)
        U8(type) : U8(newValue.Length) : Bytes(newValue) : U8(oldValue.Length) : Bytes(oldValue)
    End Sub

    Public Sub LoginAck()
        ' The program name and version bytes are fixed rather than taken from a real server build.
        Dim prog As String = "Microsoft SQL Server"
        U8(&HAD) : U16(1 + 4 + 1 + prog.Length * 2 + 4)
        U8(1) : Bytes(New Byte() {&H74, 0, 0, 4}) : BVarChar(prog) : Bytes(New Byte() {11, 0, 0, 0})
    End Sub

    Public Sub ColMetadata(cols As List(Of Column))
        U8(&H81) : U16(cols.Count)
        For Each c In cols
            I32(0)
            U16(If(c.Nullable, 1, 0) Or If(c.Identity, &H10, 0) Or &H8)
            Select Case c.Kind
                Case ColKind.Int : If c.Nullable Then U8(&H26) : U8(4) Else U8(&H38)
                Case ColKind.BigInt : If c.Nullable Then U8(&H26) : U8(8) Else U8(&H7F)
                Case ColKind.Float : If c.Nullable Then U8(&H6D) : U8(8) Else U8(&H3E)
                Case ColKind.DateTime : If c.Nullable Then U8(&H6F) : U8(8) Else U8(&H3D)
                Case ColKind.Bit : If c.Nullable Then U8(&H68) : U8(1) Else U8(&H32)
                Case ColKind.NVarChar
                    ' Only these six kinds are ever described; decimal, date, datetime2, binary
                    ' and other SQL Server result types are never sent.
                    U8(&HE7) : U16(If(c.MaxChars > 4000, &HFFFF, c.MaxChars * 2)) : Bytes(Collation)
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    Public Sub Row(cols As List(Of Column), values() As Object)
        U8(&HD1)
        For i = 0 To cols.Count - 1
            Dim v = ToKind(cols(i).Kind, values(i))
            Dim fixedLen = Not cols(i).Nullable      ' a NOT NULL column has a fixed-length type: no length byte
            ' A NULL in a NOT NULL column is sent as 0, false or 1900-01-01 because the
            ' fixed-length type cannot carry NULL; SQL Server would not hold such a value.
            If fixedLen AndAlso v Is Nothing AndAlso cols(i).Kind <> ColKind.NVarChar Then v = ToKind(cols(i).Kind, If(cols(i).Kind = ColKind.DateTime, CObj(New Date(1900, 1, 1)), 0))
            Select Case cols(i).Kind
                Case ColKind.Int : If v Is Nothing Then U8(0) Else If Not fixedLen Then U8(4)
                Case ColKind.BigInt, ColKind.Float, ColKind.DateTime : If v Is Nothing Then U8(0) Else If Not fixedLen Then U8(8)
                Case ColKind.Bit : If v Is Nothing Then U8(0) Else If Not fixedLen Then U8(1)
            End Select
            Select Case If(v Is Nothing AndAlso cols(i).Kind <> ColKind.NVarChar, -1, cols(i).Kind)
                Case -1
                Case ColKind.Int : I32(CInt(v))
                Case ColKind.BigInt : I64(CLng(v))
                Case ColKind.Float : Bytes(BitConverter.GetBytes(CDbl(v)))
                Case ColKind.Bit : U8(If(CBool(v), 1, 0))
                Case ColKind.DateTime
                    Dim d = CDate(v), base As New Date(1900, 1, 1)
                    I32(CInt((d.Date - base).TotalDays)) : I32(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                Case ColKind.NVarChar
                    Dim b() As Byte = If(v Is Nothing, Nothing, Encoding.Unicode.GetBytes(CStr(v)))
                    If cols(i).MaxChars > 4000 Then
                        If b Is Nothing Then
                            I64(-1)
                        Else
                            I64(b.Length)
                            If b.Length > 0 Then I32(b.Length) : Bytes(b)
                            I32(0)
                        End If
                    ElseIf b Is Nothing Then
                        U16(&HFFFF)
                    Else
                        U16(b.Length) : Bytes(b)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>A stored value as the column's kind, or Nothing for NULL (or a value that does not fit).</summary>
    Public Shared Function ToKind(kind As ColKind, v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Try
            Select Case kind
                Case ColKind.Int : Return Convert.ToInt32(v, inv)
                Case ColKind.BigInt : Return Convert.ToInt64(v, inv)
                Case ColKind.Float : Return Convert.ToDouble(v, inv)
                Case ColKind.Bit : Return Convert.ToBoolean(If(TypeOf v Is String, CObj(Val(v) <> 0 OrElse CStr(v).ToLower = "true"), v), inv)
                Case ColKind.DateTime : Return If(TypeOf v Is Date, v, CObj(Date.Parse(CStr(v), inv)))
                Case Else
                    If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", inv)
                    If TypeOf v Is Double Then Return CDbl(v).ToString("R", inv)
                    If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
                    Return Convert.ToString(v, inv)
            End Select
        Catch ex As Exception
            ' A value that fails to convert silently becomes NULL, where SQL Server raises a
            ' conversion error.
            Return Nothing
        End Try
    End Function
End Class

''' <summary>The type of a parameter or bulk-load column as the client describes it.</summary>
Public Class TypeInfo
    Public Code As Integer
    Public Len As Integer
    Public Scale As Integer
End Class

''' <summary>Reads a client message: ALL_HEADERS, TYPE_INFO and values.</summary>
Public Class TdsReader
    Public ReadOnly Data() As Byte
    Public Pos As Integer
    ''' <summary>
    ''' Non-Unicode data is always decoded with code page 1252, or Latin-1 where that is
    ''' unavailable, ignoring the collation the client sends, which SQL Server uses to choose the
    ''' code page.
    ''' </summary>
    Private Shared ReadOnly Ansi As Encoding = GetAnsi()

    Public Sub New(d() As Byte)
        Data = d
    End Sub

    Private Shared Function GetAnsi() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch ex As Exception
            Return Encoding.GetEncoding(28591)
        End Try
    End Function

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property
    Public Function U8() As Integer
        Pos += 1 : Return Data(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Public Function Take(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(Data, Pos, b, 0, n) : Pos += n
        Return b
    End Function
    Public Function Text(chars As Integer) As String
        Pos += chars * 2 : Return Encoding.Unicode.GetString(Data, Pos - chars * 2, chars * 2)
    End Function
    Public Function BVarChar() As String
        Return Text(U8())
    End Function
    Public Sub SkipAllHeaders()
        Pos += BitConverter.ToInt32(Data, Pos)
    End Sub

    Public Function ReadTypeInfo(inColMetadata As Boolean) As TypeInfo
        Dim t As New TypeInfo With {.Code = U8()}
        Select Case t.Code
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24 : t.Len = U8()                     ' INTN BITN FLTN DATETIMN MONEYN GUID
            Case &H6A, &H6C : t.Len = U8() : U8() : t.Scale = U8()                        ' DECIMALN NUMERICN
            Case &HE7, &HA7, &HEF, &HAF : t.Len = U16() : Pos += 5                        ' (N)VARCHAR (N)CHAR + collation
            Case &HA5, &HAD : t.Len = U16()                                               ' VARBINARY BINARY
            Case &H63, &H23, &H22                                                         ' NTEXT TEXT IMAGE
                t.Len = I32()
                If t.Code <> &H22 Then Pos += 5
                If inColMetadata Then
                    For p = 1 To U8()
                        Text(U16())
                    Next
                End If
            Case &H28 : t.Len = 3                                                         ' DATE
            Case &H29, &H2A, &H2B : t.Scale = U8()                                        ' TIME DATETIME2 DATETIMEOFFSET
            Case &H30, &H32 : t.Len = 1
            Case &H34 : t.Len = 2
            Case &H38, &H3B, &H3A, &H7A : t.Len = 4
            Case &H7F, &H3E, &H3D, &H3C : t.Len = 8
            ' Types not listed, such as xml, sql_variant and user-defined types, are rejected here
            ' though SQL Server accepts them.
            Case Else : Throw New NotSupportedException("TDS type 0x" & Hex(t.Code))
        End Select
        Return t
    End Function

    Public Function ReadValue(t As TypeInfo) As Object
        Select Case t.Code
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                Dim b() As Byte
                If t.Len = &HFFFF Then
                    b = ReadPlp()
                Else
                    Dim n = U16()
                    b = If(n = &HFFFF, Nothing, Take(n))
                End If
                If b Is Nothing Then Return DBNull.Value
                If t.Code = &HA5 OrElse t.Code = &HAD Then Return b
                Return If(t.Code = &HE7 OrElse t.Code = &HEF, Encoding.Unicode.GetString(b), Ansi.GetString(b))
            Case &H63, &H23, &H22
                Dim n = I32()
                If n < 0 Then Return DBNull.Value
                Dim b = Take(n)
                Return If(t.Code = &H63, Encoding.Unicode.GetString(b), If(t.Code = &H23, CObj(Ansi.GetString(b)), b))
            Case &H30, &H32, &H34, &H38, &H3B, &H3A, &H7A, &H7F, &H3E, &H3D, &H3C
                Return Decode(t.Code, Take(t.Len), t.Scale)
            Case &H29, &H2A, &H2B
                Dim n = U8()
                Return If(n = 0, CObj(DBNull.Value), Decode(t.Code, Take(n), t.Scale))
            Case Else
                Dim n = U8()
                Return If(n = 0, CObj(DBNull.Value), Decode(t.Code, Take(n), t.Scale))
        End Select
    End Function

    Private Function ReadPlp() As Byte()
        Dim total = BitConverter.ToInt64(Data, Pos) : Pos += 8
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Data, Pos, n) : Pos += n
        Loop
        Return ms.ToArray
    End Function

    Private Shared Function Decode(code As Integer, b() As Byte, scale As Integer) As Object
        Select Case code
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case b.Length
                    Case 1 : Return CInt(b(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(b, 0))
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H68, &H32 : Return b(0) <> 0
            Case &H6D, &H3E, &H3B : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6E, &H3C, &H7A
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case &H6F, &H3D, &H3A
                If b.Length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
            Case &H6A, &H6C
                Dim m(11) As Byte
                ' System.Decimal holds only 12 mantissa bytes, so 16-byte decimals above 28 digits
                ' lose their high bytes, which SQL Server's 38-digit decimal keeps.
                Array.Copy(b, 1, m, 0, Math.Min(12, b.Length - 1))
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, CByte(scale))
            Case &H24 : Return New Guid(b)
            Case &H28 : Return New Date(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
            Case &H2A
                Dim tl = b.Length - 3, ticks As Long = 0
                For i = tl - 1 To 0 Step -1
                    ticks = (ticks << 8) Or b(i)
                Next
                Dim days = b(tl) Or (CInt(b(tl + 1)) << 8) Or (CInt(b(tl + 2)) << 16)
                Return New Date(1, 1, 1).AddDays(days).AddTicks(ticks * CLng(10 ^ (7 - scale)))
            Case Else : Throw New NotSupportedException("TDS type 0x" & Hex(code))
        End Select
    End Function
End Class
