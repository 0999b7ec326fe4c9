Imports System.Data
Imports System.IO

' Jobs C1-C5 and C7 of SQLCompact, against the SQL Server Compact stand-in (one SQLite file per database).
Public Class SQLCompactTests
    ''' <summary>
    ''' One fixed folder serves every test in the class; each database gets a new GUID file name
    ''' inside it, so tests never reuse a file.
    ''' </summary>
    Private Shared ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "seldeto-ce")

    ' A new database, open as an application opens it.
    Private Shared Function NewDatabase(Optional ByVal caseSensitive As Boolean = False) As String
        Directory.CreateDirectory(Dir)
        Dim f As String = Path.Combine(Dir, Guid.NewGuid.ToString("N") & ".sdf")
        ' Turning UseDataFolder off makes the full path go into the connection string; the
        ' DataDirectory test turns it on and resets it in Finally.
        SQLCompact.UseDataFolder = False
        ' The third argument True lets DatabaseCreate overwrite; the C1 test passes False on an
        ' existing file to show the old file and password are kept.
        Assert.True(SQLCompact.DatabaseCreate(f, "Secret1", True, caseSensitive))
        ' OpenConnection sets up the shared static connection that the later SQLCompact calls in a
        ' test use, so each test calls this before any query.
        SQLCompact.OpenConnection(f, "sa", "Secret1", caseSensitive)
        Return f
    End Function

    Private Shared Sub PeopleTable()
        ' The rows below give known data: IDs 1 to 3, Name "Bob" twice, and a birth date only for
        ' Ann.
        SQLCompact.RunQuery("CREATE TABLE [People] ([ID] INT NOT NULL, [Name] NVARCHAR(100) NULL, [Born] DATETIME NULL, CONSTRAINT [PK_People] PRIMARY KEY ([ID]))")
        SQLCompact.RunQuery("INSERT INTO [People] VALUES (1, 'Ann', '1980-05-17 00:00:00')")
        SQLCompact.RunQuery("INSERT INTO [People] VALUES (2, 'Bob', NULL)")
        SQLCompact.RunQuery("INSERT INTO [People] VALUES (3, 'Bob', NULL)")
    End Sub

    ''' <summary>
    ''' Property names match the People columns; ID -1 marks an unsaved object, FieldsToUpdate lists
    ''' the columns Save writes, DateFields names the date ones, and Read and Save set Exists and
    ''' IsNew.
    ''' </summary>
    Public Class Person
        Public Property ID As Integer = -1
        Public Property Name As String = ""
        Public Property Born As Date
        Public Property FieldsToUpdate As String = "ID,Name,Born"
        Public Property DateFields As String = "Born"
        Public Property Exists As Boolean
        Public Property IsNew As Boolean
    End Class

    ''' <summary>
    ''' Due is a String although the column is DATETIME; an empty Due is saved as NULL.
    ''' </summary>
    Public Class Visit
        Public Property ID As Integer = -1
        Public Property Due As String = ""
        Public Property FieldsToUpdate As String = "ID,Due"
        Public Property DateFields As String = "Due"
        Public Property Exists As Boolean
        Public Property IsNew As Boolean
    End Class

    ''' <summary>
    ''' FieldsToUpdate "*" stands for every column; Read replaces it with the real list,
    ''' "Code,Name". There is no IsNew property, so Read must work without one.
    ''' </summary>
    Public Class Country
        Public Property Code As String = ""
        Public Property Name As String = ""
        Public Property FieldsToUpdate As String = "*"
        Public Property DateFields As String = ""
        Public Property Exists As Boolean
    End Class

    <Fact>
    Public Sub C1_DatabaseFilesAndPasswords()
        Dim f As String = NewDatabase()
        Assert.True(File.Exists(f))
        Assert.True(SQLCompact.UserCanLogin("sa", "Secret1"))
        Assert.False(SQLCompact.UserCanLogin("sa", "Wrong"))
        ' A wrong password makes opening the file throw, not merely fail the login check.
        Assert.ThrowsAny(Of Exception)(Sub() SQLCompact.OpenConnection(f, "sa", "Wrong"))

        ' PassWord must hold the current password before DatabaseChangePassword can replace it.
        SQLCompact.PassWord = "Secret1"
        SQLCompact.DatabaseChangePassword("Other2")
        ' After the change and repair, only the new password "Other2" is accepted.
        Assert.True(SQLCompact.DatabaseRepair())
        Assert.False(SQLCompact.UserCanLogin("sa", "Secret1"))
        Assert.True(SQLCompact.UserCanLogin("sa", "Other2"))
        Assert.Equal(ConnectionState.Open, SQLCompact.OpenConnection(f, "sa", "Other2").State)

        ' Not overwritten: the file and its password stay.
        Assert.True(SQLCompact.DatabaseCreate(f, "Third3", False))
        Assert.False(SQLCompact.UserCanLogin("sa", "Third3"))
        ' A connection string that is set is used as it is.
        SQLCompact.ConnectionString = "Data Source='" & f & "'; LCID=1033; Password='Other2'; Encrypt = True; Case Sensitive = False;"
        SQLCompact.RunQuery("CREATE TABLE [T] ([A] INT)")
        SQLCompact.ConnectionString = ""

        Assert.True(SQLCompact.DatabaseDelete(f))
        Assert.False(File.Exists(f))
        Assert.ThrowsAny(Of Exception)(Sub() SQLCompact.OpenConnection(f, "sa", "Other2"))
    End Sub

    <Fact>
    Public Sub C1_UseDataFolderResolvesDataDirectory()
        Dim data As String = Path.Combine(Dir, "data")
        Directory.CreateDirectory(data)
        ' The DataDirectory app-domain value is what the |DataDirectory| token in the connection
        ' string resolves to; it is cleared in Finally so other tests are not affected.
        AppDomain.CurrentDomain.SetData("DataDirectory", data)
        Try
            SQLCompact.UseDataFolder = True
            Dim f As String = Path.Combine(data, "app.sdf")
            SQLCompact.Database = f
            ' With UseDataFolder on, a file inside the data folder appears as
            ' |DataDirectory|\app.sdf rather than its full path.
            Assert.StartsWith("Data Source='|DataDirectory|\app.sdf';", SQLCompact.ConnectionString)
            Assert.True(SQLCompact.DatabaseCreate(f, "Secret1"))
            Assert.True(SQLCompact.UserCanLogin("sa", "Secret1"))
        Finally
            SQLCompact.UseDataFolder = False
            AppDomain.CurrentDomain.SetData("DataDirectory", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub C2_ReadAndSaveObjects()
        NewDatabase()
        PeopleTable()
        ' New object: ID -1 takes the next number.
        Dim p As New Person With {.Name = "Cy", .Born = New Date(1999, 12, 31)}
        SQLCompact.Save("People", "ID", p)
        Assert.Equal(4, p.ID)
        Assert.True(p.IsNew)

        Dim q As New Person
        ' The key is passed as text "4"; the FieldType tells Read whether to quote it in the
        ' query.
        SQLCompact.Read("People", "ID", "4", SQLCompact.FieldType.OfInteger, q)
        Assert.True(q.Exists)
        Assert.Equal("Cy", q.Name)
        Assert.Equal(New Date(1999, 12, 31), q.Born)

        ' Existing object: updated in place.
        q.Name = "Cyril"
        q.Born = New Date(2000, 1, 2)
        SQLCompact.Save("People", "ID", q)
        ' The count stays at 4, so saving an object read from the table updates its row instead of
        ' adding another.
        Assert.Equal(4, SQLCompact.RecordCount("People", "ID"))
        ' The fields come back joined by ";", with the date in the current culture's Date.ToString
        ' form; "number" leaves the key value unquoted.
        Assert.Equal("Cyril;" & New Date(2000, 1, 2).ToString, SQLCompact.RecordReadToMv("People", "ID", "4", "Name,Born", ";", "number"))

        ' A long key; a NULL date reads as an empty date.
        Dim bob As New Person
        ' Reading the INT column with OfLong still finds row 2.
        SQLCompact.Read("People", "ID", "2", SQLCompact.FieldType.OfLong, bob)
        Assert.True(bob.Exists)
        Assert.Equal("Bob", bob.Name)
        ' A NULL DATETIME is read into a Date property as Date.MinValue.
        Assert.Equal(Date.MinValue, bob.Born)

        Dim missing As New Person
        SQLCompact.Read("People", "ID", "99", SQLCompact.FieldType.OfInteger, missing)
        Assert.False(missing.Exists)

        ' An empty date is saved as NULL.
        SQLCompact.RunQuery("CREATE TABLE [Visits] ([ID] INT NOT NULL, [Due] DATETIME NULL)")
        ' An empty table plus ID -1 gives ID 1, and the empty Due string is stored as NULL.
        SQLCompact.Save("Visits", "ID", New Visit)
        Assert.True(SQLCompact.RecordExists("Visits", "ID", "1", "number"))
    End Sub

    <Fact>
    Public Sub C2_ReadByTextKeyWithAllFields()
        NewDatabase()
        SQLCompact.RunQuery("CREATE TABLE [Countries] ([Code] NVARCHAR(10) PRIMARY KEY, [Name] NVARCHAR(100))")
        ' The doubled quote stores the code O'K; Read is given the raw "O'K" below, so it has to
        ' escape the quote itself.
        SQLCompact.RunQuery("INSERT INTO [Countries] VALUES ('O''K', 'Oklahoma')")
        Dim c As New Country
        SQLCompact.Read("Countries", "Code", "O'K", SQLCompact.FieldType.OfString, c)
        Assert.True(c.Exists)
        Assert.Equal("Oklahoma", c.Name)
        Assert.Equal("Code,Name", c.FieldsToUpdate)
        SQLCompact.RunQuery("INSERT INTO [Countries] VALUES ('ZZ', NULL)")
        SQLCompact.Read("Countries", "Code", "ZZ", SQLCompact.FieldType.OfString, c)
        ' A NULL text column reads as Nothing, whereas a NULL date reads as Date.MinValue.
        Assert.Null(c.Name)
    End Sub

    <Fact>
    Public Sub C3_Parameters()
        NewDatabase()
        ' The Parameters table is absent at first; SetParameter creates it on first use.
        Assert.False(SQLCompact.Table_Exists("Parameters"))
        SQLCompact.SetParameter("Colour", "Red")
        Assert.Equal("Red", SQLCompact.GetParameter("Colour"))
        SQLCompact.SetParameter("Colour", "Blue")
        Assert.Equal("Blue", SQLCompact.GetParameter("Colour"))
        ' Setting the same name twice updates its one row, so the table holds a single row.
        Assert.Equal(1, SQLCompact.RecordCount("select * from Parameters"))
        ' A name that was never set reads as "", not Nothing.
        Assert.Equal("", SQLCompact.GetParameter("Size"))
    End Sub

    <Fact>
    Public Sub C4_Tables()
        NewDatabase()
        ' AddTable names the table and its key column, columns are added in order, and CreateTable
        ' runs the resulting statement.
        Dim tb As New SQLCompact.TableBuilder
        tb.AddTable("Stock", "Code")
        tb.AddString("Code", True)
        tb.AddInteger("Qty")
        tb.AddDouble("Price")
        tb.AddColumn("Added", SQLCompact.TableBuilder.ColumnTypeEnum.DateTime)
        tb.CreateTable()
        Assert.True(SQLCompact.Table_Exists("Stock"))
        ' Field names come back in the order the columns were added.
        Assert.Equal("Code,Qty,Price,Added", SQLCompact.Table_FieldNames("Stock", False, ","))
        ' True puts the "---Select---" entry first in the list.
        Assert.Equal({"---Select---", "Code", "Qty", "Price", "Added"}, SQLCompact.Table_FieldNamesList("Stock", True).ToArray)
        ' An unknown table gives "" rather than an error.
        Assert.Equal("", SQLCompact.Table_FieldNames("Nothing"))

        SQLCompact.RunQuery("INSERT INTO Stock (Code, Qty) VALUES ('ab', 1)")
        SQLCompact.Table_UpCaseFields("Stock", "Code")
        Assert.Equal("AB", SQLCompact.RecordReadToMv("Stock", "Qty", "1", "Code", ";", "number"))
        Assert.True(SQLCompact.Table_Rename("Stock", "Goods"))
        ' Goods is the only table in this new database, so the list holds just that name.
        Assert.Equal("Goods", SQLCompact.Table_Names())
        SQLCompact.Table_Clear("Goods")
        Assert.Equal(0, SQLCompact.RecordCount("Goods", "Code"))
        SQLCompact.Table_Delete("Goods")
        Assert.False(SQLCompact.Table_Exists("Goods"))
        ' Clearing a table that was deleted throws.
        Assert.ThrowsAny(Of Exception)(Sub() SQLCompact.Table_Clear("Goods"))

        ' A table made from a DataTable, then its copy made from the schema read back.
        Dim dt As DataTable = SQLCompact.DataTable_Create("Items", "ID,Title,Amount,Due", "Int32,String,Decimal,Date", "0,40,0,0", "ID", "ID", "", True)
        Assert.Equal("CREATE TABLE [Items] (" & vbLf & "[ID] INT NOT NULL," & vbLf & "[Title] NVARCHAR(40) NULL," & vbLf & "[Amount] REAL NULL," & vbLf & "[Due] DATETIME NULL" & vbLf & ", CONSTRAINT [PK_Items] PRIMARY KEY ([ID]))" & vbLf, SQLCompact.DataTable_CreateCommand(dt))
        ' A second call for the existing Items table returns Nothing.
        Assert.Null(SQLCompact.DataTable_Create("Items", "X", "String", "10", "", ""))
        ' CommandBehavior.KeyInfo is needed so the schema table reports IsKey for the primary key.
        Dim rd = SQLCompact.OpenCommand("select * from [Items]").ExecuteReader(CommandBehavior.KeyInfo)
        Dim schema As DataTable = rd.GetSchemaTable()
        rd.Close()
        Dim sql As String = SQLCompact.GetCreateSQL("Items2", schema, Nothing)
        Assert.Contains("[Title] NVARCHAR(40)", sql)
        ' GetCreateSQL writes the key unbracketed as PRIMARY KEY CLUSTERED (ID).
        Assert.Contains("PRIMARY KEY CLUSTERED (ID)", sql)
        SQLCompact.RunQuery(sql)
        Dim cols = SQLCompact.OpenSchema("Items2")
        Assert.Equal({"ID", "Title", "Amount", "Due"}, cols.Select(Function(c) c.ColumnName).ToArray)
        ' OpenSchema returns column flags as the strings "True" and "False".
        Assert.Equal("True", cols(0).IsKey)
        Assert.Equal("False", cols(0).AllowDBNull)

        ' A 10000-length string maps to NVARCHAR(MAX), a Decimal with precision 18 to BIGINT, and
        ' a Guid to UNIQUEIDENTIFIER.
        Assert.Equal("NVARCHAR(MAX)", SQLCompact.SQLGetType(GetType(String), 10000, 0, 0))
        Assert.Equal("BIGINT", SQLCompact.SQLGetType(GetType(Decimal), 8, 18, 0))
        Assert.Equal("UNIQUEIDENTIFIER", SQLCompact.SQLGetType(GetType(Guid), 16, 0, 0))
        ' Assert.Throws requires exactly System.Exception, so an unmapped type such as Char must
        ' raise that base type and not a subclass.
        Assert.Throws(Of Exception)(Function() SQLCompact.SQLGetType(GetType(Char), 1, 0, 0))
        ' The type name "Long" maps to System.Int64, and an unknown name such as "blob" gives
        ' Nothing.
        Assert.Equal(GetType(Long), SQLCompact.DataType_To_ColumnType("Long"))
        Assert.Null(SQLCompact.DataType_To_ColumnType("blob"))
    End Sub

    <Fact>
    Public Sub C4_TextTypesAndCaseSensitivity()
        NewDatabase()
        SQLCompact.RunQuery("CREATE TABLE [Notes] ([Key] NVARCHAR(10), [Body] NVARCHAR(MAX), [Flag] BIT, [G] UNIQUEIDENTIFIER, [Small] TINYINT, [Big] BIGINT)")
        SQLCompact.RunQuery("INSERT INTO [Notes] ([Key], [Body]) VALUES ('ABC', 'text')")
        ' In the default case-insensitive database, "abc" finds "ABC", and LIKE 'a%' also matches.
        Assert.True(SQLCompact.RecordExists("Notes", "Key", "abc"))
        Assert.Equal(1, SQLCompact.RecordCount("select * from Notes where [Key] like 'a%'"))

        ' NewDatabase(True) replaces the shared connection with a case-sensitive one, so the same
        ' lookups now miss.
        NewDatabase(True)
        SQLCompact.RunQuery("CREATE TABLE [Notes] ([Key] NVARCHAR(10))")
        SQLCompact.RunQuery("INSERT INTO [Notes] ([Key]) VALUES ('ABC')")
        Assert.False(SQLCompact.RecordExists("Notes", "Key", "abc"))
        Assert.True(SQLCompact.RecordExists("Notes", "Key", "ABC"))
        Assert.Equal(0, SQLCompact.RecordCount("select * from Notes where [Key] like 'a%'"))
    End Sub

    <Fact>
    Public Sub C5_QueriesAndRecords()
        NewDatabase()
        PeopleTable()
        ' "number" puts the key in unquoted; without it the value is compared as quoted text, as
        ' in the Name lookup.
        Assert.True(SQLCompact.RecordExists("People", "ID", "2", "number"))
        Assert.False(SQLCompact.RecordExists("People", "ID", "9", "number"))
        Assert.True(SQLCompact.RecordExists("People", "Name", "Ann"))
        ' Every matching row is returned, joined by the default ";", so both Bobs appear.
        Assert.Equal("Bob;Bob", SQLCompact.RecordReadToMv("People", "Name", "Bob", "Name"))
        Assert.Equal("", SQLCompact.RecordReadToMv("People", "Name", "Nobody", "Name"))
        Assert.Equal(3, SQLCompact.TableMaxValue("People", "ID"))
        ' The condition limits the rows to ID 1 (Ann) and ID 2, so the maximum is 2 rather than 3.
        Assert.Equal(2, SQLCompact.TableMaxValue("People", "ID", "Name = 'Ann' or ID = 2"))
        ' The duplicate Bob appears only once in the distinct list.
        Assert.Equal("Ann;Bob", SQLCompact.TableDistinct("People", "Name", ";"))
        ' With no matching rows, only the "---Select---" header entry remains.
        Assert.Equal({"---Select---"}, SQLCompact.TableDistinctList("select Name from People where ID > 5", "Name", "{0}", True).ToArray)
        Assert.Equal("Ann", SQLCompact.RecordSeek("People", "ID", "1", "Name", "number").Tables(0).Rows(0)(0))

        ' TOP 2 with descending order returns IDs 3 and 2, so the first row is 3.
        Dim top As DataTable = SQLCompact.OpenDataTable("select TOP 2 [ID], [Name] from [People] order by [ID] desc")
        Assert.Equal(2, top.Rows.Count)
        Assert.Equal(3, top.Rows(0)("ID"))
        ' The second argument becomes the DataTable's name, and the primary key is taken from the
        ' table's schema.
        Dim keyed As DataTable = SQLCompact.OpenDataTable("People", "P")
        Assert.Equal(3, keyed.Rows.Count)
        Assert.Equal("ID", keyed.PrimaryKey(0).ColumnName)
        Assert.Equal("P", keyed.TableName)
        Dim dtr As DataTableReader = SQLCompact.OpenDataTableReader("People", "P")
        Assert.True(dtr.Read())
        Assert.Equal(3, SQLCompact.OpenDataSet("select * from People").Tables(0).Rows.Count)
        Dim ds As DataSet = Nothing
        Dim da As System.Data.SqlServerCe.SqlCeDataAdapter = Nothing
        ' The DataSet and data adapter are returned through ByRef arguments.
        SQLCompact.OpenDataSet("People", SQLCompact.Connection, ds, da)
        Assert.Equal(3, ds.Tables(0).Rows.Count)
        ' OpenDS fills the given DataSet, so its first table now holds the one-row query result.
        SQLCompact.OpenDS("select Name from People where ID = 1", ds)
        Assert.Equal("Ann", ds.Tables(0).Rows(0)(0))
        Dim rs = SQLCompact.OpenRS("People")
        Assert.True(rs.HasRows)
        rs.Close()

        Dim xml As String = Path.Combine(Dir, Guid.NewGuid.ToString("N") & ".xml")
        SQLCompact.XML_SaveDataSet("select * from People", xml)
        Assert.Equal(3, SQLCompact.XML_OpenSavedDataSet(xml).Tables(0).Rows.Count)
        ' SQL Server's database list is not on SQL Server Compact: empty.
        Assert.Empty(SQLCompact.DataBases())
        ' The database and login stay.
        Assert.True(SQLCompact.RecordExists("People", "ID", "1", "number"))
    End Sub

    <Fact>
    Public Sub C5_WritesAndCopies()
        Dim f As String = NewDatabase()
        PeopleTable()
        ' RecordWriteAsMv reaches the table: a new row, then an update.
        SQLCompact.RecordWriteAsMv("People", "ID", "7", "Name", "Dee", ",", False, "number")
        Assert.Equal("Dee", SQLCompact.RecordReadToMv("People", "ID", "7", "Name", ";", "number"))
        SQLCompact.RecordWriteAsMv("People", "ID", "7", "Name", "Deb", ",", True, "number")
        Assert.Equal("Deb", SQLCompact.RecordReadToMv("People", "ID", "7", "Name", ";", "number"))
        SQLCompact.RecordWriteAsMv("People", "ID", "8", "Name", "Eve", ",", True, "number")
        Assert.False(SQLCompact.RecordExists("People", "ID", "8", "number"))

        SQLCompact.RunQuery("CREATE TABLE [Param] ([TableName] NVARCHAR(100) PRIMARY KEY, [Sequence] INT)")
        ' The three calls return 1, 1 and 2 for the same row and field.
        Assert.Equal(1, SQLCompact.TableFieldIncrement("Param", "TableName", "People", "Sequence"))
        Assert.Equal(1, SQLCompact.TableFieldIncrement("Param", "TableName", "People", "Sequence", True))
        Assert.Equal(2, SQLCompact.TableFieldIncrement("Param", "TableName", "People", "Sequence", True))
        ' Two calls in a row give consecutive numbers, 7 and then 8.
        Assert.Equal(7, SQLCompact.NewParamID("People", "ID"))
        Assert.Equal(8, SQLCompact.NewParamID("People", "ID"))

        ' TableCopy on the shared connection and on a given one; DataTable_WriteToServer.
        SQLCompact.RunQuery("CREATE TABLE [Copy] ([ID] INT, [Name] NVARCHAR(100), [Born] DATETIME)")
        SQLCompact.TableCopy("People", "Copy")
        ' TableCopy on the shared connection leaves it closed afterwards.
        Assert.Equal(ConnectionState.Closed, SQLCompact.Connection.State)
        ' People holds IDs 1, 2, 3 and 7, so four rows are copied.
        Assert.Equal(4, SQLCompact.RecordCount("Copy", "ID"))
        Dim cn = SQLCompact.OpenConnection(f, "sa", "Secret1")
        SQLCompact.TableCopy("People", "Copy", cn, False)
        ' The second copy adds to the first, giving 4 + 4 = 8 rows.
        Assert.Equal(8, SQLCompact.RecordCount("Copy", "ID"))
        SQLCompact.Table_Clear("Copy", cn)
        Dim dt As DataTable = SQLCompact.OpenDataTable("select * from People where ID < 3")
        ' The DataTable's name chooses the destination table, so its rows with ID 1 and 2 go into
        ' Copy.
        dt.TableName = "Copy"
        Assert.True(SQLCompact.DataTable_WriteToServer(dt, cn))
        Assert.Equal("Ann;" & New Date(1980, 5, 17).ToString, SQLCompact.RecordReadToMv(cn, "Copy", "ID", "1", "Name,Born", ";", "number"))
        ' ID 3 was not in the written rows, so nothing is read back.
        Assert.Equal("", SQLCompact.RecordReadToMv(cn, "Copy", "ID", "3", "Name", ";", "number"))
    End Sub

    <Fact>
    Public Sub C7_InMemoryDataAndFragments()
        Dim t As New DataTable("Sales")
        t.Columns.Add("Region")
        t.Columns.Add("Month")
        t.Columns.Add("Amount")
        t.Rows.Add("North", "Jan", "10")
        t.Rows.Add("North", "Feb", "5")
        t.Rows.Add("South", "Jan", "7")
        t.Rows.Add("North", "Jan", "1")
        Dim ds As New DataSet
        ds.Tables.Add(t)
        ' Values come back in row order with duplicates kept; without a separator the result is a
        ' collection with one item per row.
        Assert.Equal("Jan,Feb,Jan,Jan", SQLCompact.DataSetColumnValues(ds, "Month", ","))
        Assert.Equal(4, SQLCompact.DataSetColumnValues(ds, "Region").Count)
        Assert.Equal("Region,Month,Amount", SQLCompact.DataSetColumnNames(ds))
        Assert.Equal("Region,Month,Amount", SQLCompact.DataTableColumnNames(t))
        ' The search value is given with its quotes, as a literal in a filter expression.
        Assert.Single(SQLCompact.DataTableSearch(t, "Region", "'South'"))
        Assert.Equal("10;5;7;1", SQLCompact.DataSetField(ds, "Amount"))
        ' This row is added after the checks above, so only the pivot sees a name containing a
        ' quote.
        t.Rows.Add("O'Hare", "Jan", "2")

        Dim names As String = ""
        ' Regions become keyed rows and each distinct month a column, in first-seen order; names
        ' receives "Jan,Feb". North's Jan is 10 + 1 = 11, Feb is 5, and the Amount column holds
        ' the row total, 16.
        Dim pivot As DataSet = SQLCompact.PivotTable("u", ds, "Region", "Month", "Amount", names)
        Assert.Equal("Jan,Feb", names)
        Dim north As DataRow = pivot.Tables(0).Rows.Find("North")
        Assert.Equal(11.0, north("Jan"))
        Assert.Equal(5.0, north("Feb"))
        Assert.Equal(16.0, north("Amount"))
        ' Rows.Find works on the Region key, so "O'Hare" with its quote is found and holds 2 for
        ' Jan.
        Assert.Equal(2.0, pivot.Tables(0).Rows.Find("O'Hare")("Jan"))

        ' These helpers only build SQL expressions as text; nothing is run against the database.
        Assert.Equal("'P-'+ Cast(ID as varchar)", SQLCompact.CastField("P", "ID"))
        Assert.Equal("Left(Replace(Convert(varchar, D, 120),'-',''),6)", SQLCompact.FieldToYYYYMM("D"))
        Assert.Equal("Replace(Right(convert(varchar, D, 106),8),' ','-')", SQLCompact.FieldToMMMYYYY("D"))
        ' The ISO date text is parsed and formatted in the current culture's short date form.
        Assert.Equal(FormatDateTime(#2/3/2020#, DateFormat.ShortDate), SQLCompact.MyDateFormat("2020-02-03"))
    End Sub
End Class
