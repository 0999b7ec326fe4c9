Imports System.IO
Imports OfficeOpenXml

Public Class DashboardTests
    ''' <summary>Inside a request: a SQL Server Compact table of projects, icons under ~/images, then the report.</summary>
    Public Shared Sub PrintReport()
        Dim site As String = HttpContext.Current.Server.MapPath("~/")
        Directory.CreateDirectory(Path.Combine(site, "Files"))
        Directory.CreateDirectory(Path.Combine(site, "images"))
        For Each icon In {"red", "green"}
            Using bmp As New System.Drawing.Bitmap(8, 8)
                bmp.Save(Path.Combine(site, "images", icon & ".gif"), System.Drawing.Imaging.ImageFormat.Gif)
            End Using
        Next
        SQLCompact.DatabaseCreate(Path.Combine(site, "dash.sdf"), "pw1")
        SQLCompact.OpenConnection(Path.Combine(site, "dash.sdf"), "admin", "pw1")
        SQLCompact.RunQuery("CREATE TABLE Projects (ProjectName nvarchar(100), CategoryImage nvarchar(20), Budget float, StartDate datetime)", False)
        SQLCompact.RunQuery("INSERT INTO Projects VALUES ('Bridge', 'red', 1234.5, '2026-03-01')", False)
        SQLCompact.RunQuery("INSERT INTO Projects VALUES ('Road', 'green', 99, NULL)", False)

        Dim board As New MyDashboard
        board.Reset()
        board.Title = "Projects: All"
        board.TableName = "Projects"
        board.OrderBy = "ProjectName"
        board.AddImageText("CategoryImage", "ProjectName", "Project", "{0}", FineUI.TextAlign.Left)
        board.AddColumn("Budget", "Budget", "{0:#,##0.00}", FineUI.TextAlign.Right)
        board.AddColumn("StartDate", "Start", "{0:dd/MM/yyyy}", FineUI.TextAlign.Center)
        board.BuildSelectCommand()
        board.PrintToExcel()
        HttpContext.Current.Response.Write(board.SelectCommand & "|" & clsDL.ReadSetting("file"))
    End Sub

    <Fact(Skip:="waits for the stand-ins")>
    Public Sub PrintToExcelWritesTheWorkbookPdfAndImage()
        Dim result() As String = Split(WebHost.Run(AddressOf PrintReport), "|")
        Assert.Equal("select [CategoryImage],[ProjectName],[Budget],[StartDate] from [Projects] order by ProjectName", result(0))
        Assert.Equal("~/Files/Projects All.xlsx.pdf", result(1))
        Dim xlsx As String = Path.Combine(WebHost.Folder, "Files", "Projects All.xlsx")
        Assert.True(File.Exists(xlsx & ".pdf"))
        Assert.True(File.Exists(xlsx & ".pdf.png"))
        Using pkg As New ExcelPackage(New FileInfo(xlsx))
            Dim ws = pkg.Workbook.Worksheets(1)
            Assert.Equal("Project", ws.Cells(1, 1).Text)
            Assert.Equal("Start", ws.Cells(1, 3).Text)
            Assert.Equal("    Bridge", ws.Cells(2, 1).Value)
            Assert.Equal(1234.5, CDbl(ws.Cells(2, 2).Value))
            Assert.Equal("#,##0.00", ws.Cells(2, 2).Style.Numberformat.Format)
            Assert.Equal(OfficeOpenXml.Style.ExcelHorizontalAlignment.Right, ws.Cells(2, 2).Style.HorizontalAlignment)
            Assert.Equal(New Date(2026, 3, 1), ws.Cells(2, 3).GetValue(Of Date))
            Assert.Equal(Today, ws.Cells(3, 3).GetValue(Of Date))
            Assert.Equal(2, ws.Drawings.Count)
            Assert.Equal(OfficeOpenXml.eOrientation.Landscape, ws.PrinterSettings.Orientation)
            Assert.Equal(OfficeOpenXml.ePaperSize.A3, ws.PrinterSettings.PaperSize)
        End Using
    End Sub

    <Fact>
    Public Sub BuildSelectCommandQuotesNamesAndTakesTop200()
        Dim board As New MyDashboard
        board.Reset()
        board.TableName = "odd]name"
        board.Top200 = True
        board.Filter = "a > 1"
        board.AddTextImage("Budget", "BudgetImage")
        board.AddColumn("x]y")
        board.BuildSelectCommand()
        Assert.Equal("select TOP 200 [Budget],[BudgetImage],[x]]y] from [odd]]name] where a > 1", board.SelectCommand)
        Assert.Equal("Budget;x]y", board.ColumnNames.ToString)
        Assert.Equal("None;None", board.ColumnAlignment.ToString)
    End Sub
End Class
