' Stands in for Microsoft SQL Server: the stand-in server program.
'   SqlServerStandIn.exe --port 14330 --data /tmp/sqldata --user sa:Secret1 [--user name:password ...]
' Listens on 127.0.0.1 only; each database is the SQLite file <data>/<name>.db (master.db is made when needed).
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Public Module Program
    Public ReadOnly Users As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public DataFolder As String = Path.Combine(Path.GetTempPath(), "sqldata")
    Public LastTransaction As Long
    Public ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") = "1"

    Public Function Main(args() As String) As Integer
        Dim port = 14330
        Dim i = 0
        While i < args.Length - 1
            Select Case args(i).ToLower
                Case "--port" : port = CInt(args(i + 1))
                Case "--data" : DataFolder = Path.GetFullPath(args(i + 1))
                Case "--user"
                    Dim p = args(i + 1).IndexOf(":"c)
                    If p > 0 Then Users(args(i + 1).Substring(0, p)) = args(i + 1).Substring(p + 1)
                Case Else
                    Console.Error.WriteLine("usage: SqlServerStandIn.exe --port N --data FOLDER --user NAME:PASSWORD [--user ...]")
                    Return 2
            End Select
            i += 2
        End While
        ' Without any --user argument one fixed built-in login is added; SQL Server has no such
        ' default.
        If Users.Count = 0 Then Users("sa") = "Secret1"
        Directory.CreateDirectory(DataFolder)
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        SqliteFunction.RegisterFunction(GetType(FnLeft))
        SqliteFunction.RegisterFunction(GetType(FnRight))
        SqliteFunction.RegisterFunction(GetType(FnConvert))
        SqliteFunction.RegisterFunction(GetType(FnGetDate))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port & ", data in " & DataFolder)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim t As New Thread(AddressOf New Session(client).Run)
            t.IsBackground = True
            t.CurrentCulture = CultureInfo.InvariantCulture
            t.Start()
        Loop
    End Function
End Module

<SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnLeft
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        ' A negative length becomes zero and yields an empty string, where SQL Server's LEFT
        ' raises an error.
        Dim s = Convert.ToString(args(0), CultureInfo.InvariantCulture), n = Math.Max(0, CInt(args(1)))
        Return s.Substring(0, Math.Min(n, s.Length))
    End Function
End Class

<SqliteFunction(Name:="tsql_right", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FnRight
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        ' As in tsql_left, a negative length yields an empty string rather than SQL Server's
        ' error.
        Dim s = Convert.ToString(args(0), CultureInfo.InvariantCulture), n = Math.Min(Math.Max(0, CInt(args(1))), s.Length)
        Return s.Substring(s.Length - n)
    End Function
End Class

''' <summary>CONVERT(type, value [, style]) for the date styles 0, 101, 103, 106, 108, 112, 120, 23 and plain casts.</summary>
<SqliteFunction(Name:="tsql_convert", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class FnConvert
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(1)) Then Return DBNull.Value
        Dim inv = CultureInfo.InvariantCulture
        Dim type = CStr(args(0)).ToLower, v = args(1)
        Dim style = If(args.Length > 2, CInt(args(2)), 0)
        If type.StartsWith("date") Then Return Date.Parse(Convert.ToString(v, inv), inv).ToString("yyyy-MM-dd HH:mm:ss", inv)
        ' Convert.ToInt64 rounds to nearest even, so 2.7 becomes 3, whereas SQL Server's CONVERT
        ' to int truncates it to 2.
        If type.Contains("int") Then Return Convert.ToInt64(Convert.ToDouble(v, inv))
        If type = "float" OrElse type = "real" OrElse type.StartsWith("dec") OrElse type.StartsWith("num") Then Return Convert.ToDouble(v, inv)
        Dim s = Convert.ToString(v, inv)
        Dim d As Date
        If TypeOf v Is String AndAlso s.Length >= 8 AndAlso Date.TryParse(s, inv, DateTimeStyles.None, d) Then
            Dim fmt As String = Nothing
            Select Case style
                Case 0, 100 : fmt = "MMM d yyyy h:mmtt"
                Case 101 : fmt = "MM/dd/yyyy"
                Case 103 : fmt = "dd/MM/yyyy"
                Case 106 : fmt = "dd MMM yyyy"
                Case 108 : fmt = "HH:mm:ss"
                Case 112 : fmt = "yyyyMMdd"
                Case 120 : fmt = "yyyy-MM-dd HH:mm:ss"
                Case 23 : fmt = "yyyy-MM-dd"
            End Select
            If fmt IsNot Nothing Then s = d.ToString(fmt, inv)
        End If
        Dim m = Text.RegularExpressions.Regex.Match(type, "\((\d+)\)")
        If m.Success AndAlso s.Length > CInt(m.Groups(1).Value) Then s = s.Substring(0, CInt(m.Groups(1).Value))
        Return s
    End Function
End Class

<SqliteFunction(Name:="tsql_getdate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class FnGetDate
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        Return Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function
End Class
