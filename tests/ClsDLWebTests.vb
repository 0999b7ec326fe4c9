Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>D12: clsDL.HTMLTable built and rendered inside an ASP.NET request.</summary>
Public Class ClsDLWebTests

    ''' <summary>
    ''' Renders the table's markup into a string and writes it to the current response, so the text
    ''' the test host returns is the table HTML.
    ''' </summary>
    Private Shared Sub RenderTable(ByVal tbl As Table)
        Dim sw As New StringWriter
        tbl.RenderControl(New HtmlTextWriter(sw))
        HttpContext.Current.Response.Write(sw.ToString)
    End Sub

    ''' <summary>
    ''' The HTMLTable settings used here are shared members, set after Reset(tbl) binds the target
    ''' table. Headers go on an instance, and rows are added only after Prepare.
    ''' </summary>
    Public Shared Sub BuildReport()
        Dim q = HttpContext.Current.Request.QueryString
        Dim tbl As New Table
        clsDL.HTMLTable.Reset(tbl)
        clsDL.HTMLTable.Caption = "Budget"
        ' A missing "grid" key yields Nothing, which VB compares as an empty string, so gridlines
        ' and bold headers are on unless grid=no is sent.
        clsDL.HTMLTable.ShowGridLines = (q("grid") <> "no")
        clsDL.HTMLTable.HeaderBold = (q("grid") <> "no")
        ' Val gives 0 when "pad" is absent and 5 for "pad=5".
        clsDL.HTMLTable.CellPadding = Val(q("pad"))
        Dim t As New clsDL.HTMLTable
        t.AddHeader("name", "Project")
        ' Formats take the raw string: "R {0}" on "1,200.50" gives "R 1,200.50", and "{0:N2}%" on
        ' the string "25" ignores N2 and gives "25%".
        t.AddHeader("amount", "Amount", "R {0}", HorizontalAlign.Right)
        t.AddHeader("pct", "Spent", "{0:N2}%", HorizontalAlign.Center)
        clsDL.HTMLTable.Prepare()
        clsDL.HTMLTable.AddRow("Roads", "1,200.50", "25")
        ' This row has two values for three headers; the first test expects the row to end right
        ' after the "R 300" cell.
        clsDL.HTMLTable.AddRow("Bridges", "300")
        RenderTable(tbl)
    End Sub

    <Fact>
    Public Sub HtmlTableRendersHeaderAndRows()
        ' Only padding is passed, so gridlines and bold headers stay on.
        Dim html As String = WebHost.Run(AddressOf BuildReport, "pad=2")
        Assert.Contains("<caption>", html.ToLower)
        Assert.Contains("Budget", html)
        Assert.Contains("rules=""all""", html)
        Assert.Contains("font-family:Tahoma;font-size:9pt", html)
        ' Splitting on "<tr" gives the text before the first row, the header row and two data
        ' rows, hence 4 pieces.
        Dim rows() As String = html.Split({"<tr"}, StringSplitOptions.None)
        Assert.Equal(4, rows.Length)
        Assert.Contains("font-weight:bold", rows(1))
        Assert.Matches(">Project</td>[\s\S]*align=""right"">Amount</td>[\s\S]*align=""center"">Spent</td>", rows(1))
        Assert.Matches(">Roads</td>[\s\S]*align=""right"">R 1,200.50</td>[\s\S]*align=""center"">25%</td>", rows(2))
        Assert.Matches(">Bridges</td>[\s\S]*>R 300</td>\s*</tr>", rows(3))
    End Sub

    <Fact>
    Public Sub HtmlTableSettingsAndTooManyValues()
        Dim html As String = WebHost.Run(AddressOf BuildReport, "grid=no&pad=5")
        Assert.Contains("cellpadding=""5""", html)
        Assert.DoesNotContain("rules=", html)
        Assert.DoesNotContain("font-weight:bold", html)
        ' One header but two values: the run is expected to fail with an error naming
        ' ArgumentOutOfRange.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() WebHost.Run(AddressOf TooManyValues))
        Assert.Contains("ArgumentOutOfRange", ex.Message)
    End Sub

    Public Shared Sub TooManyValues()
        clsDL.HTMLTable.Reset(New Table)
        Dim t As New clsDL.HTMLTable
        t.AddHeader("a", "A")
        clsDL.HTMLTable.AddRow("1", "2")
    End Sub
End Class
