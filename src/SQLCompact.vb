Imports System.Data.SqlServerCe
Imports System.Math
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Linq
Imports System.Globalization
Public Class SQLCompact

    ''' <summary>
    ''' Selects which date-literal syntax MyDateFormat emits. Only the private DatabaseEngine
    ''' property holds a value of this type, and its initial value and every assignment in this
    ''' class set SQLDB.
    ''' </summary>
    Public Enum DbEngineEnum
        JETDB = 0
        SQLDB = 1
        MYSQLDB = 2
        SQLLite = 3
    End Enum
    ''' <summary>
    ''' Path of the SQL Server Compact database file. The ConnectionString getter reads it on every
    ''' call, so changing it redirects every later helper that builds its own connection. DataBases
    ''' swaps it to "master" for a while.
    ''' </summary>
    Public Shared Property Database As String = ""

    ''' <summary>
    ''' Holds the engine used by DatabaseCreate, DatabaseChangePassword and DatabaseRepair. Each of
    ''' them assigns a new SqlCeEngine and disposes it before returning, so between calls this field
    ''' refers to a disposed instance.
    ''' </summary>
    Public Shared WithEvents Engine As SqlCeEngine = Nothing
    Public Shared Property CaseSensitive As Boolean = False
    ''' <summary>
    ''' Goes into the Password clause of the built connection string. OpenConnection blanks it when
    ''' credentials are not used.
    ''' </summary>
    Public Shared Property PassWord As String = ""
    Public Shared Property UserName As String = ""
    Public Shared Property QueryString As String = ""
    Public Shared Property UserFullName As String = ""
    Public Shared Property UseDataFolder As Boolean = False
    ''' <summary>
    ''' Shared connection. OpenCommand, OpenRS(String), OpenSchema(String), Table_Clear(String) and
    ''' TableCopy(String, String) replace it with a new opened instance. OpenDataSet(String),
    ''' OpenDataTable(String) and RecordSeek without a connection argument use whatever instance it
    ''' holds, so it must have been assigned before they run.
    ''' </summary>
    Public Shared WithEvents Connection As SqlCeConnection
    ''' <summary>
    ''' When non-empty, this is returned as-is by ConnectionString, in place of the string built
    ''' from Database, PassWord and CaseSensitive.
    ''' </summary>
    Private Shared _ConnectionString As String = ""
    Public Shared Property KeepLog As Boolean = False
    Public Shared Property ConnectionTimeout As Integer = 0
    ''' <summary>
    ''' Applied to every command created by the OpenCommand, OpenRS and RunQuery overloads.
    ''' MasterConnection resets it to 0.
    ''' </summary>
    Public Shared Property CommandTimeOut As Integer = 0

    ''' <summary>
    ''' Read only by MyDateFormat to choose a branch. It starts as SQLDB, and MasterConnection and
    ''' OpenConnection set it to SQLDB again.
    ''' </summary>
    Private Shared Property DatabaseEngine As DbEngineEnum = DbEngineEnum.SQLDB

    Public Shared Property LogFile As String

    ''' <summary>
    ''' Loads one record into TheClass by late binding. TheClass must expose FieldsToUpdate,
    ''' DateFields and Exists, plus one property for each listed field. A SELECT of the listed
    ''' fields is built and filtered on the key, and values are copied only when exactly one row
    ''' comes back. Zero rows, or more than one, set Exists to False and leave every field property
    ''' as it was.
    ''' </summary>
    Public Shared Sub Read(ByVal TableName As String, ByVal PrimaryKey As String, ByVal PrimaryKeyValue As String, ByVal PrimaryKeyType As FieldType, ByRef TheClass As Object)
        Dim dt As New DataTable
        TheClass.FieldsToUpdate = clsDL.MvRemoveBlanks(TheClass.FieldsToUpdate, ",")
        ' Set the fields we need to read from the data to populate the class
        ' Load all fields if FieldsToUpdate is set to asterisk
        If TheClass.FieldsToUpdate = "*" Then TheClass.FieldsToUpdate = SQLCompact.Table_FieldNames(TableName, False, ",")
        Dim Command As String
        Dim sWhere As String = ""
        ' String keys are quoted with embedded single quotes doubled, so O'Hara becomes 'O''Hara'.
        ' Integer and Long keys go through Val, so "12abc" gives 12 and "abc" gives 0, and the key
        ' is written unquoted.
        Select Case PrimaryKeyType
            Case FieldType.OfString
                sWhere = " WHERE [" & PrimaryKey & "] = '" & Replace(PrimaryKeyValue, "'", "''") & "'"
            Case FieldType.OfInteger, FieldType.OfLong
                sWhere = " WHERE [" & PrimaryKey & "] = " & Val(PrimaryKeyValue)
        End Select
        Command = clsDL.BuildSelectCommand(TableName, TheClass.FieldsToUpdate, ",") & sWhere & ";"
        ' OpenDataTable uses the shared Connection without opening it. SqlCeDataAdapter.Fill opens
        ' a closed connection and closes it again afterwards.
        dt = OpenDataTable(Command)
        ' Load the DataTable into the class
        Dim Fields() As String = Strings.Split(TheClass.FieldsToUpdate, ",")
        Dim TotFields As Integer = UBound(Fields)
        ' Rows.Count - 1 = 0 holds only when exactly one row was returned.
        If dt.Rows.Count - 1 = 0 Then
            TheClass.Exists = True
            For Each row As DataRow In dt.Rows
                Dim fld As String
                Dim val As Object
                For k As Integer = 0 To TotFields
                    fld = Fields(k).ToString
                    ' val holds the cell's text, or Nothing when the cell's runtime type is
                    ' DBNull. Len(Nothing) is 0 in Visual Basic, so null dates reach the Nothing
                    ' branch below.
                    val = row(fld).ToString
                    Select Case row(fld).GetType.ToString
                        Case "System.DBNull"
                            val = Nothing
                    End Select

                    ' Fields named in DateFields are rebuilt with CDate from their text. An
                    ' unparsable text throws InvalidCastException.
                    If clsDL.MvSearch(TheClass.DateFields, fld, ",") > 0 Then
                        ' Field is a date type
                        If Len(val) > 0 Then
                            clsDL.PropertySet(TheClass, fld, CDate(val))
                        Else
                            clsDL.PropertySet(TheClass, fld, Nothing)
                        End If
                    Else
                        ' Non-date fields receive the typed cell value rather than its text, or
                        ' Nothing when the cell was null.
                        clsDL.PropertySet(TheClass, fld, If(val Is Nothing, Nothing, row(Fields(k))))
                    End If
                Next
            Next
        Else
            TheClass.Exists = False
        End If
        ' The Fill above leaves the connection as it found it, so this Close only has an effect
        ' when Connection was already open.
        Connection.Close()
        dt.Dispose()
    End Sub

    ''' <summary>
    ''' Writes TheClass back to TableName. An ID of -1 marks a new record: the next ID is taken as
    ''' the current maximum of PrimaryKey plus one, and an INSERT is built; otherwise an UPDATE
    ''' keyed on PrimaryKey is built. For an empty table, MAX returns a single NULL row, which
    ''' RemNull turns into "" and Val into 0, so the first ID is 1.
    ''' </summary>
    Public Shared Sub Save(ByVal TableName As String, ByVal PrimaryKey As String, ByRef TheClass As Object)
        Dim Command As SqlCeCommand
        Dim sqlCommand As String
        Dim DateIndex As Integer
        Dim PropertyIndex As Integer

        If TheClass.ID = -1 Then
            TheClass.ID = SQLCompact.TableMaxValue(TableName, PrimaryKey) + 1
            TheClass.IsNew = True
        End If
        ' Save Data Into Table
        TheClass.FieldsToUpdate = clsDL.MvRemoveBlanks(TheClass.FieldsToUpdate, ",")
        ' If Fields Value is an asterisk then all fields will be updated
        If TheClass.FieldsToUpdate = "*" Then TheClass.FieldsToUpdate = Table_FieldNames(TableName, False, ",")
        If TheClass.IsNew = True Then
            sqlCommand = clsDL.BuildInsertCommand(TableName, TheClass.FieldsToUpdate, ",")
        Else
            sqlCommand = clsDL.BuildUpdateCommand(TableName, TheClass.FieldsToUpdate, PrimaryKey, ",")
        End If
        ' OpenCommand replaces the shared Connection with a freshly opened one. Save closes it
        ' again right after ExecuteNonQuery.
        Command = OpenCommand(sqlCommand)
        Dim Fields() As String = Strings.Split(TheClass.FieldsToUpdate, ",")
        Dim TotFields As Integer = UBound(Fields)
        Dim field As String
        With Command
            ' Each parameter is named "@" plus the field name, so the names must match those that
            ' clsDL.BuildInsertCommand or clsDL.BuildUpdateCommand wrote into the command text.
            .Parameters.Clear()
            For PropertyIndex = 0 To TotFields
                field = Fields(PropertyIndex).ToString
                DateIndex = clsDL.MvSearch(TheClass.DateFields, field, ",")
                ' A positive position from clsDL.MvSearch is treated as "field is listed in
                ' DateFields". Property values that IsDate accepts are sent as DateTime; anything
                ' else, including Nothing, is sent as DBNull.
                If DateIndex > 0 Then
                    ' Field is a date type
                    If Len(field) = 0 Then
                        .Parameters.AddWithValue("@" & field, DBNull.Value)
                    Else
                        .Parameters.AddWithValue("@" & field, If(IsDate(clsDL.PropertyGet(TheClass, field)), CDate(clsDL.PropertyGet(TheClass, field)), DBNull.Value))
                    End If
                Else
                    ' All other fields pass the property value unconverted, so its .NET type
                    ' decides the parameter type.
                    .Parameters.AddWithValue("@" & field, clsDL.PropertyGet(TheClass, field))
                End If
            Next
            .ExecuteNonQuery()
            Connection.Close()
        End With
        Command.Dispose()
    End Sub

    ''' <summary>
    ''' Keys are stored with the computer name prefixed, so each machine keeps its own settings in
    ''' one Parameters table. On machine PC1, key "Theme" reads the row "PC1-Theme". A missing row
    ''' gives "" from RecordReadToMv.
    ''' </summary>
    Public Shared Function GetParameter(ByVal sKey As String) As String
        GetParameter = RecordReadToMv("Parameters", "Parameter", My.Computer.Name & "-" & sKey, "ParameterValue", clsDL.FM, "text")
    End Function


    ''' <summary>
    ''' Instance method, unlike the rest of the class. It opens the ODBC dBase driver on folder
    ''' sPathName and loads every record of the file into a new DataTable. The FROM clause
    ''' concatenates path and file name directly, so "C:\data" with "x.dbf" names "C:\datax.dbf";
    ''' the path needs its trailing separator.
    ''' </summary>
    Public Function ImportDBF(ByVal sPathName As String, ByVal sFileName As String) As DataTable

        Dim odbCn As New OdbcConnection
        odbCn.ConnectionString = "Driver={Microsoft dBase Driver (*.dbf)};SourceType=DBF;SourceDB=" & sPathName & ";Exclusive=No; NULL=NO;DELETED=NO;BACKGROUNDFETCH=NO;"
        odbCn.Open()

        Dim cmd As OdbcCommand = odbCn.CreateCommand
        ' The file path is quoted in the SELECT itself, so the driver resolves it as a file rather
        ' than a table name.
        cmd.CommandText = "SELECT * FROM '" & sPathName & sFileName & "';"
        Dim dt As New DataTable

        dt.Load(cmd.ExecuteReader)
        odbCn.Close()

        ImportDBF = dt
    End Function
    ''' <summary>
    ''' Upserts a per-machine setting. The Parameters table is created on first use with a
    ''' 255-character key and value. RecordExists then decides between INSERT and UPDATE for the
    ''' prefixed key, the same "computer-key" form that GetParameter reads.
    ''' </summary>
    Public Shared Sub SetParameter(ByVal sKey As String, ByVal sValue As String)
        If Table_Exists("Parameters") = False Then
            SQLCompact.RunQuery("CREATE TABLE Parameters (Parameter nvarchar(255) PRIMARY KEY, ParameterValue nvarchar (255))", True)
        End If
        Dim Command As SqlCeCommand
        sKey = My.Computer.Name & "-" & sKey
        Dim Exists As Boolean = RecordExists("Parameters", "Parameter", sKey, "text")
        Dim sqlCommand As String
        If Not Exists Then
            sqlCommand = "INSERT INTO Parameters (Parameter,ParameterValue) VALUES (@Parameter,@ParameterValue)"
        Else
            sqlCommand = "UPDATE Parameters SET ParameterValue = @ParameterValue WHERE Parameter = @Parameter"
        End If
        Command = OpenCommand(sqlCommand)
        With Command
            .Parameters.Clear()
            .Parameters.AddWithValue("@Parameter", sKey)
            .Parameters.AddWithValue("@ParameterValue", sValue)
            .ExecuteNonQuery()
        End With
        Connection.Close()
        Command.Dispose()
    End Sub

    ''' <summary>
    ''' Runs sp_rename, then reports success by checking whether a table with the new name exists.
    ''' It does not use the result of the rename statement itself.
    ''' </summary>
    Public Shared Function Table_Rename(ByVal strOldName As String, ByVal strNewName As String) As Boolean
        RunQuery("sp_rename '" & strOldName & "', '" & strNewName & "';", True)
        Table_Rename = Table_Exists(strNewName)
    End Function

    Public Shared Sub Table_Delete(ByVal tblName As String)
        RunQuery("DROP TABLE [" & tblName & "]", True)
    End Sub

    ''' <summary>
    ''' Looks the name up in the semicolon-separated list from Table_Names and treats a positive
    ''' position from clsDL.MvSearch as found. Each call runs a query against information_schema.
    ''' </summary>
    Public Shared Function Table_Exists(ByVal tblName As String) As Boolean
        Dim tbNames As String = Table_Names()
        Dim p As Integer = clsDL.MvSearch(tbNames, tblName, ";")
        Table_Exists = IIf(p > 0, True, False)
    End Function

    ''' <summary>
    ''' Return a list of tables in the current database delimited by semicolon
    ''' </summary>
    ''' <returns>A string with table names delimited with semicolon</returns>
    ''' <remarks></remarks>
    Public Shared Function Table_Names() As String
        Dim sqlCommand As String
        sqlCommand = "SELECT Table_Name FROM information_schema.tables"
        ' The full SELECT is passed as the table argument; TableDistinctList runs text that starts
        ' with "select" unchanged.
        Dim strList As List(Of String) = TableDistinctList(sqlCommand, "Table_Name")
        Table_Names = clsDL.ListToString(strList, ";")
    End Function

    ''' <summary>
    ''' Expects a schema table such as the one GetSchemaTable returns. It collects ColumnName from
    ''' every row whose IsKey flag is true, and returns an empty array when the IsKey column is
    ''' absent.
    ''' </summary>
    Public Shared Function DataTable_GetPrimaryKeys(ByVal schema As DataTable) As String()
        Dim primaryKeys As New List(Of String)

        For Each row As DataRow In schema.Rows
            If schema.Columns.Contains("IsKey") AndAlso CBool(row("IsKey")) Then
                primaryKeys.Add(row("ColumnName").ToString())
            End If
        Next

        Return primaryKeys.ToArray()
    End Function

    ''' <summary>
    ''' Inserts every row of dtTable into the table of the same name. A separate connection is
    ''' opened from Cn's connection string, so Cn's own state is not touched, and the Using block
    ''' disposes it. One command is reused and its parameters are rebuilt for each row. Any failed
    ''' insert throws, so True is the only value returned.
    ''' </summary>
    Public Shared Function DataTable_WriteToServer(ByVal dtTable As DataTable, ByVal Cn As SqlCeConnection) As Boolean

        Using oCN As New SqlCeConnection(Cn.ConnectionString)
            oCN.Open()
            ' The column list comes from DataTableColumnNames, so the "@ColumnName" parameters
            ' added below follow the same names and order.
            Dim cm As SqlCeCommand = OpenCommand(clsDL.BuildInsertCommand(dtTable.TableName, DataTableColumnNames(dtTable), ","), oCN)
            For Each r As DataRow In dtTable.Rows
                cm.Parameters.Clear()
                For Each c As DataColumn In dtTable.Columns
                    cm.Parameters.AddWithValue("@" & c.ColumnName, r(c))
                Next
                cm.ExecuteNonQuery()
            Next
            DataTable_WriteToServer = True
        End Using
    End Function

    ''' <summary>
    ''' Builds CREATE TABLE DDL from an in-memory DataTable, mapping types through
    ''' SQLGetType(DataColumn). For table T with a non-null Int32 key Id and a string Name of
    ''' default length, it yields "CREATE TABLE [T] (", "[Id] INT NOT NULL,", "[Name] NVARCHAR(255)
    ''' NULL" and ", CONSTRAINT [PK_T] PRIMARY KEY ([Id]))", with line feeds between them.
    ''' </summary>
    Public Shared Function DataTable_CreateCommand(ByVal dtTable As DataTable) As String
        Dim strTableName As String = dtTable.TableName
        Dim Sql As String = "CREATE TABLE [" & strTableName & "] (" & vbLf
        For Each col As DataColumn In dtTable.Columns
            ' Column Name should be delimited between brackets. Space in the name is then possible
            Sql += "[" & col.ColumnName & "] " & SQLGetType(col) & IIf(col.AllowDBNull, " NULL", " NOT NULL") & "," & vbLf
        Next

        ' Strips the comma and line feed after the last column, so the constraint clause or the
        ' closing parenthesis can follow.
        Sql = Sql.TrimEnd(","c, vbLf) + vbLf

        If dtTable.PrimaryKey.Length > 0 Then
            Sql += ", CONSTRAINT [PK_" & strTableName & "] PRIMARY KEY ("
            For Each column As DataColumn In dtTable.PrimaryKey
                Sql += "[" & column.ColumnName & "],"
            Next
            ' The first of the two ")" closes the key list; the second closes the column list
            ' opened on the first line.
            Sql = Sql.TrimEnd(","c) + "))" + vbLf
        End If

        ' For Not primary tables
        If dtTable.PrimaryKey.Length = 0 AndAlso Not Sql.EndsWith(")") Then
            Sql += ")"
        End If

        DataTable_CreateCommand = Sql
    End Function

    ''' <summary>
    ''' Maps a .NET type, compared by its full name such as "System.String", to a SQL column type.
    ''' Strings of size -1 become NVARCHAR(255), sizes above 8000 become NVARCHAR(MAX), and others
    ''' keep their size. A Decimal with scale above 0 becomes REAL; with precision above 10 it
    ''' becomes BIGINT, otherwise INT. Any other type throws.
    ''' </summary>
    Public Shared Function SQLGetType(ByVal type As Object, ByVal columnSize As Integer, ByVal numericPrecision As Integer, ByVal numericScale As Integer) As String

        Select Case type.ToString()
            Case "System.String"
                SQLGetType = "NVARCHAR(" & If(columnSize = -1, "255", If(columnSize > 8000, "MAX", columnSize.ToString)) & ")"
            Case "System.Decimal"
                If (numericScale > 0) Then
                    SQLGetType = "REAL"
                ElseIf numericPrecision > 10 Then
                    SQLGetType = "BIGINT"
                Else
                    SQLGetType = "INT"
                End If
            Case "System.Double", "System.Single"
                SQLGetType = "REAL"
            Case "System.Int64"
                SQLGetType = "BIGINT"
            Case "System.Int16", "System.Int32"
                SQLGetType = "INT"
            Case "System.DateTime"
                SQLGetType = "DATETIME"
            Case "System.Boolean"
                SQLGetType = "BIT"
            Case "System.Byte"
                SQLGetType = "TINYINT"
            Case "System.Guid"
                SQLGetType = "UNIQUEIDENTIFIER"
            Case Else
                Throw New Exception(type.ToString() & " not implemented.")
        End Select
    End Function

    ''' <summary>
    ''' Case-insensitive map from a type word to a .NET Type. "decimal", "money" and "currency" all
    ''' become Double. Every ColumnTypeEnum name, once lowercased, has a case here; unknown words
    ''' return Nothing.
    ''' </summary>
    Public Shared Function DataType_To_ColumnType(ByVal type As String) As Object
        Select Case type.ToLower()
            Case "char"
                Return GetType(Char)
            Case "string"
                Return GetType(String)
            Case "decimal", "money", "double", "currency"
                Return GetType(Double)
            Case "single"
                Return GetType(Single)

            Case "int16"
                Return GetType(Short)
            Case "int64", "long"
                Return GetType(Long)
            Case "int32", "integer"
                Return GetType(Integer)
            Case "datetime", "date", "time"
                Return GetType(DateTime)
            Case "boolean"
                Return GetType(Boolean)
            Case "byte"
                Return GetType(Byte)
            Case "guid"
                Return GetType(Guid)
            Case "binary", "image"
                Return GetType(System.Drawing.Image)
            Case Else
                Return Nothing
        End Select
    End Function

    Public Shared Function SQLGetType(ByVal schemaRow As DataRow) As String
        ' The three numeric cells are parsed from their text, so each must hold an integer; an
        ' empty or null cell makes Integer.Parse throw.
        Return SQLGetType(schemaRow("DataType"), Integer.Parse(schemaRow("ColumnSize").ToString()), Integer.Parse(schemaRow("NumericPrecision").ToString()), Integer.Parse(schemaRow("NumericScale").ToString()))
    End Function

    Public Shared Function SQLGetType(ByVal column As DataColumn) As String
        ' Precision 10 and scale 2 are fixed, so every Decimal column maps to REAL here. A
        ' DataColumn's default MaxLength of -1 gives NVARCHAR(255).
        Return SQLGetType(column.DataType, column.MaxLength, 10, 2)
    End Function

    ''' <summary>
    ''' Builds a DataTable from parallel comma lists of names, types and sizes, and optionally
    ''' creates the table in the database. When the table already exists after the optional drop,
    ''' Nothing is returned. Table_Exists queries the database even when bOnDatabase is False.
    ''' </summary>
    Public Shared Function DataTable_Create(ByVal tblName As String, ByVal FldNames As String, ByVal FldTypes As String, ByVal FldSizes As String, ByVal FldIndexes As String, ByVal PrimKey As String, Optional ByVal AutoIncrement As String = "", Optional ByVal bOnDatabase As Boolean = False, Optional ByVal bReplace As Boolean = False) As DataTable
        If bReplace = True Then Table_Delete(tblName)
        If Table_Exists(tblName) Then Return Nothing
        Dim i As Integer
        Dim fldName As String
        Dim fldType As String
        Dim fldSize As String
        Dim myTable As DataTable
        Dim myColumn As DataColumn
        Dim arrNames() As String = {}
        Dim arrTypes() As String = {}
        Dim arrSizes() As String = {}
        Dim sqlCommand As String
        Dim totFields As Integer
        Dim primCols(0) As DataColumn
        ' The loop below reads the arrays from index 1 up to the count returned here, and the type
        ' and size lists are parsed to that same count.
        totFields = clsDL.StrParse(arrNames, FldNames, ",", -1)
        clsDL.StrParse(arrTypes, FldTypes, ",", totFields)
        clsDL.StrParse(arrSizes, FldSizes, ",", totFields)
        myTable = New DataTable(tblName)
        For i = 1 To totFields
            fldName = arrNames(i).Trim
            fldType = arrTypes(i)
            ' A blank type defaults to String.
            If Len(fldType) = 0 Then fldType = "String"
            ' Val returns a Double that is stored as text, so a blank or non-numeric size becomes
            ' "0" and is then replaced by 255. For example, "abc" gives 0, which becomes 255.
            fldSize = Val(arrSizes(i))
            If fldSize = "0" Then fldSize = 255
            Dim iPos As Integer = clsDL.MvSearch(FldIndexes, fldName, ",")
            myColumn = New DataColumn
            myColumn.DataType = DataType_To_ColumnType(fldType)
            myColumn.ColumnName = fldName
            myColumn.Caption = fldName
            myColumn.AllowDBNull = True
            ' A column whose name appears in FldIndexes is made Unique.
            If iPos > 0 Then
                myColumn.Unique = True
            Else
                myColumn.Unique = False
            End If
            ' MaxLength is set only for string columns; the lowered comparison also matches
            ' "STRING".
            If fldType.ToLower = "string" Then
                myColumn.MaxLength = Val(fldSize)
            End If
            ' The names are compared case-insensitively; the default empty AutoIncrement matches
            ' no non-empty column name.
            If AutoIncrement.ToLower = fldName.ToLower Then
                myColumn.AutoIncrement = True
                myColumn.AllowDBNull = False
            End If
            myTable.Columns.Add(myColumn)
            ' The key is assigned after Columns.Add, because a DataTable's primary key may only
            ' hold columns that already belong to it. Only a single-column key is supported.
            If PrimKey.ToLower = fldName.ToLower Then
                myColumn.AllowDBNull = False
                primCols(0) = myColumn
                myTable.PrimaryKey = primCols
            End If
        Next
        ' AcceptChanges leaves the new table with no pending changes.
        myTable.AcceptChanges()
        If bOnDatabase = True Then
            sqlCommand = DataTable_CreateCommand(myTable)
            RunQuery(sqlCommand, True)
        End If
        DataTable_Create = myTable
    End Function

    ''' <summary>
    ''' Builds CREATE TABLE DDL from a GetSchemaTable-style schema, skipping rows flagged IsHidden
    ''' and writing NOT NULL where AllowDBNull is false. Keys come from the given row positions in
    ''' schema, or else from IsKey flags. Names inside the constraint are not bracketed, so they
    ''' must be plain identifiers.
    ''' </summary>
    Public Shared Function GetCreateSQL(ByVal tableName As String, ByVal schema As DataTable, ByVal primaryKeys As Integer()) As String
        Dim Sql As String = "CREATE TABLE [" & tableName & "] (" & vbLf
        For Each column As DataRow In schema.Rows
            If Not schema.Columns.Contains("IsHidden") OrElse Not CBool(column("IsHidden")) Then
                Sql = Sql & vbTab & "[" & column("ColumnName").ToString() & "] " & SQLGetType(column)
                If schema.Columns.Contains("AllowDBNull") AndAlso Not CBool(column("AllowDBNull")) Then
                    Sql += " NOT NULL"
                End If
                Sql += "," & vbLf
            End If
        Next
        Sql = Sql.TrimEnd(","c, ControlChars.Lf) + vbLf

        Dim pk As String = ", CONSTRAINT PK_" & tableName & " PRIMARY KEY CLUSTERED ("
        ' An explicit non-empty primaryKeys array wins. Otherwise the IsKey flags are used, and
        ' with neither, the constraint text is built but never added.
        Dim hasKeys As Boolean = Not (primaryKeys Is Nothing OrElse primaryKeys.Length <= 0)
        If hasKeys Then
            For Each key As Integer In primaryKeys
                ' Each entry is a row index into schema.Rows. With primaryKeys {0} and a first row
                ' named Id, the clause ends "PRIMARY KEY CLUSTERED (Id".
                pk = pk & schema.Rows(key)("ColumnName").ToString() & ", "
            Next
        Else
            Dim pkList As String = String.Join(", ", DataTable_GetPrimaryKeys(schema))
            pk += pkList
            hasKeys = pkList.Length > 0
        End If
        ' Removes the trailing ", " left after the last key name before closing the key list.
        pk = pk.TrimEnd(","c, " "c, ControlChars.Lf) + ")" & vbLf

        If hasKeys Then
            Sql += pk
        End If
        ' Closes the column list, whether or not a key clause was appended.
        Sql += ")"
        Return Sql
    End Function

    ''' <summary>
    ''' Returns SQL text that prefixes a field's varchar form with a tag: CastField("INV", "Num")
    ''' gives "'INV-'+ Cast(Num as varchar)".
    ''' </summary>
    Public Shared Function CastField(ByVal Prefix As String, ByVal FldName As String) As String
        CastField = "'" & Prefix & "-'+" & " Cast(" & FldName & " as varchar)"
    End Function
    ''' <summary>
    ''' Reads the column from the first table only through Field(Of String), so the column must hold
    ''' strings or nulls. With bFixNames, each value passes through clsDL.Iconv(value, ""), the same
    ''' conversion PivotTable applies to row values, so the returned names match the pivot column
    ''' names it creates.
    ''' </summary>
    Public Shared Function DataSetColumnValues(ByRef SourceDS As DataSet, ByVal ColumnName As String, ByVal Delim As String, Optional bFixNames As Boolean = False) As String
        Dim list = (From s In SourceDS.Tables(0) Select (s.Field(Of String)(ColumnName)))
        Dim lst() As String = list.ToArray
        If bFixNames = True Then
            For i As Integer = 0 To UBound(lst)
                lst(i) = clsDL.Iconv(lst(i), "")
            Next
        End If
        DataSetColumnValues = Join(lst, Delim)
    End Function
    ''' <summary>
    ''' Same extraction as the overload above, without conversion, returned as a list.
    ''' </summary>
    Public Shared Function DataSetColumnValues(ByRef SourceDS As DataSet, ByVal ColumnName As String) As List(Of String)
        Dim list = (From s In SourceDS.Tables(0) Select (s.Field(Of String)(ColumnName)))
        Dim lst() As String = list.ToArray
        DataSetColumnValues = lst.ToList
    End Function


    ''' <summary>
    ''' Lists the first table's column names, comma-separated. The comma appended after the last
    ''' name is removed with clsDL.RemDelim.
    ''' </summary>
    Public Shared Function DataSetColumnNames(ByRef SourceDS As DataSet) As String
        DataSetColumnNames = ""
        For Each column As DataColumn In SourceDS.Tables(0).Columns
            DataSetColumnNames += column.ColumnName & ","c
        Next
        DataSetColumnNames = clsDL.RemDelim(DataSetColumnNames, ",")
    End Function
    Public Shared Function DataTableColumnNames(ByRef SourceDS As DataTable) As String
        DataTableColumnNames = ""
        For Each column As DataColumn In SourceDS.Columns
            DataTableColumnNames += column.ColumnName & ","c
        Next
        DataTableColumnNames = clsDL.RemDelim(DataTableColumnNames, ",")
    End Function
    ''' <summary>
    ''' ColumnValue goes into the DataTable.Select filter unchanged, so string values must arrive
    ''' already quoted and escaped, as PivotTable supplies them. Results are sorted ascending on the
    ''' same column, and deleted rows are excluded.
    ''' </summary>
    Public Shared Function DataTableSearch(ByRef SourceDT As DataTable, ByVal ColumnToSearch As String, ByVal ColumnValue As String) As DataRow()
        DataTableSearch = SourceDT.Select(ColumnToSearch & " = " & ColumnValue, ColumnToSearch & " ASC", DataViewRowState.CurrentRows)
    End Function
    ''' <summary>
    ''' Runs one UPDATE per comma-separated field. Through RunQuery, each one opens and closes its
    ''' own shared connection.
    ''' </summary>
    Public Shared Sub Table_UpCaseFields(ByVal tblName As String, ByVal fldNames As String)
        Dim i As Integer
        Dim fldName As String
        Dim Fields() As String = Split(fldNames, ",")
        Dim TotFields As Integer = UBound(Fields)
        For i = 0 To TotFields
            fldName = Fields(i)
            RunQuery("update " & "[" & tblName & "]" & " set " & "[" & fldName & "]" & " = UPPER(" & fldName & ");", True)
        Next
    End Sub

    ''' <summary>
    ''' Builds an in-memory pivot with one row per distinct combination of KeyFields values. Each
    ''' converted PivotColumn value becomes a Double column holding the sum of SumField for that
    ''' combination, and SumField holds the row total. PivotColumnNames returns the comma list of
    ''' pivot columns by reference. For rows (East, Jan, 10), (East, Feb, 5) and (East, Jan, 2), the
    ''' result is one East row with Jan 12, Feb 5 and total 17.
    ''' </summary>
    Public Shared Function PivotTable(ByVal usrName As String, ByRef SourceDS As DataSet, ByVal KeyFields As String, ByVal PivotColumn As String, ByVal SumField As String, ByRef PivotColumnNames As String) As DataSet
        Dim i As Integer
        Dim k As Integer
        Dim fldName As String
        Dim pk(0) As DataColumn
        Dim col As DataColumn
        Dim myTable As New DataTable(usrName & "PivotTable")
        PivotTable = New DataSet

        PivotColumn = PivotColumn.Trim
        SumField = SumField.Trim

        ' First load the pivot column names from the source DS

        Dim row, dRow As DataRow
        Dim cField, Fields As String

        Dim TotFlds As Integer
        Dim r() As DataRow

        Dim KeyFlds() As String = Split(KeyFields, ",")
        Dim TotFields As Integer = UBound(KeyFlds)

        ' Pivot names are converted and then de-duplicated, so repeated values give one column.
        PivotColumnNames = DataSetColumnValues(SourceDS, PivotColumn, ",", True)
        PivotColumnNames = clsDL.MvRemoveDuplicates(PivotColumnNames, ",")
        Dim s As String

        ' Columns are ID, the keys, the pivot names, SumField and PivotColumn. Duplicates are
        ' removed, so a pivot value equal to a key name yields a single column.
        Fields = "ID," & KeyFields & "," & PivotColumnNames & "," & SumField & "," & PivotColumn
        Fields = clsDL.MvRemoveDuplicates(Fields, ",")
        Dim Flds() As String = Strings.Split(Fields, ",")
        TotFlds = UBound(Flds)

        For i = 0 To TotFlds
            s = Flds(i).Trim
            Dim iPosInPivot As Integer = clsDL.MvSearch(PivotColumnNames, s, ",")

            ' Cases are tested in order, so a field named "id" always becomes the string primary
            ' key, even when it is also SumField.
            Select Case s.ToLower
                Case "id"
                    col = New DataColumn
                    col.ColumnName = "ID"
                    col.AllowDBNull = False
                    col.Unique = True
                    col.Caption = "ID"
                    col.DataType = GetType(String)
                    col.MaxLength = 255
                    myTable.Columns.Add(col)
                    pk(0) = col
                    myTable.PrimaryKey = pk
                Case SumField.ToLower

                    col = New DataColumn
                    col.ColumnName = s
                    col.DataType = GetType(Double)
                    col.AllowDBNull = True
                    col.Unique = False
                    col.Caption = s
                    myTable.Columns.Add(col)
                Case Else
                    col = New DataColumn
                    col.ColumnName = s
                    col.AllowDBNull = True
                    col.Unique = False
                    col.Caption = s
                    If iPosInPivot > 0 Then
                        col.DataType = GetType(Double)

                    Else
                        col.DataType = GetType(String)
                        col.MaxLength = 255
                    End If
                    myTable.Columns.Add(col)
            End Select
        Next
        ' These are the fields copied as text into each result row; they are re-split here because
        ' Flds was reused.
        Fields = KeyFields & "," & PivotColumn & "," & SumField
        Fields = clsDL.MvRemoveDuplicates(Fields, ",")
        Flds = Strings.Split(Fields, ",")
        TotFlds = UBound(Flds)


        Dim Exists As Boolean
        Dim PivotColumnName As String
        Dim SumValue As String
        For Each row In SourceDS.Tables(0).Rows
            SumValue = row(SumField).ToString
            PivotColumnName = row(PivotColumn).ToString
            PivotColumnName = clsDL.Iconv(PivotColumnName, "")
            cField = ""

            ' The row's ID joins its key values with clsDL.FM between them, without one after the
            ' last value.
            For j As Integer = 0 To TotFields
                s = KeyFlds(j).Trim
                If j = TotFields Then
                    cField += row(s).ToString
                Else
                    cField += row(s).ToString & clsDL.FM
                End If
            Next
            ' Single quotes in the ID are doubled because DataTableSearch inserts the value into a
            ' filter expression.
            r = DataTableSearch(myTable, "ID", "'" & Replace(cField, "'", "''") & "'")
            If r.Length <= 0 Then
                dRow = myTable.NewRow
                Exists = False
            Else
                dRow = r(0)
                Exists = True
            End If
            dRow("ID") = cField
            ' A new row's empty cell reads as "", which Val turns into 0, so sums start from zero.
            ' Val stops at the first character it cannot read, so "1,234" adds 1.
            dRow(PivotColumnName) = Val(dRow(PivotColumnName).ToString) + Val(SumValue)
            dRow(SumField) = Val(dRow(SumField).ToString) + Val(SumValue)
            ' The remaining fields are copied as text. ID, SumField and this row's pivot column
            ' are skipped so the sums are not overwritten; on an existing row, the last source
            ' row's text wins.
            For k = 0 To TotFlds
                fldName = Flds(k)
                Select Case fldName.ToLower
                    Case "id"
                    Case SumField.ToLower
                    Case PivotColumnName.ToLower
                    Case Else
                        dRow(fldName) = row(fldName).ToString
                End Select
            Next
            ' NewRow only creates a detached row, so new rows are attached once all their values
            ' are set.
            If Exists = False Then
                myTable.Rows.Add(dRow)
            End If
        Next

        ' add table to dataset
        PivotTable.Tables.Add(myTable)
        ' Leaves every row Unchanged, so the DataSet reports no pending changes.
        PivotTable.Tables(0).AcceptChanges()
        Return PivotTable
    End Function


    ''' <summary>
    ''' Formats a date for the engine in DatabaseEngine. JET and any unlisted engine wrap the value
    ''' in #, SQLite and MySQL wrap it in single quotes, and SQLDB returns CDate's short-date text
    ''' without delimiters. CDate throws InvalidCastException on text it cannot parse.
    ''' </summary>
    Public Shared Function MyDateFormat(ByVal strDate As String) As String

        Select Case DatabaseEngine
            Case DbEngineEnum.JETDB
                MyDateFormat = "#" & Strings.Format(strDate, "mm/dd/yyyy") & "#"
            Case DbEngineEnum.SQLDB
                MyDateFormat = Strings.FormatDateTime(CDate(strDate), DateFormat.ShortDate)
            Case DbEngineEnum.SQLLite, DbEngineEnum.MYSQLDB
                MyDateFormat = "'" & Strings.Format(strDate, "yyyy-mm-dd") & "'"
            Case Else
                MyDateFormat = "#" & Strings.Format(strDate, "mm/dd/yyyy") & "#"
        End Select

    End Function

    ' Creates a string that selects the Year Number and Month Number as YYYYMM field
    Public Shared Function FieldToYYYYMM(ByVal strFieldName As String) As String

        ' First cast the field as Varchar with the convert function, then remove the
        ' dashes and take out the numeric value (YYYYMM) out of the field.
        ' The YYYY field represents the Year value and MM represents the Month number (01- 12)

        FieldToYYYYMM = "Left(Replace(Convert(varchar, " & strFieldName & ", 120)," & "'-','" & "'),6)"

    End Function

    ''' <summary>
    ''' Convert style 106 renders a date as "15 Jul 2012"; Right(…, 8) keeps "Jul 2012" before the
    ''' space is replaced.
    ''' </summary>
    Public Shared Function FieldToMMMYYYY(ByVal strFieldName As String) As String
        'This expression below Replaces the extra space with a hyphen   Jul-2012           (Month-YYYY)
        FieldToMMMYYYY = "Replace(Right(convert(varchar, " & strFieldName & ", 106),8),'" & " " & "','" & "-" & "')"

    End Function

    ''' <summary>
    ''' Takes every row of the first table. Each cell's text goes through Strings.Format with
    ''' OutputFormat, unless OutputFormat is empty, and the results are joined with Delim.
    ''' </summary>
    Public Shared Function DataSetField(ByRef DS As DataSet, ByVal sField As String, Optional ByVal Delim As String = ";", Optional ByVal OutputFormat As String = "{0}") As String
        Dim cvalue As String
        Dim lst As New List(Of String)
        For Each r As DataRow In DS.Tables(0).Rows
            cvalue = r(sField).ToString
            If Len(OutputFormat) > 0 Then
                cvalue = Format(cvalue, OutputFormat)
            End If
            lst.Add(cvalue)
        Next
        DataSetField = String.Join(Delim, lst)
    End Function
    ''' <summary>
    ''' Pairs with XML_SaveDataSet, which writes the schema inline, so XmlReadMode.Auto restores the
    ''' column definitions along with the data.
    ''' </summary>
    Public Shared Function XML_OpenSavedDataSet(ByVal dsXMLPath As String) As DataSet
        Dim SourceDS As DataSet = New DataSet
        SourceDS.ReadXml(dsXMLPath, XmlReadMode.Auto)
        XML_OpenSavedDataSet = SourceDS
    End Function
    ''' <summary>
    ''' Stores the given credentials in the shared properties and tries to open and close a
    ''' connection. Only SqlCeException returns False; other exceptions propagate. The credentials
    ''' stay set after a failure. The built connection string carries only PassWord, not UserName.
    ''' </summary>
    Public Shared Function UserCanLogin(ByVal usrName As String, ByVal usrPwd As String) As Boolean
        SQLCompact.UserName = usrName
        SQLCompact.PassWord = usrPwd
        Try
            Connection = New SqlCeConnection(SQLCompact.ConnectionString)
            Connection.Open()
            Connection.Close()
            Return True
        Catch ex As SqlCeException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns MAX(fldName), with an optional raw WHERE clause, through the caller's connection,
    ''' which stays open. An aggregate returns one row even for an empty table: its NULL becomes ""
    ''' and then 0. Ret is an Integer, so a maximum beyond Integer range throws OverflowException on
    ''' assignment.
    ''' </summary>
    Public Overloads Shared Function TableMaxValue(ByVal oCN As SqlCeConnection, ByVal TableName As String, ByVal fldName As String, Optional ByVal sWhere As String = "") As Long
        Dim sql As String
        Dim rs As SqlCeDataReader
        Dim Ret As Integer
        sql = "SELECT max([" & fldName & "]) AS ma FROM [" & TableName & "]"
        If Len(sWhere) > 0 Then
            sql += " WHERE " & sWhere
        End If
        rs = OpenRS(sql, oCN)
        ' TypeName reports "Nothing" only when no reader was created; that case returns 1.
        If TypeName(rs) = "Nothing" Then
            TableMaxValue = 1
        Else
            If rs.HasRows Then
                While rs.Read()
                    Ret = Val(RemNull(rs, "ma"))
                End While
                rs.Close()
                TableMaxValue = Ret
            Else
                rs.Close()
                TableMaxValue = 0
            End If
        End If

    End Function

    ''' <summary>
    ''' Same as the overload above, but OpenRS opens a new shared Connection, which is closed here
    ''' once the reader is done.
    ''' </summary>
    Public Overloads Shared Function TableMaxValue(ByVal TableName As String, ByVal fldName As String, Optional ByVal sWhere As String = "") As Long
        Dim sql As String
        Dim rs As SqlCeDataReader
        Dim Ret As Integer

        sql = "SELECT max([" & fldName & "]) AS ma FROM [" & TableName & "]"
        If Len(sWhere) > 0 Then
            sql += " WHERE " & sWhere
        End If
        rs = OpenRS(sql)
        If TypeName(rs) = "Nothing" Then
            TableMaxValue = 1
        Else
            If rs.HasRows Then
                While rs.Read()
                    Ret = Val(RemNull(rs, "ma"))
                End While
                rs.Close()
                Connection.Close()
                TableMaxValue = Ret
            Else
                rs.Close()
                Connection.Close()
                TableMaxValue = 0
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the stored counter plus one, reading it from the row whose IdxName equals idxValue.
    ''' A missing row counts as 0, so the first call returns 1. When several rows match, the last
    ''' one read wins. With UpdateRecord, the new value is written back, and RecordWriteAsMv inserts
    ''' the row if it is missing.
    ''' </summary>
    Public Shared Function TableFieldIncrement(ByVal TableName As String, ByVal IdxName As String, ByVal idxValue As String, ByVal fldIncrement As String, Optional ByVal UpdateRecord As Boolean = False, Optional ByVal IdxType As String = "text") As Integer
        Dim r As DataRow
        Dim DS As DataSet = New DataSet
        ' RecordSeek runs on the shared Connection, which SqlCeDataAdapter.Fill opens and closes
        ' when it is closed.
        DS = RecordSeek(TableName, IdxName, idxValue, IdxName & "," & fldIncrement, IdxType)
        If DS.Tables(0).Rows.Count - 1 < 0 Then
            TableFieldIncrement = 0
        Else
            For Each r In DS.Tables(0).Rows
                TableFieldIncrement = Val(r(fldIncrement).ToString)
            Next
        End If
        TableFieldIncrement = TableFieldIncrement + 1
        ' Prepare for next increment
        If UpdateRecord Then
            RecordWriteAsMv(TableName, IdxName, idxValue, fldIncrement, TableFieldIncrement.ToString, ",", False, IdxType)
        End If
    End Function

    ''' <summary>
    ''' Resets the engine choice, logging flag and timeouts. OpenConnection calls it before opening,
    ''' so these values are restored on every OpenConnection.
    ''' </summary>
    Public Shared Sub MasterConnection()
        ''*************************************************************************************
        ''Change the following Parameters to affect all SQLCompact Transactions
        ''*************************************************************************************
        DatabaseEngine = DbEngineEnum.SQLDB
        KeepLog = False
        ''*************************************************************************************
        CommandTimeOut = 0
        ConnectionTimeout = 0
    End Sub

    ''' <summary>
    ''' Fills a DataSet with the rows whose KeyField equals KeyValue. The field list, table and key
    ''' names are spliced into the SQL text; only the key value is a parameter, typed by
    ''' KeyParameterValue.
    ''' </summary>
    Public Overloads Shared Function RecordSeek(ByVal TableName As String, ByVal KeyField As String, ByVal KeyValue As String, Optional ByVal FldNames As String = "*", Optional ByVal KeyType As String = "text") As DataSet
        Dim SqlString As String
        RecordSeek = New DataSet
        SqlString = "select {0} from [{1}] where [{2}] = @KeyValue"
        Dim oCommand As New SqlCeCommand(String.Format(SqlString, FldNames, TableName, KeyField), Connection)
        oCommand.Parameters.AddWithValue("@KeyValue", KeyParameterValue(KeyValue, KeyType))
        Dim oAdapter As New SqlCeDataAdapter(oCommand)
        oAdapter.Fill(RecordSeek)
    End Function

    ''' <summary>
    ''' Picks the parameter's .NET type from KeyType. Text-like types pass the string through, with
    ''' Nothing becoming "". Anything else is parsed with the invariant culture as Long, then
    ''' Double, and falls back to the string. With type "int": "42" gives 42L, "3.5" gives 3.5, and
    ''' "1,000" parses as neither and stays a string.
    ''' </summary>
    Private Shared Function KeyParameterValue(ByVal KeyValue As String, ByVal KeyType As String) As Object
        Select Case LCase(KeyType.Trim)
            Case "text", "string", "char", "varchar", "memo"
                Return If(KeyValue, "")
        End Select
        Dim lValue As Long
        If Long.TryParse(KeyValue, NumberStyles.Integer, CultureInfo.InvariantCulture, lValue) Then Return lValue
        Dim dValue As Double
        If Double.TryParse(KeyValue, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then Return dValue
        Return If(KeyValue, "")
    End Function
    ''' <summary>
    ''' Same lookup on the caller's connection; this overload selects every column (*) regardless of
    ''' FldNames.
    ''' </summary>
    Public Overloads Shared Function RecordSeek(ByVal TableName As String, ByVal KeyField As String, ByVal KeyValue As String, ByVal FldNames As String, ByVal KeyType As String, ByRef cCn As SqlCeConnection) As DataSet
        Dim SqlString As String
        RecordSeek = New DataSet
        SqlString = "select {0} from [{1}] where [{2}] = @KeyValue"
        Dim oCommand As New SqlCeCommand(String.Format(SqlString, "*", TableName, KeyField), cCn)
        oCommand.Parameters.AddWithValue("@KeyValue", KeyParameterValue(KeyValue, KeyType))
        Dim oAdapter As New SqlCeDataAdapter(oCommand)
        oAdapter.Fill(RecordSeek)
    End Function
    ''' <summary>
    ''' COUNT over KeyField counts only its non-null values. The query runs on the shared
    ''' Connection.
    ''' </summary>
    Public Overloads Shared Function RecordCount(ByVal TableName As String, ByVal KeyField As String) As Integer
        Dim DS As DataSet
        Dim r As DataRow
        DS = OpenDataSet("select count(" & KeyField & ") as Records from [" & TableName & "]")
        r = DS.Tables(0).Rows(0)
        Return Val(r("Records").ToString)
    End Function
    ''' <summary>
    ''' Loads the whole result set into memory and counts its rows.
    ''' </summary>
    Public Overloads Shared Function RecordCount(ByVal Qry As String) As Integer
        Dim DS As DataSet
        DS = OpenDataSet(Qry)
        Return DS.Tables(0).Rows.Count
    End Function

    ''' <summary>
    ''' Issues the next number from a per-table sequence kept in the Param table, keyed by TableName
    ''' in its Sequence column. With VerifyAgainst, the column's real maximum is compared: if the
    ''' sequence is 5, the increment stores and returns 6, but a table maximum of 9 overwrites
    ''' Sequence with 9, and 9 is returned.
    ''' </summary>
    Public Shared Function NewParamID(ByVal TableName As String, Optional ByVal VerifyAgainst As String = "") As Integer
        Dim NewNum As Integer = 0
        Dim MaxNum As Integer = 0
        NewNum = SQLCompact.TableFieldIncrement("Param", "TableName", TableName, "Sequence", True)
        If Len(VerifyAgainst) > 0 Then
            MaxNum = SQLCompact.TableMaxValue(TableName, VerifyAgainst)
        End If
        If MaxNum > NewNum Then
            SQLCompact.RecordWriteAsMv("Param", "TableName", TableName, "Sequence", CStr(MaxNum))
            Return MaxNum
        Else
            Return NewNum
        End If

    End Function
    ''' <summary>
    ''' Upserts one row keyed by IdxName. Field names are comma-separated, and values are separated
    ''' by FieldsValuesDelim. When IdxName is not in the field list, it and idxValue are appended,
    ''' so "Sequence"/"6" keyed by TableName=Orders writes "Sequence,TableName"/"6,Orders". With
    ''' MustExist, a missing row is left alone rather than inserted.
    ''' </summary>
    Public Overloads Shared Sub RecordWriteAsMv(ByVal TbName As String, ByVal IdxName As String, ByVal idxValue As String, ByVal tbFields As String, ByVal TbValues As String, Optional ByVal FieldsValuesDelim As String = ",", Optional ByVal MustExist As Boolean = False, Optional ByVal IdxType As String = "text", Optional ByVal idxIncrement As String = "")
        Dim cFieldName As String
        Dim cFieldValue As Object
        Dim iPos As Long
        Dim bExists As Boolean

        Dim DS As New DataSet
        iPos = clsDL.MvSearch(tbFields, IdxName, ",")
        If iPos = 0 Then
            tbFields = tbFields & "," & IdxName
            TbValues = TbValues & FieldsValuesDelim & idxValue
        End If

        If MustExist = True Then
            bExists = RecordExists(TbName, IdxName, idxValue, IdxType)
            If bExists = False Then
                Exit Sub
            End If
        End If
        ' The DataSet supplies the typed row that receives the values, so every name in tbFields
        ' must be a column of TbName.
        DS = RecordSeek(TbName, IdxName, idxValue, tbFields, IdxType)
        Dim r As DataRow
        Dim i, k As Long
        ' No match adds a new row whose RowState is Added, which selects INSERT below. An existing
        ' row stays Unchanged during BeginEdit, which selects UPDATE.
        If DS.Tables(0).Rows.Count - 1 = -1 Then
            r = DS.Tables(0).Rows.Add()
        Else
            r = DS.Tables(0).Rows(0)
            r.BeginEdit()
        End If
        Dim FldNames() As String = Strings.Split(tbFields, ",")
        Dim FldValues() As String = Strings.Split(TbValues, FieldsValuesDelim)
        k = UBound(FldNames)
        ' Pads or truncates the values to the field count; missing trailing values become Nothing.
        ReDim Preserve FldValues(k)

        For i = 0 To k
            cFieldName = FldNames(i)
            cFieldValue = FldValues(i)
            r(cFieldName) = cFieldValue
        Next
        Dim cm As SqlCeCommand = OpenCommand(IIf(r.RowState = DataRowState.Added, clsDL.BuildInsertCommand(TbName, tbFields, ","), clsDL.BuildUpdateCommand(TbName, tbFields, IdxName, ",")))
        For i = 0 To k
            ' Parameters read the values back from the DataRow, so they carry the column types
            ' that the row assignment converted them to.
            cm.Parameters.AddWithValue("@" & FldNames(i), r(FldNames(i)))
        Next
        cm.ExecuteNonQuery()
        ' Marks the in-memory row as saved; the DataSet is discarded when the method returns.
        r.AcceptChanges()
        Connection.Close()
    End Sub

    ''' <summary>
    ''' Lists the server's user databases by querying master.dbo.sysdatabases without the system
    ''' ones. Non-empty credentials replace the shared ones and stay set. Because of On Error Resume
    ''' Next, a failure returns whatever was collected so far, possibly an empty list, and Database
    ''' is still restored.
    ''' </summary>
    Public Overloads Shared Function DataBases(Optional ByVal sUserName As String = "", Optional ByVal sPassWord As String = "") As List(Of String)
        On Error Resume Next
        Dim DS As New DataSet
        Dim strList As New List(Of String)
        If Len(sUserName) > 0 Then
            UserName = sUserName
        End If


        If Len(sPassWord) > 0 Then
            PassWord = sPassWord
        End If
        Dim sDatabase As String = Database
        Database = "master"

        OpenDS("select [name] from master.dbo.sysdatabases WHERE NOT name IN ('tempdb','master','model','msdb')", DS)
        Dim r As DataRow
        For Each r In DS.Tables(0).Rows

            strList.Add(r("name").ToString)
        Next
        Database = sDatabase

        Return strList

    End Function

    ''' <summary>
    ''' An explicitly set string wins. Otherwise the string is built: Database "C:\db\app.sdf" with
    ''' password x gives "Data Source='C:\db\app.sdf'; LCID=1033; Password='x'; Encrypt = True; Case
    ''' Sensitive = False;". With UseDataFolder, only the file-name part from Files.File_Token is
    ''' used, under |DataDirectory|. Setting "" returns to the built string.
    ''' </summary>
    Public Shared Property ConnectionString As String
        Get
            If Len(_ConnectionString) > 0 Then Return _ConnectionString
            If UseDataFolder Then
                Dim sFileName As String = Files.File_Token(Database, Files.FileTokenType.FileName, "\", False)
                Return "Data Source='|DataDirectory|\" & sFileName & "'; LCID=1033; Password='" & PassWord & "'; Encrypt = True; Case Sensitive = " & IIf(CaseSensitive, "True", "False") & ";"
            Else
                Return "Data Source='" & Database & "'; LCID=1033; Password='" & PassWord & "'; Encrypt = True; Case Sensitive = " & IIf(CaseSensitive, "True", "False") & ";"
            End If
        End Get
        Set(ByVal value As String)
            _ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Creates an empty database file and makes it the shared target. With bOverWrite, any existing
    ''' file is deleted first; otherwise an existing file returns True untouched. The file name,
    ''' password and case setting are stored before the engine is built, so the connection string
    ''' describes the new file. The result is whether the file exists afterwards.
    ''' </summary>
    Public Shared Function DatabaseCreate(ByVal strFileName As String, ByVal strPassWord As String, Optional ByVal bOverWrite As Boolean = True, Optional ByVal bCaseSensitive As Boolean = False) As Boolean
        If bOverWrite = True Then
            Files.File_Delete(strFileName)
        Else
            If Files.File_Exists(strFileName) Then
                Return True
            End If
        End If

        Database = strFileName
        SQLCompact.PassWord = strPassWord
        SQLCompact.CaseSensitive = bCaseSensitive
        Engine = New SqlCeEngine(ConnectionString)
        Engine.CreateDatabase()
        Engine.Dispose()
        DatabaseCreate = Files.File_Exists(strFileName)
    End Function

    Public Shared Sub DatabaseChangePassword(ByVal strNewPassword As String)
        Engine = New SqlCeEngine(ConnectionString)
        ' A destination string with an empty Data Source compacts in place, rewriting the file
        ' under the new password. PassWord is updated afterwards, so later connection strings
        ' match.
        Engine.Compact("Data Source=; PassWord = " & strNewPassword)
        Engine.Dispose()
        PassWord = strNewPassword
    End Sub
    ''' <summary>
    ''' Deletes the database file and reports True once it is gone. A non-empty dbName also becomes
    ''' the shared Database.
    ''' </summary>
    Public Shared Function DatabaseDelete(Optional ByVal dbName As String = "") As Boolean
        If Len(dbName) > 0 Then
            Database = dbName
        End If
        Files.File_Delete(Database)
        Return Not Files.File_Exists(Database)
    End Function
    ''' <summary>
    ''' Verifies the file and repairs it only if verification fails, recovering every readable row.
    ''' It then compacts it in place and shrinks it. The result is a final Verify.
    ''' </summary>
    Public Shared Function DatabaseRepair() As Boolean
        Engine = New SqlCeEngine(ConnectionString)
        If Engine.Verify() = False Then
            Engine.Repair(Nothing, RepairOption.RecoverAllPossibleRows)
        End If
        Engine.Compact(Nothing)
        Engine.Shrink()
        DatabaseRepair = Engine.Verify()
        Engine.Dispose()
    End Function

    ''' <summary>
    ''' Opens the shared Connection. Name and password are applied, MasterConnection resets engine
    ''' and timeouts, and then name, user and password are applied again. Database must be
    ''' non-empty. With credentials, UserName and PassWord are both required; without, both are
    ''' blanked. bCaseSensitive is assigned on every call, so the default resets it to False.
    ''' </summary>
    Public Shared Function OpenConnection(Optional ByVal dbName As String = "", Optional ByVal dbUserName As String = "", Optional ByVal dbPassword As String = "", Optional ByVal bCaseSensitive As Boolean = False, Optional ByVal bUseCredentials As Boolean = True) As SqlCeConnection
        If Len(dbName) > 0 Then
            Database = dbName
        End If
        If Len(dbPassword) > 0 Then
            SQLCompact.PassWord = dbPassword
        End If
        SQLCompact.CaseSensitive = bCaseSensitive
        SQLCompact.MasterConnection()
        If Len(dbName) > 0 Then
            Database = dbName
        End If
        If Len(dbUserName) > 0 Then
            SQLCompact.UserName = dbUserName
        End If
        If Len(dbPassword) > 0 Then
            PassWord = dbPassword
        End If


        If Len(Database) = 0 Then
            Throw New Exception("The database name cannot be empty!")
        End If
        If bUseCredentials Then
            If Len(UserName) = 0 Then
                Throw New Exception("The user name cannot be empty!")
            End If
            If Len(PassWord) = 0 Then
                Throw New Exception("The password cannot be empty!")
            End If
        Else
            PassWord = ""
            UserName = ""
        End If
        ' Stores the opened connection in the shared field and also returns it; the caller is
        ' responsible for closing it.
        Connection = New SqlCeConnection(ConnectionString)
        Connection.Open()
        DatabaseEngine = DbEngineEnum.SQLDB
        Return Connection

    End Function
    Public Shared Function TableDistinct(ByVal tbName As String, ByVal fldName As String, ByVal Delim As String) As String
        ' Reads the column's distinct values and joins them with Delim, without the "---Select---"
        ' entry.
        Dim strList As List(Of String) = TableDistinctList(tbName, fldName, "{0}", False, False, Delim)
        Return clsDL.ListToString(strList, Delim)
    End Function

    ''' <summary>
    ''' tbName is either a table name, which gets a SELECT DISTINCT ordered by fldName, or full SQL
    ''' starting with "select", which runs unchanged. In table mode the whole fldName is bracketed
    ''' as one identifier, so a comma list of columns only works with full SQL.
    ''' </summary>
    Public Shared Function TableDistinctList(ByVal tbName As String, ByVal fldName As String, Optional ByVal OutputFormat As String = "{0}", Optional ByVal bAddNone As Boolean = False, Optional ByVal bIsDate As Boolean = False, Optional ByVal Delim As String = ";") As List(Of String)

        ' Instead of adding "None" value, an empty string may be more appropriate for the List
        ' To achieve that please set the variable bAddNone to False.
        Dim retvalue As String = ""
        TableDistinctList = New List(Of String)
        Dim strLst As New List(Of String)
        Dim FldNames() As String = Split(fldName, ",")
        Dim TotFields As Long = UBound(FldNames)
        Dim str As String
        Dim Idx As Long
        Dim rs As SqlCeDataReader
        If Strings.Left(tbName, 6).ToLower = "select" Then
            rs = OpenRS(tbName)
        Else
            rs = OpenRS("select distinct [" & fldName & "] from [" & tbName & "] order by [" & fldName & "]")
        End If
        ' Returns the empty list when no reader object came back.
        If TypeName(rs) = "Nothing" Then
            Return TableDistinctList
        End If

        ' For an empty result, the shared reader and connection are closed before returning, and
        ' the list holds only "---Select---" when bAddNone is set.
        If rs.HasRows = False Then
            rs.Close()
            Connection.Close()
            If bAddNone = True Then
                TableDistinctList.Add("---Select---")
            End If
            Return TableDistinctList
        End If

        If bAddNone Then
            TableDistinctList.Add("---Select---")
        End If
        ' Each row yields one entry: every requested column is read through RemNull (trimmed, with
        ' null as ""), formatted, and then joined with Delim.
        While rs.Read()
            strLst = New List(Of String)
            For Idx = 0 To TotFields
                str = FldNames(Idx)
                retvalue = RemNull(rs, str)
                If Len(OutputFormat) > 0 Then
                    retvalue = Format(retvalue, OutputFormat)
                End If
                strLst.Add(retvalue)
            Next
            retvalue = String.Join(Delim, strLst)
            ' With bIsDate, only part 1 of the value split on spaces (clsDL.MvField) is kept, with
            ' "/" replaced by "-".
            If bIsDate AndAlso Len(retvalue) > 0 Then
                retvalue = clsDL.MvField(retvalue, 1, " ")
                retvalue = Replace(retvalue, "/", "-")
            End If

            ' Empty entries are dropped, so null or blank values never appear in the list.
            If Len(retvalue) > 0 Then
                TableDistinctList.Add(retvalue)
            End If
        End While
        rs.Close()
        Connection.Close()
    End Function
    ''' <summary>
    ''' Replaces the shared Connection with a new opened one each time, without closing the previous
    ''' one. Callers close Connection themselves once the command has run, as Save, SetParameter and
    ''' RunQuery do.
    ''' </summary>
    Public Overloads Shared Function OpenCommand(ByVal Text As String) As SqlCeCommand
        Connection = New SqlCeConnection(ConnectionString)
        Connection.Open()
        OpenCommand = New SqlCeCommand(Text, Connection)
        With OpenCommand
            .CommandType = CommandType.Text
            .CommandTimeout = CommandTimeOut
        End With
    End Function
    ''' <summary>
    ''' Binds the command to the caller's connection, which must already be open for execution.
    ''' </summary>
    Public Overloads Shared Function OpenCommand(ByVal Text As String, ByVal CN As SqlCeConnection) As SqlCeCommand
        OpenCommand = New SqlCeCommand(Text, CN)
        With OpenCommand
            .CommandType = CommandType.Text
            .CommandTimeout = CommandTimeOut
        End With
    End Function

    ''' <summary>
    ''' With bCloseConnection False, the shared Connection opened by OpenCommand stays open for the
    ''' caller's next steps.
    ''' </summary>
    Public Overloads Shared Sub RunQuery(ByVal Query As String, Optional ByVal bCloseConnection As Boolean = True)

        Dim cm As SqlCeCommand = OpenCommand(Query)
        cm.ExecuteNonQuery()
        cm = Nothing
        If bCloseConnection Then
            Connection.Close()
        End If
    End Sub
    ''' <summary>
    ''' Runs on the caller's connection, which must already be open, and leaves it open.
    ''' </summary>
    Public Overloads Shared Sub RunQuery(ByVal Text As String, ByVal CN As SqlCeConnection)
        Dim cm As New SqlCeCommand(Text, CN)
        With cm
            .CommandTimeout = CommandTimeOut
            .CommandType = CommandType.Text
            .ExecuteNonQuery()
        End With
        cm = Nothing
    End Sub
    ''' <summary>
    ''' Open an SqlCeDataReader  by passing in the command or table name
    ''' </summary>
    ''' <param name="DataSource">Command or table name</param>
    ''' <returns>SqlCeDataReader object</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function OpenRS(ByVal DataSource As String) As SqlCeDataReader
        Dim Reader As SqlCeDataReader
        Dim oCommand As SqlCeCommand
        ' Any text whose first seven characters, lowercased, are not "select " is treated as a
        ' table name, so "Orders" becomes "select * from [Orders]". Leading spaces, or a line
        ' break after SELECT, trigger the wrap as well.
        If Strings.Left(DataSource.ToLower, 7) <> "select " Then
            DataSource = "select * from [" & DataSource & "]"
        End If
        Connection = New SqlCeConnection(ConnectionString)
        Connection.Open()
        oCommand = New SqlCeCommand(DataSource, Connection)
        With oCommand
            .CommandType = CommandType.Text
            .CommandTimeout = CommandTimeOut
        End With
        ' The scrollable reader keeps the shared Connection busy; callers close the reader and
        ' then Connection.
        Reader = oCommand.ExecuteResultSet(ResultSetOptions.Scrollable)
        OpenRS = Reader
    End Function
    Public Overloads Shared Function OpenDataReader(ByVal DataSource As String) As SqlCeDataReader
        Return OpenRS(DataSource)
    End Function

    ''' <summary>
    ''' Opens the shared Connection and reads the table's schema with KeyInfo, so key and uniqueness
    ''' flags are filled. Every schema value is kept as its text, so AllowDBNull true is stored as
    ''' "True".
    ''' </summary>
    Public Overloads Shared Function OpenSchema(ByVal TblName As String) As List(Of ColumnDefinition)
        Dim colDef As New List(Of ColumnDefinition)
        Connection = New SqlCeConnection(ConnectionString)
        Connection.Open()
        Dim Command As New SqlCeCommand("select * from [" & TblName & "]", Connection)
        Dim Reader As SqlCeDataReader = Command.ExecuteReader(CommandBehavior.KeyInfo)
        Dim schemaTable As DataTable = Reader.GetSchemaTable()
        For Each myField As DataRow In schemaTable.Rows
            Dim c As ColumnDefinition = New ColumnDefinition
            c.AllowDBNull = myField("AllowDBNull").ToString
            c.ColumnName = myField("ColumnName").ToString
            c.ColumnOrdinal = myField("ColumnOrdinal").ToString
            c.ColumnSize = myField("ColumnSize").ToString
            c.DataType = myField("DataType").ToString
            c.IsAutoIncrement = myField("IsAutoIncrement").ToString
            c.IsHidden = myField("IsHidden").ToString
            c.IsIdentity = myField("IsIdentity").ToString
            c.IsKey = myField("IsKey").ToString
            c.IsLong = myField("IsLong").ToString
            c.IsReadOnly = myField("IsReadOnly").ToString
            c.IsUnique = myField("IsUnique").ToString
            c.NumericPrecision = myField("NumericPrecision").ToString
            c.NumericScale = myField("NumericScale").ToString
            c.DataTypeName = myField("DataTypeName").ToString
            c.IsExpression = myField("IsExpression").ToString
            c.IsAliased = myField("IsAliased").ToString
            colDef.Add(c)
        Next
        Reader.Close()
        Connection.Close()
        Return colDef
    End Function

    ''' <summary>
    ''' Same schema read on the caller's connection; only the reader is closed.
    ''' </summary>
    Public Overloads Shared Function OpenSchema(ByVal cCN As SqlCeConnection, ByVal TblName As String) As List(Of ColumnDefinition)
        Dim colDef As New List(Of ColumnDefinition)
        Dim Command As New SqlCeCommand("select * from [" & TblName & "]", cCN)
        Dim Reader As SqlCeDataReader = Command.ExecuteReader(CommandBehavior.KeyInfo)
        Dim schemaTable As DataTable = Reader.GetSchemaTable()
        For Each myField As DataRow In schemaTable.Rows
            Dim c As ColumnDefinition = New ColumnDefinition
            c.AllowDBNull = myField("AllowDBNull").ToString
            c.ColumnName = myField("ColumnName").ToString
            c.ColumnOrdinal = myField("ColumnOrdinal").ToString
            c.ColumnSize = myField("ColumnSize").ToString
            c.DataType = myField("DataType").ToString
            c.IsAutoIncrement = myField("IsAutoIncrement").ToString
            c.IsHidden = myField("IsHidden").ToString
            c.IsIdentity = myField("IsIdentity").ToString
            c.IsKey = myField("IsKey").ToString
            c.IsLong = myField("IsLong").ToString
            c.IsReadOnly = myField("IsReadOnly").ToString
            c.IsUnique = myField("IsUnique").ToString
            c.NumericPrecision = myField("NumericPrecision").ToString
            c.NumericScale = myField("NumericScale").ToString
            c.DataTypeName = myField("DataTypeName").ToString
            c.IsExpression = myField("IsExpression").ToString
            c.IsAliased = myField("IsAliased").ToString
            colDef.Add(c)
        Next
        Reader.Close()
        Return colDef
    End Function

    ''' <summary>
    ''' Deletes every row through its own shared Connection, which it then closes.
    ''' </summary>
    Public Overloads Shared Sub Table_Clear(ByVal TblName As String)
        Connection = New SqlCeConnection(ConnectionString)
        Connection.Open()
        RunQuery("DELETE FROM [" & TblName & "]", Connection)
        Connection.Close()
    End Sub

    ''' <summary>
    ''' Deletes every row through the caller's connection, which stays open.
    ''' </summary>
    Public Overloads Shared Sub Table_Clear(ByVal TblName As String, ByVal cCN As SqlCeConnection)
        RunQuery("DELETE FROM [" & TblName & "]", cCN)
    End Sub

    ''' <summary>
    ''' Lists a table's columns in ordinal order, skipping names beginning "__sys". The table name's
    ''' quotes are doubled for the literal. The query passes through TableDistinctList as full SQL,
    ''' so its order is kept.
    ''' </summary>
    Public Shared Function Table_FieldNamesList(ByVal TbName As String, ByVal bAddNone As Boolean) As List(Of String)
        Dim strCommand As String
        strCommand = "SELECT Column_name FROM information_schema.columns WHERE SUBSTRING(COLUMN_NAME, 1,5) <> '__sys' and table_name = '" & Replace(TbName, "'", "''") & "' ORDER BY ordinal_position ASC"
        Return TableDistinctList(strCommand, "Column_Name", "{0}", bAddNone)
    End Function
    ''' <summary>
    ''' Gets The Table Field Names
    ''' </summary>
    ''' <param name="TbName">String The Table Name</param>
    ''' <param name="bAddNone">Boolean Should the leading None be Added?</param>
    ''' <param name="Delim">Option String Delimeter Character (default is ";")</param>
    ''' <returns>The Table Field Names separated by the given Delimeter</returns>
    Public Shared Function Table_FieldNames(ByVal TbName As String, Optional bAddNone As Boolean = False, Optional Delim As String = ";") As String
        Dim strCommand As String
        ' Same query as Table_FieldNamesList, with the results joined by Delim. Read and Save call
        ' it with "," to expand "*".
        strCommand = "SELECT Column_name FROM information_schema.columns WHERE SUBSTRING(COLUMN_NAME, 1,5) <> '__sys' and table_name = '" & Replace(TbName, "'", "''") & "' ORDER BY ordinal_position ASC"
        Table_FieldNames = clsDL.ListToString(TableDistinctList(strCommand, "Column_Name", "{0}", bAddNone), Delim)
    End Function

    ''' <summary>
    ''' Same table-name wrapping as OpenRS(String); the caller's connection must be open and stays
    ''' open.
    ''' </summary>
    Public Overloads Shared Function OpenRS(ByVal DataSource As String, ByVal CN As SqlCeConnection) As SqlCeDataReader
        Dim Reader As SqlCeDataReader
        Dim oCommand As SqlCeCommand
        If Strings.Left(DataSource.ToLower, 7) <> "select " Then
            DataSource = "select * from [" & DataSource & "]"
        End If
        oCommand = New SqlCeCommand(DataSource, CN)
        With oCommand
            .CommandType = CommandType.Text
            .CommandTimeout = CommandTimeOut
        End With
        Reader = oCommand.ExecuteResultSet(ResultSetOptions.Scrollable)
        OpenRS = Reader
    End Function
    Public Overloads Shared Function OpenDataReader(ByVal DataSource As String, ByVal CN As SqlCeConnection) As SqlCeDataReader
        Return OpenRS(DataSource, CN)
    End Function

    ''' <summary>
    ''' Returns "" for a null column, otherwise its text with spaces trimmed, so "  a " becomes "a".
    ''' GetOrdinal throws when rsFieldName is not in the reader.
    ''' </summary>
    Public Shared Function RemNull(ByRef SDR As SqlCeDataReader, ByVal rsFieldName As String) As String
        'If it is DBNULL then return blank
        'Otherwise return the Value

        Return Convert.ToString(IIf(SDR.IsDBNull(SDR.GetOrdinal(rsFieldName)), "", SDR(rsFieldName))).Trim
    End Function
    ''' <summary>
    ''' Runs on the shared Connection as it stands; Fill opens and closes it when it is closed.
    ''' </summary>
    Public Overloads Shared Function OpenDataSet(ByVal sourceSQL As String) As DataSet
        Dim oAdapter As SqlCeDataAdapter
        oAdapter = New SqlCeDataAdapter(sourceSQL, Connection)
        OpenDataSet = New DataSet
        oAdapter.Fill(OpenDataSet)
    End Function
    Public Overloads Shared Function OpenDataSet(ByVal sourceSQL As String, ByRef cCn As SqlCeConnection) As DataSet
        Dim oAdapter As SqlCeDataAdapter
        oAdapter = New SqlCeDataAdapter(sourceSQL, cCn)
        OpenDataSet = New DataSet
        oAdapter.Fill(OpenDataSet)
    End Function
    ''' <summary>
    ''' Hands back both the filled DataSet and the adapter that filled it, by reference. Bare table
    ''' names are wrapped into a SELECT first.
    ''' </summary>
    Public Overloads Shared Sub OpenDataSet(ByVal sourceSQL As String, ByRef cCn As SqlCeConnection, ByRef cDS As DataSet, ByRef cDA As SqlCeDataAdapter)
        Dim adp As SqlCeDataAdapter
        Dim ds As DataSet
        Dim sq As String

        If Strings.Left(sourceSQL, 7).ToLower <> "select " Then
            sq = "select * from [" & sourceSQL & "]"
        Else
            sq = sourceSQL
        End If
        adp = New SqlCeDataAdapter(sq, cCn)
        ds = New DataSet
        adp.Fill(ds)
        cDS = ds
        cDA = adp
    End Sub
    ''' <summary>
    ''' Uses the shared Connection without opening it; Fill opens and closes it when it is closed.
    ''' </summary>
    Public Overloads Shared Function OpenDataTable(ByVal SourceSQL As String) As DataTable

        OpenDataTable = New DataTable
        Dim cm As SqlCeCommand = New SqlCeCommand(SourceSQL, Connection)
        Dim da As SqlCeDataAdapter = New SqlCeDataAdapter(cm)

        da.Fill(OpenDataTable)

    End Function
    ''' <summary>
    ''' Loads through a KeyInfo reader so the table's own primary key is carried into the DataTable.
    ''' OpenCommand opens a new shared Connection, and this method closes only the reader.
    ''' </summary>
    Public Overloads Shared Function OpenDataTable(ByVal sourceSQL As String, ByVal sourceTb As String) As DataTable
        Dim tbl = New DataTable
        Dim cmd As SqlCeCommand
        Dim Reader As SqlCeDataReader
        Dim sq As String

        If Strings.Left(sourceSQL, 7).ToLower <> "select " Then
            sq = "select * from [" & sourceSQL & "]"
        Else
            sq = sourceSQL
        End If
        cmd = OpenCommand(sq)
        With cmd
            .CommandTimeout = CommandTimeOut
            .CommandType = CommandType.Text
        End With

        Reader = cmd.ExecuteReader(CommandBehavior.KeyInfo)
        tbl.TableName = sourceTb
        tbl.Load(Reader)
        tbl.AcceptChanges()
        ' Without a key, the first column becomes the key, so its values must be unique and
        ' non-null or the assignment throws.
        If tbl.PrimaryKey.Length = 0 Then
            Dim primkey(0) As DataColumn
            primkey(0) = tbl.Columns(0)
            tbl.PrimaryKey = primkey
        End If
        Reader.Close()
        OpenDataTable = tbl
    End Function

    ''' <summary>
    ''' Wraps a bare table name, loads it through OpenDataTable(String, String) and returns a reader
    ''' over the in-memory table.
    ''' </summary>
    Public Shared Function OpenDataTableReader(ByVal sourceSQL As String, ByVal sourceTb As String) As DataTableReader
        Dim dtr As DataTableReader
        Dim dt As DataTable
        Dim sq As String

        If Strings.Left(sourceSQL, 7).ToLower <> "select " Then
            sq = "select * from [" & sourceSQL & "]"
        Else
            sq = sourceSQL
        End If
        dt = OpenDataTable(sq, sourceTb)

        dtr = New DataTableReader(dt)
        OpenDataTableReader = dtr

    End Function


    ''' <summary>
    ''' Saves the query result with its schema inline so that XML_OpenSavedDataSet can restore the
    ''' column types.
    ''' </summary>
    Public Shared Sub XML_SaveDataSet(ByVal SourceSQL As String, ByVal dsXMLPath As String)
        Dim ds As DataSet = OpenDataSet(SourceSQL)
        ds.WriteXml(dsXMLPath, XmlWriteMode.WriteSchema)
        ds = Nothing
    End Sub
    ''' <summary>
    ''' One column's schema as reported by GetSchemaTable; OpenSchema fills every property with the
    ''' text of the matching schema cell.
    ''' </summary>
    Public Class ColumnDefinition
        Public Property ColumnName As String = ""
        Public Property ColumnOrdinal As String = ""
        Public Property ColumnSize As String = ""
        Public Property NumericPrecision As String = ""
        Public Property NumericScale As String = ""
        Public Property IsUnique As String = ""
        Public Property IsKey As String = ""
        Public Property DataType As String = ""
        Public Property AllowDBNull As String = ""
        Public Property IsIdentity As String = ""
        Public Property IsAutoIncrement As String = ""
        Public Property IsHidden As String = ""
        Public Property IsLong As String = ""
        Public Property IsReadOnly As String = ""
        Public Property DataTypeName As String = ""
        Public Property IsExpression As String = ""
        Public Property IsAliased As String = ""
    End Class
    ''' <summary>
    ''' Chooses how Read writes the key value: quoted for OfString, through Val for OfInteger and
    ''' OfLong.
    ''' </summary>
    Public Enum FieldType
        OfString
        OfInteger
        OfLong
    End Enum

    ''' <summary>
    ''' Fluent table definition. AddTable must come first, because it creates the Columns list that
    ''' AddColumn appends to. CreateTable then builds the table in the database and stores the
    ''' result in DataTable. For example, AddTable("T", "Id"), AddInteger("Id") and
    ''' AddString("Name") produce a table with an INT key and an NVARCHAR(255) column.
    ''' </summary>
    Public Class TableBuilder
        Public Property TableName As String
        Public Columns As List(Of Column)
        Public Property PrimaryKey As String
        Public Sub AddTable(ByVal tblName As String, ByVal PrimKey As String, Optional ByVal bReplace As Boolean = False)
            TableName = tblName
            PrimaryKey = PrimKey
            Columns = New List(Of Column)
            If bReplace = True Then
                ' With bReplace, the table is dropped at once, before any column is defined.
                Table_Delete(tblName)
            End If
        End Sub

        Public Sub AddString(ByVal fldName As String, Optional ByVal bIsIndex As Boolean = False)
            AddColumn(fldName, ColumnTypeEnum.String, bIsIndex)
        End Sub
        Public Sub AddInteger(ByVal fldName As String, Optional ByVal bIsIndex As Boolean = False)
            AddColumn(fldName, ColumnTypeEnum.Integer, bIsIndex)
        End Sub
        Public Sub AddDouble(ByVal fldName As String, Optional ByVal bIsIndex As Boolean = False)
            AddColumn(fldName, ColumnTypeEnum.Double, bIsIndex)
        End Sub
        ''' <summary>
        ''' Each column defaults to size 255; the size is applied only to string columns, by
        ''' DataTable_Create.
        ''' </summary>
        Public Sub AddColumn(ByVal fldName As String, Optional ByVal fldType As ColumnTypeEnum = ColumnTypeEnum.String, Optional ByVal fldIndex As Boolean = False, Optional fldSize As Integer = 255)
            Dim c As New Column
            c.Name = fldName
            c.Type = fldType
            c.IsIndex = fldIndex
            c.Size = fldSize
            Columns.Add(c)
        End Sub
        ''' <summary>
        ''' Serializes the columns into the parallel comma lists that DataTable_Create parses, with
        ''' bOnDatabase True. Type.ToString yields enum names such as "Integer", which
        ''' DataType_To_ColumnType accepts in any case. Non-index columns leave blank slots in the
        ''' index list, which clsDL.MvRemoveDuplicates reduces.
        ''' </summary>
        Public Sub CreateTable()
            Dim sNames As String = ""
            Dim sTypes As String = ""
            Dim sSizes As String = ""
            Dim sIndexes As String = ""
            Dim c As Column
            Dim j As Integer
            Dim totCols As Integer
            totCols = Columns.Count - 1
            For j = 0 To totCols
                c = Columns(j)
                sNames = sNames & c.Name & ","
                sTypes = sTypes & c.Type.ToString & ","
                sSizes = sSizes & c.Size & ","c
                sIndexes = sIndexes & IIf(c.IsIndex, c.Name, "") & ","c
            Next

            sNames = clsDL.RemDelim(sNames, ",")
            sTypes = clsDL.RemDelim(sTypes, ",")
            sSizes = clsDL.RemDelim(sSizes, ",")
            sIndexes = clsDL.MvRemoveDuplicates(sIndexes, ",")
            DataTable = DataTable_Create(TableName, sNames, sTypes, sSizes, sIndexes, PrimaryKey, "", True)

        End Sub
        Public Enum ColumnTypeEnum
            [String]
            [Integer]
            [Char]
            [Decimal]
            [Double]
            [Money]
            [Currency]
            [Single]
            [Int16]
            [Int64]
            [Long]
            [Int32]
            [DateTime]
            [Date]
            [Time]
            [Boolean]
            [Byte]
            [Guid]
            [Binary]
            [Image]
        End Enum
        Public Class Column
            Public Property Name As String
            Public Property Type As ColumnTypeEnum = ColumnTypeEnum.String
            Public Property Size As Integer = 255
            Public Property IsIndex As Boolean = False
        End Class
        ''' <summary>
        ''' Set by CreateTable; Nothing when the table already existed.
        ''' </summary>
        Public DataTable As DataTable
    End Class

    ''' <summary>
    ''' Copies rows with INSERT … SELECT *, so the target's columns must match the source's in order
    ''' and type. By default the target is emptied first. A new shared Connection is opened and
    ''' closed around both statements.
    ''' </summary>
    Public Overloads Shared Sub TableCopy(ByVal SourceTb As String, ByVal TargetTb As String, Optional ByVal TargetClear As Boolean = True)
        Connection = New SqlCeConnection(ConnectionString)
        Connection.Open()
        If TargetClear = True Then
            RunQuery("DELETE FROM [" & TargetTb & "]", Connection)
        End If
        RunQuery("INSERT INTO [" & TargetTb & "] SELECT * FROM [" & SourceTb & "]", Connection)
        Connection.Close()
    End Sub
    ''' <summary>
    ''' Same copy on the caller's connection, which stays open.
    ''' </summary>
    Public Overloads Shared Sub TableCopy(ByVal SourceTb As String, ByVal TargetTb As String, ByVal CN As SqlCeConnection, Optional ByVal TargetClear As Boolean = True)
        If TargetClear = True Then
            RunQuery("DELETE FROM [" & TargetTb & "]", CN)
        End If
        RunQuery("INSERT INTO [" & TargetTb & "] SELECT * FROM [" & SourceTb & "]", CN)
    End Sub
    ''' <summary>
    ''' Fills NewDS through OpenCommand and closes the shared connection that it opened.
    ''' </summary>
    Public Shared Sub OpenDS(ByVal strCommand As String, ByRef NewDS As DataSet)
        Dim cmd As SqlCeCommand = OpenCommand(strCommand)
        Dim dap As New SqlCeDataAdapter
        NewDS = New DataSet
        dap.SelectCommand = cmd
        dap.Fill(NewDS)
        cmd.Connection.Close()
    End Sub

    ''' <summary>
    ''' Typed lookup of KeyValue in KeyField. HasRows decides the answer, and the reader and shared
    ''' Connection are closed before returning.
    ''' </summary>
    Public Shared Function RecordExists(ByVal TableName As String, ByVal KeyField As String, ByVal KeyValue As String, Optional ByVal KeyType As String = "text") As Boolean
        RecordExists = False

        Dim oCommand As SqlCeCommand = OpenCommand("select [" & KeyField & "] from [" & TableName & "] where [" & KeyField & "] = @KeyValue")
        oCommand.Parameters.AddWithValue("@KeyValue", KeyParameterValue(KeyValue, KeyType))
        Dim myReader As SqlCeDataReader = oCommand.ExecuteResultSet(ResultSetOptions.Scrollable)

        If TypeName(myReader) = "Nothing" Then
            RecordExists = False
        Else
            RecordExists = myReader.HasRows
            myReader.Close()
            Connection.Close()
        End If

    End Function


    ''' <summary>
    ''' Get the values from the table in memory
    ''' </summary>
    ''' <param name="TbName">The Table Name</param>
    ''' <param name="IdxName">The name of the field that will be searched from the MV values from the next argument</param>
    ''' <param name="IdxValue">The MV values to be searched</param>
    ''' <param name="tbFields">The list of the fields to be returned in multi-value format (comma separated) </param>
    ''' <param name="IdxType">LCase('text' (1^st default) and string are treated as strings | Other than that the function will treat it as a number). Please note that a null does not qualify as 'text' or '"string", but rather as a number</param>
    ''' <returns>Value of the parameter or blank in case it does not exists</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function RecordReadToMv(ByVal TbName As String, ByVal IdxName As String, ByVal IdxValue As String, ByVal tbFields As String, Optional ByVal Delim As String = ";", Optional ByVal IdxType As String = "text") As String
        Dim myReader As SqlCeDataReader
        Dim lst As New List(Of String)
        Dim i, k As Long
        Dim cField As String
        ' The field list is spliced into the SELECT text, and the key is a typed parameter. Every
        ' matching row is flattened in field order: with fields "a,b" and two rows, the result is
        ' "a1;b1;a2;b2".
        Dim oCommand As SqlCeCommand = OpenCommand("select " & tbFields & " from [" & TbName & "] where [" & IdxName & "] = @IdxValue")
        oCommand.Parameters.AddWithValue("@IdxValue", KeyParameterValue(IdxValue, IdxType))
        myReader = oCommand.ExecuteResultSet(ResultSetOptions.Scrollable)
        ' When no reader object came back, "" is returned.
        If TypeName(myReader) = "Nothing" Then
            Return ""
        End If
        If myReader.HasRows = False Then
            Connection.Close()
            ' Nothing Found
            ' returns blank
            myReader.Close()
            Return ""
        Else
            Dim FldNames() As String = Strings.Split(tbFields, ",")
            k = UBound(FldNames)
            While myReader.Read()
                For i = 0 To k
                    cField = FldNames(i)
                    ' RemNull turns nulls into "" and trims spaces, so an empty value still takes
                    ' its slot in the joined result.
                    cField = RemNull(myReader, cField)
                    lst.Add(cField)
                Next
            End While
            myReader.Close()
            Connection.Close()
            Return String.Join(Delim, lst)
        End If
    End Function

    ''' <summary>
    ''' Get the values from the table in memory
    ''' </summary>
    ''' <param name="oCN">The SqlCepmpact Connection</param>
    ''' <param name="TbName">The Table Name</param>
    ''' <param name="IdxName">The name of the field that will be searched from the MV values from the next argument</param>
    ''' <param name="IdxValue">The MV values to be searched</param>
    ''' <param name="tbFields">The list of the fields to be returned in multi-value format (comma separated) </param>
    ''' <param name="IdxType">LCase('text' (1^st default) and string are treated as strings | Other than that the function will treat it as a number). Please note that a null does not qualify as 'text' or '"string", but rather as a number</param>
    ''' <returns>Value of the parameter or blank in case it does not exists</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function RecordReadToMv(ByVal oCN As SqlCeConnection, ByVal TbName As String, ByVal IdxName As String, ByVal IdxValue As String, ByVal tbFields As String, Optional ByVal Delim As String = ";", Optional ByVal IdxType As String = "text") As String
        Dim myReader As SqlCeDataReader
        Dim lst As New List(Of String)
        Dim i, k As Long
        Dim cField As String
        ' Same read as the overload above, on the caller's connection, which is left open on every
        ' path.
        Dim oCommand As SqlCeCommand = OpenCommand("select " & tbFields & " from [" & TbName & "] where [" & IdxName & "] = @IdxValue", oCN)
        oCommand.Parameters.AddWithValue("@IdxValue", KeyParameterValue(IdxValue, IdxType))
        myReader = oCommand.ExecuteResultSet(ResultSetOptions.Scrollable)
        If TypeName(myReader) = "Nothing" Then
            Return ""
        End If
        If myReader.HasRows = False Then
            ' Nothing Found
            ' returns blank
            myReader.Close()
            Return ""
        Else
            Dim FldNames() As String = Strings.Split(tbFields, ",")
            k = UBound(FldNames)
            While myReader.Read()
                For i = 0 To k
                    cField = FldNames(i)
                    cField = RemNull(myReader, cField)
                    lst.Add(cField)
                Next
            End While
            myReader.Close()
            Return String.Join(Delim, lst)
        End If
    End Function


End Class
