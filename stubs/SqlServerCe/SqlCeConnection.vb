' Stands in for System.Data.SqlServerCe (SQL Server Compact): SqlCeConnection, SqlCeEngine and SqlCeException.
' A database is one SQLite file opened through Mono.Data.Sqlite; the password it requires and whether it is
' case sensitive are kept inside the file, in the hidden table __sysCeInfo.
Imports System.Data.Common
Imports System.IO
Imports System.Security.Cryptography
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeException
        Inherits DbException
        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class SqlCeConnection
        Implements IDisposable
        Public Property ConnectionString As String
        Friend Inner As SqliteConnection
        Friend CaseSensitive As Boolean

        Public Sub New()
        End Sub
        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Inner Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public ReadOnly Property DataSource As String
            Get
                Return FilePath(ConnectionString)
            End Get
        End Property

        ' Opens the file and checks the password kept in it, as SQL Server Compact does.
        Public Sub Open()
            If Inner IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Dim cn As SqliteConnection = OpenChecked(ConnectionString)
            CaseSensitive = (GetInfo(cn, "CaseSensitive") = "True")
            If CaseSensitive Then Exec(cn, "PRAGMA case_sensitive_like = ON")
            Inner = cn
        End Sub

        Public Sub Close()
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ' ---- shared helpers of the stand-in ----
        Friend Shared Function Setting(ByVal connectionString As String, ByVal key As String) As String
            Dim b As New DbConnectionStringBuilder()
            b.ConnectionString = If(connectionString, "")
            Dim v As Object = Nothing
            If b.TryGetValue(key, v) Then Return CStr(v).Trim()
            Return Nothing
        End Function

        ' Data Source, with |DataDirectory| taken from the AppDomain's "DataDirectory" data, else the app base folder.
        Friend Shared Function FilePath(ByVal connectionString As String) As String
            Dim ds As String = If(Setting(connectionString, "Data Source"), "")
            Const Macro As String = "|DataDirectory|"
            If ds.StartsWith(Macro, StringComparison.OrdinalIgnoreCase) Then
                Dim dir As String = TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String)
                If String.IsNullOrEmpty(dir) Then dir = AppDomain.CurrentDomain.BaseDirectory
                Dim rest As String = ds.Substring(Macro.Length).TrimStart("\"c, "/"c).Replace("\"c, Path.DirectorySeparatorChar)
                ds = Path.Combine(dir, rest)
            End If
            Return ds
        End Function

        Friend Shared Function OpenFile(ByVal file As String) As SqliteConnection
            Dim b As New DbConnectionStringBuilder()
            b("Data Source") = file
            b("Version") = 3
            Dim cn As New SqliteConnection(b.ConnectionString)
            cn.Open()
            Return cn
        End Function

        ' The file must exist, be a database made by SqlCeEngine, and the password must match.
        Friend Shared Function OpenChecked(ByVal connectionString As String) As SqliteConnection
            Dim file As String = FilePath(connectionString)
            If file = "" OrElse Not IO.File.Exists(file) Then
                Throw New SqlCeException("The database file cannot be found. Check the path to the database. [ Data Source = " & file & " ]")
            End If
            Dim cn As SqliteConnection = OpenFile(file)
            Dim stored As String
            Try
                stored = GetInfo(cn, "Password")
            Catch ex As SqliteException
                cn.Dispose()
                Throw New SqlCeException("The database file may be corrupted or is not a SQL Server Compact database. [ Data Source = " & file & " ]", ex)
            End Try
            ' The password is only compared with a SHA-256 hash kept in __sysCeInfo, and the rows
            ' stay unencrypted in the SQLite file, whereas SQL Server Compact encrypts a
            ' password-protected database.
            If stored <> Hash(Setting(connectionString, "Password")) Then
                cn.Dispose()
                Throw New SqlCeException("The specified password does not match the database password. [ Data Source = " & file & " ]")
            End If
            Return cn
        End Function

        Friend Shared Function Hash(ByVal password As String) As String
            Using sha As SHA256 = SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(If(password, ""))))
            End Using
        End Function

        Friend Shared Function GetInfo(ByVal cn As SqliteConnection, ByVal key As String) As String
            Using c As SqliteCommand = cn.CreateCommand()
                c.CommandText = "SELECT Value FROM __sysCeInfo WHERE [Key] = @k"
                c.Parameters.AddWithValue("@k", key)
                Return Convert.ToString(c.ExecuteScalar())
            End Using
        End Function

        Friend Shared Sub SetInfo(ByVal cn As SqliteConnection, ByVal key As String, ByVal value As String)
            Using c As SqliteCommand = cn.CreateCommand()
                c.CommandText = "INSERT OR REPLACE INTO __sysCeInfo ([Key], Value) VALUES (@k, @v)"
                c.Parameters.AddWithValue("@k", key)
                c.Parameters.AddWithValue("@v", value)
                c.ExecuteNonQuery()
            End Using
        End Sub

        Friend Shared Sub Exec(ByVal cn As SqliteConnection, ByVal sql As String)
            Using c As SqliteCommand = cn.CreateCommand()
                c.CommandText = sql
                c.ExecuteNonQuery()
            End Using
        End Sub
    End Class

    Public Enum RepairOption
        DeleteCorruptedRows
        RecoverCorruptedRows
        RecoverAllPossibleRows
        RecoverAllOrFail
    End Enum

    Public Class SqlCeEngine
        Implements IDisposable
        Public Property LocalConnectionString As String

        Public Sub New()
        End Sub
        Public Sub New(ByVal connectionString As String)
            LocalConnectionString = connectionString
        End Sub

        ' A new file that will require the connection string's password; Case Sensitive is fixed here.
        Public Sub CreateDatabase()
            Dim file As String = SqlCeConnection.FilePath(LocalConnectionString)
            If file = "" Then Throw New SqlCeException("The Data Source of the connection string is empty.")
            If IO.File.Exists(file) Then Throw New SqlCeException("The database file already exists. [ " & file & " ]")
            Dim cs As Boolean = False
            Boolean.TryParse(SqlCeConnection.Setting(LocalConnectionString, "Case Sensitive"), cs)
            Using cn As SqliteConnection = SqlCeConnection.OpenFile(file)
                SqlCeConnection.Exec(cn, "CREATE TABLE __sysCeInfo ([Key] NVARCHAR(50) PRIMARY KEY, Value NVARCHAR(255))")
                SqlCeConnection.SetInfo(cn, "Password", SqlCeConnection.Hash(SqlCeConnection.Setting(LocalConnectionString, "Password")))
                SqlCeConnection.SetInfo(cn, "CaseSensitive", cs.ToString())
            End Using
        End Sub

        ' destConnectionString Nothing, or with an empty Data Source: the same file. Its Password, when given, is the new one.
        Public Sub Compact(ByVal destConnectionString As String)
            Using cn As SqliteConnection = SqlCeConnection.OpenChecked(LocalConnectionString)
                Dim dest As String = If(destConnectionString Is Nothing, "", SqlCeConnection.FilePath(destConnectionString))
                Dim pwd As String = If(destConnectionString Is Nothing, Nothing, SqlCeConnection.Setting(destConnectionString, "Password"))
                If dest = "" Then
                    If pwd IsNot Nothing Then SqlCeConnection.SetInfo(cn, "Password", SqlCeConnection.Hash(pwd))
                    SqlCeConnection.Exec(cn, "VACUUM")
                Else
                    If IO.File.Exists(dest) Then Throw New SqlCeException("The database file already exists. [ " & dest & " ]")
                    Using c As SqliteCommand = cn.CreateCommand()
                        c.CommandText = "VACUUM INTO @f"
                        c.Parameters.AddWithValue("@f", dest)
                        c.ExecuteNonQuery()
                    End Using
                    Using d As SqliteConnection = SqlCeConnection.OpenFile(dest)
                        SqlCeConnection.SetInfo(d, "Password", SqlCeConnection.Hash(pwd))
                    End Using
                End If
            End Using
        End Sub

        Public Sub Shrink()
            Using cn As SqliteConnection = SqlCeConnection.OpenChecked(LocalConnectionString)
                SqlCeConnection.Exec(cn, "VACUUM")
            End Using
        End Sub

        Public Function Verify() As Boolean
            Using cn As SqliteConnection = SqlCeConnection.OpenChecked(LocalConnectionString)
                Try
                    Using c As SqliteCommand = cn.CreateCommand()
                        c.CommandText = "PRAGMA integrity_check"
                        Return Convert.ToString(c.ExecuteScalar()) = "ok"
                    End Using
                Catch ex As SqliteException
                    Return False
                End Try
            End Using
        End Function

        ' SQLite keeps no row-level recovery: the file is rebuilt (indexes, then pages) as far as SQLite can.
        Public Sub Repair(ByVal connectionString As String, ByVal options As RepairOption)
            ' The options argument is never read, so every RepairOption runs the same REINDEX and
            ' VACUUM, whereas SQL Server Compact uses it to decide whether corrupted rows are
            ' deleted, recovered, or cause the repair to fail.
            Using cn As SqliteConnection = SqlCeConnection.OpenChecked(If(connectionString, LocalConnectionString))
                SqlCeConnection.Exec(cn, "REINDEX")
                SqlCeConnection.Exec(cn, "VACUUM")
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
