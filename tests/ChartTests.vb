Imports System.Drawing
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.DataVisualization.Charting

''' <summary>
''' Each test builds a MyChart and reads back either its own properties or, through ShownChart, the
''' series and points of the Chart it wraps. Tests that need a request run a page method inside
''' WebHost.Run, which returns what that page wrote to the response.
''' </summary>
Public Class ChartTests

    ''' <summary>MyChart as a page's own subclass sees it: with the inner chart in view.</summary>
    Public Class ShownChart
        Inherits MyChart
        Public ReadOnly Property Inner As Chart
            Get
                Return Chart1
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Runs inside a request started by WebHost.Run. It fills the chart, renders it, saves the
    ''' image and writes the results as one '|'-joined string. The test's expected array mirrors
    ''' that field order, so moving or adding a field here means changing it there too.
    ''' </summary>
    Public Shared Sub SalesChartPage()
        Dim ctx = HttpContext.Current
        Dim c As New ShownChart
        c.Clear()
        ' Star-separated lists pair labels and values by position, so the third point is Mar with
        ' 30. No chart type is given, and the test expects Column.
        c.Series_AddXY("Sales", "Jan*Feb*Mar", "10*20*30")
        c.Series_Add("Costs", "5*6*7")
        c.Series_ChartType("Costs", SeriesChartType.Line, 2)
        c.Series_Color("Costs", Color.Red)
        c.Series_ShowValueLabel("Sales", True)
        c.AddPiePoint("Apples", "30", "Red", True)
        c.AddPiePoint("Pears", "70", "")
        c.Pie_Setup(LabelStyle:=MyChart.PieLabelStyle.Outside, Radius:=60)
        c.XAxisTitle = "Month"
        c.YAxisTitle = "Rand"
        c.YAxisLabelFormat = "N0"
        c.Legend_Location = Docking.Bottom
        c.Legend_Title = "Legend"
        c.SetTitle("Sales 2026")
        c.Width = 640
        c.Height = 480
        c.Text = "<p>Figures in Rand</p>"
        Dim sw As New StringWriter
        ' Rendering into a StringWriter keeps the HTML out of the response, so it can be sent as
        ' the first joined field instead.
        c.RenderControl(New HtmlTextWriter(sw))
        ' Save writes under ~/Charts, so the folder has to exist first; SaveUnderParentFolderPage
        ' shows that a missing folder leaves SavedTo empty instead of raising.
        Directory.CreateDirectory(ctx.Server.MapPath("~/Charts"))
        ' The colon is dropped from the file name and .png is appended, which gives Charts/Sales
        ' 2026.png as SavedTo.
        c.Save("Sales: 2026")
        Dim s = c.Inner.Series
        ctx.Response.Write(String.Join("|", sw.ToString, c.SavedTo, c.Title, c.XAxisTitle, c.Legend_Location,
            s("Sales").Points(2).AxisLabel & "=" & s("Sales").Points(2).YValues(0), s("Sales").ChartType,
            s("Costs").Points.Count, s("Costs").ChartType, s("Costs").BorderWidth, s("Costs").Color.Name,
            s("Default").Points(1).AxisLabel, s("Default")("PieLabelStyle"), s("Default")("DoughnutRadius"),
            s("Default").Label, s("Sales").IsValueShownAsLabel))
    End Sub

    <Fact>
    Public Sub ChartIsBuiltRenderedAndSavedInARequest()
        ' Splitting on '|' only works because no field, the rendered HTML included, contains that
        ' character.
        Dim r() As String = WebHost.Run(AddressOf SalesChartPage).Split("|"c)
        Assert.Matches("^<span><img src=""ChartImg.axd"" alt="""" width=""640"" height=""480"" style=""border-width:0px;"" /><p>Figures in Rand</p></span>$", r(0))
        Assert.Equal({"Charts/Sales 2026.png", "Sales 2026", "Month", "Bottom", "Mar=30", "Column", "3", "Line", "2", "Red",
                      "Pears", "Outside", "60", "#PERCENT{P0}", "True"}, r.Skip(1).ToArray)
        Using img = Image.FromFile(Path.Combine(WebHost.Folder, "Charts", "Sales 2026.png"))
            Assert.Equal(New Size(640, 480), img.Size)
            Assert.Equal(Imaging.ImageFormat.Png.Guid, img.RawFormat.Guid)
        End Using
    End Sub

    ''' <summary>
    ''' Series names compare without case, so SALES finds Sales and the second Costs call appends to
    ''' it. Sales and Costs make two series, and Costs gets 1, 2 and then one empty point from the
    ''' empty list: three points. Series_Search gives a zero-based index, or -1 when the series is
    ''' absent.
    ''' </summary>
    <Fact>
    Public Sub SeriesAreFoundByNameIgnoringCaseAndMissingOnesAreLeftAlone()
        Dim c As New ShownChart
        c.Clear()
        c.Series_Add("Sales")
        c.Series_Add("SALES")
        c.Series_Add("Costs", "1*2")
        c.Series_Add("Costs", "")
        Assert.Equal(2, c.Inner.Series.Count)
        Assert.Equal(0, c.Series_Search("sales"))
        Assert.Equal(1, c.Series_Search("Costs"))
        Assert.True(c.Series_Exists("cOsTs"))
        Assert.Equal(-1, c.Series_Search("Profit"))
        Assert.False(c.Series_Exists("Profit"))
        ' Adding to a series appends; an empty value is an empty point.
        Dim costs = c.Inner.Series("Costs")
        Assert.Equal(3, costs.Points.Count)
        Assert.Equal(2.0, costs.Points(1).YValues(0))
        Assert.True(costs.Points(2).IsEmpty)
        ' Members for a missing series do nothing.
        c.Series_Color("Profit", Color.Red)
        c.Series_ChartType("Profit", SeriesChartType.Pie)
        c.Series_ShowSmartLabels("Profit")
        Assert.Equal(2, c.Inner.Series.Count)
        Assert.False(c.Enable3D)
    End Sub

    <Fact>
    Public Sub PointsAndSeriesTakeColoursInListOrder()
        Dim c As New ShownChart
        c.Clear()
        c.Series_AddXY("A", "x*y*z", "1*2*3", "*", SeriesChartType.Column, "Green")
        c.Series_Add("B", "4*5")
        Dim a = c.Inner.Series("A")
        Dim b = c.Inner.Series("B")
        Assert.Equal("Green", a.Color.Name)
        Assert.Equal("Cylinder", a("DrawingStyle"))
        ' With a name, only that series' points are coloured, in the order Blue, Aqua, BlueViolet,
        ' and B's points keep an empty colour. Without a name, every series is coloured;
        ' Series_Colourize gives each whole series one colour, in the same order.
        c.Series_DifferentColors("A")
        Assert.Equal({"Blue", "Aqua", "BlueViolet"}, a.Points.Select(Function(p) p.Color.Name).ToArray)
        Assert.True(b.Points(0).Color.IsEmpty)
        c.Series_DifferentColors()
        Assert.Equal({"Blue", "Aqua"}, b.Points.Select(Function(p) p.Color.Name).ToArray)
        c.Series_Colourize()
        Assert.Equal({"Blue", "Aqua"}, {a.Color.Name, b.Color.Name})
        ' An integer picks a colour by its position in a list; the test expects 9 to give Teal.
        c.Series_Color("B", 9)
        Assert.Equal("Teal", b.Color.Name)
    End Sub

    <Fact>
    Public Sub PieSettingsGoToTheDefaultSeries()
        Dim c As New ShownChart
        c.Clear()
        ' No pie point exists yet, so there is no Default series; setting PieLabelsOutside is
        ' expected to do nothing, and it still reads False afterwards.
        Assert.False(c.PieLabelsOutside)
        c.PieLabelsOutside = True
        Assert.False(c.PieLabelsOutside)
        c.AddPiePoint("North", "40", "Gold")
        c.AddPiePoint("South", "60", "")
        c.Pie_Setup(ExplodedPoint:=1, PieStyle:=MyChart.PieDrawingStyle.Normal, bShowValues:=False)
        Dim pie = c.Inner.Series("Default")
        Assert.Equal(SeriesChartType.Pie, pie.ChartType)
        Assert.Equal({"Inside", "70", "Default"}, {pie("PieLabelStyle"), pie("DoughnutRadius"), pie("PieDrawingStyle")})
        Assert.False(pie.IsValueShownAsLabel)
        Assert.Equal({"Gold", Nothing, "true"}, {pie.Points(0).Color.Name, pie.Points(0)("Exploded"), pie.Points(1)("Exploded")})
        ' Index 2 is past the two points and is expected to change nothing and raise nothing;
        ' index 0 then explodes North.
        c.Pie_ExplodePoint(2)
        c.Pie_ExplodePoint(0)
        Assert.Equal("true", pie.Points(0)("Exploded"))
        c.PieLabelsOutside = True
        Assert.True(c.PieLabelsOutside)
        Assert.Equal("Outside", pie("PieLabelStyle"))
        c.PieLabelsInside = False
        Assert.False(c.PieLabelsInside)
        Assert.Equal("Outside", pie("PieLabelStyle"))
        c.Pie_CollectSlices("Default", 15, True, "Others", True, Color.Gold)
        Assert.Equal({"15", "True", "Others", "True"}, {pie("CollectedThreshold"), pie("CollectedThresholdUsePercent"), pie("CollectedLegendText"), pie("CollectedSliceExploded")})
        ' CollectedColor holds colour text, so it is compared through ToArgb; a Color read from
        ' HTML and Color.Gold can carry different names and fail Equals.
        Assert.Equal(Color.Gold.ToArgb, ColorTranslator.FromHtml(pie("CollectedColor")).ToArgb)
        c.ChartType = SeriesChartType.Pie
        Assert.True(c.Enable3D)
    End Sub

    ''' <summary>
    ''' ParentFolder puts the Charts folder under it. The first save lands in Reports/Charts, with
    ''' the slash removed from Q1/Q2. The second aims at Missing/Charts, which is never created.
    ''' </summary>
    Public Shared Sub SaveUnderParentFolderPage()
        Dim ctx = HttpContext.Current
        Dim c As New MyChart
        c.Clear()
        c.Series_Add("S", "1*2")
        c.ParentFolder = "Reports"
        Directory.CreateDirectory(ctx.Server.MapPath("~/Reports/Charts"))
        c.Save("Q1/Q2")
        Dim first As String = c.SavedTo
        c.ParentFolder = "Missing"
        c.Save("Q3")
        ctx.Response.Write(first & "|" & c.SavedTo)
    End Sub

    <Fact>
    Public Sub SaveGoesUnderTheParentFolderAndAFailedWriteIsSwallowed()
        ' The empty text after '|' is the SavedTo of the failed save; the request completing at
        ' all shows the write error did not escape.
        Assert.Equal("Reports/Charts/Q1Q2.png|", WebHost.Run(AddressOf SaveUnderParentFolderPage))
        Assert.True(File.Exists(Path.Combine(WebHost.Folder, "Reports", "Charts", "Q1Q2.png")))
        Assert.False(File.Exists(Path.Combine(WebHost.Folder, "Missing", "Charts", "Q3.png")))
    End Sub

End Class
