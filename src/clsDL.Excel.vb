' Reads spreadsheet workbooks through OLE DB. OpenConnection builds and opens a connection for a
' file, and the other members use that connection, or a file path, to list sheet and column names
' from the provider's schema or to load a whole sheet into a DataTable. Sheet names are handled in
' the provider's form with a trailing "$": TableNames keeps only names that end in it and
' Excel_OpenDataTable adds it. Connections passed in are left open for the caller to close, while
' TableNames(path) opens and closes its own.
Imports System.Runtime.InteropServices
Imports System.Data.OleDb

Partial Public Class clsDL

    Class Excel

        Public Shared Function ColumnNames(ByRef excelCon As OleDbConnection, strTable As String) As List(Of String)

            Dim lstCols As New List(Of String)

            ' The four restrictions are catalog, schema, table and column, so setting only the
            ' table slot limits the schema rows to strTable's columns, returned in the order the
            ' rows come back.
            Dim restrictions() As String = New String() {Nothing, Nothing, strTable, Nothing}
            Dim dtSchema As DataTable = excelCon.GetSchema("Columns", restrictions)

            For Each dr As DataRow In dtSchema.Rows
                lstCols.Add(dr("Column_Name").ToString)
            Next

            Return lstCols

        End Function

        Public Shared Function ColumnNames(ByRef excelCon As OleDbConnection, strTable As String, ByVal Delim As String) As String

            Dim Cols As String = ""

            Dim restrictions() As String = New String() {Nothing, Nothing, strTable, Nothing}
            Dim dtSchema As DataTable = excelCon.GetSchema("Columns", restrictions)

            For Each dr As DataRow In dtSchema.Rows
                Cols = Cols & dr("Column_Name").ToString & Delim
            Next
            ' Each name was followed by Delim, so RemDelim drops the one trailing delimiter;
            ' columns A and B with ";" give "A;B".
            Cols = RemDelim(Cols, Delim)
            Return Cols

        End Function


        Public Shared Function OpenConnection(ByVal strFile As String, Optional bHasHeader As Boolean = True) As OleDbConnection

            Dim connString As String
            Dim conn As New OleDbConnection
            Dim strHDR As String

            strHDR = IIf(bHasHeader, "YES", "NO")

            ' HDR=YES makes the first sheet row the column names, and IMEX=1 asks the provider to
            ' read mixed-type columns as text. The Extended Properties value contains semicolons,
            ' so QuoteString wraps it in double quotes to keep it as one connection-string value.
            connString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFile & _
                ";Extended Properties=" & QuoteString("Excel 12.0 Xml;HDR=" & strHDR & ";IMEX=1") & ";"

            conn.ConnectionString = connString
            ' Open throws if the file or provider cannot be opened; on success the caller owns the
            ' open connection and must close it.
            conn.Open()

            Return conn
        End Function

        Public Function TableNames(ByVal strFile As String, Optional Delim As String = ";") As String


            Dim cn As New OleDbConnection
            Dim DTTables As DataTable
            Dim strName As String = ""

            Dim strTemp As String = ""
            cn = OpenConnection(strFile, False)
            DTTables = cn.GetSchema(OleDbMetaDataCollectionNames.Tables)
            For Each dr As DataRow In DTTables.Rows
                strName = dr("table_name").ToString
                If Right(strName, 1) = "$" Then
                    ' Each kept name is prefixed with Delim, which gives a leading empty item such
                    ' as ";Sheet1$;Sheet2$". MvRemoveDuplicates below drops that blank item along
                    ' with any repeated names.
                    strTemp = strTemp & Delim & strName
                End If
            Next
            strTemp = RemDelim(strTemp, Delim)
            strTemp = clsDL.MvRemoveDuplicates(strTemp, Delim)
            cn.Close()
            Return strTemp
        End Function
        Public Function TableNames(ByRef excelCon As OleDbConnection, Optional Delim As String = ";") As String


            Dim DTTables As DataTable
            Dim strName As String = ""

            Dim strTemp As String = ""
            DTTables = excelCon.GetSchema(OleDbMetaDataCollectionNames.Tables)
            For Each dr As DataRow In DTTables.Rows
                strName = dr("table_name").ToString
                If Right(strName, 1) = "$" Then
                    strTemp = strTemp & Delim & strName
                End If
            Next
            strTemp = RemDelim(strTemp, Delim)
            strTemp = MvRemoveDuplicates(strTemp, Delim)
            Return strTemp
        End Function

        ' ------------------------------------EXCEL SHEET IN DATATABLE -------------------------------------
        Public Function Excel_OpenDataTable(ByRef excelCon As OleDbConnection, ByVal strSheetName As String) As DataTable

            Dim ds As New System.Data.DataSet()
            Dim OleDbda As OleDbDataAdapter

            ' Adding "$" lets callers pass either "Sheet1" or "Sheet1$", and the brackets keep
            ' names that contain spaces intact in the SELECT.
            If Right(strSheetName, 1) <> "$" Then strSheetName = strSheetName & "$"
            OleDbda = New OleDbDataAdapter("Select * FROM [" & strSheetName & "]", excelCon)
            OleDbda.Fill(ds)
            Return ds.Tables(0)

        End Function


    End Class
End Class
