Imports System.Data
Imports System.Data.SqlClient
Imports System.IO

' The SQL class and clsDL.Users against the SQL Server stand-in (address, user and password from
' SELDETO_SQL_HOST / SELDETO_SQL_USER / SELDETO_SQL_PASSWORD).
Public Class SQLTests
    Private Const Db As String = "SeldetoSql"
    ''' <summary>
    ''' When the variable is unset the local default is used; a variable that is set but empty gives
    ''' an empty host name, which makes SQL.ConnectionString throw.
    ''' </summary>
    Private Shared ReadOnly Host As String = If(Environment.GetEnvironmentVariable("SELDETO_SQL_HOST"), "127.0.0.1,14330")
    Private Shared ReadOnly User As String = If(Environment.GetEnvironmentVariable("SELDETO_SQL_USER"), "sa")
    Private Shared ReadOnly Pwd As String = If(Environment.GetEnvironmentVariable("SELDETO_SQL_PASSWORD"), "Secret1")
    ''' <summary>
    ''' Shared so that the database is dropped and rebuilt only once per process, even though each
    ''' test gets a new instance of the class.
    ''' </summary>
    Private Shared bMade As Boolean

    ''' <summary>
    ''' Every test first points SQL back at the test database, because tests change shared SQL state
    ''' such as Database, HostName, Connection and DatabaseEngine. Only the first instance rebuilds
    ''' the database, from master, since SQL Server cannot drop the database that a connection is
    ''' using.
    ''' </summary>
    Public Sub New()
        UseDb(Db)
        If bMade Then Return
        UseDb("master")
        Try
            ' The DROP fails when the database does not exist yet, for example on a fresh server,
            ' so that SqlException is ignored.
            SQL.RunQuery("DROP DATABASE " & Db)
        Catch ex As SqlException
        End Try
        SQL.RunQuery("CREATE DATABASE " & Db)
        UseDb(Db)
        ' Users, Permissions and Param as the library ships them.
        SQL.RunQuery(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tables.sql")))
        ' Both tables get the same columns so that TableCopy can move rows from Sales into
        ' SalesCopy.
        For Each t In {"Sales", "SalesCopy"}
            SQL.RunQuery("CREATE TABLE " & t & " (ID INT NOT NULL PRIMARY KEY, Region NVARCHAR(20), Rep NVARCHAR(20), Month NVARCHAR(10), Amount FLOAT, SaleDate DATETIME)")
        Next
        ' Set only after every step has succeeded, so a failed build is tried again by the next
        ' instance.
        bMade = True
    End Sub

    ''' <summary>
    ''' Resets every connection property that the tests alter and gives SQL a fresh, unopened
    ''' SqlConnection, so an open, closed or Nothing connection left by an earlier test does not
    ''' carry over.
    ''' </summary>
    Private Shared Sub UseDb(name As String)
        SQL.HostName = Host : SQL.UserName = User : SQL.PassWord = Pwd : SQL.Database = name
        SQL.DatabaseEngine = SQL.DbEngineEnum.SQLDB
        SQL.IsExpress = False : SQL.TrustedConnection = False
        SQL.ConnectionTimeout = 15 : SQL.CommandTimeOut = 30
        ' ConnectionString is computed from the properties just set, so they must be assigned
        ' before this line.
        SQL.Connection = New SqlConnection(SQL.ConnectionString)
    End Sub

    ''' <summary>
    ''' Rebuilds the same six rows for each test. Row 6 sets only ID and Region, so its Rep, Month,
    ''' Amount and SaleDate are NULL; several asserts below count on those NULLs.
    ''' </summary>
    Private Shared Sub FillSales()
        SQL.RunQuery("DELETE FROM Sales")
        SQL.RunQuery("INSERT INTO Sales VALUES (1, 'North', 'Ann', 'Jan', 10, '2024-01-05'); INSERT INTO Sales VALUES (2, 'North', 'Ann', 'Feb', 5.5, '2024-02-07');" &
                     "INSERT INTO Sales VALUES (3, 'North', 'Bob', 'Jan', 7, '2024-01-20'); INSERT INTO Sales VALUES (4, 'South', 'Ann', 'Jan', 3, '2024-01-09');" &
                     "INSERT INTO Sales VALUES (5, 'North', 'Ann', 'Jan', 1, '2024-01-30'); INSERT INTO Sales (ID, Region) VALUES (6, 'East')")
    End Sub

    <Fact>
    Public Sub ConnectLogsInAndUserCanLoginRefusesAWrongPassword()
        Assert.DoesNotContain("Asynchronous", SQL.ConnectionString)
        Dim cn = SQL.Connect()
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.Equal(Db, cn.Database)
        cn.Close()
        cn = SQL.OpenConnection(Host, User, Pwd, "master")
        Assert.Equal("master", cn.Database)
        cn.Close()
        Assert.True(SQL.UserCanLogin(User, Pwd))
        ' A wrong password and an unknown login both return False rather than throwing.
        Assert.False(SQL.UserCanLogin(User, Pwd & "x"))
        Assert.False(SQL.UserCanLogin("nobody", Pwd))

        ' MasterConnection switches SQL.Database to master. The database list still contains the
        ' test database but leaves master out.
        SQL.MasterConnection()
        Assert.Equal("master", SQL.Database)
        Assert.Contains(Db, SQL.DataBases(User, Pwd))
        Assert.DoesNotContain("master", SQL.DataBases(User, Pwd))
        ' The default arguments keep the login.
        Assert.Contains(Db, SQL.DataBases())
    End Sub

    <Fact>
    Public Sub ConnectionStringNeedsDatabaseAndHostName()
        ' ConnectionString validates on every read and throws a plain Exception whose message
        ' names the empty setting.
        SQL.Database = ""
        Assert.Equal("The database name cannot be empty!", Assert.Throws(Of Exception)(Function() SQL.ConnectionString).Message)
        SQL.Database = Db : SQL.HostName = ""
        Assert.Equal("The host name cannot be empty!", Assert.Throws(Of Exception)(Function() SQL.ConnectionString).Message)
        SQL.HostName = Host : SQL.Database = "NoSuchDatabase"
        ' Correct credentials still fail when the target database does not exist.
        Assert.False(SQL.UserCanLogin(User, Pwd))
        ' A trusted login needs no user name or password.
        SQL.TrustedConnection = True : SQL.UserName = "" : SQL.PassWord = ""
        Assert.Contains("Integrated Security = SSPI", SQL.ConnectionString)
    End Sub

    <Fact>
    Public Sub QueriesReturnTheRowsInEveryForm()
        FillSales()
        ' With a bare table name OpenRS reads every row in ID order. Row 6 has a NULL Rep, which
        ' RemNull turns into "", giving "East/".
        Dim rs = SQL.OpenRS("Sales")
        Dim regions As New List(Of String)
        While rs.Read()
            regions.Add(SQL.RemNull(rs, "Region") & "/" & SQL.RemNull(rs, "Rep"))
        End While
        rs.Close()
        Assert.Equal({"North/Ann", "North/Ann", "North/Bob", "South/Ann", "North/Ann", "East/"}, regions)

        Dim cn = SQL.OpenConnection()
        ' The reader runs on the caller's connection, and closing the reader leaves that
        ' connection open.
        rs = SQL.OpenDataReader("select ID from Sales where Region = 'South'", cn)
        Assert.True(rs.Read()) : Assert.Equal(4, rs("ID")) : Assert.False(rs.Read())
        rs.Close()
        Assert.Equal(ConnectionState.Open, cn.State)

        Assert.Equal(6, SQL.OpenDataSet("select * from Sales").Tables(0).Rows.Count)
        ' The filter matches ID 3, by that rep, and ID 4, the only South row, so the result is 2.
        Assert.Equal(2, SQL.OpenDataSet("select * from Sales where Rep = 'Bob' or Region = 'South'", SQL.Connect()).Tables(0).Rows.Count)
        Dim ds As DataSet = Nothing, da As SqlDataAdapter = Nothing
        ' This overload returns the filled DataSet and its adapter through its ByRef arguments.
        SQL.OpenDataSet("Sales", SQL.Connect(), ds, da)
        Assert.Equal(6, ds.Tables(0).Rows.Count)
        Assert.NotNull(da)
        ds = Nothing
        SQL.OpenDS("select Amount from Sales where ID = 2", ds)
        Assert.Equal(5.5, ds.Tables(0).Rows(0)("Amount"))
        ' After OpenDS the shared connection is left closed.
        Assert.Equal(ConnectionState.Closed, SQL.Connection.State)
        ' Three rows have month Jan and that rep: IDs 1, 4 and 5.
        Assert.Equal(3, SQL.OpenDataTable("select * from Sales where Month = 'Jan' and Rep = 'Ann'").Rows.Count)

        ' An open shared connection is installed first. Rows.Find(4) only works because the
        ' returned table carries ID as its primary key.
        SQL.Connection = SQL.Connect()
        Dim dt = SQL.OpenDataTable("Sales", "S")
        Assert.Equal("S", dt.TableName)
        Assert.Equal(6, dt.Rows.Count)
        Assert.Equal("South", dt.Rows.Find(4)("Region"))
        ' IDs 5 and 6 match, and the first read returns 5.
        Dim dtr = SQL.OpenDataTableReader("select * from Sales where ID > 4", "S")
        Assert.True(dtr.Read()) : Assert.Equal(5, dtr("ID"))

        ' The command is bound to the open shared connection, and ExecuteNonQuery reports one
        ' changed row.
        Dim comm = SQL.OpenCommand("update Sales set Rep = 'Cy' where ID = 6")
        Assert.Equal(1, comm.ExecuteNonQuery())
        ' RunQuery works even though the shared connection was closed just before.
        SQL.Connection.Close()
        SQL.RunQuery("update Sales set Amount = Amount * 2 where Region = 'North'")
        ' The North rows (IDs 1, 2, 3 and 5) are doubled, so the amount for ID 1 goes from 10 to
        ' 20.
        Assert.Equal(20.0, SQL.OpenDataSet("select Amount from Sales where ID = 1", SQL.Connect()).Tables(0).Rows(0)(0))
        ' SQL Server raises error 208 (invalid object name) for a missing table, and OpenRS lets
        ' the SqlException through.
        Assert.Equal(208, Assert.Throws(Of SqlException)(Function() SQL.OpenRS("NoSuchTable")).Number)
    End Sub

    <Fact>
    Public Sub RecordsAreFoundByTextAndNumericKeysAndWrittenBack()
        FillSales()
        ' The last argument picks the comparison. "integer" and "long" compare the key as a
        ' number, while "text", "string" and the default compare it as text.
        Assert.Equal("Bob", SQL.RecordSeek("Sales", "ID", "3", "Rep", "integer").Tables(0).Rows(0)("Rep"))
        Assert.Equal(4, SQL.RecordSeek("Sales", "Region", "North", "*", "text").Tables(0).Rows.Count)
        ' A key containing an apostrophe returns no rows instead of a syntax error.
        Assert.Equal(0, SQL.RecordSeek("Sales", "Region", "O'Neil", "*").Tables(0).Rows.Count)
        Assert.Equal(1, SQL.RecordSeek("Sales", "Region", "South", "Region", "string", SQL.Connect()).Tables(0).Rows.Count)
        Assert.True(SQL.RecordExists("Sales", "Region", "East"))
        Assert.False(SQL.RecordExists("Sales", "Region", "West"))
        Assert.True(SQL.RecordExists("Sales", "ID", "6", "long"))
        ' Returns the listed fields of the matching row joined by the separator, or "" when no row
        ' matches.
        Assert.Equal("South|Ann", SQL.RecordReadToMv("Sales", "ID", "4", "Region,Rep", "|", "long"))
        Assert.Equal("", SQL.RecordReadToMv("Sales", "Region", "West", "Region,Rep"))
        ' The caller's connection is used and stays open; the shared one is not needed.
        Dim own = SQL.Connect()
        ' With the shared connection set to Nothing, the calls below can only succeed through the
        ' connection passed to them.
        SQL.Connection = Nothing
        ' When several rows match, one value per row is joined with the default ";". The North
        ' reps in ID order are rows 1, 2, 3 and 5, so index 2 is ID 3.
        Assert.Equal("Bob", SQL.RecordReadToMv(own, "Sales", "Region", "North", "Rep").Split(";"c)(2))
        ' The where clause leaves only the South row, so the maximum ID is 4.
        Assert.Equal(4, SQL.TableMaxValue(own, "Sales", "ID", "Region = 'South'"))
        Assert.Equal(ConnectionState.Open, own.State)
        SQL.Connection = own

        ' The value string is split on the separator and each part is written to the field in the
        ' same position, here updating row 6.
        SQL.RecordWriteAsMv("Sales", "ID", "6", "Rep,Month", "Di;Mar", ";", False, "long")
        Assert.Equal("East;Di;Mar", SQL.RecordReadToMv("Sales", "ID", "6", "Region,Rep,Month", ";", "long"))
        ' With the flag True a missing key row is not created. With False, as in the next call,
        ' row 9 is inserted.
        SQL.RecordWriteAsMv("Sales", "ID", "9", "Region", "West", ",", True, "long")
        Assert.False(SQL.RecordExists("Sales", "ID", "9", "long"))
        SQL.RecordWriteAsMv("Sales", "ID", "9", "Region", "West", ",", False, "long")
        Assert.Equal("West", SQL.RecordReadToMv("Sales", "ID", "9", "Region", ";", "long"))

        ' The count skips NULLs in the named field. There are 7 rows, but row 9 has no Month, so
        ' counting Month gives 6.
        Assert.Equal(7, SQL.RecordCount("Sales", "ID"))
        Assert.Equal(6, SQL.RecordCount("Sales", "Month"))
        ' A full select can be passed in place of a table name, and its rows are counted.
        Assert.Equal(3, SQL.RecordCount("select * from Sales where Rep = 'Ann' and Month = 'Jan'"))
        Assert.Equal(9, SQL.TableMaxValue("Sales", "ID"))
        ' No matching row gives 0 rather than Nothing.
        Assert.Equal(0, SQL.TableMaxValue("Sales", "ID", "Region = 'None'"))
    End Sub

    <Fact>
    Public Sub FieldIncrementAndNewParamIdStoreTheirNumber()
        SQL.RunQuery("DELETE FROM Param")
        ' Without the True flag the next number (1) is only returned, not stored, so the stored
        ' call that follows also returns 1 and the one after that returns 2.
        Assert.Equal(1, SQL.TableFieldIncrement("Param", "TableName", "Orders", "Sequence"))
        Assert.Equal(1, SQL.TableFieldIncrement("Param", "TableName", "Orders", "Sequence", True))
        Assert.Equal(2, SQL.TableFieldIncrement("Param", "TableName", "Orders", "Sequence", True))
        Assert.Equal(1, SQL.NewParamID("Invoices"))
        Assert.Equal(2, SQL.NewParamID("Invoices"))
        Assert.Equal("2", SQL.RecordReadToMv("Param", "TableName", "Orders", "Sequence"))
        ' Param now holds one row each for Orders and Invoices.
        Assert.Equal(2, SQL.RecordCount("Param", "TableName"))

        FillSales()
        ' Given a table and field, the first number equals the current top ID and row count of
        ' Sales (6), and it is stored as that table's Sequence.
        Assert.Equal(6, SQL.NewParamID("Sales", "ID"))
        Assert.Equal("6", SQL.RecordReadToMv("Param", "TableName", "Sales", "Sequence"))
        Assert.Equal(7, SQL.NewParamID("Sales", "ID"))
    End Sub

    <Fact>
    Public Sub SchemaUpkeepAndBulkCopy()
        FillSales()
        ' The column entries come back in table order, with their properties as strings, such as
        ' "False" and "20".
        Dim cols = SQL.OpenSchema("Sales")
        Assert.Equal({"ID", "Region", "Rep", "Month", "Amount", "SaleDate"}, cols.Select(Function(c) c.ColumnName))
        Assert.Equal("False", cols(0).AllowDBNull)
        Assert.Equal("20", cols(1).ColumnSize)
        Assert.Equal("System.Double", cols(4).DataType)
        Assert.Equal("datetime", SQL.OpenSchema(SQL.Connect(), "Sales")(5).DataTypeName)
        ' The True flag puts a "---Select---" entry in front of the field names.
        Assert.Equal({"---Select---", "ID", "Region", "Rep", "Month", "Amount", "SaleDate"}, SQL.Table_FieldNamesList("Sales", True))

        ' Row 99 exists before the copy but is gone afterwards (count 6), so TableCopy leaves
        ' SalesCopy holding only the Sales rows.
        SQL.RunQuery("INSERT INTO SalesCopy (ID) VALUES (99)")
        SQL.TableCopy("Sales", "SalesCopy")
        Assert.Equal(6, SQL.RecordCount("SalesCopy", "ID"))
        Assert.Equal("2024-01-20", CDate(SQL.OpenDataSet("select SaleDate from SalesCopy where ID = 3").Tables(0).Rows(0)(0)).ToString("yyyy-MM-dd"))
        SQL.Table_Clear("SalesCopy")
        Assert.Equal(0, SQL.RecordCount("SalesCopy", "ID"))
        SQL.TableCopy("Sales", "SalesCopy", SQL.Connect(), False)
        Assert.Equal(6, SQL.RecordCount("SalesCopy", "ID"))
        SQL.Table_Clear("SalesCopy", SQL.Connect())
        Assert.Equal(0, SQL.RecordCount("SalesCopy", "ID"))

        ' The field list can contain spaces and a trailing comma.
        SQL.Table_UpCaseFields("Sales", "Region, Rep,")
        ' With "{0}" and True the result is a "---Select---" entry followed by the distinct
        ' upper-cased values in sorted order.
        Assert.Equal({"---Select---", "EAST", "NORTH", "SOUTH"}, SQL.TableDistinctRow("Sales", "Region", "{0}", True))
        ' Each distinct row's fields are joined with "|".
        Assert.Equal({"ANN|Jan", "BOB|Jan"}, SQL.TableDistinctRow("select distinct Rep, Month from Sales where Region = 'NORTH' and Month = 'Jan'", "Rep,Month", "", False, False, "|"))
        ' The expected text takes the current culture's date string, keeps the part before the
        ' first space and turns slashes into dashes, so the check follows the machine's date
        ' format.
        Assert.Equal({Replace(Split(CStr(#1/5/2024#), " ")(0), "/", "-")}, SQL.TableDistinctRow("select SaleDate from Sales where ID = 1", "SaleDate", "{0}", False, True))
        ' A query that matches nothing gives an empty array.
        Assert.Empty(SQL.TableDistinctRow("select Region from Sales where ID = 0", "Region"))
    End Sub

    <Fact>
    Public Sub PivotOverSeveralKeyFieldsAndDataSetHelpers()
        FillSales()
        ' The NULL Amount of row 6 is filtered out, leaving 5 source rows.
        Dim src = SQL.OpenDataSet("select Region, Rep, Month, Amount from Sales where Amount is not null", SQL.Connect())
        Dim names As String = ""
        ' names receives the pivot column values in the order first seen ("Jan,Feb"). The result
        ' table is named from the first argument plus "PivotTable".
        Dim pivot = SQL.PivotTable("ann", src, "Region,Rep", "Month", "Amount", names)
        Assert.Equal("Jan,Feb", names)
        Dim t = pivot.Tables(0)
        Assert.Equal("annPivotTable", t.TableName)
        ' There are three distinct Region and Rep pairs: two in North and one in South.
        Assert.Equal(3, t.Rows.Count)
        ' The row key is the key fields joined with clsDL.FM. For this pair Jan is 10 + 1 = 11,
        ' Feb is 5.5 and the Amount total is 16.5.
        Dim r = t.Rows.Find("North" & clsDL.FM & "Ann")
        Assert.Equal(11.0, r("Jan")) : Assert.Equal(5.5, r("Feb")) : Assert.Equal(16.5, r("Amount"))
        Assert.Equal("North", r("Region")) : Assert.Equal("Ann", r("Rep"))
        r = t.Rows.Find("South" & clsDL.FM & "Ann")
        ' A month with no sale stays DBNull instead of 0.
        Assert.Equal(3.0, r("Jan")) : Assert.True(IsDBNull(r("Feb")))

        ' With a separator the values come back as one string; without one, as an array.
        Assert.Equal("Jan,Feb,Jan,Jan,Jan", SQL.DataSetColumnValues(src, "Month", ","))
        Assert.Equal({"Ann", "Ann", "Bob", "Ann", "Ann"}, SQL.DataSetColumnValues(src, "Rep"))
        Assert.Equal("Region,Rep,Month,Amount", SQL.DataSetColumnNames(src))
        SQL.Connection = SQL.Connect()
        Assert.Equal("ID,Region,Rep,Month,Amount,SaleDate", SQL.DataTableColumnNames(SQL.OpenDataTable("Sales", "S")))
        ' The value is used as written in a filter expression, so the caller supplies the quotes.
        Dim found = SQL.DataTableSearch(src.Tables(0), "Rep", "'Bob'")
        Assert.Single(found) : Assert.Equal(7.0, found(0)("Amount"))
        ' The default separator is ";", and the optional format wraps each value, here as "[{0}]".
        Assert.Equal("North;North;North;South;North", SQL.DataSetField(src, "Region"))
        Assert.Equal("[Ann]-[Ann]-[Bob]-[Ann]-[Ann]", SQL.DataSetField(src, "Rep", "-", "[{0}]"))
        ' A key value containing an apostrophe still pivots and can be found.
        src.Tables(0).Rows.Add("O'Hare", "Di", "Jan", 2.0)
        Assert.Equal(2.0, SQL.PivotTable("ann", src, "Region,Rep", "Month", "Amount", names).Tables(0).Rows.Find("O'Hare" & clsDL.FM & "Di")("Jan"))
    End Sub

    <Fact>
    Public Sub DataSetIsSavedAsXmlAndReadBack()
        FillSales()
        ' A GUID in the file name keeps concurrent runs from sharing the file.
        Dim file = Path.Combine(Path.GetTempPath(), "seldeto-sql-" & Guid.NewGuid().ToString("N") & ".xml")
        SQL.XML_SaveDataSet("select ID, Region, Amount from Sales where ID < 3", file)
        Dim ds = SQL.XML_OpenSavedDataSet(file)
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        Assert.Equal(5.5, ds.Tables(0).Rows(1)("Amount"))
        ' Amount is read back as Double, so the column types are stored along with the data.
        Assert.Equal(GetType(Double), ds.Tables(0).Columns("Amount").DataType)
        IO.File.Delete(file)
        ' A missing file gives Nothing instead of an exception.
        Assert.Null(SQL.XML_OpenSavedDataSet(file))
    End Sub

    <Fact>
    Public Sub SqlFragmentsRunInsideASelect()
        FillSales()
        ' These helpers return SQL text, and the server evaluates it inside the select.
        Dim q = "select " & SQL.CastField("S", "ID") & " as Code, " & SQL.FieldToYYYYMM("SaleDate") & " as YM, " &
                SQL.FieldToMMMYYYY("SaleDate") & " as MY from Sales where ID = 2"
        Dim row = SQL.OpenDataSet(q, SQL.Connect()).Tables(0).Rows(0)
        Assert.Equal("S-2", row("Code"))
        Assert.Equal("202402", row("YM"))
        Assert.Equal("Feb-2024", row("MY"))

        ' MyDateFormat depends on DatabaseEngine: JETDB wraps MM/dd/yyyy in #, SQLLite quotes the
        ' ISO date, and SQLDB gives the short date of the current culture.
        SQL.DatabaseEngine = SQL.DbEngineEnum.JETDB
        Assert.Equal("#02/07/2024#", SQL.MyDateFormat("2024-02-07"))
        SQL.DatabaseEngine = SQL.DbEngineEnum.SQLLite
        Assert.Equal("'2024-02-07'", SQL.MyDateFormat("2024-02-07"))
        ' Restores the engine, because DatabaseEngine is shared by all tests.
        SQL.DatabaseEngine = SQL.DbEngineEnum.SQLDB
        Assert.Equal(FormatDateTime(#2/7/2024#, DateFormat.ShortDate), SQL.MyDateFormat("2024-02-07"))
    End Sub

    <Fact>
    Public Sub UsersAreVerifiedPermittedActivatedAndReset()
        SQL.RunQuery("DELETE FROM Users; DELETE FROM Permissions")
        SQL.RunQuery("INSERT INTO Users (UserName, UserActive, UserLastLogin) VALUES ('ann', 1, '2020-01-01')")
        ' The doubled apostrophe stores a single apostrophe in the name.
        SQL.RunQuery("INSERT INTO Permissions VALUES ('Ann O''Neil', 7, 'folder', 'Sales'); INSERT INTO Permissions VALUES ('Ann O''Neil', 7, 'module', 'Stock');" &
                     "INSERT INTO Permissions VALUES ('Ann O''Neil', 8, 'folder', 'Admin'); INSERT INTO Permissions VALUES ('Bo', 7, 'folder', 'Sales')")

        ' A successful Verify records the login under the "currentuser" setting.
        Assert.True(clsDL.Users.Verify(User, Pwd))
        Assert.Equal(User, clsDL.ReadSetting("currentuser"))
        Assert.False(clsDL.Users.Verify(User, "wrong"))
        ' Reapplies the test database settings after the Verify calls, before the next queries.
        UseDb(Db)

        Dim users As New clsDL.Users
        ' The user's permissions for both projects (7 and 8) and both kinds are returned in
        ' insertion order.
        Assert.Equal({"Sales", "Stock", "Admin"}, users.GetPermissions("Ann O'Neil"))
        Assert.Empty(users.GetPermissions("Nobody"))
        ' Only project 7 "folder" entries for that user are removed. The module entry and the
        ' other user's Sales entry remain.
        clsDL.Users.RemoveProjectPermissions("7", "Ann O'Neil")
        Assert.Equal({"Stock", "Admin"}, users.GetPermissions("Ann O'Neil"))
        Assert.Equal({"Sales"}, users.GetPermissions("Bo"))

        Dim id = SQL.RecordReadToMv("Users", "UserName", "ann", "UserID")
        clsDL.Users.SetActive(id, 0)
        Assert.Equal("0", SQL.RecordReadToMv("Users", "UserID", id, "UserActive", ";", "long"))
        ' A non-numeric id throws nothing and changes nothing.
        clsDL.Users.SetActive("x", 1)
        Assert.Equal("0", SQL.RecordReadToMv("Users", "UserID", id, "UserActive", ";", "long"))

        ' Reset sets both the last login and the password expiry to the current time.
        clsDL.Users.Reset("ann")
        Dim row = SQL.RecordSeek("Users", "UserName", "ann").Tables(0).Rows(0)
        Assert.InRange(CDate(row("UserLastLogin")), Now.AddMinutes(-1), Now.AddMinutes(1))
        Assert.InRange(CDate(row("UserPasswordExpiry")), Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub
End Class
