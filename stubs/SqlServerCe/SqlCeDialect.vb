' Stands in for the SQL dialect of SQL Server Compact: the only place where the T-SQL that callers send is turned
' into SQL that SQLite runs (sp_rename, TOP n, information_schema views, NVARCHAR(MAX), CLUSTERED, case sensitivity).
Imports System.Text.RegularExpressions

Namespace System.Data.SqlServerCe

    Friend Module SqlCeDialect
        Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Private Const UserTables As String = "type = 'table' AND substr(name, 1, 5) <> '__sys' AND substr(name, 1, 7) <> 'sqlite_'"
        Private ReadOnly TablesView As String =
            "(SELECT name COLLATE NOCASE AS TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM main.sqlite_master WHERE " & UserTables & ")"
        Private ReadOnly ColumnsView As String =
            "(SELECT m.name COLLATE NOCASE AS TABLE_NAME, p.name COLLATE NOCASE AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION," &
            " p.type AS DATA_TYPE, CASE p.""notnull"" WHEN 0 THEN 'YES' ELSE 'NO' END AS IS_NULLABLE" &
            " FROM main.sqlite_master m, pragma_table_info(m.name) p WHERE m." & UserTables.Replace("(name", "(m.name") & ")"

        Friend Function Translate(ByVal sql As String, ByVal caseSensitive As Boolean) As String
            Dim m As Match = Regex.Match(sql, "^\s*(exec\s+)?sp_rename\s+'([^']*)'\s*,\s*'([^']*)'\s*;?\s*$", Opt)
            If m.Success Then Return "ALTER TABLE [" & m.Groups(2).Value & "] RENAME TO [" & m.Groups(3).Value & "]"
            sql = Regex.Replace(sql, "\binformation_schema\.tables\b", TablesView, Opt)
            sql = Regex.Replace(sql, "\binformation_schema\.columns\b", ColumnsView, Opt)
            ' SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n
            sql = Regex.Replace(sql, "^(\s*select\s+(?:distinct\s+)?)top\s*\(?\s*(\d+)\s*\)?\s+(.*?)[\s;]*$", "$1$3 LIMIT $2", Opt)
            If Regex.IsMatch(sql, "^\s*(create|alter)\s+table\b", Opt) Then
                sql = Regex.Replace(sql, "\(\s*max\s*\)", "", Opt)
                sql = Regex.Replace(sql, "\b(non)?clustered\b", "", Opt)
                ' Text columns of a database that is not case sensitive compare without case.
                If Not caseSensitive Then sql = Regex.Replace(sql, "(?<![\[\w])(n?varchar|n?char|n?text)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", Opt)
            End If
            Return sql
        End Function
    End Module

End Namespace
