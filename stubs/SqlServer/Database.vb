' Stands in for Microsoft SQL Server: one database of the stand-in server, kept as a SQLite file; the T-SQL the
' library sends is turned into SQLite here (TOP n, N'..', string +, CONVERT/LEFT/RIGHT/GETDATE, IDENTITY,
' master.dbo.sysdatabases, SET options, sp_tablecollations and INSERT BULK of SqlBulkCopy, CREATE/DROP DATABASE).
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Wraps one open SQLite connection per database file in the program's data folder, matched to the
''' database name without regard to case. Execute marks statement ends outside string literals and
''' splits the batch. It lets Special answer the statements it recognises and otherwise sends each
''' through Translate to RunSqlite, which turns SQLite errors into SQL Server error numbers. The
''' table named by INSERT BULK stays on the instance, so BulkInsert needs an earlier Execute
''' carrying that statement and clears the name when done.
''' </summary>
Public Class Database
    Private ReadOnly _cn As SqliteConnection
    Private _fmtOnly As Boolean
    Private _bulkTable As String
    Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Private Sub New(file As String)
        _cn = New SqliteConnection("Data Source=" & file & ";Version=3")
        _cn.Open()
    End Sub

    Public Shared Function FileOf(name As String) As String
        ' Names with characters other than letters, digits, underscores, hyphens, dots and spaces
        ' are never found, though SQL Server accepts them in bracketed database names.
        If Not Regex.IsMatch(name, "^[\w\-. ]+$") Then Return Nothing
        For Each f In Directory.GetFiles(Program.DataFolder, "*.db")
            If String.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase) Then Return f
        Next
        Return Nothing
    End Function

    Public Shared Function Open(name As String) As Database
        Dim f = FileOf(name)
        If f Is Nothing AndAlso name.ToLower = "master" Then f = Path.Combine(Program.DataFolder, "master.db")
        If f Is Nothing Then Throw New SqlError(4060, "Cannot open database " & name)
        Return New Database(f)
    End Function

    Public Sub Close()
        _cn.Close()
    End Sub

    Public Sub Run(sql As String)
        Using cmd = _cn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Splits a batch into statements (at ';', SET .. ON|OFF and EXEC outside quotes) and runs them.</summary>
    Public Function Execute(batch As String, params As Dictionary(Of String, Object), inTran As Boolean) As List(Of Result)
        Dim results As New List(Of Result)
        _fmtOnly = False
        Dim marked = MapCode(batch, Function(c, prevLit, nextLit)
                                        c = Regex.Replace(c, "\bSET\s+\w+\s+(ON|OFF)\b", ChrW(1) & "$0" & ChrW(1), Opt)
                                        c = Regex.Replace(c, "\bEXEC(UTE)?\s", ChrW(1) & "$0", Opt)
                                        Return c.Replace(";", ChrW(1))
                                    End Function)
        For Each part In marked.Split(ChrW(1))
            Dim s = part.Trim
            If s = "" Then Continue For
            Dim r = Special(s, inTran)
            ' SET statements other than FMTONLY are dropped without effect, whereas SQL Server
            ' applies the option.
            If r Is Nothing AndAlso Not (Regex.IsMatch(s, "^SET\s", Opt) OrElse (_fmtOnly AndAlso Not Regex.IsMatch(s, "^select\s", Opt))) Then
                ' @@trancount becomes 1 or 0, so nested transactions still read as 1, unlike SQL
                ' Server's nesting depth.
                r = RunSqlite(Translate(s.Replace("@@trancount", If(inTran, "1", "0"))), params)
            End If
            If r IsNot Nothing Then results.Add(r)
        Next
        Return results
    End Function

    ''' <summary>Statements SQLite has no counterpart for; Nothing when s is not one of them.</summary>
    Private Function Special(s As String, inTran As Boolean) As Result
        Dim m = Regex.Match(s, "^SET\s+FMTONLY\s+(ON|OFF)$", Opt)
        If m.Success Then _fmtOnly = m.Groups(1).Value.ToUpper = "ON" : Return Nothing
        m = Regex.Match(s, "^exec(?:ute)?\s+\S*sp_tablecollations_\d+\s+N?'(.*)'$", Opt)
        If m.Success Then
            Dim table = Unquote(m.Groups(1).Value.Replace("''", "'"))
            Dim res As New Result With {.Columns = New List(Of Column) From {
                New Column With {.Name = "colid", .Kind = ColKind.Int}, New Column With {.Name = "name", .Kind = ColKind.NVarChar},
                New Column With {.Name = "tds_collation", .Kind = ColKind.NVarChar}, New Column With {.Name = "collation", .Kind = ColKind.NVarChar}}}
            Dim cols = RunSqlite("PRAGMA table_info([" & table & "])", Nothing)
            For Each row In cols.Rows
                ' The two collation columns are null here, while SQL Server reports each column's
                ' collation.
                res.Rows.Add(New Object() {res.Rows.Count + 1, row(1), Nothing, Nothing})
            Next
            If res.Rows.Count = 0 Then Throw New SqlError(208, "Invalid object name '" & table & "'.")
            Return res
        End If
        m = Regex.Match(s, "^insert\s+bulk\s+(.+?)\s*\(", Opt)
        If m.Success Then _bulkTable = Unquote(m.Groups(1).Value) : Return New Result
        m = Regex.Match(s, "^(create|drop)\s+database\s+\[?([^\]]+?)\]?$", Opt)
        If m.Success Then
            Dim name = m.Groups(2).Value, f = FileOf(name)
            If m.Groups(1).Value.ToLower = "create" Then
                If f IsNot Nothing Then Throw New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
                If Not Regex.IsMatch(name, "^[\w\-. ]+$") Then Throw New SqlError(102, "Incorrect syntax near '" & name & "'.")
                File.WriteAllBytes(Path.Combine(Program.DataFolder, name & ".db"), New Byte() {})
            Else
                If f Is Nothing Then Throw New SqlError(3701, "Cannot drop the database '" & name & "', because it does not exist or you do not have permission.")
                SqliteConnection.ClearAllPools()
                File.Delete(f)
            End If
            Return New Result
        End If
        Return Nothing
    End Function

    Private Shared Function Unquote(name As String) As String
        Dim parts = Regex.Matches(name, "\[([^\]]*)\]|""([^""]*)""|([^.\s]+)")
        Dim last = parts(parts.Count - 1)
        Return last.Groups(1).Value & last.Groups(2).Value & last.Groups(3).Value
    End Function

    ''' <summary>Applies f to the parts of sql outside string literals; f also learns whether a literal comes before / after.</summary>
    Private Shared Function MapCode(sql As String, f As Func(Of String, Boolean, Boolean, String)) As String
        Dim parts = Regex.Split(sql, "('(?:[^']|'')*')")
        Dim sb As New Text.StringBuilder
        For i = 0 To parts.Length - 1
            If i Mod 2 = 1 Then sb.Append(parts(i)) Else sb.Append(f(parts(i), i > 0, i < parts.Length - 1))
        Next
        Return sb.ToString
    End Function

    Private Function Translate(s As String) As String
        Dim isCreate = Regex.IsMatch(s, "^(create|alter)\s+table\b", Opt)
        s = MapCode(s, Function(c, prevLit, nextLit)
                           If nextLit Then c = Regex.Replace(c, "(^|\W)N$", "$1")
                           If prevLit Then c = Regex.Replace(c, "^\s*\+", " ||")
                           If nextLit Then c = Regex.Replace(c, "\+\s*$", "|| ")
                           c = Regex.Replace(c, "\bmaster\s*\.\s*(dbo\s*)?\.\s*sysdatabases\b|\bsys\.databases\b", AddressOf DatabaseList, Opt)
                           c = Regex.Replace(c, "\[?dbo\]?\.(?=[\[\w])", "", Opt)
                           c = Regex.Replace(c, "\bconvert\s*\(\s*(\w+(?:\s*\(\s*\d+\s*\))?)\s*,", "tsql_convert('$1',", Opt)
                           c = Regex.Replace(c, "\b(left|right)\s*\(", "tsql_$1(", Opt)
                           c = Regex.Replace(c, "\bgetdate\s*\(\s*\)", "tsql_getdate()", Opt)
                           c = Regex.Replace(c, "\blen\s*\(", "length(", Opt)
                           c = Regex.Replace(c, "\bisnull\s*\(", "ifnull(", Opt)
                           c = Regex.Replace(c, "@@identity\b|\bscope_identity\s*\(\s*\)", "last_insert_rowid()", Opt)
                           If isCreate Then
                               ' Seed and increment are discarded; SQLite numbers AUTOINCREMENT
                               ' keys upward by one instead of following IDENTITY(seed,
                               ' increment).
                               c = Regex.Replace(c, "\bint\s+identity\s*(\(\s*\d+\s*,\s*\d+\s*\))?(\s+not\s+null)?\s+primary\s+key", "INTEGER PRIMARY KEY AUTOINCREMENT", Opt)
                               ' Any other IDENTITY column loses automatic numbering entirely,
                               ' since SQLite fills in values only for an INTEGER PRIMARY KEY.
                               c = Regex.Replace(c, "\bidentity\s*(\(\s*\d+\s*,\s*\d+\s*\))?", "", Opt)
                               c = Regex.Replace(c, "\(\s*max\s*\)", "(1073741823)", Opt)
                               c = Regex.Replace(c, "\b(n?varchar|n?char|n?text)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", Opt)
                           End If
                           Return c
                       End Function)
        Dim m = Regex.Match(s, "^(select\s+(?:distinct\s+)?)top\s*\(?\s*(\d+)\s*\)?\s", Opt)
        ' Only a TOP right after the opening SELECT becomes LIMIT; a TOP inside a subquery is left
        ' as written.
        If m.Success Then s = m.Groups(1).Value & s.Substring(m.Length) & " LIMIT " & m.Groups(2).Value
        Return s
    End Function

    Private Shared Function DatabaseList(m As Match) As String
        Dim names As New List(Of String)
        For Each f In Directory.GetFiles(Program.DataFolder, "*.db")
            names.Add("SELECT '" & Path.GetFileNameWithoutExtension(f).Replace("'", "''") & "' AS name")
        Next
        If names.Count = 0 Then Return "(SELECT NULL AS name WHERE 0)"
        Return "(" & String.Join(" UNION ALL ", names) & ")"
    End Function

    Private Function RunSqlite(sql As String, params As Dictionary(Of String, Object)) As Result
        Dim res As New Result
        Try
            Using cmd = _cn.CreateCommand()
                cmd.CommandText = sql
                If params IsNot Nothing Then
                    For Each p In params
                        If sql.IndexOf(p.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then cmd.Parameters.AddWithValue(p.Key, p.Value)
                    Next
                End If
                Using rdr = cmd.ExecuteReader()
                    If rdr.FieldCount = 0 Then
                        If Regex.IsMatch(sql, "^(insert|update|delete)\s", Opt) Then res.Count = rdr.RecordsAffected
                        Return res
                    End If
                    While rdr.Read()
                        Dim v(rdr.FieldCount - 1) As Object
                        For i = 0 To rdr.FieldCount - 1
                            Try
                                v(i) = rdr.GetValue(i)
                            Catch ex As Exception
                                v(i) = Nothing
                            End Try
                        Next
                        If Not _fmtOnly Then res.Rows.Add(v)
                    End While
                    res.Columns = Describe(rdr, res.Rows)
                    res.Count = res.Rows.Count
                End Using
            End Using
        Catch ex As SqliteException
            Dim m = Regex.Match(ex.Message, "no such table: (\S+)")
            If m.Success Then Throw New SqlError(208, "Invalid object name '" & m.Groups(1).Value & "'.")
            m = Regex.Match(ex.Message, "no such column: (\S+)")
            If m.Success Then Throw New SqlError(207, "Invalid column name '" & m.Groups(1).Value & "'.")
            ' Other SQLite failures become 2627 when the message mentions UNIQUE and 102
            ' otherwise, not the number SQL Server would raise for that failure.
            Throw New SqlError(If(ex.Message.Contains("UNIQUE"), 2627, 102), ex.Message.Replace(vbLf, " "))
        End Try
        Return res
    End Function

    ''' <summary>Column kinds from the declared types, or from the values for expressions.</summary>
    Private Shared Function Describe(rdr As SqliteDataReader, rows As List(Of Object())) As List(Of Column)
        Dim cols As New List(Of Column)
        Dim schema As DataTable = Nothing
        Try
            schema = rdr.GetSchemaTable()
        Catch ex As Exception
        End Try
        For i = 0 To rdr.FieldCount - 1
            Dim c As New Column With {.Name = rdr.GetName(i)}
            Dim decl = rdr.GetDataTypeName(i).ToUpper
            If decl.Contains("BIGINT") Then
                c.Kind = ColKind.BigInt
            ElseIf decl.Contains("INT") Then
                c.Kind = ColKind.Int
            ElseIf decl.Contains("BIT") OrElse decl.Contains("BOOL") Then
                c.Kind = ColKind.Bit
            ElseIf decl.Contains("DATE") OrElse decl.Contains("TIME") Then
                c.Kind = ColKind.DateTime
            ElseIf Regex.IsMatch(decl, "REAL|FLOA|DOUB|DEC|NUM|MONEY") Then
                c.Kind = ColKind.Float
            ElseIf Regex.IsMatch(decl, "CHAR|TEXT|CLOB") Then
                c.Kind = ColKind.NVarChar
                Dim m = Regex.Match(decl, "\(\s*(\d+)")
                If m.Success Then c.MaxChars = CInt(Math.Min(Int32.MaxValue, CLng(m.Groups(1).Value)))
            Else
                c.Kind = Infer(rows, i)
            End If
            If c.Kind = ColKind.NVarChar Then
                For Each r In rows
                    If r(i) IsNot Nothing AndAlso Not IsDBNull(r(i)) AndAlso CStr(TdsWriter.ToKind(ColKind.NVarChar, r(i))).Length > c.MaxChars Then c.MaxChars = 4001
                Next
            End If
            If schema IsNot Nothing AndAlso i < schema.Rows.Count Then
                Dim sr = schema.Rows(i)
                If Not IsDBNull(sr("AllowDBNull")) Then c.Nullable = CBool(sr("AllowDBNull"))
                If Not IsDBNull(sr("IsAutoIncrement")) Then c.Identity = CBool(sr("IsAutoIncrement"))
                If c.Identity Then c.Nullable = False
            End If
            cols.Add(c)
        Next
        Return cols
    End Function

    Private Shared Function Infer(rows As List(Of Object()), i As Integer) As ColKind
        Dim kind As ColKind = ColKind.NVarChar, seen = False
        For Each r In rows
            Dim v = r(i)
            If v Is Nothing OrElse IsDBNull(v) Then Continue For
            Dim k As ColKind
            If TypeOf v Is Long OrElse TypeOf v Is Integer Then
                k = If(Math.Abs(Convert.ToDouble(v)) <= Int32.MaxValue, ColKind.Int, ColKind.BigInt)
            ElseIf TypeOf v Is Double OrElse TypeOf v Is Decimal Then
                k = ColKind.Float
            ElseIf TypeOf v Is Date Then
                k = ColKind.DateTime
            ElseIf TypeOf v Is Boolean Then
                k = ColKind.Bit
            Else
                Return ColKind.NVarChar
            End If
            If Not seen Then
                kind = k : seen = True
            ElseIf k <> kind Then
                If (k = ColKind.Float OrElse kind = ColKind.Float) AndAlso k <> ColKind.DateTime AndAlso kind <> ColKind.DateTime Then kind = ColKind.Float Else If k = ColKind.BigInt AndAlso kind = ColKind.Int Then kind = k Else If Not (k = ColKind.Int AndAlso kind = ColKind.BigInt) Then Return ColKind.NVarChar
            End If
        Next
        Return kind
    End Function

    ''' <summary>Stores the rows of a bulk-load packet in the table named by the INSERT BULK before it.</summary>
    Public Function BulkInsert(names As List(Of String), rows As List(Of Object()), inTran As Boolean) As Integer
        If _bulkTable Is Nothing Then Throw New InvalidOperationException("no INSERT BULK")
        Dim cols As New List(Of String), ps As New List(Of String)
        For i = 0 To names.Count - 1
            cols.Add("[" & names(i) & "]") : ps.Add("@p" & i)
        Next
        Dim tran = If(inTran, Nothing, _cn.BeginTransaction())
        Using cmd = _cn.CreateCommand()
            cmd.CommandText = "INSERT INTO [" & _bulkTable & "] (" & String.Join(",", cols) & ") VALUES (" & String.Join(",", ps) & ")"
            For Each row In rows
                cmd.Parameters.Clear()
                For i = 0 To names.Count - 1
                    cmd.Parameters.AddWithValue("@p" & i, row(i))
                Next
                cmd.ExecuteNonQuery()
            Next
        End Using
        If tran IsNot Nothing Then tran.Commit()
        _bulkTable = Nothing
        Return rows.Count
    End Function
End Class
