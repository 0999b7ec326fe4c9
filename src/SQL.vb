Imports System.Data.SqlClient
Imports System.Threading

Public Class SQL
    ''' <summary>
    ''' When set, Connect appends one line per successful open to the file named by LogFile;
    ''' MasterConnection resets it to False.
    ''' </summary>
    Private Shared bKeepLog As Boolean = False
    ''' <summary>
    ''' Read by the ConnectionString getter, which appends "\SQLExpress" to HostName whenever this
    ''' is True and the host does not already carry that suffix.
    ''' </summary>
    Private Shared bIsExpress As Boolean = False

    ''' <summary>
    ''' The ConnectionString getter overwrites the current engine from the database file extension,
    ''' and MyDateFormat picks its date literal syntax from it.
    ''' </summary>
    Enum DbEngineEnum
        JETDB
        SQLDB
        MYSQLDB
        SQLLite
    End Enum

    ''' <summary>
    ''' One process-wide connection shared by every caller. OpenRS, OpenCommand, OpenKeyRS,
    ''' OpenSchema, Table_Clear and TableCopy replace it with a newly opened connection.
    ''' OpenDataSet, OpenDataTable and RecordSeek use it as it stands, so it must already hold a
    ''' connection string. A later Connection.Close closes whichever connection was assigned most
    ''' recently, not one an earlier caller got.
    ''' </summary>
    Public Shared WithEvents Connection As SqlConnection
    ''' <summary>
    ''' Backing stores for the shared properties below. Being Shared, each value is seen by every
    ''' caller in the process until it is set again.
    ''' </summary>
    Private Shared iConnectionTimeout As Integer
    Private Shared sODBCDriver As String
    Private Shared sConnectString As String
    Private Shared mDatabaseEngine As DbEngineEnum
    Private Shared sHost_Name As String
    Private Shared sConnection_String As String
    Private Shared sDatabase As String
    Private Shared sPassWord As String
    Private Shared sUserName As String
    Private Shared sLogFile As String
    Private Shared sUserFullName As String
    Private Shared bTrustedConnection As Boolean
    Private Shared sQueryString As String
    Private Shared iCommandTimeOut As Integer
    ''' <summary>
    ''' Holds one row of the table returned by SqlDataReader.GetSchemaTable. Every property keeps
    ''' the ToString of the schema value, so flags arrive as "True" or "False" and DBNull values
    ''' arrive as an empty string.
    ''' </summary>
    Public Class ColumnDefinition
        Public Property ColumnName() As String = ""
        Public Property ColumnOrdinal() As String = ""
        Public Property ColumnSize() As String = ""
        Public Property NumericPrecision() As String = ""
        Public Property NumericScale() As String = ""
        Public Property IsUnique() As String = ""
        Public Property IsKey() As String = ""
        Public Property DataType() As String = ""
        Public Property AllowDBNull() As String = ""
        Public Property IsIdentity() As String = ""
        Public Property IsAutoIncrement() As String = ""
        Public Property IsHidden() As String = ""
        Public Property IsLong() As String = ""
        Public Property IsReadOnly() As String = ""
        Public Property DataTypeName() As String = ""
        Public Property IsExpression() As String = ""
        Public Property IsAliased() As String = ""
    End Class

    Public Shared Function CastField(ByVal Prefix As String, ByVal FldName As String) As String
        ' The prefix sits inside a quoted T-SQL literal and is followed by a hyphen, with the
        ' field cast to varchar and concatenated. For example, Prefix "EQ" and FldName "Id" give
        ' 'EQ-'+ Cast(Id as varchar), so a row with Id 7 yields EQ-7.
        Return "'" & Prefix & "-'+ Cast(" & FldName & " as varchar)"
    End Function

    Public Shared Function DataSetColumnValues(ByRef SourceDS As DataSet, ByVal ColumnName As String, ByVal Delim As String, Optional ByVal bFixNames As Boolean = False) As String
        ' Only the first table of the DataSet is read. Field(Of String) throws
        ' InvalidCastException when the column is not string typed. Null cells come back as
        ' Nothing, and Join later renders them as empty entries between delimiters.
        Dim column = (From row As DataRow In SourceDS.Tables(0) _
                Select row.Field(Of String)(ColumnName)).ToArray

        ' PivotTable relies on this branch: it runs every value through clsDL.Iconv with an empty
        ' second argument, the same call PivotTable makes per row, so the names it builds columns
        ' from match the names it later looks up.
        If bFixNames = True Then
            Dim i As Integer
            ' UBound of an empty array is -1, so a table with no rows skips the loop and returns
            ' an empty string.
            For i = 0 To UBound(column)
                column(i) = clsDL.Iconv(column(i), "")
            Next
        End If

        Return Join(column, Delim)
    End Function

    ''' <summary>
    ''' Same extraction as the overload above, but the raw values come back as a list, with no Iconv
    ''' pass and no joining.
    ''' </summary>
    Public Shared Function DataSetColumnValues(ByRef SourceDS As DataSet, ByVal ColumnName As String) As List(Of String)
        Dim column = (From row As DataRow In SourceDS.Tables(0) _
                Select row.Field(Of String)(ColumnName)).ToArray
        Return column.ToList
    End Function

    Public Shared Function DataSetColumnNames(ByRef SourceDS As DataSet) As String
        ' Columns keep their table order. Each name is followed by a comma, and clsDL.RemDelim is
        ' then called on the result with "," to deal with the trailing delimiter.
        Dim Cols As String = ""
        For Each col As DataColumn In SourceDS.Tables(0).Columns
            Cols = Cols & col.ColumnName & ","
        Next
        Cols = clsDL.RemDelim(Cols, ",")
        Return Cols
    End Function

    Public Shared Function DataTableColumnNames(ByRef SourceDS As DataTable) As String
        ' Same as DataSetColumnNames, but it works on a DataTable passed in directly rather than
        ' on the first table of a DataSet.
        Dim Cols As String = ""
        For Each col As DataColumn In SourceDS.Columns
            Cols = Cols & col.ColumnName & ","
        Next
        Cols = clsDL.RemDelim(Cols, ",")
        Return Cols
    End Function

    Public Shared Function DataTableSearch(ByRef SourceDT As DataTable, ByVal ColumnToSearch As String, ByVal ColumnValue As String) As DataRow()
        ' ColumnValue goes into the DataTable filter expression exactly as given. A string value
        ' must therefore arrive already quoted, with its single quotes doubled, as PivotTable
        ' prepares it. Matching rows come back sorted ascending by the searched column and only
        ' current (non-deleted) rows are considered.
        Return SourceDT.Select(ColumnToSearch & " = " & ColumnValue, ColumnToSearch & " ASC", DataViewRowState.CurrentRows)
    End Function

    Public Shared Sub Table_UpCaseFields(ByVal tblName As String, ByVal fldNames As String)
        Dim i As Integer
        Dim strTmp As String
        ' Fields are comma-separated and trimmed, and blank entries are skipped. Each remaining
        ' field gets its own UPDATE through RunQuery, which opens and closes a fresh shared
        ' connection per field.
        Dim arrTmp() As String = Split(fldNames, ",")
        For i = 0 To UBound(arrTmp)
            strTmp = arrTmp(i).Trim
            If Len(strTmp) <= 0 Then Continue For
            RunQuery("update [" & tblName & "] set [" & strTmp & "] = UPPER(" & strTmp & ");", True)
        Next
    End Sub

    '"map Usr,EqData,ENTRY_YEAR_MONTH, DESCRIPTION,TOTAL_COST,Sum
    Public Shared Function PivotTable(ByVal usrName As String, ByRef SourceDS As DataSet, ByVal KeyFields As String, ByVal PivotColumn As String, ByVal SumField As String, ByRef PivotColumnNames As String, Optional ByVal DoubleFields As String = "") As DataSet
        ' PivotTable builds a table with one row per distinct combination of KeyFields, keyed by
        ' an "ID" column that joins the key values with clsDL.FM. Each distinct PivotColumn value
        ' gets its own Double column accumulating SumField, and SumField itself holds the row
        ' total. Example with KeyFields "Usr", PivotColumn "Month", SumField "Cost" and source
        ' rows (A,M1,10), (A,M2,5), (A,M1,3): one row with ID "A", M1 = 13, M2 = 5, Cost = 18, and
        ' Month holding the last raw value "M1". The distinct pivot list is also returned through
        ' PivotColumnNames.
        Dim Rowexists As Boolean
        Dim i, k As Integer
        Dim sKeyValue As String
        Dim strTmp, strValue As String
        Dim iCount As Integer
        Dim Col As DataColumn
        Dim ColKeys(0) As DataColumn
        Dim sFieldValue As String
        Dim sSumValue As String

        Dim NewTB As New DataTable(usrName & "PivotTable")
        Dim NewDS As New DataSet

        ' Trimming matters because the Select Case branches compare against trimmed field names
        ' from the split lists; untrimmed, SumField would never match its column.
        PivotColumn = PivotColumn.Trim
        SumField = SumField.Trim

        Dim sTmpFields As String
        Dim arrKeyFields() As String
        Dim arrTmpFields() As String
        Dim sPivotColumnNames As String

        arrKeyFields = Split(KeyFields, ",")
        ' iCount is the last index of the key list, which the per-row loop uses to put the FM
        ' separator between key values but not after the last one.
        iCount = UBound(arrKeyFields)

        ' The distinct pivot values become column names. Both here and at the per-row lookup they
        ' go through clsDL.Iconv with an empty second argument, so each row's value names a column
        ' that exists.
        sPivotColumnNames = DataSetColumnValues(SourceDS, PivotColumn, ",", True)

        'Now sort the values and remove duplicates
        sPivotColumnNames = clsDL.MvRemoveDuplicates(sPivotColumnNames, ",")
        ' The caller gets the pivot column list back and can use it to lay out the generated value
        ' columns.
        PivotColumnNames = sPivotColumnNames


        'Get the List of fields but removing any replicatred 
        sTmpFields = "ID," & KeyFields & "," & sPivotColumnNames & "," & SumField & "," & PivotColumn
        ' "ID" comes first so it is created before any other column and becomes the primary key.
        ' Removing duplicates keeps a name from reaching Columns.Add twice, which would throw
        ' DuplicateNameException, for instance when a key field is also a pivot value.
        sTmpFields = clsDL.MvRemoveDuplicates(sTmpFields, ",")
        arrTmpFields = Split(sTmpFields, ",")
        'Create table as reference
        For i = 0 To UBound(arrTmpFields)
            strTmp = arrTmpFields(i).Trim
            ' k is the position of this field in the pivot value list; the code treats a positive
            ' result as "this field is a pivot value column".
            k = clsDL.MvSearch(PivotColumnNames, strTmp, ",")


            ' Case order decides types. "id" wins first, then the sum field, and only then the
            ' pivot-value and DoubleFields checks. A pivot value equal to the SumField name
            ' therefore shares the total column.
            Select Case strTmp.ToLower

                Case "id"
                    'Create ID FIELD
                    Col = New DataColumn
                    Col.ColumnName = "ID"
                    Col.AllowDBNull = False
                    ' Unique together with the primary key at the following lines keeps one row
                    ' per key combination and lets DataTableSearch find the existing row by ID.
                    Col.Unique = True
                    Col.Caption = "ID"
                    Col.DataType = GetType(String)
                    Col.MaxLength = 255
                    NewTB.Columns.Add(Col)
                    ColKeys(0) = Col
                    NewTB.PrimaryKey = ColKeys

                ' SumField.ToLower is evaluated on each pass; VB Select Case accepts any
                ' expression as a case value.
                Case SumField.ToLower
                    'Create SUM field as double number
                    Col = New DataColumn
                    Col.ColumnName = strTmp
                    Col.DataType = GetType(Double)
                    Col.AllowDBNull = True
                    Col.Unique = False
                    Col.Caption = strTmp
                    NewTB.Columns.Add(Col)

                Case Else
                    'Add new field
                    Col = New DataColumn
                    Col.ColumnName = strTmp
                    Col.AllowDBNull = True
                    Col.Unique = False
                    Col.Caption = strTmp
                    ' Pivot value columns must be Double, because the per-row loop adds numbers
                    ' into them.
                    If k > 0 Then
                        Col.DataType = GetType(Double)
                        'Do not replicate as string
                    ElseIf clsDL.MvSearch(DoubleFields, strTmp, ",") > 0 Then
                        Col.DataType = GetType(Double)
                    Else
                        Col.DataType = GetType(String)
                        ' Text columns, such as key fields and the pivot column itself, are capped
                        ' at 255 characters, and a longer value assigned later throws.
                        Col.MaxLength = 255
                    End If
                    NewTB.Columns.Add(Col)
            End Select

        Next

        'Read source data and add it to the new Pivot table
        sTmpFields = KeyFields & "," & PivotColumn & "," & SumField  'pivot key columns
        ' This second list names the source fields copied into each pivot row: the keys, the raw
        ' pivot column and the sum field, with duplicates removed.
        sTmpFields = clsDL.MvRemoveDuplicates(sTmpFields, ",")
        arrTmpFields = Split(sTmpFields, ",")
        'Create table as reference

        Dim DR, CheckRow As DataRow
        Dim rows() As DataRow


        For Each DR In SourceDS.Tables(0).Rows
            ' The sum is read as text and later parsed with Val, which takes the leading numeric
            ' part: "12.5" gives 12.5, while "" from DBNull and non-numeric text give 0.
            sSumValue = DR.Item(SumField).ToString
            sFieldValue = DR.Item(PivotColumn).ToString
            sFieldValue = clsDL.Iconv(sFieldValue, "")
            'Check if row with same keyfileds already exists in the table
            'Then get the pivot column value 
            'and separately get the sum value
            sKeyValue = ""
            ' This builds the composite key. For example, key fields Usr = "A" and EqData = "X"
            ' give "A" & clsDL.FM & "X", and a single key field gives its value alone.
            For k = 0 To iCount
                strTmp = arrKeyFields(k).Trim
                If k = iCount Then
                    sKeyValue = sKeyValue & DR.Item(strTmp).ToString
                Else
                    sKeyValue = sKeyValue & DR.Item(strTmp).ToString & clsDL.FM
                End If
            Next

            ' Single quotes in the key are doubled so the key can sit inside the quoted literal of
            ' the filter expression.
            rows = DataTableSearch(NewTB, "ID", "'" & Replace(sKeyValue, "'", "''") & "'")
            ' If no row exists yet, a detached row is made and only added to the table at the end
            ' of this iteration, after its ID is set. That order satisfies the column's
            ' AllowDBNull = False at Add time.
            If rows.Length <= 0 Then
                CheckRow = NewTB.NewRow
                Rowexists = False
            Else
                CheckRow = rows(0)
                Rowexists = True
            End If
            CheckRow.Item("ID") = sKeyValue

            'Add pivot column to new record
            CheckRow.Item(sFieldValue) = Val(CheckRow.Item(sFieldValue).ToString) + Val(sSumValue)
            ' The sum column collects the total across all pivot values for this key.
            CheckRow.Item(SumField) = Val(CheckRow.Item(SumField).ToString) + Val(sSumValue)
            'Now Add row information for the same pivot value

            'Add all other row field after the pivot column (usually only the SUM value)
            For k = 0 To UBound(arrTmpFields)
                strTmp = arrTmpFields(k)
                Select Case strTmp.ToLower
                    ' The current pivot value column is skipped so its numeric total is not
                    ' overwritten with text, and the ID and sum columns are already set above.
                    Case "id", SumField.ToLower, sFieldValue.ToLower
                        'Skip
                    Case Else
                        'Update Pivot record
                        strValue = DR.Item(strTmp).ToString
                        CheckRow.Item(strTmp) = strValue
                End Select
            Next
            If Rowexists = False Then
                'Add new record
                NewTB.Rows.Add(CheckRow)
            End If
        Next

        NewDS.Tables.Add(NewTB)
        ' AcceptChanges marks every row Unchanged, so the result looks freshly loaded to anything
        ' that inspects row states.
        NewDS.Tables(0).AcceptChanges()

        Return NewDS
    End Function

    Public Shared Function MyDateFormat(ByVal strDate As String) As String
        ' CDate parses strDate under the current culture. Jet and unknown engines get a
        ' #MM/dd/yyyy# literal. SQL Server gets FormatDateTime's short date in the current
        ' culture, returned unquoted, so the caller supplies quotes. MySQL and SQLite get a quoted
        ' yyyy-MM-dd literal. An unparseable date throws InvalidCastException.
        Select Case DatabaseEngine
            Case DbEngineEnum.JETDB
                Return "#" & CDate(strDate).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#"
            Case DbEngineEnum.SQLDB
                Return FormatDateTime(CDate(strDate), DateFormat.ShortDate)
            Case DbEngineEnum.MYSQLDB, DbEngineEnum.SQLLite
                Return "'" & CDate(strDate).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
            Case Else
                Return "#" & CDate(strDate).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#"
        End Select
    End Function

    Public Shared Property LogFile() As String
        Set(ByVal Value As String)
            ' The path written to by Connect when KeepLog is True.
            sLogFile = Value
        End Set

        Get
            Return sLogFile
        End Get
    End Property

    Public Shared Function FieldToYYYYMM(ByVal strFieldName As String) As String
        ' Convert style 120 produces yyyy-mm-dd hh:mi:ss. Removing the hyphens and keeping the
        ' first six characters leaves yyyymm, as a T-SQL expression over the given field.
        Return "Left(Replace(Convert(varchar, " & strFieldName & ", 120),'-',''),6)"
    End Function

    Public Shared Function FieldToMMMYYYY(ByVal strFieldName As String) As String
        ' Convert style 106 produces "dd mon yyyy". The rightmost eight characters are "mon yyyy",
        ' and the space then becomes a hyphen, giving "mon-yyyy".
        Return "Replace(Right(convert(varchar, " & strFieldName & ", 106),8),' ','-')"
    End Function
    Public Shared Property CommandTimeOut() As Integer
        Set(ByVal Value As Integer)
            ' In seconds. It is applied by OpenCommand, OpenRS, OpenKeyRS, RunQuery with a
            ' connection, and the two-argument OpenDataTable. While it stays 0 (never set),
            ' SqlCommand waits without limit. MasterConnection sets it to 30.
            iCommandTimeOut = Value
        End Set
        Get
            Return iCommandTimeOut
        End Get
    End Property

    Public Shared Function DataSetField(ByRef DS As DataSet, ByVal sField As String, Optional ByVal Delim As String = ";", Optional ByVal OutputFormat As String = "{0}") As String
        Dim returnvalue As String
        Dim sList As New List(Of String)
        ' Only the first table is read. Each cell's text goes through Format with OutputFormat
        ' unless that format is empty, and the pieces are joined with Delim, so a table with no
        ' rows gives an empty string.
        For Each row As DataRow In DS.Tables(0).Rows
            returnvalue = row.Item(sField).ToString
            'format the returned value if a format is provided
            If Len(OutputFormat) > 0 Then returnvalue = Format(returnvalue, OutputFormat)
            sList.Add(returnvalue)
        Next
        Return String.Join(Delim, sList)
    End Function

    Public Shared Property HostName() As String
        Set(ByVal Value As String)
            ' The ConnectionString getter may append "\SQLExpress" to this value through the
            ' property setter, so the stored host changes after the first read when IsExpress is
            ' set.
            sHost_Name = Value
        End Set
        Get
            Return sHost_Name
        End Get
    End Property

    Public Shared Property PassWord() As String
        Set(ByVal Value As String)
            ' Sent in the connection string only when TrustedConnection is False. Connect trims it
            ' before storing.
            sPassWord = Value
        End Set
        Get
            Return sPassWord
        End Get
    End Property

    Public Shared Property UserName() As String
        Set(ByVal Value As String)
            sUserName = Value
        End Set
        Get
            Return sUserName
        End Get
    End Property

    Public Shared Property ODBCDriver() As String
        Set(ByVal Value As String)
            ' Only stored and returned here; nothing in this class builds a connection from it.
            sODBCDriver = Value
        End Set
        Get
            Return sODBCDriver
        End Get
    End Property
    Public Shared Property DatabaseEngine() As DbEngineEnum
        Set(ByVal Value As DbEngineEnum)
            ' The ConnectionString getter overwrites this for the recognized file extensions. For
            ' a plain catalog name such as "master", the value set here decides which branch
            ' builds the string.
            mDatabaseEngine = Value
        End Set
        Get
            Return mDatabaseEngine
        End Get
    End Property

    Public Shared Property UserFullName() As String
        Set(ByVal Value As String)
            sUserFullName = Value
        End Set
        Get
            Return sUserFullName
        End Get
    End Property
    Public Shared Function XML_OpenSavedDataSet(ByVal dsXMLPath As String) As DataSet
        Dim TmpDS As DataSet
        ' XmlReadMode.Auto uses a schema embedded in the file when present, which XML_SaveDataSet
        ' writes. Any failure, such as a missing file or bad XML, returns Nothing instead of
        ' throwing, so callers must test the result.
        Try
            TmpDS = New DataSet
            TmpDS.ReadXml(dsXMLPath, XmlReadMode.Auto)
            Return TmpDS
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Property Database() As String
        Set(ByVal Value As String)
            ' Holds either a catalog name or a database file path; the getter of ConnectionString
            ' takes its extension to pick the engine.
            sDatabase = Value
        End Set
        Get
            Return sDatabase
        End Get
    End Property

    Public Shared Property QueryString() As String
        Set(ByVal Value As String)
            ' Only stored and returned; no method here reads it.
            sQueryString = Value
        End Set
        Get
            Return sQueryString
        End Get
    End Property

    Public Shared Property KeepLog() As Boolean
        Set(ByVal Value As Boolean)
            bKeepLog = Value
        End Set
        Get
            Return bKeepLog
        End Get
    End Property

    Public Shared Property ConnectionTimeout() As Integer
        Set(ByVal Value As Integer)
            ' Appended to the SQL Server connection strings as Connect Timeout, in seconds. While
            ' it is 0 the connection attempt waits without limit; MasterConnection sets 15.
            iConnectionTimeout = Value
        End Set
        Get
            Return iConnectionTimeout
        End Get
    End Property

    Public Shared Function UserCanLogin(ByVal usrName As String, ByVal usrPwd As String) As Boolean
        ' The credentials are stored in the shared properties before the attempt and stay there
        ' even if the login fails, affecting every later connection.
        SQL.UserName = usrName
        SQL.PassWord = usrPwd
        Try
            ' Any exception returns False. That includes the validation exceptions thrown by
            ' ConnectionString for empty properties, not only a refused login. The shared
            ' Connection is left replaced by a closed connection.
            Connection = New SqlClient.SqlConnection(SQL.ConnectionString)
            Connection.Open()
            Connection.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function TableMaxValue(ByVal oCN As SqlClient.SqlConnection, ByVal TableName As String, ByVal fldName As String, Optional ByVal sWhere As String = "") As Long
        Dim mySQL As String
        Dim rsTMP As SqlDataReader
        Dim iCount As Integer
        ' The field and table names are bracketed, while sWhere is appended as raw SQL text.
        mySQL = "SELECT max([" & fldName & "]) AS ma FROM [" & TableName & "]"
        If Len(sWhere) > 0 Then
            mySQL = mySQL & " WHERE " & sWhere
        End If

        rsTMP = SQL.OpenRS(mySQL, oCN)
        ' TypeName of a null reference is the string "Nothing", so this returns 1 when no reader
        ' was produced.
        If TypeName(rsTMP) = "Nothing" Then Return 1
        If rsTMP.HasRows Then
            While rsTMP.Read()
                ' MAX over an empty table yields one NULL row. RemNull turns that into "" and Val
                ' gives 0, so an empty table returns 0.
                iCount = CInt(Val(SQL.RemNull(rsTMP, "ma")))
            End While
            rsTMP.Close()
            Return iCount
        Else
            rsTMP.Close()
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Same query as the overload above, but through OpenRS, which opens a fresh shared Connection.
    ''' The reader already closes it, and the explicit Connection.Close calls afterwards have no
    ''' further effect.
    ''' </summary>
    Public Shared Function TableMaxValue(ByVal TableName As String, ByVal fldName As String, Optional ByVal sWhere As String = "") As Long
        Dim mySQL As String
        Dim rsTMP As SqlDataReader
        Dim iCount As Integer
        mySQL = "SELECT max([" & fldName & "]) AS ma FROM [" & TableName & "]"
        If Len(sWhere) > 0 Then
            mySQL = mySQL & " WHERE " & sWhere
        End If

        rsTMP = SQL.OpenRS(mySQL)
        If TypeName(rsTMP) = "Nothing" Then Return 1
        If rsTMP.HasRows Then
            While rsTMP.Read()
                iCount = CInt(Val(SQL.RemNull(rsTMP, "ma")))
            End While
            rsTMP.Close()
            Connection.Close()
            Return iCount
        Else
            rsTMP.Close()
            Connection.Close()
            Return 0
        End If

    End Function

    Public Shared Function TableFieldIncrement(ByVal TableName As String, _
                                               ByVal IdxName As String, _
                                               ByVal idxValue As String, _
                                               ByVal fldIncrement As String, _
                                               Optional ByVal UpdateRecord As Boolean = False, _
                                               Optional ByVal IdxType As String = "text") As Integer

        Dim istart As Integer
        Dim thisDS As DataSet
        Dim dtRow As DataRow
        ' The counter row is fetched through RecordSeek on the shared Connection, so that
        ' connection must already hold a connection string.
        thisDS = SQL.RecordSeek(TableName, IdxName, idxValue, IdxName & "," & fldIncrement, IdxType)
        ' A negative value here means no counter row exists yet, so the count starts from 0.
        ' Otherwise the value of the last row read is used. For example, a stored Sequence of 41
        ' returns 42, and with UpdateRecord the text "42" is written back.
        istart = thisDS.Tables(0).Rows.Count - 1
        If istart < 0 Then
            istart = 0
        Else
            For Each dtRow In thisDS.Tables(0).Rows
                istart = CInt(Val(dtRow.Item(fldIncrement).ToString))
            Next
        End If

        istart += 1
        If UpdateRecord = True Then
            ' RecordWriteAsMv inserts the row when it is missing, so a first call with
            ' UpdateRecord creates the counter row at 1.
            SQL.RecordWriteAsMv(TableName, IdxName, idxValue, fldIncrement, istart.ToString, ",", False, IdxType, "")
        End If

        Return istart
    End Function

    Public Shared ReadOnly Property ConnectionString() As String
        Get
            Dim sEngineToken As String = ""
            Dim sConnectString2 As String = ""
            ' Required properties are checked first and reported by throwing. UserName and
            ' PassWord are only required when TrustedConnection is False.
            If Len(Database) = 0 Then
                Throw New Exception("The database name cannot be empty!")
            End If
            If Len(HostName) = 0 Then
                Throw New Exception("The host name cannot be empty!")
            End If
            If Len(UserName) = 0 And Not TrustedConnection Then
                Throw New Exception("The user name cannot be empty!")
            End If

            If Len(PassWord) = 0 And Not TrustedConnection Then
                Throw New Exception("The password cannot be empty!")
            End If

            'Capture the  extension of the database to determine the engine type: accdb, mdb, mdf, 

            sEngineToken = Files.File_Token(Database, Files.FileTokenType.Extension, "\", False)


            If IsExpress = True Then
                ' The compare is case-insensitive and writes back to HostName, so repeated reads
                ' do not append the suffix twice. For example, host "SRV" becomes
                ' "SRV\SQLExpress".
                If InStr(HostName, "\SQLExpress", CompareMethod.Text) = 0 Then
                    HostName = HostName & "\SQLExpress"
                End If
            End If


            Select Case sEngineToken.ToLower

                ' SQLite and MySQL get an empty string, so a SqlConnection cannot open with them;
                ' only the SQL Server branches produce usable SqlClient strings.
                Case "db3"
                    DatabaseEngine = SQL.DbEngineEnum.SQLLite
                    Return ""
                Case "mpp"
                    DatabaseEngine = DbEngineEnum.SQLDB
                    Return "Microsoft.Project.OLEDB.11.0;Project Name=" & Database
                Case "accdb", "mdb", "ps"
                    DatabaseEngine = SQL.DbEngineEnum.JETDB
                    Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Database & ";Persist Security Info=False"
                Case "mdf"
                    DatabaseEngine = DbEngineEnum.SQLDB
                    ' An .mdf path is attached as a file through AttachDbFilename rather than
                    ' named as a catalog, with the path in single quotes.
                    If TrustedConnection Then sConnectString2 = "Data Source = " & HostName & ";AttachDbFilename='" & Database & "';Integrated Security=SSPI" Else sConnectString2 = "Data Source = " & HostName & ";AttachDbFilename='" & Database & "'; uid = " & UserName & "; password = " & PassWord
                    Return sConnectString2 & ";Connect Timeout=" & ConnectionTimeout & ";Packet Size=4096"
            End Select

            Select Case DatabaseEngine
                Case DbEngineEnum.SQLDB
                    ' For example, host "SRV", database "Sales", trusted, with a 15 second timeout
                    ' gives "Data Source = SRV; Initial Catalog = Sales; Integrated Security =
                    ' SSPI;Connect Timeout=15;Packet Size=4096".
                    If TrustedConnection Then sConnectString2 = "Data Source = " & HostName & "; Initial Catalog = " _
                                & Database & "; Integrated Security = SSPI" _
                                Else sConnectString2 = "Data Source = " & HostName & "; Initial Catalog = " & Database & "; uid = " & UserName & "; password = " & PassWord
                    Return sConnectString2 & ";Connect Timeout=" & ConnectionTimeout & ";Packet Size=4096"
                Case DbEngineEnum.MYSQLDB
                    Return ""
                Case Else
                    Return ""
            End Select

        End Get
    End Property

    Public Shared Property IsExpress As Boolean
        Get
            ' Connect overwrites this on every call with its own argument, which defaults to
            ' False.
            Return bIsExpress
        End Get
        Set(ByVal value As Boolean)
            bIsExpress = value
        End Set
    End Property

    Public Shared Sub MasterConnection()
        ' Presets for the server's master catalog. It does not set HostName or the credentials and
        ' opens nothing. Because "master" has no extension, the SQLDB engine set here picks the
        ' SQL Server branch of ConnectionString. IsExpress = True makes the host gain the
        ' "\SQLExpress" suffix.
        SQL.Database = "master"
        SQL.DatabaseEngine = DbEngineEnum.SQLDB
        SQL.IsExpress = True
        SQL.KeepLog = False
        SQL.TrustedConnection = False
        SQL.CommandTimeOut = 30
        SQL.ConnectionTimeout = 15
    End Sub

    Public Shared Property TrustedConnection() As Boolean
        Set(ByVal Value As Boolean)
            bTrustedConnection = Value
        End Set
        Get
            Return bTrustedConnection
        End Get
    End Property

    Public Shared Function OpenConnection(Optional ByVal sHostName As String = "", Optional ByVal sUserName As String = "", Optional ByVal sPassWord As String = "", Optional ByVal DbName As String = "", Optional ByVal IsExpress As Boolean = False) As SqlConnection
        ' Forwards all arguments unchanged to Connect.
        Return Connect(sHostName, sUserName, sPassWord, DbName, IsExpress)
    End Function

    Public Shared Function Connect(Optional ByVal sHostName As String = "", Optional ByVal sUserName As String = "", Optional ByVal sPassWord As String = "", Optional ByVal DbName As String = "", Optional ByVal IsExpress As Boolean = False) As SqlClient.SqlConnection
        Dim CN As SqlConnection
        ' Blank arguments keep the current shared property values, while non-blank ones are
        ' trimmed and stored for later calls too.
        If Len(sHostName.Trim) > 0 Then HostName = sHostName.Trim
        If Len(DbName.Trim) > 0 Then Database = DbName.Trim
        If Len(sUserName.Trim) > 0 Then UserName = sUserName.Trim
        If Len(sPassWord.Trim) > 0 Then PassWord = sPassWord.Trim
        ' Always overwritten, so omitting the argument turns the Express suffix off for later
        ' ConnectionString reads. A suffix already appended to HostName stays.
        SQL.IsExpress = IsExpress
        Try
            ' The returned connection is a new one, not the shared Connection field; the caller
            ' owns it and must close it.
            CN = New SqlClient.SqlConnection(SQL.ConnectionString)
            CN.Open()

            'Establish the connectiona and parameters

            Select Case DatabaseEngine
                Case DbEngineEnum.SQLDB
                Case DbEngineEnum.MYSQLDB

            End Select

            If SQL.KeepLog Then
                ' The log line holds clsDL.DateTimeDone, the user name, the database and the host,
                ' joined as shown; File_Update is called with True as its third argument.
                Files.File_Update(SQL.LogFile, clsDL.DateTimeDone & ", " & UserName & ", Open Connection To " & SQL.Database & " @ " & SQL.HostName, True)
            End If
            Return CN
        Catch ex As Exception
            ' Failures show a message box and return Nothing, so every caller must check for
            ' Nothing before use.
            MsgBox(ex.Message & vbCrLf & "The connection to the database could not be established!")
            Return Nothing
        End Try
    End Function


    Public Shared Function RecordSeek(ByVal TableName As String, ByVal KeyField As String, ByVal KeyValue As String, Optional ByVal FldNames As String = "*", Optional ByVal KeyType As String = "text") As DataSet
        Dim NewDS As New DataSet
        Dim KeyParam As SqlParameter = Nothing
        ' Text-like key types are sent as the @KeyValue parameter. "long", "integer" and any other
        ' type put KeyValue into the WHERE clause as written, so numeric keys need no quotes.
        Select Case LCase(KeyType.Trim)

            Case "text", "string", "char", "varchar"
                KeyParam = KeyParameter(KeyValue)
                KeyValue = KeyParam.ParameterName
            Case "long"
                'Nothing to do
            Case "integer"
                'Nothing to do
            Case Else

        End Select
        Dim Qry As String = "select {0} from [{1}] where [{2}] = {3}"
        ' For example, TableName "Param", KeyField "TableName", KeyValue "Orders", type "text"
        ' gives "select * from [Param] where [TableName] = @KeyValue" with @KeyValue = 'Orders'.
        ' FldNames is inserted as written into the select list.
        NewDS = OpenKeyDataSet(String.Format(Qry, FldNames, TableName, KeyField, KeyValue), KeyParam, Connection)
        Return NewDS
    End Function

    Public Shared Function RecordSeek(ByVal TableName As String, ByVal KeyField As String, ByVal KeyValue As String, ByVal FldNames As String, ByVal KeyType As String, ByRef cCn As SqlConnection) As DataSet
        Dim NewDS As New DataSet
        Dim KeyParam As SqlParameter = Nothing
        ' Only "text" and "string" are parameterized here, unlike the overload above, which also
        ' accepts "char" and "varchar".
        Select Case LCase(KeyType.Trim)
            Case "text", "string"
                KeyParam = KeyParameter(KeyValue)
                KeyValue = KeyParam.ParameterName
            Case "long"
                'Nothing to do
            Case "integer"
                'Nothing to do
            Case Else

        End Select
        Dim Qry As String = "select {0} from [{1}] where [{2}] = {3}"
        ' This overload always selects every column, whatever FldNames holds, and runs on the
        ' caller's connection.
        NewDS = OpenKeyDataSet(String.Format(Qry, "*", TableName, KeyField, KeyValue), KeyParam, cCn)
        Return NewDS
    End Function

    Private Shared Function KeyParameter(ByVal KeyValue As String) As SqlParameter
        ' A new parameter is built for each query because an SqlParameter can belong to only one
        ' command's collection at a time; adding it to a second throws ArgumentException.
        Dim p As New SqlParameter("@KeyValue", SqlDbType.VarChar)
        p.Value = KeyValue
        Return p
    End Function

    Private Shared Function OpenKeyDataSet(ByVal Query As String, ByVal KeyParam As SqlParameter, ByVal CN As SqlConnection) As DataSet
        ' DataAdapter.Fill opens a closed connection and closes it again afterwards, but leaves an
        ' already open one open.
        Dim comm As New SqlClient.SqlCommand(Query, CN)
        If KeyParam IsNot Nothing Then comm.Parameters.Add(KeyParam)
        Dim Adapter As New SqlClient.SqlDataAdapter(comm)
        Dim ds As New DataSet
        Adapter.Fill(ds)
        Return ds
    End Function

    Private Shared Function OpenKeyRS(ByVal Query As String, ByVal KeyParam As SqlParameter, Optional ByVal CN As SqlConnection = Nothing) As SqlDataReader
        Dim comm As SqlClient.SqlCommand
        ' Without a caller connection, the shared Connection is replaced and opened, and the
        ' reader uses CloseConnection, so closing the reader closes it. With a caller connection,
        ' Default behavior leaves that connection open after the reader closes.
        If CN Is Nothing Then
            Connection = New SqlClient.SqlConnection(ConnectionString)
            Connection.Open()
            comm = New SqlClient.SqlCommand(Query, Connection)
        Else
            comm = New SqlClient.SqlCommand(Query, CN)
        End If
        comm.CommandType = CommandType.Text
        comm.CommandTimeout = CommandTimeOut
        If KeyParam IsNot Nothing Then comm.Parameters.Add(KeyParam)
        Return comm.ExecuteReader(If(CN Is Nothing, CommandBehavior.CloseConnection, CommandBehavior.Default))
    End Function

    Public Shared Function RecordCount(ByVal TableName As String, ByVal KeyField As String) As Integer
        Dim NewDS As New DataSet
        ' COUNT(field) counts only non-NULL values of that field, and the query always returns
        ' exactly one row. It runs on the shared Connection as it stands.
        NewDS = OpenDataSet("select count(" & KeyField & ") as Records from [" & TableName & "]")
        Return CInt(Val(NewDS.Tables(0).Rows(0).Item("Records").ToString))

    End Function

    Public Shared Function RecordCount(ByVal Qry As String) As Integer
        Dim NewDS As New DataSet
        ' Counts by loading the whole result of Qry into memory and reading its row count.
        NewDS = OpenDataSet(Qry)
        Return NewDS.Tables(0).Rows.Count

    End Function

    Public Shared Function NewParamID(ByVal TableName As String, Optional ByVal VerifyAgainst As String = "") As Integer
        Dim iNew As Integer = 0
        Dim iCurrent As Integer = 0

        ' This steps the "Sequence" value in the "Param" row whose "TableName" equals TableName,
        ' creating that row at 1 if it is missing.
        iNew = TableFieldIncrement("Param", "TableName", TableName, "Sequence", True, "text")

        ' When VerifyAgainst names a column, the current maximum of that column is read through
        ' TableMaxValue on a fresh shared connection.
        If Len(VerifyAgainst) > 0 Then iCurrent = CInt(TableMaxValue(TableName, VerifyAgainst, ""))

        ' For example, if the stored sequence was 10, iNew is 11 and 11 has been stored. If the
        ' table's maximum is 15, then 15 is stored and returned instead. With no VerifyAgainst,
        ' iCurrent stays 0 and iNew wins.
        If iCurrent > iNew Then
            SQL.RecordWriteAsMv("Param", "TableName", TableName, "Sequence", CStr(iCurrent), ",", False, "text", "")
            Return iCurrent
        End If

        Return iNew
    End Function

    Public Shared Sub RecordWriteAsMv(ByVal TbName As String, _
                                      ByVal IdxName As String, _
                                      ByVal idxValue As String, _
                                      ByVal tbFields As String, _
                                      ByVal TbValues As String, _
                                      Optional ByVal FieldsValuesDelim As String = ",", _
                                      Optional ByVal MustExist As Boolean = False, _
                                      Optional ByVal IdxType As String = "text", _
                                      Optional ByVal idxIncrement As String = "")
        Dim fldName As String
        Dim FldValue As String
        Dim NewDS As New DataSet
        Dim NewRow As DataRow
        Dim arrFieldValues() As String
        Dim arrFields() As String
        Dim Cpos As Long
        Dim mx As Long
        Dim bExists As Boolean

        Cpos = clsDL.MvSearch(tbFields, IdxName, ",")
        ' A result of 0 is treated as "index field not in the list", so it is appended with its
        ' value and is written too.
        If Cpos = 0 Then
            tbFields = tbFields & "," & IdxName
            TbValues = TbValues & FieldsValuesDelim & idxValue
        End If

        ' With MustExist set, a missing row makes the sub return silently without writing
        ' anything.
        If MustExist = True Then
            bExists = RecordExists(TbName, IdxName, idxValue, IdxType)
            If bExists = False Then Exit Sub
        End If

        ' The lookup runs on the shared Connection before OpenCommand below replaces it. The row's
        ' state, added or existing, is what later decides between INSERT and UPDATE.
        NewDS = RecordSeek(TbName, IdxName, idxValue, tbFields, IdxType)
        If NewDS.Tables(0).Rows.Count - 1 = -1 Then
            NewRow = NewDS.Tables(0).Rows.Add
        Else
            NewRow = NewDS.Tables(0).Rows(0)
            NewRow.BeginEdit()
        End If

        arrFields = Split(tbFields, ",")
        arrFieldValues = Split(TbValues, FieldsValuesDelim)
        mx = UBound(arrFields)
        ' ReDim Preserve resizes the values to the field count, so missing trailing values become
        ' Nothing and extra values are dropped.
        ReDim Preserve arrFieldValues(mx)
        Dim comm As SqlCommand = OpenCommand("")
        Dim sSets As String = "", sValues As String = ""
        For Cpos = 0 To mx
            fldName = arrFields(Cpos)
            FldValue = arrFieldValues(Cpos)
            'Save with proper formatting
            NewRow.Item(fldName) = FldValue
            ' Parameters are numbered by position, @p0 to @pN, and the same names feed both the
            ' SET list and the VALUES list.
            comm.Parameters.AddWithValue("@p" & Cpos, FldValue)
            sSets &= If(Cpos > 0, ", [", "[") & fldName & "] = @p" & Cpos
            sValues &= If(Cpos > 0, ", @p", "@p") & Cpos
        Next
        ' @KeyValue is added for both statements, though only the UPDATE's WHERE clause refers to
        ' it.
        comm.Parameters.AddWithValue("@KeyValue", idxValue)
        If NewRow.RowState = DataRowState.Added Then comm.CommandText = "INSERT INTO [" & TbName & "] ([" & Join(arrFields, "], [") & "]) VALUES (" & sValues & ")" Else comm.CommandText = "UPDATE [" & TbName & "] SET " & sSets & " WHERE [" & IdxName & "] = @KeyValue"
        comm.ExecuteNonQuery()
        ' Accepting the change touches only the local DataSet copy; the database write has already
        ' happened through ExecuteNonQuery.
        NewRow.AcceptChanges()

        ' This closes the connection OpenCommand opened for this write.
        Connection.Close()

    End Sub

    Public Shared Function DataBases(Optional ByVal sUserName As String = "", Optional ByVal sPassWord As String = "") As List(Of String)
        ' With On Error Resume Next, any failure is skipped and whatever the list holds so far,
        ' possibly nothing, is returned.
        On Error Resume Next
        Dim thisDS As New DataSet
        Dim NameList As List(Of String)
        Dim strTmp As String

        NameList = New List(Of String)
        If Len(sUserName) > 0 Then SQL.UserName = sUserName
        If Len(sPassWord) > 0 Then SQL.PassWord = sPassWord


        ' The shared Database property stays "master" after this call, affecting every later
        ' connection built from the properties.
        SQL.Database = "master"
        ' Only user databases are listed, because the system databases tempdb, master, model and
        ' msdb are filtered out.
        OpenDS("select [name] from master.dbo.sysdatabases WHERE NOT name IN ('tempdb','master','model','msdb')", thisDS)
        For Each r As DataRow In thisDS.Tables(0).Rows
            strTmp = r("name").ToString
            NameList.Add(strTmp)
        Next
        Return NameList
    End Function

    'Read distictive values in table 'tbName' for field 'fldName' and return them as a list
    Public Shared Function TableDistinctRow(ByVal tbName As String, ByVal fldName As String, Optional ByVal OutputFormat As String = "{0}", Optional ByVal bAddNone As Boolean = False, Optional bIsDate As Boolean = False, Optional ByVal Delim As String = ";") As List(Of String)
        Dim strTmp As String
        Dim Records As List(Of String) = New List(Of String)
        Dim Recordvalue As String
        Dim sList As List(Of String) = New List(Of String)
        Dim i As Long
        Dim mx As Long
        Dim arrFields() As String

        arrFields = Split(fldName, ",")
        mx = UBound(arrFields)
        Dim rs As SqlDataReader

        ' This check needs only "select" with no trailing space. OpenRS then needs "select " with
        ' a space to leave the text unchanged, so a SELECT followed by another whitespace
        ' character would be wrapped as a table name.
        If Left(tbName, 6).ToLower = "select" Then
            rs = OpenRS(tbName)
        Else
            rs = OpenRS("select distinct [" & fldName & "] from [" & tbName & "] order by [" & fldName & "]")
        End If

        ' When no reader is produced, the list comes back empty, without the "---Select---" entry
        ' even if it was requested.
        If TypeName(rs) = "Nothing" Then
            Return Records
        End If

        If Not rs.HasRows Then
            rs.Close()

            ' OpenRS opened the reader with CloseConnection, so closing rs already closed the
            ' connection, and this second Close does nothing further.
            Connection.Close()
            If bAddNone = True Then Records.Add("---Select---")
            Return Records
        Else
            If bAddNone = True Then
                Records.Add("---Select---")
            End If
        End If

        While rs.Read

            sList = New List(Of String)
            For i = 0 To mx
                strTmp = arrFields(i)
                ' RemNull finds the field by name in the result, so each entry in fldName must
                ' match a result column name exactly, including any alias.
                Recordvalue = RemNull(rs, strTmp)
                'format the returned value if a format is provided
                If Len(OutputFormat) > 0 Then Recordvalue = Format(Recordvalue, OutputFormat)
                sList.Add(Recordvalue)
            Next
            Recordvalue = String.Join(Delim, sList)
            'Replace "/" with "-" when returning a date to avoid problems with Firefox
            If bIsDate = True AndAlso Len(Recordvalue) > 0 Then
                Recordvalue = clsDL.MvField(Recordvalue, 1, " ")
                Recordvalue = Replace(Recordvalue, "/", "-")
            End If
            ' Empty results, including NULL values turned into "" by RemNull, are left out of the
            ' list.
            If Len(Recordvalue) > 0 Then Records.Add(Recordvalue)
        End While

        rs.Close()

        Connection.Close()
        Return Records
    End Function

    Public Shared Function OpenCommand(ByVal Text As String) As SqlClient.SqlCommand
        ' Every call replaces the shared Connection with a newly opened one, which the caller must
        ' close through Connection or the command's Connection when done.
        Connection = New SqlClient.SqlConnection(ConnectionString)
        Connection.Open()
        Dim comm As SqlClient.SqlCommand = New SqlClient.SqlCommand(Text, Connection)
        comm.CommandType = CommandType.Text
        comm.CommandTimeout = CommandTimeOut
        Return comm
    End Function

    Public Shared Function OpenCommand(ByVal Text As String, ByVal CN As SqlConnection) As SqlClient.SqlCommand
        ' Uses the caller's connection as given; it is neither opened nor closed here.
        Dim comm As SqlClient.SqlCommand = New SqlClient.SqlCommand(Text, CN)
        comm.CommandType = CommandType.Text
        comm.CommandTimeout = CommandTimeOut
        Return comm
    End Function

    Public Shared Sub RunQuery(ByVal Query As String, Optional bCloseConnection As Boolean = True)
        ' Runs on a fresh shared connection. Passing False keeps it open so later work on
        ' Connection can continue on it.
        Dim comm As SqlClient.SqlCommand = OpenCommand(Query)
        comm.ExecuteNonQuery()
        comm = Nothing
        If bCloseConnection = True Then
            Connection.Close()
        End If
    End Sub

    Public Shared Sub RunQuery(ByVal Text As String, ByVal CN As SqlConnection)
        ' The caller's connection must already be open, and it is left open afterwards.
        Dim comm As SqlClient.SqlCommand = New SqlClient.SqlCommand(Text, CN)
        comm.CommandTimeout = CommandTimeOut
        comm.CommandType = CommandType.Text
        comm.ExecuteNonQuery()
        comm = Nothing
    End Sub

    Public Shared Function OpenRS(ByVal DataSource As String) As System.Data.SqlClient.SqlDataReader
        ' Text not starting with "select " (after lowering) is taken as a table name, for example
        ' "Orders" becomes "select * from [Orders]". A leading space also sends it down this path.
        If Left(DataSource.ToLower, 7) <> "select " Then DataSource = "select * from [" & DataSource & "]"
        Connection = New SqlClient.SqlConnection(ConnectionString)
        Connection.Open()
        Dim comm As SqlClient.SqlCommand = New SqlClient.SqlCommand(DataSource, Connection)
        comm.CommandType = CommandType.Text
        comm.CommandTimeout = CommandTimeOut
        ' CloseConnection ties the shared connection to the reader, so closing the reader closes
        ' that connection.
        Return comm.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    ''' <summary>
    ''' Passes straight to OpenRS, with the same table-name wrapping and connection handling.
    ''' </summary>
    Public Shared Function OpenDataReader(ByVal DataSource As String) As SqlDataReader
        'Read Only current row set
        Return OpenRS(DataSource)
    End Function

    Public Shared Function OpenSchema(ByVal TblName As String) As List(Of ColumnDefinition)
        'returns the list of columns for a table
        Dim ColumnsList As List(Of ColumnDefinition) = New List(Of ColumnDefinition)

        ' Opens its own shared connection and closes it after reading the schema.
        Connection = New SqlClient.SqlConnection(ConnectionString)
        Connection.Open()
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("select * from [" & TblName & "]", Connection)
        ' KeyInfo makes the reader return key and uniqueness details in its schema table, which is
        ' what fills IsKey and IsUnique below.
        Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.KeyInfo)
        Dim schemaTable As DataTable = reader.GetSchemaTable()


        Dim col As ColumnDefinition
        For Each row As DataRow In schemaTable.Rows
            col = New ColumnDefinition
            col.AllowDBNull = row("AllowDBNull").ToString
            col.ColumnName = row("ColumnName").ToString
            col.ColumnOrdinal = row("ColumnOrdinal").ToString
            col.ColumnSize = row("ColumnSize").ToString
            col.DataType = row("DataType").ToString
            col.IsAutoIncrement = row("IsAutoIncrement").ToString
            col.IsHidden = row("IsHidden").ToString
            col.IsIdentity = row("IsIdentity").ToString
            col.IsKey = row("IsKey").ToString
            col.IsLong = row("IsLong").ToString
            col.IsReadOnly = row("IsReadOnly").ToString
            col.IsUnique = row("IsUnique").ToString
            col.NumericPrecision = row("NumericPrecision").ToString
            col.NumericScale = row("NumericScale").ToString
            col.DataTypeName = row("DataTypeName").ToString
            col.IsExpression = row("IsExpression").ToString
            col.IsAliased = row("IsAliased").ToString
            ColumnsList.Add(col)
        Next row

        reader.Close()
        Connection.Close()

        Return ColumnsList


    End Function

    ''' <summary>
    ''' Same mapping as the overload above, but on the caller's connection, which must be open and
    ''' is left open.
    ''' </summary>
    Public Shared Function OpenSchema(ByVal cCN As SqlConnection, ByVal TblName As String) As List(Of ColumnDefinition)
        'returns the list of columns for a table
        Dim ColumnsList As List(Of ColumnDefinition) = New List(Of ColumnDefinition)

        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("select * from [" & TblName & "]", cCN)
        Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.KeyInfo)
        Dim schemaTable As DataTable = reader.GetSchemaTable()


        Dim col As ColumnDefinition
        For Each row As DataRow In schemaTable.Rows
            col = New ColumnDefinition
            col.AllowDBNull = row("AllowDBNull").ToString
            col.ColumnName = row("ColumnName").ToString
            col.ColumnOrdinal = row("ColumnOrdinal").ToString
            col.ColumnSize = row("ColumnSize").ToString
            col.DataType = row("DataType").ToString
            col.IsAutoIncrement = row("IsAutoIncrement").ToString
            col.IsHidden = row("IsHidden").ToString
            col.IsIdentity = row("IsIdentity").ToString
            col.IsKey = row("IsKey").ToString
            col.IsLong = row("IsLong").ToString
            col.IsReadOnly = row("IsReadOnly").ToString
            col.IsUnique = row("IsUnique").ToString
            col.NumericPrecision = row("NumericPrecision").ToString
            col.NumericScale = row("NumericScale").ToString
            col.DataTypeName = row("DataTypeName").ToString
            col.IsExpression = row("IsExpression").ToString
            col.IsAliased = row("IsAliased").ToString
            ColumnsList.Add(col)
        Next row

        reader.Close()
        Return ColumnsList

    End Function

    Public Shared Sub Table_Clear(ByVal TblName As String)
        ' Deletes every row of the table through a new shared connection, opened and closed around
        ' the statement.
        Connection = New SqlClient.SqlConnection(ConnectionString)
        Connection.Open()
        RunQuery("DELETE FROM [" & TblName & "]", Connection)
        Connection.Close()
    End Sub

    Public Shared Sub Table_Clear(ByVal TblName As String, ByVal cCN As SqlConnection)
        ' Uses the caller's open connection and leaves it open.
        RunQuery("DELETE FROM [" & TblName & "]", cCN)
    End Sub

    Public Shared Function Table_FieldNamesList(ByVal TblName As String, Optional ByVal bAddNone As Boolean = False) As List(Of String)
        Dim ThisList As List(Of String) = New List(Of String)

        ' Column names come back in the table's select order; with bAddNone the "---Select---"
        ' placeholder comes first.
        Connection = New SqlClient.SqlConnection(ConnectionString)
        Connection.Open()
        Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("select * from [" & TblName & "]", Connection)
        Dim reader As SqlClient.SqlDataReader = cmd.ExecuteReader(CommandBehavior.KeyInfo)
        Dim schemaTable As DataTable = reader.GetSchemaTable()
        If bAddNone = True Then ThisList.Add("---Select---")
        For Each row As DataRow In schemaTable.Rows
            ThisList.Add(row("ColumnName").ToString)
        Next row
        reader.Close()
        Connection.Close()
        Return ThisList

    End Function

    Public Shared Function OpenRS(ByVal DataSource As String, ByVal CN As SqlConnection) As System.Data.SqlClient.SqlDataReader
        ' Unlike the one-argument overload, this one does not bracket the name, so DataSource may
        ' be a bracketed name or any other FROM clause text.
        If Left(DataSource.ToLower, 7) <> "select " Then DataSource = "select * from " & DataSource
        Dim comm As SqlClient.SqlCommand = New SqlClient.SqlCommand(DataSource, CN)
        comm.CommandType = CommandType.Text
        comm.CommandTimeout = CommandTimeOut
        ' Default behavior leaves the caller's connection open after the reader closes. Without
        ' MARS the connection can serve no other command until this reader is closed.
        Return comm.ExecuteReader()
    End Function

    ''' <summary>
    ''' Passes straight to the two-argument OpenRS.
    ''' </summary>
    Public Shared Function OpenDataReader(ByVal DataSource As String, ByVal CN As SqlConnection) As System.Data.SqlClient.SqlDataReader
        'Read Only current row set
        Return OpenRS(DataSource, CN)
    End Function

    Public Shared Function RemNull(ByRef SDR As SqlClient.SqlDataReader, ByVal rsFieldName As String) As String
        ' DBNull becomes "" and any other value its trimmed string form. GetOrdinal throws
        ' IndexOutOfRangeException when the name is not a column of the current result. IIf
        ' evaluates both branches, so the value is read even when it is null, which reading DBNull
        ' allows.
        Return Convert.ToString(IIf(SDR.IsDBNull(SDR.GetOrdinal(rsFieldName)), "", (SDR(rsFieldName)))).Trim
    End Function

    Public Shared Function OpenDataSet(ByVal sourceSQL As String) As DataSet
        ' Runs on the shared Connection as it stands. Fill opens it if closed and closes it
        ' afterwards, and leaves it open if it was already open.
        Dim Adapter As New SqlClient.SqlDataAdapter(sourceSQL, Connection)
        Dim ds As New DataSet

        Adapter.Fill(ds)
        Return ds
    End Function

    Public Shared Function OpenDataSet(ByVal sourceSQL As String, ByRef cCn As SqlConnection) As DataSet
        ' Uses the caller's connection with the same open and close rule as Fill above.
        Dim Adapter As New SqlClient.SqlDataAdapter(sourceSQL, cCn)
        Dim ds As New DataSet

        Adapter.Fill(ds)
        Return ds
    End Function

    Public Shared Sub OpenDataSet(ByVal sourceSQL As String, ByRef cCn As SqlConnection, ByRef cDS As DataSet, ByRef cDA As SqlDataAdapter)
        ' Text not starting with "select " is treated as a table name. The filled DataSet and the
        ' adapter that filled it are both handed back through the ByRef arguments, so the caller
        ' can keep using that adapter.
        If Left(sourceSQL, 7).ToLower <> "select " Then sourceSQL = "select * from [" & sourceSQL & "]"
        Dim Adapter As New SqlClient.SqlDataAdapter(sourceSQL, cCn)
        Dim ds As New DataSet

        Adapter.Fill(ds)
        cDS = ds
        cDA = Adapter
    End Sub

    Public Shared Function OpenDataTable(ByVal SourceSQL As String) As DataTable
        Dim dt As New DataTable
        ' No command timeout is set here, so SqlCommand's default of 30 seconds applies rather
        ' than CommandTimeOut.
        Dim command As New SqlClient.SqlCommand(SourceSQL, SQL.Connection)

        Dim thisDA As New SqlClient.SqlDataAdapter(command)
        thisDA.Fill(dt)

        Return dt
    End Function

    Public Shared Function OpenDataTable(ByVal sourceSQL As String, ByVal sourceTb As String) As DataTable
        If Left(sourceSQL, 7).ToLower <> "select " Then sourceSQL = "select * from [" & sourceSQL & "]"
        Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand(sourceSQL, Connection)
        command.CommandTimeout = CommandTimeOut
        command.CommandType = CommandType.Text
        ' ExecuteReader, unlike Fill, needs the shared Connection to be open already, or it throws
        ' InvalidOperationException.
        Dim reader As SqlClient.SqlDataReader = command.ExecuteReader(CommandBehavior.KeyInfo)
        Dim dt As DataTable = New DataTable
        dt.TableName = sourceTb
        dt.Load(reader)
        dt.AcceptChanges()
        ' If the key information gave the table no primary key, the first column becomes the key.
        ' That assignment throws ArgumentException when that column holds duplicates or nulls.
        If dt.PrimaryKey.Length = 0 Then
            Dim keys(0) As DataColumn
            keys(0) = dt.Columns(0)
            dt.PrimaryKey = keys
        End If
        reader.Close()
        Return dt
    End Function

    Public Shared Function OpenDataTableReader(ByVal sourceSQL As String, ByVal sourceTb As String) As DataTableReader
        ' The table is loaded fully into memory first, so the returned DataTableReader holds no
        ' connection. OpenDataTable repeats the same "select " check, which is then already
        ' satisfied.
        If Left(sourceSQL, 7).ToLower <> "select " Then sourceSQL = "select * from [" & sourceSQL & "]"
        Dim dt As DataTable = OpenDataTable(sourceSQL, sourceTb)
        Return New DataTableReader(dt)
    End Function

    Public Shared Sub XML_SaveDataSet(ByVal SourceSQL As String, ByVal dsXMLPath As String)
        Try
            Dim TmpDS As DataSet
            TmpDS = SQL.OpenDataSet(SourceSQL)
            ' WriteSchema embeds the schema, so XML_OpenSavedDataSet can restore column types when
            ' it reads the file back. Errors are thrown again to the caller.
            TmpDS.WriteXml(dsXMLPath, XmlWriteMode.WriteSchema)
            TmpDS = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Sub

    'Bulk copy to a target table and clear it before doing so
    Public Shared Sub TableCopy(ByVal SourceTb As String, ByVal TargetTb As String, Optional ByVal TargetClear As Boolean = True)
        ' Clears the target unless TargetClear is False, then streams the source rows into the
        ' target through a second connection built from ConnectionString. Without column mappings
        ' SqlBulkCopy matches columns by ordinal, so source and target column order must agree.
        ' KeepIdentity keeps source identity values. BatchSize 0 sends one batch, which
        ' UseInternalTransaction commits or rolls back as a whole. The DELETE runs before, and
        ' outside, that transaction.
        Dim DR As SqlDataReader = Nothing
        Dim bulkcopy As SqlBulkCopy = Nothing
        Try
            Connection = New SqlConnection(ConnectionString)
            Connection.Open()
            If TargetClear Then RunQuery("DELETE FROM [" & TargetTb & "]", Connection)
            DR = OpenDataReader("SELECT * FROM [" & SourceTb & "]", Connection)
            bulkcopy = New SqlClient.SqlBulkCopy(ConnectionString, SqlBulkCopyOptions.KeepIdentity Or SqlBulkCopyOptions.UseInternalTransaction)

            With bulkcopy
                .DestinationTableName = TargetTb
                .BatchSize = 0
                .BulkCopyTimeout = 30
                .WriteToServer(DR)
                .Close()
            End With

            DR.Close()
        Catch ex As Exception
            ' Errors are shown in a message box with the stack trace and not thrown again, so the
            ' caller cannot tell whether the copy succeeded.
            MsgBox(ex.Message & ex.StackTrace, , SourceTb & " Bulk Copy Exception")
        Finally
            If bulkcopy IsNot Nothing Then bulkcopy.Close()
            ' Closing the shared connection also ends the source reader if it is still open.
            Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The source rows and the DELETE go through the caller's connection, but the bulk copy reaches
    ''' the target through ConnectionString, built from the shared properties. Both must point at
    ''' the database meant to receive the rows. The caller's connection stays open.
    ''' </summary>
    Public Shared Sub TableCopy(ByVal SourceTb As String, ByVal TargetTb As String, ByVal CN As SqlConnection, Optional ByVal TargetClear As Boolean = True)
        Dim bulkcopy As SqlClient.SqlBulkCopy = Nothing
        Dim DR As SqlDataReader
        Try
            If TargetClear Then RunQuery("DELETE FROM [" & TargetTb & "]", CN)
            DR = OpenDataReader("SELECT * FROM [" & SourceTb & "]", CN)
            bulkcopy = New SqlClient.SqlBulkCopy(ConnectionString, SqlClient.SqlBulkCopyOptions.KeepIdentity Or SqlClient.SqlBulkCopyOptions.UseInternalTransaction)

            With bulkcopy
                .DestinationTableName = TargetTb
                .BatchSize = 0
                .BulkCopyTimeout = 30
                .WriteToServer(DR)
                .Close()
            End With
            DR.Close()
        Catch ex As Exception
            MsgBox(ex.Message + ex.StackTrace, , SourceTb & " Bulk Copy Exception")
        Finally
            If bulkcopy IsNot Nothing Then bulkcopy.Close()
            If DR IsNot Nothing Then DR.Close()
            DR = Nothing
        End Try
    End Sub

    Public Shared Sub OpenDS(ByVal strCommand As String, ByRef NewDS As DataSet)
        Try
            Dim command As SqlClient.SqlCommand
            Dim NewDA As SqlDataAdapter


            ' OpenCommand replaces the shared Connection with an open one. Fill leaves an already
            ' open connection open, so it is closed explicitly after the fill.
            command = OpenCommand(strCommand)
            NewDA = New SqlDataAdapter
            ' A new DataSet replaces whatever the caller passed in through the ByRef argument.
            NewDS = New DataSet
            NewDA.SelectCommand = command
            NewDA.Fill(NewDS)
            command.Connection.Close()
        Catch ex As Exception
            Throw
        End Try
    End Sub


    Public Shared Function RecordExists(ByVal TableName As String, ByVal KeyField As String, ByVal KeyValue As String, Optional ByVal KeyType As String = "text") As Boolean

        Dim RecExists As Boolean = False
        Dim rs As SqlDataReader
        Dim KeyParam As SqlParameter = Nothing
        ' Text-like key types ("text", "string", "memo") are sent as the @KeyValue parameter; any
        ' other type puts KeyValue into the SQL as written.
        Select Case LCase(KeyType.Trim)

            Case "text", "string", "memo"
                KeyParam = KeyParameter(KeyValue)
                KeyValue = KeyParam.ParameterName
            Case Else

        End Select

        ' OpenKeyRS without a connection opens a fresh shared Connection that closes together with
        ' the reader.
        rs = OpenKeyRS("select [" & KeyField & "] from [" & TableName & "] where [" & KeyField & "] = " & KeyValue, KeyParam)

        If TypeName(rs) = "Nothing" Then
            Return False
        End If

        ' HasRows answers without reading any row, and several matching rows still give True.
        RecExists = rs.HasRows
        rs.Close()

        Connection.Close()

        Return RecExists

    End Function

    ''' <summary>
    ''' Reads the listed fields of every row matching IdxName = IdxValue and joins all values, row
    ''' by row and field by field, with Delim. For example, fields "Name,City" and two matching rows
    ''' give "N1;C1;N2;C2". No match gives "".
    ''' </summary>
    Public Shared Function RecordReadToMv(ByVal TbName As String, ByVal IdxName As String, ByVal IdxValue As String, ByVal tbFields As String, Optional ByVal Delim As String = ";", Optional ByVal IdxType As String = "text") As String
        Dim i As Long
        Dim FieldList As List(Of String) = New List(Of String)
        Dim mx As Long
        Dim fldName As String
        Dim FieldValue As String
        Dim arrFields() As String
        Dim KeyParam As SqlParameter = Nothing

        Select Case LCase(IdxType.Trim)

            Case "text", "string", "memo"
                KeyParam = KeyParameter(IdxValue)
                IdxValue = KeyParam.ParameterName
            Case Else

        End Select
        Dim rs As SqlDataReader

        rs = OpenKeyRS("select " & tbFields & " from [" & TbName & "] where [" & IdxName & "] = " & IdxValue, KeyParam)

        If TypeName(rs) = "Nothing" Then
            Return ""
        End If

        If Not rs.HasRows Then
            ' The reader was opened with CloseConnection, so closing the shared connection first
            ' and then the reader leaves both closed either way.
            Connection.Close()
            rs.Close()
            Return ""
        End If

        ' Field names are split on commas without trimming, and RemNull needs exact result column
        ' names, so "Name, City" would look up " City".
        arrFields = Split(tbFields, ",")
        mx = UBound(arrFields)
        While rs.Read
            For i = 0 To mx
                fldName = arrFields(i)
                FieldValue = RemNull(rs, fldName)
                FieldList.Add(FieldValue)
            Next
        End While

        rs.Close()
        Connection.Close()
        Return String.Join(Delim, FieldList)

    End Function

    ''' <summary>
    ''' Same as the overload above, but the query runs on the caller's connection, which OpenKeyRS
    ''' leaves open after the reader closes.
    ''' </summary>
    Public Shared Function RecordReadToMv(ByVal oCN As SqlClient.SqlConnection, ByVal TbName As String, ByVal IdxName As String, ByVal IdxValue As String, ByVal tbFields As String, Optional ByVal Delim As String = ";", Optional ByVal IdxType As String = "text") As String
        Dim i As Long
        Dim FieldList As List(Of String) = New List(Of String)
        Dim mx As Long
        Dim fldName As String
        Dim FieldValue As String
        Dim arrFields() As String
        Dim KeyParam As SqlParameter = Nothing

        Select Case LCase(IdxType.Trim)

            Case "text", "string", "memo"
                KeyParam = KeyParameter(IdxValue)
                IdxValue = KeyParam.ParameterName
            Case Else

        End Select
        Dim rs As SqlDataReader

        rs = OpenKeyRS("select " & tbFields & " from [" & TbName & "] where [" & IdxName & "] = " & IdxValue, KeyParam, oCN)

        If TypeName(rs) = "Nothing" Then
            Return ""
        End If

        If Not rs.HasRows Then
            rs.Close()

            Return ""
        End If

        arrFields = Split(tbFields, ",")
        mx = UBound(arrFields)
        While rs.Read
            For i = 0 To mx
                fldName = arrFields(i)
                FieldValue = RemNull(rs, fldName)
                FieldList.Add(FieldValue)
            Next
        End While

        rs.Close()

        Return String.Join(Delim, FieldList)

    End Function

End Class
