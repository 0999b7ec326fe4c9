Imports System.Data
Imports System.Drawing
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports OfficeOpenXml
Imports OfficeOpenXml.ConditionalFormatting.Contracts
Imports SpreadsheetLight
Imports C = DocumentFormat.OpenXml.Drawing.Charts
Imports HAlign = DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues
Imports VAlign = DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues

''' <summary>MyExcel's workbooks (jobs X1-X10), read back from the saved .xlsx with EPPlus or OpenXml.</summary>
Public Class ExcelTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit runs each test on a new instance, so every test gets its own temp folder, created in
    ''' the constructor and deleted with its contents in Dispose.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "seldeto-excel-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>
    ''' Creates the workbook inside this test's folder and leaves it open for editing.
    ''' </summary>
    Private Function NewBook(name As String) As MyExcel
        Dim x As New MyExcel
        x.CreateWorkBook(Path.Combine(Dir, name))
        Return x
    End Function

    ''' <summary>
    ''' Saves first so the file on disk holds the current edits, then opens it with EPPlus; the
    ''' caller disposes the package.
    ''' </summary>
    Private Shared Function Saved(x As MyExcel) As ExcelPackage
        x.Save()
        Return New ExcelPackage(New FileInfo(x.FileName))
    End Function

    Private Shared Function Book(file As String) As ExcelPackage
        Return New ExcelPackage(New FileInfo(file))
    End Function

    <Fact>
    Public Sub WorkbookIsCreatedSavedReopenedAndSavedAs()
        Dim x = NewBook("life.xlsx")
        x.Title = "Report" : x.Creator = "Ann" : x.Description = "About" : x.ContentStatus = "Final"
        ' The document properties map onto the file as Creator to Author, Description to Comments
        ' and ContentStatus to Status.
        x.UpdateDocumentProperties()
        x.SetCellValue(1, 1, "hello")
        x.Save()
        x.CloseWorkBook()
        Assert.False(x.IsOpen)
        ' After CloseWorkBook the object refuses to save.
        Assert.Throws(Of Exception)(Sub() x.Save())

        Dim first = Path.Combine(Dir, "life.xlsx"), copy = Path.Combine(Dir, "copy.xlsx")
        x.OpenWorkBook(first)
        Assert.Equal("hello", x.GetCellValue("A1"))
        x.SetCellValue(2, 1, "more")
        File.WriteAllText(copy, "an older file")
        ' SaveAs overwrites the existing copy.xlsx and moves the workbook's target. The later Save
        ' writes A3 into the copy, so the first file keeps only A1.
        x.SaveAs(copy)
        x.SetCellValue(3, 1, "third")
        x.Save()
        Using p = Book(first)
            Assert.Equal("Report", p.Workbook.Properties.Title)
            Assert.Equal("Ann", p.Workbook.Properties.Author)
            Assert.Equal("About", p.Workbook.Properties.Comments)
            Assert.Equal("Final", p.Workbook.Properties.Status)
            Assert.Equal("hello", p.Workbook.Worksheets(1).Cells("A1").Value)
            Assert.Null(p.Workbook.Worksheets(1).Cells("A2").Value)
        End Using
        Using p = Book(copy)
            Assert.Equal("more", p.Workbook.Worksheets(1).Cells("A2").Value)
            Assert.Equal("third", p.Workbook.Worksheets(1).Cells("A3").Value)
        End Using
    End Sub

    <Fact>
    Public Sub TemplateIsCopiedToTheTargetWhichIsOpened()
        Dim t = NewBook("template.xlsx")
        t.SetCellValue(1, 1, "from template")
        t.Save()
        Dim x As New MyExcel
        ' Opening from a template throws while SourceTemplate and TargetFile are unset.
        Assert.Throws(Of Exception)(Sub() x.OpenWorkBookFromTemplate())
        x.SourceTemplate = t.FileName
        x.TargetFile = Path.Combine(Dir, "target.xlsx")
        File.WriteAllText(x.TargetFile, "stale")
        ' The template is copied over the stale target, which becomes the open workbook. Saves go
        ' to the target, so the template never gets A2.
        x.OpenWorkBookFromTemplate()
        x.SetCellValue(2, 1, "added")
        x.Save()
        Using p = Book(x.TargetFile)
            Assert.Equal("from template", p.Workbook.Worksheets(1).Cells("A1").Value)
            Assert.Equal("added", p.Workbook.Worksheets(1).Cells("A2").Value)
        End Using
        Using p = Book(t.FileName)
            Assert.Null(p.Workbook.Worksheets(1).Cells("A2").Value)
        End Using
    End Sub

    <Fact>
    Public Sub MembersRefuseAWorkbookThatIsNotOpen()
        Dim x As New MyExcel
        ' Each of these members checks for an open workbook and throws when there is none.
        Assert.Throws(Of Exception)(Sub() x.UpdateDocumentProperties())
        Assert.Throws(Of Exception)(Sub() x.AddWorkSheet("A"))
        Assert.Throws(Of Exception)(Sub() x.SetCellFormular(1, 1, "=1"))
        Assert.Throws(Of Exception)(Sub() x.SetMargins(MyExcel.MarginsEnum.Narrow))
        Assert.Throws(Of Exception)(Sub() x.InsertTable(New MyExcel.Table))
        Assert.Throws(Of Exception)(Sub() x.SetProgressDataBar("A1"))
        Assert.Throws(Of Exception)(Sub() x.SaveAs(Path.Combine(Dir, "none.xlsx")))
        ' These two swallow every error, the closed workbook included.
        x.SetBorderAroundCells(2, 2)
        x.SetCellAutoFit(2)
        ' SaveAs on a closed workbook leaves no file behind.
        Assert.False(File.Exists(Path.Combine(Dir, "none.xlsx")))
    End Sub

    ' Runs in the web request: streams a workbook and keeps a copy of what the response carried.
    Public Shared Sub ViewWorkbook()
        Dim x As New MyExcel
        ' Given a "~/" path, the test expects nothing to remain at the mapped location after View.
        x.CreateWorkBook("~/view.xlsx")
        x.SetCellValue(1, 1, "streamed")
        Dim response = HttpContext.Current.Response
        ' Wraps the response's existing filter so the bytes sent also land in streamed.xlsx, where
        ' the test can open them.
        response.Filter = New CopyFilter(response.Filter, HttpContext.Current.Server.MapPath("~/streamed.xlsx"))
        Try
            x.View("")
        Catch ex As Threading.ThreadAbortException
            ' The catch expects View to abort the request thread when it ends the response.
            ' ResetAbort cancels the abort so the handler returns and the host can finish.
            Threading.Thread.ResetAbort()
        End Try
    End Sub

    <Fact>
    Public Sub ViewStreamsTheWorkbookIntoTheResponse()
        Dim body = WebHost.Run(AddressOf ViewWorkbook)
        ' "PK" is the zip signature, so the body is the workbook package itself.
        Assert.StartsWith("PK", body)
        Assert.Contains("Content-Type: application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", WebHost.Headers)
        Assert.Contains("attachment; filename=view.xlsx", WebHost.Headers)
        Assert.False(File.Exists(Path.Combine(WebHost.Folder, "view.xlsx")))
        Using p = Book(Path.Combine(WebHost.Folder, "streamed.xlsx"))
            Assert.Equal("streamed", p.Workbook.Worksheets(1).Cells("A1").Value)
        End Using
    End Sub

    <Fact>
    Public Sub CellValuesAreWrittenByTypeRowColumnAndReference()
        Dim x = NewBook("values.xlsx")
        x.SetCellValue(1, 1, "text")
        ' Numbers keep the leading numeric part: "12.5kg" is stored as 12.5, and GetCellValue
        ' returns "12.5" before saving.
        x.SetCellValue(1, 2, "12.5kg", MyExcel.ValueTypes.Numbers)
        ' Dates are stored as the OLE automation serial number of the day.
        x.SetCellValue(1, 3, "2024-03-01", MyExcel.ValueTypes.Dates)
        x.SetCellValue(1, 4, "TRUE", MyExcel.ValueTypes.IsBoolean)
        ' SetValue stores "1,234" as 1, because reading stops at the comma. It also leaves General
        ' alignment, where SetCellValue sets top and left.
        x.SetValue(2, 1, "1,234", MyExcel.ValueTypes.Numbers)
        ' A value starting with "=" becomes a formula, saved without the "=".
        x.SetCellValueByReference("B2", "=A2*2")
        x.SetCellValueByReference("C2", "false", MyExcel.ValueTypes.IsBoolean, VAlign.Bottom, HAlign.Right)
        x.AddDate(2, 4, "2024-03-02")
        x.AddDate("E2", "2024-03-03")
        x.SetCellFormular(3, 1, "=SUM(A1:A2)")
        ' Text without a leading "=" is stored as a plain value, even through SetCellFormular.
        x.SetCellFormular("B3", "plain")
        ' Writes down column 1 from row 4, converting mixed argument types to numbers: A4=1, A5=2,
        ' A6=3.5.
        x.AddColumn(4, 1, MyExcel.ValueTypes.Numbers, 1, "2", 3.5)
        ' Writes across row 7 from column 2 with bold text, yellow fill, thin borders and centred
        ' alignment.
        x.AddRow(7, 2, MyExcel.ValueTypes.Strings, True, Color.Yellow, HAlign.Center, "a", "b")
        Dim dt As New DataTable
        dt.Columns.Add("Name")
        dt.Columns.Add("N", GetType(Integer))
        dt.Rows.Add("x", 5)
        ' With headers, the column names fill row 9 and the data starts at row 10. The False
        ' overload writes only the data, starting at D9.
        x.WorkSheetFromDataTable(dt, 9, 1)
        x.WorkSheetFromDataTable(dt, "D9", False)
        Assert.Equal("12.5", x.GetCellValue(1, 2))
        Assert.Equal("TRUE", x.GetCellValue("D1"))
        Using p = Saved(x)
            Dim ws = p.Workbook.Worksheets(1)
            Assert.Equal("text", ws.Cells("A1").Value)
            Assert.Equal(Style.ExcelVerticalAlignment.Top, ws.Cells("A1").Style.VerticalAlignment)
            Assert.Equal(Style.ExcelHorizontalAlignment.Left, ws.Cells("A1").Style.HorizontalAlignment)
            Assert.Equal(12.5, ws.Cells("B1").Value)
            Assert.Equal(New Date(2024, 3, 1).ToOADate(), ws.Cells("C1").Value)
            Assert.Equal(True, ws.Cells("D1").Value)
            Assert.Equal(1.0, ws.Cells("A2").Value)
            Assert.Equal(Style.ExcelHorizontalAlignment.General, ws.Cells("A2").Style.HorizontalAlignment)
            Assert.Equal("A2*2", ws.Cells("B2").Formula)
            Assert.Equal(False, ws.Cells("C2").Value)
            Assert.Equal(Style.ExcelHorizontalAlignment.Right, ws.Cells("C2").Style.HorizontalAlignment)
            Assert.Equal(New Date(2024, 3, 2).ToOADate(), ws.Cells("D2").Value)
            Assert.Equal(New Date(2024, 3, 3).ToOADate(), ws.Cells("E2").Value)
            Assert.Equal("SUM(A1:A2)", ws.Cells("A3").Formula)
            Assert.Equal("plain", ws.Cells("B3").Value)
            Assert.Equal({1.0, 2.0, 3.5}, {ws.Cells("A4").Value, ws.Cells("A5").Value, ws.Cells("A6").Value})
            Assert.Equal({"a", "b"}, {ws.Cells("B7").Value, ws.Cells("C7").Value})
            Dim st = ws.Cells("C7").Style
            Assert.True(st.Font.Bold)
            Assert.Equal("FFFFFF00", st.Fill.BackgroundColor.Rgb)
            Assert.Equal(Style.ExcelBorderStyle.Thin, st.Border.Left.Style)
            Assert.Equal(Style.ExcelHorizontalAlignment.Center, st.HorizontalAlignment)
            Assert.Equal({"Name", "N", "x", 5.0}, {ws.Cells("A9").Value, ws.Cells("B9").Value, ws.Cells("A10").Value, ws.Cells("B10").Value})
            Assert.Equal({"x", 5.0}, {ws.Cells("D9").Value, ws.Cells("E9").Value})
        End Using
    End Sub

    <Fact>
    Public Sub ValueRulesForUnknownBooleansEmptyDatesAndUnreadableText()
        Dim x = NewBook("rules.xlsx")
        x.SetCellValue(1, 1, "old")
        ' An unrecognised boolean text leaves the cell unchanged.
        x.SetCellValue(1, 1, "maybe", MyExcel.ValueTypes.IsBoolean)
        Assert.Equal("old", x.GetCellValue(1, 1))
        ' An empty date is stored as empty, unlike the unparseable date below, which throws.
        x.SetCellValue(1, 2, "", MyExcel.ValueTypes.Dates)
        Assert.Equal("", x.GetCellValue(1, 2))
        ' Unreadable numeric text becomes 0.
        x.SetValue(1, 3, "abc", MyExcel.ValueTypes.Numbers)
        Assert.Equal("0", x.GetCellValue(1, 3))
        ' A leading apostrophe keeps text that starts with "=" from becoming a formula, and the
        ' apostrophe itself is not stored.
        x.SetCellValueByReference("D1", "'=not a formula")
        Assert.Equal("=not a formula", x.GetCellValue("D1"))
        Assert.Throws(Of InvalidCastException)(Sub() x.SetCellValue(1, 4, "no date", MyExcel.ValueTypes.Dates))
        ' AddDate rejects an empty string, though SetCellValue with Dates accepts one.
        Assert.Throws(Of InvalidCastException)(Sub() x.AddDate(1, 5, ""))
    End Sub

    <Fact>
    Public Sub SheetsRowsAndColumnsAreArranged()
        Dim x = NewBook("sheets.xlsx")
        ' The new sheet becomes the one being edited, so "top" lands in Data!A1 and is carried to
        ' Copy with the sheet.
        x.AddWorkSheet("Data")
        x.SetCellValue(1, 1, "top")
        x.CopyWorkSheet("Data", "Copy")
        x.RenameWorkSheet("Sheet1", "First")
        ' Moving Copy to position 1 and later deleting Gone leaves the order Copy, First, Data.
        x.MoveWorkSheet("Copy", 1)
        x.AddWorkSheet("Gone")
        x.SelectWorkSheet("First")
        x.DeleteWorkSheet("Gone")
        x.SetTabColor("Data", Color.Red)
        For r As Integer = 1 To 5
            x.SetCellValue(r, 2, "r" & r)
        Next
        ' Trace on Data: top is in A1, r1 to r5 are in B1 to B5, and the long text is in A30.
        ' Inserting two rows at 2 pushes r2 to r5 down to B4 to B7, and deleting row 4 removes r2.
        ' Inserting two columns at 1 and then deleting column 2 leaves top in B1, r1, r3, r4 and
        ' r5 in C1, C4, C5 and C6, and the long text in B30.
        x.SetCellValue(30, 1, "a text much wider than the column")
        x.InsertRows(2, 2)
        x.DeleteRows(4)
        x.InsertColumns(1, 2)
        x.DeleteColumns(2)
        x.HideRow(2)
        x.HideColumn(5)
        x.HideColumn(6)
        x.ShowColumn(6)
        x.CopyAndPasteRow(1, 10)
        x.CutAndPasteRows(4, 5, 12)
        x.CopyAndPasteColumn(2, 8)
        x.CutAndPasteColumn(3, 9)
        x.MergeCells("A20", "B21")
        x.MergeCells("D20", "E20")
        ' The False form undoes the D20:E20 merge, leaving only A20:B21.
        x.MergeCells("D20", "E20", False)
        x.SetColumnWidth("D", 20)
        x.SetColumnWidth(5, 6, 15)
        x.SetRowHeight(3, 30)
        x.SetRowHeight(7, 8, 25)
        ' Column B now holds the long text moved from A30, so autofit widens it past 20.
        x.SetCellAutoFit(2)
        Using p = Saved(x)
            Dim names = p.Workbook.Worksheets.Select(Function(w) w.Name).ToArray()
            Assert.Equal({"Copy", "First", "Data"}, names)
            Assert.Equal("top", p.Workbook.Worksheets("Copy").Cells("A1").Value)
            Dim ws = p.Workbook.Worksheets("Data")
            Assert.Equal(Color.Red.ToArgb(), ws.TabColor.ToArgb())
            Assert.Equal("top", ws.Cells("B1").Value)
            Assert.Null(ws.Cells("C1").Value)
            Assert.Equal("r1", ws.Cells("I1").Value)
            Assert.Equal({Nothing, "r5", "r3", "r4"}, {ws.Cells("I4").Value, ws.Cells("I6").Value, ws.Cells("I12").Value, ws.Cells("I13").Value})
            Assert.Equal({"top", "top", "top"}, {ws.Cells("B10").Value, ws.Cells("H1").Value, ws.Cells("H10").Value})
            Assert.True(ws.Row(2).Hidden)
            Assert.True(ws.Column(5).Hidden)
            Assert.False(ws.Column(6).Hidden)
            Assert.Equal({"A20:B21"}, ws.MergedCells.Where(Function(m) m IsNot Nothing).ToArray())
            Assert.Equal(20, ws.Column(4).Width, 1)
            Assert.Equal(15, ws.Column(6).Width, 1)
            Assert.Equal({30.0, 25.0, 25.0}, {ws.Row(3).Height, ws.Row(7).Height, ws.Row(8).Height})
            Assert.True(ws.Column(2).Width > 20)
        End Using
    End Sub

    <Fact>
    Public Sub CellAndColumnFormatsAreApplied()
        Dim x = NewBook("format.xlsx")
        ' The format and right alignment set on columns 2 to 3 apply to B1, even though its value
        ' is written afterwards.
        x.SetColumnFormatAlignment("#,##0.00", HAlign.Right, 2, 3)
        x.SetValue(1, 2, "1234.5", MyExcel.ValueTypes.Numbers)
        x.SetCellValue(2, 1, "font")
        ' The arguments after the size set bold, italic, colour, strike and underline, all
        ' asserted on A2.
        x.SetCellFont(2, 1, "Arial", 14, True, True, KnownColor.Red, True, True)
        x.SetCellValue(3, 1, "plain")
        ' With only a reference, the font is reset to Tahoma 8, not bold and not underlined.
        x.SetCellFont("A3")
        x.SetCellBold("A4", True)
        x.SetCellBackColor("A4", Color.Yellow)
        x.SetCellAlignment("A5", VAlign.Center, HAlign.Center)
        x.SetCellWrapping("A6")
        x.SetCellShrinkToFit(7, 1)
        x.SetCellFormat(8, 1, "0.0%")
        x.SetColumnFormat("0.000", 4)
        x.SetCellStyle("A9", SLNamedCellStyleValues.Good)
        x.SetCellValue(10, 1, "u")
        x.UnderlineCell(10, 1)
        ' Columns are given as the text "5-6"; the test checks column 6.
        x.SetColumnVerticalAlignment("5-6", VAlign.Center)
        ' D1 is written after column 4 got "0.000", and it takes that format.
        x.SetValue(1, 4, "2", MyExcel.ValueTypes.Numbers)
        Using p = Saved(x)
            Dim ws = p.Workbook.Worksheets(1)
            Assert.Equal("#,##0.00", ws.Cells("B1").Style.Numberformat.Format)
            Assert.Equal(Style.ExcelHorizontalAlignment.Right, ws.Cells("B1").Style.HorizontalAlignment)
            Assert.Equal("#,##0.00", ws.Column(3).Style.Numberformat.Format)
            Dim f = ws.Cells("A2").Style.Font
            Assert.Equal({"Arial", "14", "True", "True", "True", "True", "FFFF0000"}, {f.Name, f.Size.ToString(), f.Bold.ToString(), f.Italic.ToString(), f.Strike.ToString(), f.UnderLine.ToString(), f.Color.Rgb})
            f = ws.Cells("A3").Style.Font
            Assert.Equal({"Tahoma", "8", "False", "False"}, {f.Name, f.Size.ToString(), f.Bold.ToString(), f.UnderLine.ToString()})
            Assert.True(ws.Cells("A4").Style.Font.Bold)
            Assert.Equal("FFFFFF00", ws.Cells("A4").Style.Fill.BackgroundColor.Rgb)
            Assert.Equal(Style.ExcelVerticalAlignment.Center, ws.Cells("A5").Style.VerticalAlignment)
            Assert.True(ws.Cells("A6").Style.WrapText)
            Assert.True(ws.Cells("A7").Style.ShrinkToFit)
            Assert.Equal("0.0%", ws.Cells("A8").Style.Numberformat.Format)
            Assert.Equal("0.000", ws.Cells("D1").Style.Numberformat.Format)
            Assert.Equal("FFC6EFCE", ws.Cells("A9").Style.Fill.BackgroundColor.Rgb)
            Assert.True(ws.Cells("A10").Style.Font.UnderLine)
            Assert.Equal(Style.ExcelVerticalAlignment.Center, ws.Column(6).Style.VerticalAlignment)
        End Using
    End Sub

    <Fact>
    Public Sub CommentsPicturesAndNamesAreStored()
        Dim png = Path.Combine(Dir, "dot.png")
        Using b As New Bitmap(8, 8)
            b.Save(png, Imaging.ImageFormat.Png)
        End Using
        Dim x = NewBook("notes.xlsx")
        ' With a title, the comment text is the title, a line feed, then the body, and the title
        ' run is bold. An empty title leaves only the body.
        x.SetCellComment("A1", "Ann", "Title", "Body")
        x.SetCellComment(2, 1, "Bob", "", "Only body")
        x.SetCellComment("A3", "plain")
        x.SetCellComment(4, 1, "plain 4")
        x.SetCellPicture(png, 1, 2)
        ' A fractional row places the picture partway down. The .5 becomes a row offset of 95250
        ' EMU, which is 7.5 points at 12700 EMU per point, half of a 15-point row.
        x.SetCellImage(png, 3.5, 2)
        x.InsertPicture(5, 3, png)
        x.SetBackgroupPicture(png)
        ' Lower-case references are stored as absolute ones, such as Sheet1!$A$1:$C$10.
        x.SetRangeName("Block", "Sheet1", "a1", "c10")
        x.SetCellName("One", "Sheet1", "b2")
        ' Writes the defined name as the cell's formula.
        x.SetCellValueAsToRangeName(6, 1, "One")
        Using p = Saved(x)
            Dim ws = p.Workbook.Worksheets(1)
            Dim cm = ws.Comments(New ExcelCellAddress("A1"))
            Assert.Equal("Ann", cm.Author)
            Assert.Equal("Title" & vbLf & "Body", cm.Text)
            Assert.True(cm.RichText(0).Bold)
            Assert.Equal("Only body", ws.Comments(New ExcelCellAddress("A2")).Text)
            Assert.Equal("plain 4", ws.Comments(New ExcelCellAddress("A4")).Text)
            Assert.Equal(4, ws.Comments.Count)
            Dim at = ws.Drawings.Cast(Of Drawing.ExcelDrawing).Select(Function(d) d.From.Row & "," & d.From.Column & "," & d.From.RowOff).ToArray()
            Assert.Equal({"1,2,0", "3,2,95250", "5,3,0"}, at)
            Assert.NotNull(ws.BackgroundImage.Image)
            Assert.Equal("One", ws.Cells("A6").Formula)
        End Using
        Using doc = SpreadsheetDocument.Open(x.FileName, False)
            Dim names = doc.WorkbookPart.Workbook.DefinedNames.Cast(Of DocumentFormat.OpenXml.Spreadsheet.DefinedName).ToDictionary(Function(n) n.Name.Value, Function(n) n.Text)
            Assert.Equal("Sheet1!$A$1:$C$10", names("Block"))
            Assert.Equal("Sheet1!$B$2", names("One"))
            ' Comments without an author still name one, as the schema requires.
            Assert.Empty(New DocumentFormat.OpenXml.Validation.OpenXmlValidator().Validate(doc))
        End Using
        ' After the background picture is removed, the next save has none.
        x.RemoveBackgroupPicture()
        Using p = Saved(x)
            Assert.Null(p.Workbook.Worksheets(1).BackgroundImage.Image)
        End Using
    End Sub

    <Fact>
    Public Sub TableGetsStyleTotalsBandingAndSort()
        Dim x = NewBook("table.xlsx")
        x.AddRow(1, 1, MyExcel.ValueTypes.Strings, True, Color.White, HAlign.Left, "Name", "Qty", "Price")
        x.AddColumn(2, 1, MyExcel.ValueTypes.Strings, "a", "b", "c")
        x.AddColumn(2, 2, MyExcel.ValueTypes.Numbers, 5, 9, 7)
        x.AddColumn(2, 3, MyExcel.ValueTypes.Numbers, 1.5, 2.5, 3.5)
        ' ColumnsToAverage has a leading space and still selects column 3. With totals on, the
        ' A1:C4 range grows by one row to A1:C5, and the first column gets the label "Totals".
        Dim t As New MyExcel.Table With {.StartCellReference = "A1", .EndCellReference = "C4", .StyleType = SLTableStyleTypeValues.Medium2,
            .HasTotals = True, .ColumnsToSum = "2", .ColumnsToAverage = " 3", .BandColumns = False, .StyleLastColumn = False, .SortBy = 2, .SortAscending = False}
        ' Sorting descending on column 2 orders Qty as 9, 7, 5, so the names read b, c, a. Whole
        ' rows move together, so C2 holds b's price, 2.5.
        x.InsertTable(t)
        Using p = Saved(x)
            Dim ws = p.Workbook.Worksheets(1)
            Dim tbl = ws.Tables(0)
            Assert.Equal("A1:C5", tbl.Address.Address)
            Assert.Equal("TableStyleMedium2", tbl.StyleName)
            Assert.True(tbl.ShowTotal)
            Assert.Equal("Totals", tbl.Columns(0).TotalsRowLabel)
            Assert.Equal(Table.RowFunctions.Sum, tbl.Columns(1).TotalsRowFunction)
            Assert.Equal(Table.RowFunctions.Average, tbl.Columns(2).TotalsRowFunction)
            Assert.Equal(Table.RowFunctions.None, tbl.Columns(0).TotalsRowFunction)
            Assert.Equal({False, True, True, False}, {tbl.ShowColumnStripes, tbl.ShowRowStripes, tbl.ShowFirstColumn, tbl.ShowLastColumn})
            Assert.Equal({"b", "c", "a"}, {ws.Cells("A2").Value, ws.Cells("A3").Value, ws.Cells("A4").Value})
            Assert.Equal(2.5, ws.Cells("C2").Value)
            ' Function number 109 is the SUBTOTAL sum that skips hidden rows.
            Assert.Contains("SUBTOTAL(109", ws.Cells("B5").Formula)
        End Using
    End Sub

    <Fact>
    Public Sub ProgressDataBarRunsFromZeroToOne()
        Dim x = NewBook("bar.xlsx")
        x.DataBarColor = Color.Green
        ' A single reference makes a one-cell range, and both data bars take DataBarColor.
        x.SetProgressDataBar("B2")
        x.SetProgressDataBar("C2", "C5")
        Using p = Saved(x)
            Dim cf = p.Workbook.Worksheets(1).ConditionalFormatting
            Assert.Equal({"B2", "C2:C5"}, cf.Select(Function(c) c.Address.Address).ToArray())
            Dim bar = DirectCast(cf(1), IExcelConditionalFormattingDataBarGroup)
            ' The bar's scale runs from 0 to 1.
            Assert.Equal({0.0, 1.0}, {bar.LowValue.Value, bar.HighValue.Value})
            Assert.Equal(Color.Green.ToArgb(), bar.Color.ToArgb())
        End Using
    End Sub

    ''' <summary>
    ''' A header row plus three months of two series; the chart range covers rows 1 to 4 and columns
    ''' 1 to 3, which is A1:C4.
    ''' </summary>
    Private Function ChartBook(name As String) As MyExcel
        Dim x = NewBook(name)
        x.AddRow(1, 1, MyExcel.ValueTypes.Strings, True, Color.White, HAlign.Left, "Month", "North", "South")
        x.AddColumn(2, 1, MyExcel.ValueTypes.Strings, "Jan", "Feb", "Mar")
        x.AddColumn(2, 2, MyExcel.ValueTypes.Numbers, 3, 4, 5)
        x.AddColumn(2, 3, MyExcel.ValueTypes.Numbers, 6, 7, 8)
        x.SetChartRange(1, 4, 1, 3)
        Return x
    End Function

    ''' <summary>
    ''' The chart space is cloned so it stays readable after the document is disposed.
    ''' </summary>
    Private Shared Function ChartOf(file As String) As C.ChartSpace
        Using doc = SpreadsheetDocument.Open(file, False)
            Return DirectCast(doc.WorkbookPart.WorksheetParts.First().DrawingsPart.ChartParts.First().ChartSpace.CloneNode(True), C.ChartSpace)
        End Using
    End Function

    <Fact>
    Public Sub ChartIsRenderedWithTitlesLabelsAndPointColours()
        Dim x = ChartBook("chart.xlsx")
        x.SetChartType(MyExcel.ChartTypeEnum.ClusteredColumn)
        x.SetChartTitle("Sales")
        x.SetChartAxisTitles("Month", "Amount")
        x.ChartTextAxisRotate = True
        x.ChartShowValues = True
        x.ChartTotalDataSeries = 2
        x.SetChartDataPointColor(1, 2, Color.Red)
        x.SetChartPlacement(6, 3)
        x.ChartRender()
        x.Save()
        Dim cs = ChartOf(x.FileName)
        Dim chart = cs.GetFirstChild(Of C.Chart)()
        Assert.Equal("Sales", chart.Title.InnerText)
        ' No legend is expected with two series.
        Assert.Null(chart.Legend)
        Dim plot = chart.PlotArea
        Assert.Equal("Month", plot.GetFirstChild(Of C.CategoryAxis)().Title.InnerText)
        Assert.Equal("Amount", plot.GetFirstChild(Of C.ValueAxis)().Title.InnerText)
        ' DrawingML angles are in 60000ths of a degree, so -5400000 means the text is turned -90
        ' degrees.
        Assert.Equal(-5400000, plot.GetFirstChild(Of C.CategoryAxis)().TextProperties.BodyProperties.Rotation.Value)
        Dim series = plot.Descendants(Of C.BarChartSeries)().ToList()
        Assert.Equal({"'Sheet1'!$B$1", "'Sheet1'!$C$1"}, series.Select(Function(s) s.SeriesText.StringReference.Formula.Text).ToArray())
        Assert.All(series, Sub(s) Assert.True(s.GetFirstChild(Of C.DataLabels)().GetFirstChild(Of C.ShowValue)().Val.Value))
        ' Arguments 1, 2 map to the first series' data point with zero-based index 1.
        Dim dp = series(0).GetFirstChild(Of C.DataPoint)()
        Assert.Equal(1UI, dp.Index.Val.Value)
        Assert.Equal("FF0000", dp.Descendants(Of DocumentFormat.OpenXml.Drawing.RgbColorModelHex)().First().Val.Value)
        Using p = Book(x.FileName)
            Dim d = p.Workbook.Worksheets(1).Drawings(0)
            ' The anchor is zero-based, so placement 6, 3 shows as row 5, column 2.
            Assert.Equal({5, 2}, {d.From.Row, d.From.Column})
        End Using
    End Sub

    <Theory>
    <InlineData(MyExcel.ChartTypeEnum.Area, "areaChart")>
    <InlineData(MyExcel.ChartTypeEnum.StackedAreaMax3D, "area3DChart")>
    <InlineData(MyExcel.ChartTypeEnum.Radar, "radarChart")>
    <InlineData(MyExcel.ChartTypeEnum.Scatter, "scatterChart")>
    <InlineData(MyExcel.ChartTypeEnum.Pie3D, "pie3DChart")>
    <InlineData(MyExcel.ChartTypeEnum.OfPie, "ofPieChart")>
    <InlineData(MyExcel.ChartTypeEnum.Doughnut, "doughnutChart")>
    <InlineData(MyExcel.ChartTypeEnum.Bar, "barChart bar")>
    <InlineData(MyExcel.ChartTypeEnum.StackedHorizontalConeMax, "bar3DChart bar")>
    <InlineData(MyExcel.ChartTypeEnum.Surface, "surfaceChart")>
    <InlineData(MyExcel.ChartTypeEnum.WireframeSurface3D, "surface3DChart")>
    <InlineData(MyExcel.ChartTypeEnum.Bubble3D, "bubbleChart")>
    <InlineData(MyExcel.ChartTypeEnum.Column3D, "bar3DChart col")>
    <InlineData(MyExcel.ChartTypeEnum.StackedCylinderMax, "bar3DChart col")>
    <InlineData(MyExcel.ChartTypeEnum.StackedLineWithMarkersMax, "lineChart")>
    <InlineData(MyExcel.ChartTypeEnum.Line3D, "line3DChart")>
    <InlineData(MyExcel.ChartTypeEnum.Stock, "barChart col")>
    Public Sub ChartTypeOfEachFamilyIsWritten(type As MyExcel.ChartTypeEnum, expected As String)
        Dim x = ChartBook("family.xlsx")
        x.SetChartType(type)
        x.ChartShowCategoryName = True
        x.ChartRender()
        x.Save()
        ' The second child of the plot area is taken as the chart group. Its name plus any bar
        ' direction, lower-cased, is compared, so Bar gives "barChart bar" and Stock gives
        ' "barChart col".
        Dim group = ChartOf(x.FileName).GetFirstChild(Of C.Chart)().PlotArea.ChildElements(1)
        Dim dir = group.GetFirstChild(Of C.BarDirection)()
        Assert.Equal(expected, (group.LocalName & " " & If(dir Is Nothing, "", dir.Val.ToString().ToLower())).Trim())
        ' The types whose names end in Max are 100% stacked.
        If type.ToString().Contains("Max") Then Assert.Contains("grouping val=""percentStacked""", group.OuterXml)
        Using doc = SpreadsheetDocument.Open(x.FileName, False)
            ' Every chart family must produce a package that the Open XML validator accepts.
            Assert.Empty(New DocumentFormat.OpenXml.Validation.OpenXmlValidator().Validate(doc))
        End Using
    End Sub

    <Fact>
    Public Sub PageSetupKeepsWhatEachCallDoesNotChange()
        Dim x = NewBook("page.xlsx")
        x.SetCellValue(1, 1, "p")
        x.SetPaperSize(SLPaperSizeValues.A3Paper)
        x.SetMargins(MyExcel.MarginsEnum.Custom, 0.5, 0.6, 0.7, 0.8)
        ' With no arguments the orientation becomes landscape, while the paper size, margins and
        ' scale set around it stay.
        x.SetOrientation()
        x.SetScale(75)
        ' A break before row 10 and column 3 is stored on row 9 and column 2.
        x.InsertPageBreak(10, 3)
        ' Only B2 gets the border; C3 stays without one.
        x.SetBorderAroundCells(2, 2)
        Using p = Saved(x)
            Dim ws = p.Workbook.Worksheets(1)
            Dim pr = ws.PrinterSettings
            Assert.Equal({0.5D, 0.6D, 0.7D, 0.8D}, {pr.TopMargin, pr.BottomMargin, pr.LeftMargin, pr.RightMargin})
            Assert.Equal(ePaperSize.A3, pr.PaperSize)
            Assert.Equal(eOrientation.Landscape, pr.Orientation)
            Assert.Equal(75, pr.Scale)
            Assert.True(ws.Row(9).PageBreak)
            Assert.True(ws.Column(2).PageBreak)
            Assert.Equal(Style.ExcelBorderStyle.Thin, ws.Cells("B2").Style.Border.Bottom.Style)
            Assert.Equal(Style.ExcelBorderStyle.None, ws.Cells("C3").Style.Border.Bottom.Style)
        End Using
        x.SetHeaderFooterOrientation("Head", "Foot")
        ' After SetHeaderFooterOrientation, the page settings report A4 rather than the A3 set
        ' earlier.
        Assert.Equal(SLPaperSizeValues.A4Paper, x.PageSettingsOfSheet("Sheet1").PaperSize)
        ' Wide margins ignore the values passed; the left margin is expected to be 1.
        x.SetMargins(MyExcel.MarginsEnum.Wide, 9, 9, 9, 9)
        Using p = Saved(x)
            Dim ws = p.Workbook.Worksheets(1)
            Assert.Equal("Head", ws.HeaderFooter.OddHeader.CenteredText)
            ' &P and &N are the current page and page count codes, appended to the footer text.
            Assert.Equal("Foot Page &P of &N", ws.HeaderFooter.OddFooter.CenteredText)
            ' The sheet is fitted to one page wide and one page tall.
            Assert.True(ws.PrinterSettings.FitToPage)
            Assert.Equal({1, 1}, {ws.PrinterSettings.FitToWidth, ws.PrinterSettings.FitToHeight})
            Assert.Equal(1D, ws.PrinterSettings.LeftMargin)
        End Using
    End Sub
End Class

''' <summary>A response filter that also writes what passes through it to a file.</summary>
Public Class CopyFilter
    Inherits Stream
    ''' <summary>
    ''' Inner is the response's previous filter, and Copy is the file that mirrors what passes
    ''' through it.
    ''' </summary>
    Private ReadOnly Inner As Stream, Copy As FileStream

    Public Sub New(inner As Stream, file As String)
        Me.Inner = inner
        Copy = IO.File.Create(file)
    End Sub
    ''' <summary>
    ''' Each chunk goes to the response first, then to the file. The file is flushed at once, so it
    ''' holds every byte written so far.
    ''' </summary>
    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        Inner.Write(buffer, offset, count)
        Copy.Write(buffer, offset, count)
        Copy.Flush()
    End Sub
    Public Overrides Sub Flush()
        Inner.Flush()
    End Sub
    ''' <summary>
    ''' Closes the file before the wrapped stream.
    ''' </summary>
    Public Overrides Sub Close()
        Copy.Close()
        Inner.Close()
    End Sub
    ''' <summary>
    ''' The stream is write-only: reading, seeking and setting the length throw
    ''' NotSupportedException, and Length reports 0.
    ''' </summary>
    Public Overrides ReadOnly Property CanRead As Boolean = False
    Public Overrides ReadOnly Property CanSeek As Boolean = False
    Public Overrides ReadOnly Property CanWrite As Boolean = True
    Public Overrides ReadOnly Property Length As Long = 0
    Public Overrides Property Position As Long
    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub
End Class
