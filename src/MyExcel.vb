' Wraps a SpreadsheetLight SLDocument so that server-side code can build, edit, style, chart and
' save an Excel workbook, send it to the browser, or turn it into PDF, PNG or MHTML through Excel
' automation. Most members check IsOpen and throw when no workbook is loaded, so CreateWorkBook,
' OpenWorkBook or OpenWorkBookFromTemplate has to run first to set Document. Cell, column and page
' changes mostly read the current style or page settings, change one part, and write the object
' back, so the other formatting survives. Charts are set up through properties and a queue of data
' point colours, and only ChartRender turns that state into a chart in the selected sheet. Saving
' goes through a temporary file, and the conversions read the file named by OriginalFile on disk
' rather than the workbook held in memory.
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.UI.Page
Imports System.Web.UI.DataVisualization.Charting
Imports System
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports SpreadsheetLight.SLPivotTable
Imports SpreadsheetLight.SLConditionalFormatting
Imports SpreadsheetLight
Imports SpreadsheetLight.Drawing
Imports SpreadsheetLight.Charts
Imports SpreadsheetLight.SLStyle
Imports System.Drawing
Imports System.Web.UI.HtmlControls
Imports OfficeWebUI
Imports System.Drawing.Image
Imports System.Windows.Forms
Imports VerticalAlignmentValues = DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues
Imports HorizontalAlignmentValues = DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues
Imports UnderlineValues = DocumentFormat.OpenXml.Spreadsheet.UnderlineValues
Imports PatternValues = DocumentFormat.OpenXml.Spreadsheet.PatternValues
Imports BorderStyleValues = DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues
Imports OrientationValues = DocumentFormat.OpenXml.Spreadsheet.OrientationValues
Imports SheetViewValues = DocumentFormat.OpenXml.Spreadsheet.SheetViewValues

''' <summary>
''' Base class to handle excel functionality. 
''' This class deals with the the creation of excel workbooks 
''' (including adding data to sheets, create charts and pivot tables, 
''' manage cells etc), opening and saving etc.
''' </summary>
''' <remarks>
''' </remarks>
Public Class MyExcel


#Region "Basic Excel"

    ''' <summary>
    ''' FileName holds the WebSite.MapPath form of the path and OriginalFile the path as it was
    ''' passed in; Save writes to FileName, while SaveAsPDF, SaveAsImage and SaveAsMHTML build their
    ''' input and output names from OriginalFile, so both have to describe the same file.
    ''' </summary>
    Property FileName As String = ""
    Property OriginalFile As String = ""
    Property IncludeHeader As Boolean = True
    Property IncludeDataBar As Boolean = True
    Property IncludeIconSet As Boolean = True
    ''' <summary>
    ''' Stays Nothing until CreateWorkBook, OpenWorkBook or OpenWorkBookFromTemplate assigns it, and
    ''' CloseWorkBook sets it back to Nothing; every Document call below assumes it is set.
    ''' </summary>
    Property Document As SLDocument = Nothing
    Property Title As String = ""
    ''' <summary>
    ''' The flag that nearly every member checks before touching Document; it is set to True only
    ''' after a document object has been assigned, and cleared by CloseWorkBook.
    ''' </summary>
    Property IsOpen As Boolean = False
    Property ContentStatus As String = ""
    Property Description As String = ""
    Property Creator As String = ""
    Property Category As String = ""
    Property Subject As String = ""
    ''' <summary>
    ''' Upper bound of the row loop in GetMaxColumnWidth; that method overwrites it whenever it is
    ''' given a non-zero row count, so the value can change as a side effect of measuring.
    ''' </summary>
    Property TotalRows As Integer = 0
    Property AutoSizeColumns As Boolean = False
    Property FontName As String = "Tahoma"
    Property FontSize As Integer = 8
    Property SourceTemplate As String = ""
    Property TargetFile As String = ""
    Property PDFFileName As String = ""
    Property ImageFileName As String = ""
    ''' <summary>
    ''' Assigned Color.LightBlue in New and passed to every data bar that SetProgressDataBar
    ''' creates, so changing it affects only bars added afterwards.
    ''' </summary>
    Property DataBarColor As Color
    Property StartRow As Integer = 1
    Property TotalColumns As Integer = 1
    Property Query As String = ""

    ''' <summary>
    ''' Only MarginsEnum.Custom reads the four optional margin values; Narrow, Normal and Wide use
    ''' the library presets and ignore them. The current page settings are fetched first, so paper
    ''' size, orientation and scaling already set are kept.
    ''' </summary>
    Public Sub SetMargins(margins As MarginsEnum, Optional TopMargin As Double = 1, Optional BottomMargin As Double = 1, Optional LeftMargin As Double = 1, Optional RightMargin As Double = 1)
        If Me.IsOpen Then
            Dim pg As New SLPageSettings
            ' The object returned by GetPageSettings is a working copy; none of the margin changes
            ' take effect until SetPageSettings writes it back below.
            pg = Me.Document.GetPageSettings()

            Select Case margins
                Case MyExcel.MarginsEnum.Custom                  '' If custom set is as below.
                    pg.TopMargin = TopMargin
                    pg.BottomMargin = BottomMargin
                    pg.LeftMargin = LeftMargin
                    pg.RightMargin = RightMargin
                Case MyExcel.MarginsEnum.Narrow
                    pg.SetNarrowMargins()
                Case MyExcel.MarginsEnum.Normal
                    pg.SetNormalMargins()
                Case MyExcel.MarginsEnum.Wide
                    pg.SetWideMargins()
            End Select

            Me.Document.SetPageSettings(pg)
        Else
            Throw New Exception("The Excel file should be opened!")
        End If


    End Sub

#End Region

#Region "CHARTS"

    ''' <summary>
    ''' Replaced with a new chart on every ChartRender call and is Nothing before the first one,
    ''' which is why data point colours are queued in DataPointColors rather than applied straight
    ''' to it.
    ''' </summary>
    Property Chart As SLChart
    ''' <summary>
    ''' ChartRowsToTake and ChartColumnsToTake give the chart's size in cells; ChartRender adds them
    ''' to the placement row and column to find the bottom-right corner, and because they are Double
    ''' a chart can end part-way through a cell, as the default 7.5 columns does.
    ''' </summary>
    Property ChartRowsToTake As Double = 15
    Property ChartColumnsToTake As Double = 7.5
    ''' <summary>
    ''' With no call to SetChartType this stays at the enum's first member, Area, so ChartRender
    ''' draws an area chart by default.
    ''' </summary>
    Property ChartType As ChartTypeEnum
    Property ChartRoundedCorners As Boolean = True
    ''' <summary>
    ''' The four Chart*Row and Chart*Column values mark the data range handed to CreateChart;
    ''' SetChartRange sets all four, and ChartRender reads them in the order start row, start
    ''' column, end row, end column.
    ''' </summary>
    Property ChartStartRow As Integer
    Property ChartStartColumn As Integer
    Property ChartEndRow As Integer
    Property ChartEndColumn As Integer
    Property ChartName As String
    Property ChartHasTitle As Boolean = False
    ''' <summary>
    ''' Given 1-based through SetChartPlacement; ChartRender decrements values above 1 in place, so
    ''' after a render the property holds the position actually used rather than the number that was
    ''' passed in.
    ''' </summary>
    Property ChartPlaceAtRow As Double = 1
    Property ChartPlaceAtColumn As Double = 1
    Property ChartStyle As SLChartStyle

    Property ChartTitle As String = ""
    Property ChartHasLegend As Boolean = False
    Property ChartLegendPosition As DocumentFormat.OpenXml.Drawing.Charts.LegendPositionValues
    Property ChartLegendColor As SLGradientPresetValues = SLGradientPresetValues.Gold
    Property ChartLegendDirectionValues As SLGradientDirectionValues = SLGradientDirectionValues.LinearDiagonalTopRightToBottomLeft
    Property ChartLegendBorderColor As Color = Color.Orange
    Property ChartLegendBorderTransparency As Double = 0

    Property ChartBackColor() As Color = Color.White
    ''' <summary>
    ''' Passed unchanged as the transparency argument of SetSolidFill for both the chart area and
    ''' the plot area, paired with ChartBackColor.
    ''' </summary>
    Property ChartBackColorTransparency As Double = 100
    Property ChartBorderWidth As Double = 5
    Property ChartBorderColor As SLThemeColorIndexValues

    Property ChartTextAxisVisible As Boolean = False
    Property ChartTextAxisTitle As String = ""
    Property ChartValueAxisVisible As Boolean = False
    Property ChartValueAxisTitle As String = ""
    Property ChartTextAxisRotate As Boolean = False
    Property ChartValuesAxisRotate As Boolean = False
    Property ChartShowValues As Boolean = False
    ''' <summary>
    ''' ChartRender applies the group data label options to series 1 through this number, so it has
    ''' to match how many series the chart range produces or some series get no labels.
    ''' </summary>
    Property ChartTotalDataSeries As Integer = 1
    Property ChartShowPercentage As Boolean = False
    Property ChartShowCategoryName As Boolean = False
    Property ChartShowSeriesName As Boolean = False
    Property ChartDataLabelPosition As DocumentFormat.OpenXml.Drawing.Charts.DataLabelPositionValues = DocumentFormat.OpenXml.Drawing.Charts.DataLabelPositionValues.Center
    ''' <summary>
    ''' DataPointColors is a queue of per-point colours that ChartRender applies, and SystemColours
    ''' is the palette that SetChartDataPointToDifferentColors draws from; New creates both lists,
    ''' so neither is Nothing on a constructed instance.
    ''' </summary>
    Property DataPointColors As List(Of DataPointColor)
    Property SystemColours As List(Of Color)

    ''' <summary>
    ''' Uses the implementation of SetDataPointColor, but does it a bit 
    ''' easier on the coder's side with positions and the color as parameters.
    ''' </summary>
    ''' <param name="SeriesPos"></param>
    ''' <param name="DataPointPos"></param>
    ''' <param name="DataColor"></param>
    ''' <remarks></remarks>
    Public Sub SetChartDataPointColor(SeriesPos As Integer, DataPointPos As Integer, DataColor As Color)
        ' Only records the request; the colour reaches the chart when ChartRender replays
        ' DataPointColors after creating the chart, so this can be called before the chart exists.
        ' Positions are 1-based.
        Dim dp As New DataPointColor
        dp.SeriesPosition = SeriesPos
        dp.DataPointPosition = DataPointPos
        dp.PointColor = DataColor

        Me.DataPointColors.Add(dp)
    End Sub

    ''' <summary>
    ''' To allow each data point color of a data series to be different.
    ''' </summary>
    ''' <param name="SeriesPos">Data series position</param>
    ''' <param name="TotalDataPoints">The total number of data points</param>
    ''' <remarks></remarks>
    Public Sub SetChartDataPointToDifferentColors(SeriesPos As Integer, TotalDataPoints As Integer)

        ' Point n takes SystemColours(n - 1): with the built-in palette, point 1 is Blue, point 2
        ' Aqua and point 3 BlueViolet. New loads 49 colours and AddColor appends more, so asking
        ' for more points than the list holds raises ArgumentOutOfRangeException; zero points
        ' queues nothing.
        For ctr As Integer = 1 To TotalDataPoints
            Me.SetChartDataPointColor(SeriesPos, ctr, SystemColours(ctr - 1))
        Next
    End Sub

    ''' <summary>
    ''' Set the color of a particular data point in the chart.
    ''' </summary>
    ''' <param name="SeriesPosition">Position of the series in the chart</param>
    ''' <param name="PointPosition">Position of the data point</param>
    ''' <param name="PointColor">Data point color to assign it to</param>
    ''' <remarks></remarks>
    Private Sub SetDataPointColor(SeriesPosition As Integer, PointPosition As Integer, PointColor As Color)
        ' Needs Chart to exist, and is called only from ChartRender's loop over the queued
        ' colours; the fill is solid with transparency 0, so the given colour is used as is.
        Dim sldpo As SLDataPointOptions = Chart.CreateDataPointOptions
        sldpo.Fill.SetSolidFill(PointColor, 0) ' any System.Drawing.Color is allowed here

        Chart.SetDataPointOptions(SeriesPosition, PointPosition, sldpo)

    End Sub

    ''' <summary>
    ''' Sets the chart type to be used when the SaveWorkSheetWithChart Method is invoked
    ''' </summary>
    ''' <param name="nType"></param>
    ''' <remarks></remarks>
    Public Sub SetChartType(nType As ChartTypeEnum)
        ' Only stores the choice; ChartRender reads ChartType when it builds the chart, so this
        ' has to be called before rendering.
        Me.ChartType = nType
    End Sub
    ''' <summary>
    ''' Set the Chart Title
    ''' </summary>
    ''' <param name="sTitle"></param>
    ''' <remarks></remarks>
    Public Sub SetChartTitle(Optional ByVal sTitle As String = "")

        ' An empty or missing title clears ChartHasTitle but leaves any earlier ChartTitle text in
        ' place; ChartRender then hides the title because it checks only the flag.
        Me.ChartHasTitle = False
        If Len(sTitle) > 0 Then
            Me.ChartHasTitle = True
            Me.ChartTitle = sTitle
        End If

    End Sub
    ''' <summary>
    ''' Set the Chart Axis Titles
    ''' </summary>
    ''' <param name="TextTitle"></param>
    ''' <param name="ValuesTitle"></param>
    ''' <remarks></remarks>
    Public Sub SetChartAxisTitles(Optional ByVal TextTitle As String = "", Optional ByVal ValuesTitle As String = "")
        ' Each axis title is shown only when its text is non-empty, but both texts are stored even
        ' when empty, so calling with no arguments hides both axis titles.
        Me.ChartTextAxisVisible = False
        Me.ChartValueAxisVisible = False
        Me.ChartTextAxisTitle = TextTitle
        Me.ChartValueAxisTitle = ValuesTitle
        If Len(TextTitle) > 0 Then
            Me.ChartTextAxisVisible = True
        End If
        If Len(ValuesTitle) > 0 Then
            Me.ChartValueAxisVisible = True
        End If
    End Sub
    ''' <summary>
    ''' Set the Height of the chart
    ''' </summary>
    ''' <param name="RowsToTake"></param>
    ''' <param name="ColumnsToTake"></param>
    ''' <remarks></remarks>
    Public Sub SetChartSize(Optional ByVal RowsToTake As Double = 20, Optional ByVal ColumnsToTake As Double = 10)
        ' The defaults here, 20 rows by 10 columns, differ from the property defaults of 15 by
        ' 7.5, so calling this with no arguments makes the chart larger than leaving it alone.
        Me.ChartRowsToTake = RowsToTake
        Me.ChartColumnsToTake = ColumnsToTake
    End Sub

    ''' <summary>
    ''' Specify the start and end cell references of the chart
    ''' </summary>
    ''' <param name="StartRow"></param>
    ''' <param name="EndRow"></param>
    ''' <param name="StartColumn"></param>
    ''' <param name="EndColumn"></param>
    ''' <remarks></remarks>
    Public Sub SetChartRange(StartRow As Integer, EndRow As Integer, StartColumn As Integer, EndColumn As Integer)
        ' The arguments come in the order StartRow, EndRow, StartColumn, EndColumn, unlike
        ' CreateChart's start row, start column, end row, end column; ChartRender does the
        ' reordering. For example SetChartRange(1, 10, 1, 3) describes A1:C10.
        Me.ChartStartColumn = StartColumn
        Me.ChartStartRow = StartRow
        Me.ChartEndColumn = EndColumn
        Me.ChartEndRow = EndRow
    End Sub

    ''' <summary>
    ''' Set the position of the chart as per Rows and Columns
    ''' </summary>
    ''' <param name="RowPosition"></param>
    ''' <param name="ColumnPosition"></param>
    ''' <remarks></remarks>
    Public Sub SetChartPlacement(RowPosition As Integer, ColumnPosition As Integer)
        ' Takes 1-based row and column numbers, which ChartRender converts; for example
        ' SetChartPlacement(5, 3) puts the chart's top-left corner at 0-based row 4, column 2.
        Me.ChartPlaceAtRow = RowPosition
        Me.ChartPlaceAtColumn = ColumnPosition
    End Sub

    ''' <summary>
    ''' Put a chart into sheet
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ChartRender()
        ''Specify the range of cells to define the position of the chart.

        Me.Chart = Me.Document.CreateChart(Me.ChartStartRow, Me.ChartStartColumn, Me.ChartEndRow, Me.ChartEndColumn)

        ' The chart is created from the stored range on each call, and the ChartTypeEnum value
        ' picks the library type. Bar and ClusteredBar produce the same type, as do Bar3D and
        ' ClusteredBar3D, and Surface and Contour; Stock has no Case, so the chart keeps the type
        ' CreateChart gave it.
        Select Case Me.ChartType
            Case MyExcel.ChartTypeEnum.Area
                Chart.SetChartType(SpreadsheetLight.Charts.SLAreaChartType.Area)
            Case MyExcel.ChartTypeEnum.Area3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLAreaChartType.Area3D)
            Case MyExcel.ChartTypeEnum.Radar
                Chart.SetChartType(SpreadsheetLight.Charts.SLRadarChartType.Radar)
            Case MyExcel.ChartTypeEnum.Scatter
                Chart.SetChartType(SpreadsheetLight.Charts.SLScatterChartType.ScatterWithSmoothLinesAndMarkers)
            Case MyExcel.ChartTypeEnum.Pie
                Chart.SetChartType(SpreadsheetLight.Charts.SLPieChartType.Pie)
            Case MyExcel.ChartTypeEnum.Pie3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLPieChartType.Pie3D)
            Case MyExcel.ChartTypeEnum.Doughnut
                Chart.SetChartType(SpreadsheetLight.Charts.SLDoughnutChartType.Doughnut)
            Case MyExcel.ChartTypeEnum.Bar
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.ClusteredBar)
            Case MyExcel.ChartTypeEnum.Bar3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.ClusteredBar3D)
            Case MyExcel.ChartTypeEnum.OfPie
                Chart.SetChartType(SpreadsheetLight.Charts.SLPieChartType.PieOfPie)
            Case MyExcel.ChartTypeEnum.Surface
                Chart.SetChartType(SpreadsheetLight.Charts.SLSurfaceChartType.Contour)
            Case MyExcel.ChartTypeEnum.Surface3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLSurfaceChartType.Surface3D)
            Case MyExcel.ChartTypeEnum.Bubble
                Chart.SetChartType(SpreadsheetLight.Charts.SLBubbleChartType.Bubble)
            Case MyExcel.ChartTypeEnum.Bubble3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLBubbleChartType.Bubble3D)
            Case MyExcel.ChartTypeEnum.ClusteredColumn
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.ClusteredColumn)
            Case MyExcel.ChartTypeEnum.StackedColumn
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.StackedColumn)
            Case MyExcel.ChartTypeEnum.StackedColumnMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.StackedColumn100)
            Case MyExcel.ChartTypeEnum.ClusteredColumn3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.ClusteredColumn3D)
            Case MyExcel.ChartTypeEnum.StackedColumn3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.StackedColumn3D)
            Case MyExcel.ChartTypeEnum.StackedColumnMax3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.StackedColumn1003D)
            Case MyExcel.ChartTypeEnum.Column3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.Column3D)
            Case MyExcel.ChartTypeEnum.ClusteredCylinder
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.ClusteredCylinder)

            Case MyExcel.ChartTypeEnum.StackedCylinder
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.StackedCylinder)
            Case MyExcel.ChartTypeEnum.StackedCylinderMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.StackedCylinder100)
            Case MyExcel.ChartTypeEnum.Cylinder3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.Cylinder3D)
            Case MyExcel.ChartTypeEnum.ClusteredCone
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.ClusteredCone)
            Case MyExcel.ChartTypeEnum.StackedCone
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.StackedCone)
            Case MyExcel.ChartTypeEnum.StackedConeMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.StackedCone100)
            Case MyExcel.ChartTypeEnum.Cone3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.Cone3D)
            Case MyExcel.ChartTypeEnum.ClusteredPyramid
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.ClusteredPyramid)
            Case MyExcel.ChartTypeEnum.StackedPyramid
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.StackedPyramid)
            Case MyExcel.ChartTypeEnum.StackedPyramidMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.StackedPyramid100)
            Case MyExcel.ChartTypeEnum.Pyramid3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLColumnChartType.Pyramid3D)
            Case MyExcel.ChartTypeEnum.StackedArea
                Chart.SetChartType(SpreadsheetLight.Charts.SLAreaChartType.StackedArea)
            Case MyExcel.ChartTypeEnum.StackedAreaMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLAreaChartType.StackedArea100)
            Case MyExcel.ChartTypeEnum.StackedArea3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLAreaChartType.StackedArea3D)
            Case MyExcel.ChartTypeEnum.StackedAreaMax3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLAreaChartType.StackedArea1003D)
            Case MyExcel.ChartTypeEnum.ClusteredBar
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.ClusteredBar)
            Case MyExcel.ChartTypeEnum.StackedBar
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.StackedBar)
            Case MyExcel.ChartTypeEnum.StackedBarMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.StackedBar100)
            Case MyExcel.ChartTypeEnum.ClusteredBar3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.ClusteredBar3D)
            Case MyExcel.ChartTypeEnum.StackedBar3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.StackedBar3D)
            Case MyExcel.ChartTypeEnum.StackedBarMax3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.StackedBar1003D)
            Case MyExcel.ChartTypeEnum.ClusteredHorizontalCylinder
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.ClusteredHorizontalCylinder)
            Case MyExcel.ChartTypeEnum.StackedHorizontalCylinder
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.StackedHorizontalCylinder)
            Case MyExcel.ChartTypeEnum.StackedHorizontalCylinderMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.StackedHorizontalCylinder100)
            Case MyExcel.ChartTypeEnum.ClusteredHorizontalCone
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.ClusteredHorizontalCone)
            Case MyExcel.ChartTypeEnum.StackedHorizontalCone
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.StackedHorizontalCone)
            Case MyExcel.ChartTypeEnum.StackedHorizontalConeMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.StackedHorizontalCone100)
            Case MyExcel.ChartTypeEnum.ClusteredHorizontalPyramid
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.ClusteredHorizontalPyramid)
            Case MyExcel.ChartTypeEnum.StackedHorizontalPyramid
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.StackedHorizontalPyramid)
            Case MyExcel.ChartTypeEnum.StackedHorizontalPyramidMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLBarChartType.StackedHorizontalPyramid100)
            Case MyExcel.ChartTypeEnum.Line
                Chart.SetChartType(SpreadsheetLight.Charts.SLLineChartType.Line)
            Case MyExcel.ChartTypeEnum.StackedLine
                Chart.SetChartType(SpreadsheetLight.Charts.SLLineChartType.StackedLine)
            Case MyExcel.ChartTypeEnum.StackedLineMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLLineChartType.StackedLine100)
            Case MyExcel.ChartTypeEnum.LineWithMarkers
                Chart.SetChartType(SpreadsheetLight.Charts.SLLineChartType.LineWithMarkers)
            Case MyExcel.ChartTypeEnum.StackedLineWithMarkers
                Chart.SetChartType(SpreadsheetLight.Charts.SLLineChartType.StackedLineWithMarkers)
            Case MyExcel.ChartTypeEnum.StackedLineWithMarkersMax
                Chart.SetChartType(SpreadsheetLight.Charts.SLLineChartType.StackedLineWithMarkers100)
            Case MyExcel.ChartTypeEnum.Line3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLLineChartType.Line3D)
            Case MyExcel.ChartTypeEnum.WireframeSurface3D
                Chart.SetChartType(SpreadsheetLight.Charts.SLSurfaceChartType.WireframeSurface3D)
            Case MyExcel.ChartTypeEnum.Contour
                Chart.SetChartType(SpreadsheetLight.Charts.SLSurfaceChartType.Contour)
            Case MyExcel.ChartTypeEnum.WireframeContour
                Chart.SetChartType(SpreadsheetLight.Charts.SLSurfaceChartType.WireframeContour)
        End Select


        'Set the (top left) position of the chart using the rows and columns. This is
        'optional. If not specified, then the chart will go (0-indexed) from row 0,
        'column 0 in the spreadsheet. This position is in cell coordinates.
        If Me.ChartPlaceAtRow > 0 And Me.ChartPlaceAtRow > 1 Then
            ' Worked example with the default size: a placement of row 5 and column 3 becomes 4
            ' and 2, so SetChartPosition receives rows 4 to 19 and columns 2 to 9.5. The
            ' properties themselves are changed, not copies of them.
            Me.ChartPlaceAtRow = Me.ChartPlaceAtRow - 1
        End If
        If Me.ChartPlaceAtColumn > 0 And Me.ChartPlaceAtColumn > 1 Then
            Me.ChartPlaceAtColumn = Me.ChartPlaceAtColumn - 1
        End If

        'from row and column 0, and specifically these many rows and columns to take
        'on the spreadsheet.
        Me.Chart.SetChartPosition(Me.ChartPlaceAtRow, Me.ChartPlaceAtColumn, Me.ChartPlaceAtRow + Me.ChartRowsToTake, Me.ChartPlaceAtColumn + Me.ChartColumnsToTake)


        'If the chart has a title, then we specify the text of the title. If there is
        'no title, then we just hide the chart title.
        If Me.ChartHasTitle Then
            Me.Chart.Title.Text = Me.ChartTitle
            Me.Chart.ShowChartTitle(False)
        Else
            Me.Chart.HideChartTitle()
        End If

        '' Check if we are not showing the chart legend
        If Me.ChartHasLegend = False Then
            ' Only the hiding case is handled; when ChartHasLegend is True nothing is set, so the
            ' legend keeps whatever the library gives a new chart.
            Me.Chart.HideChartLegend()
        End If

        '' Chart backgroup styling
        Me.Chart.RoundedCorners = Me.ChartRoundedCorners
        ' The same colour and transparency go to the outer chart area and the plot area, so the
        ' two always match.
        Me.Chart.Fill.SetSolidFill(Me.ChartBackColor, Me.ChartBackColorTransparency)
        Me.Chart.PlotArea.Fill.SetSolidFill(Me.ChartBackColor, Me.ChartBackColorTransparency)

        '***Rotations ***
        If Me.ChartTextAxisRotate Then
            ' Each axis's text is turned 270 degrees only when its own flag is set; otherwise the
            ' library's default orientation is kept.
            Chart.PrimaryTextAxis.SetTextRotated270Degrees()
        End If
        If Me.ChartValuesAxisRotate Then
            Chart.PrimaryValueAxis.SetTextRotated270Degrees()
        End If

        ''Axis Titles
        If Me.ChartTextAxisVisible Then
            ' ChartTextAxisVisible and ChartValueAxisVisible are normally set by
            ' SetChartAxisTitles, which makes each one True only for a non-empty title.
            Chart.PrimaryTextAxis.ShowTitle = Me.ChartTextAxisVisible
            Chart.PrimaryTextAxis.Title.Text = Me.ChartTextAxisTitle
        End If

        If Me.ChartValueAxisVisible Then
            Chart.PrimaryValueAxis.ShowTitle = Me.ChartValueAxisVisible
            Chart.PrimaryValueAxis.Title.SetTitle(Me.ChartValueAxisTitle)
        End If
        ''Fix the axis
        Select Case Me.ChartType
            Case MyExcel.ChartTypeEnum.Bar, MyExcel.ChartTypeEnum.Bar3D              '' Swap the axis
                If Me.ChartTextAxisRotate Then
                    Me.ChartTextAxisRotate = False
                End If
                Me.ChartValuesAxisRotate = True
        End Select

        '' If we chose a chart datalabel then use the check box selections on the form
        Dim Total As Integer = 0
        ' Counts how many kinds of label were asked for; IIf returns Object, which is converted
        ' back to Integer when it is added. For example ShowValues and ShowPercentage alone give
        ' 2, so labels are created, while all four flags False gives 0 and no data label options
        ' are set.
        Total += IIf(Me.ChartShowValues, 1, 0)
        Total += IIf(Me.ChartShowPercentage, 1, 0)
        Total += IIf(Me.ChartShowCategoryName, 1, 0)
        Total += IIf(Me.ChartShowSeriesName, 1, 0)
        If Total > 0 Then
            Dim gddl As SLGroupDataLabelOptions = Chart.CreateGroupDataLabelOptions
            gddl.ShowValue = Me.ChartShowValues
            gddl.ShowPercentage = Me.ChartShowPercentage
            gddl.ShowCategoryName = Me.ChartShowCategoryName
            gddl.ShowSeriesName = Me.ChartShowSeriesName
            gddl.SetLabelPosition(Me.ChartDataLabelPosition)

            'Set data labels for some specific data series. You need to set the
            'properties of SLGroupDataLabelOptions to show the required labels.
            For k As Integer = 1 To Me.ChartTotalDataSeries
                ' The same options object is passed for every series from 1 to
                ' ChartTotalDataSeries, so all series show the same kinds of label at
                ' ChartDataLabelPosition.
                Me.Chart.SetGroupDataLabelOptions(k, gddl)
            Next
        End If

        Dim dp As DataPointColor
        ' Now that Chart exists, each queued colour is applied in the order it was added, so a
        ' later entry for the same series and point overrides an earlier one. The list is not
        ' cleared here, so the same entries are applied again by the next ChartRender on this
        ' instance.
        For Each dp In Me.DataPointColors
            Me.SetDataPointColor(dp.SeriesPosition, dp.DataPointPosition, dp.PointColor)
        Next

        ' Insertion comes last so that every setting made above is part of the chart; it goes into
        ' whichever worksheet is currently selected.
        Me.Document.InsertChart(Me.Chart)

    End Sub

    ''' <summary>
    ''' Queues one entry per point, 1 through TotalPoints, all with the same colour, so the whole
    ''' series takes seriesColor when ChartRender runs; TotalPoints of 0 queues nothing.
    ''' </summary>
    Public Sub SetChartDataSeriesColor(seriesPos As Integer, TotalPoints As Integer, seriesColor As Color)
        Dim cno As Integer = 0
        For cno = 1 To TotalPoints
            Me.SetChartDataPointColor(seriesPos, cno, seriesColor)
        Next

    End Sub

#End Region


    ''' <summary>
    ''' Sets the current value of a called cell. Values can 
    ''' be Numbers (inc. integers), Strings, Dates, Formulars, 
    ''' Boolean (System.Windows.Forms.CheckBox.Checked) etc.
    ''' </summary>
    ''' <param name="RowNumber"></param>
    ''' <param name="ColumnNumber"></param>
    ''' <param name="ColumnValue"></param>
    ''' <remarks></remarks>
    Public Sub SetCellValue(RowNumber As Integer, ColumnNumber As Integer, ColumnValue As String)
        ' Shortest overload: the value is written as text and the cell is aligned top-left.
        SetCellValue(RowNumber, ColumnNumber, ColumnValue, ValueTypes.Strings, VerticalAlignmentValues.Top, HorizontalAlignmentValues.Left)
    End Sub

    ''' <summary>
    ''' Sets the current value of a called cell. Values can 
    ''' be Numbers (inc. integers), Strings, Dates, Formulars, 
    ''' Boolean (System.Windows.Forms.CheckBox.Checked) etc.
    ''' </summary>
    ''' <param name="RowNumber"></param>
    ''' <param name="ColumnNumber"></param>
    ''' <param name="ColumnValue"></param>
    ''' <remarks></remarks>
    Public Sub SetCellValue(RowNumber As Integer, ColumnNumber As Integer, ColumnValue As String, ValueType As MyExcel.ValueTypes)
        SetCellValue(RowNumber, ColumnNumber, ColumnValue, ValueType, VerticalAlignmentValues.Top, HorizontalAlignmentValues.Left)
    End Sub

    ''' <summary>
    ''' Sets the current value of a called cell. Values can 
    ''' be Numbers (inc. integers), Strings, Dates, Formulars, 
    ''' Boolean (System.Windows.Forms.CheckBox.Checked) etc.
    ''' </summary>
    ''' <param name="RowNumber"></param>
    ''' <param name="ColumnNumber"></param>
    ''' <param name="ColumnValue"></param>
    ''' <remarks></remarks>
    Public Sub SetCellValue(RowNumber As Integer, ColumnNumber As Integer, ColumnValue As String, ValueType As MyExcel.ValueTypes, vAlignment As VerticalAlignmentValues, hAlignment As HorizontalAlignmentValues)
        ' Converts the text according to ValueType before writing it, then applies both alignments
        ' even when no value was written, as happens for an IsBoolean value that is neither "true"
        ' nor "false".
        Select Case ValueType
            Case MyExcel.ValueTypes.Dates
                ' An empty date is written as an empty string rather than a date; any other text
                ' goes through CDate, which parses with the current culture and throws
                ' InvalidCastException on text it cannot read.
                If Len(ColumnValue) = 0 Then
                    Me.Document.SetCellValue(RowNumber, ColumnNumber, "")
                Else
                    Me.Document.SetCellValue(RowNumber, ColumnNumber, CDate(ColumnValue))
                End If
            Case MyExcel.ValueTypes.Numbers
                ' Val reads the leading numeric part of the text with "." as the decimal separator
                ' whatever the culture: "12.5kg" gives 12.5, and "" or "abc" gives 0, so
                ' non-numeric text becomes a zero rather than an error.
                Me.Document.SetCellValue(RowNumber, ColumnNumber, Val(ColumnValue))
            Case MyExcel.ValueTypes.Strings
                Me.Document.SetCellValue(RowNumber, ColumnNumber, ColumnValue)
            Case MyExcel.ValueTypes.IsBoolean
                ' The comparison ignores case, so "True" and "FALSE" both work; any other text
                ' leaves the cell's value untouched.
                If ColumnValue.ToLower = "true" Then
                    Me.Document.SetCellValue(RowNumber, ColumnNumber, True)
                ElseIf ColumnValue.ToLower = "false" Then
                    Me.Document.SetCellValue(RowNumber, ColumnNumber, False)
                End If
        End Select
        'Set Cell Alignment
        Me.SetCellVerticalAlignment(RowNumber, ColumnNumber, vAlignment)
        ' SLConvert.ToCellReference turns the row and column into an A1-style reference, for
        ' example row 3 and column 2 into B3, so that the reference-based SetCellAlignment can
        ' write both alignments into the cell's existing style.
        Me.SetCellAlignment(SLConvert.ToCellReference(RowNumber, ColumnNumber), vAlignment, hAlignment)
    End Sub

    ''' <summary>
    ''' Sets the height of a single row; the range overload further down takes the height as an
    ''' Integer instead.
    ''' </summary>
    Public Sub SetRowHeight(RowNumber As Integer, RowHeight As Double)
        If Me.IsOpen Then
            Me.Document.SetRowHeight(RowNumber, RowHeight)
        Else
            Throw New Exception("The Excel file should be opened!")
        End If
    End Sub


    ''' <summary>
    ''' The path goes through WebSite.MapPath first, unlike InsertPicture, which passes its file
    ''' path to SLPicture unchanged.
    ''' </summary>
    Public Sub SetCellPicture(picPath As String, RowPos As Double, ColPos As Double)
        If Me.IsOpen Then

            'Map picture path to server
            picPath = WebSite.MapPath(picPath)

            ''Declare and instantiate a SLPicture object.
            Dim slp As New SLPicture(picPath)

            'Set the position of the (top-left) picture in the spreadsheet. The
            'rows and columns are 0-indexed.
            slp.SetPosition(RowPos, ColPos)

            'Insert this picture into the spreadsheet.
            Me.Document.InsertPicture(slp)

        Else
            Throw New Exception("The Excel file should be opened!")
        End If
    End Sub

    ''' <summary>
    ''' Same as SetCellPicture, with the same path mapping and position rules.
    ''' </summary>
    Public Sub SetCellImage(picPath As String, RowPos As Double, ColPos As Double)
        SetCellPicture(picPath, RowPos, ColPos)
    End Sub

    ''' <summary>
    ''' Sets the value of a cell without changing its alignment.
    ''' </summary>
    ''' <param name="RowNumber"></param>
    ''' <param name="ColNumber"></param>
    ''' <param name="ColumnValue"></param>
    ''' <param name="ValueType"></param>
    ''' <remarks></remarks>
    Public Sub SetValue(RowNumber As Integer, ColNumber As Integer, ColumnValue As String, ValueType As MyExcel.ValueTypes)
        ' Applies the same conversions as SetCellValue but never touches the style, so number
        ' formats, fonts and alignment already on the cell, for example from a template, are kept.
        Select Case ValueType
            Case MyExcel.ValueTypes.Dates
                If Len(ColumnValue) = 0 Then
                    Me.Document.SetCellValue(RowNumber, ColNumber, "")
                Else
                    Me.Document.SetCellValue(RowNumber, ColNumber, CDate(ColumnValue))
                End If
            Case MyExcel.ValueTypes.Numbers
                Me.Document.SetCellValue(RowNumber, ColNumber, Val(ColumnValue))
            Case MyExcel.ValueTypes.Strings
                Me.Document.SetCellValue(RowNumber, ColNumber, ColumnValue)
            Case MyExcel.ValueTypes.IsBoolean
                If ColumnValue.ToLower = "true" Then
                    Me.Document.SetCellValue(RowNumber, ColNumber, True)
                ElseIf ColumnValue.ToLower = "false" Then
                    Me.Document.SetCellValue(RowNumber, ColNumber, False)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Text written through this overload is aligned top-left, the same defaults as the row and
    ''' column SetCellValue overloads.
    ''' </summary>
    Public Sub SetCellValueByReference(CellReference As String, CellValue As String, ValueType As MyExcel.ValueTypes)
        SetCellValueByReference(CellReference, CellValue, ValueType, VerticalAlignmentValues.Top, HorizontalAlignmentValues.Left)
    End Sub

    Public Sub SetCellValueByReference(CellReference As String, CellValue As String)
        SetCellValueByReference(CellReference, CellValue, ValueTypes.Strings, VerticalAlignmentValues.Top, HorizontalAlignmentValues.Left)
    End Sub

    ''' <summary>
    ''' Sets the value of a cell given by its cell reference, and its alignment.
    ''' </summary>
    ''' <param name="CellReference"></param>
    ''' <param name="ColumnValue"></param>
    ''' <param name="ValueType"></param>
    ''' <param name="vAlignment"></param>
    ''' <param name="hAlignment"></param>
    ''' <remarks></remarks>
    Public Sub SetCellValueByReference(CellReference As String, ColumnValue As String, ValueType As MyExcel.ValueTypes, vAlignment As VerticalAlignmentValues, hAlignment As HorizontalAlignmentValues)
        ' Mirrors the row and column overload, but takes an A1 reference such as "C5"; the
        ' empty-date, Val and true/false rules are the same.
        Select Case ValueType
            Case MyExcel.ValueTypes.Dates
                If Len(ColumnValue) = 0 Then
                    Me.Document.SetCellValue(CellReference, "")
                Else
                    Me.Document.SetCellValue(CellReference, CDate(ColumnValue))
                End If
            Case MyExcel.ValueTypes.Numbers
                Me.Document.SetCellValue(CellReference, Val(ColumnValue))
            Case MyExcel.ValueTypes.Strings
                Me.Document.SetCellValue(CellReference, ColumnValue)
            Case MyExcel.ValueTypes.IsBoolean
                If ColumnValue.ToLower = "true" Then
                    Me.Document.SetCellValue(CellReference, True)
                ElseIf ColumnValue.ToLower = "false" Then
                    Me.Document.SetCellValue(CellReference, False)
                End If
        End Select
        'Set Cell Alignment
        Me.SetCellAlignment(CellReference, vAlignment, hAlignment)
    End Sub

    ''' <summary>
    ''' Only Custom makes SetMargins read its four margin arguments.
    ''' </summary>
    Public Enum MarginsEnum
        Normal
        Wide
        Narrow
        Custom
    End Enum
    ''' <summary>
    ''' The three single-cell setters handle all four members; AddRow and AddColumn have no
    ''' IsBoolean case, so values passed to them with IsBoolean are not written at all.
    ''' </summary>
    Public Enum ValueTypes
        Numbers
        Dates
        Strings
        IsBoolean
    End Enum

    ''' <summary>
    ''' Members ending in Max map to the library's 100-percent stacked types in ChartRender, for
    ''' example StackedColumnMax to StackedColumn100 and StackedBarMax3D to StackedBar1003D.
    ''' </summary>
    Public Enum ChartTypeEnum
        Area
        Area3D
        Line
        Line3D
        Stock
        Radar
        Scatter
        Pie
        Pie3D
        Doughnut
        Bar
        Bar3D
        OfPie
        Surface
        Surface3D
        Bubble
        Bubble3D
        ClusteredColumn
        StackedColumn
        StackedColumnMax
        ClusteredColumn3D
        StackedColumn3D
        StackedColumnMax3D
        Column3D
        ClusteredCylinder
        StackedCylinder
        StackedCylinderMax
        Cylinder3D
        ClusteredCone
        StackedCone
        StackedConeMax
        Cone3D
        ClusteredPyramid
        StackedPyramid
        StackedPyramidMax
        Pyramid3D
        StackedArea
        StackedAreaMax
        StackedArea3D
        StackedAreaMax3D
        ClusteredBar
        StackedBar
        StackedBarMax
        ClusteredBar3D
        StackedBar3D
        StackedBarMax3D
        ClusteredHorizontalCylinder
        StackedHorizontalCylinder
        StackedHorizontalCylinderMax
        ClusteredHorizontalCone
        StackedHorizontalCone
        StackedHorizontalConeMax
        ClusteredHorizontalPyramid
        StackedHorizontalPyramid
        StackedHorizontalPyramidMax
        StackedLine
        StackedLineMax
        LineWithMarkers
        StackedLineWithMarkers
        StackedLineWithMarkersMax
        WireframeSurface3D
        Contour
        WireframeContour
    End Enum

#Region "Parameter Names and Values & Data Bar"

    ''' <summary>
    ''' Created in New; names are keys, so each field name can be added once.
    ''' </summary>
    Private MyFields As Dictionary(Of String, String)

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException when FieldName is already present, so a repeated
    ''' name raises an error instead of replacing the earlier value.
    ''' </summary>
    Public Sub AddField(FieldName As String, FieldValue As String)
        Me.MyFields.Add(FieldName, FieldValue)
    End Sub
#End Region

#Region "Colours"

    ''' <summary>
    ''' One queued colour for a single data point. PointColor holds the colour, and positions are
    ''' 1-based, as SetChartDataPointToDifferentColors uses them.
    ''' </summary>
    Public Class DataPointColor
        Property SeriesPosition As Integer
        Property DataPointPosition As Integer
        Property PointColor As Color
    End Class

    ''' <summary>
    ''' Accepts anything ColorTranslator.FromHtml reads, such as "#FF0000" or a named colour like
    ''' "Red". New colours go after the 49 built-in ones, so the first colour added is index 49 and
    ''' is used for the 50th point by SetChartDataPointToDifferentColors.
    ''' </summary>
    Public Sub AddColor(col As String)
        Me.SystemColours.Add(SystemDrawingColorFromHTMLColor(col))
    End Sub

    Private Function SystemDrawingColorFromHTMLColor(sHTMLColor As String) As Color
        Return ColorTranslator.FromHtml(sHTMLColor)
    End Function
#End Region

    ''' <summary>
    ''' Updates the workspace document attributes after the document has been created
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateDocumentProperties()
        ' Copies the six descriptive properties into the document; they reach disk only on the
        ' next Save or SaveAs, and a property left at "" is written as "".
        If Me.IsOpen Then
            Me.Document.DocumentProperties.Creator = Me.Creator
            Me.Document.DocumentProperties.ContentStatus = Me.ContentStatus
            Me.Document.DocumentProperties.Title = Me.Title
            Me.Document.DocumentProperties.Description = Me.Description
            Me.Document.DocumentProperties.Category = Me.Category
            Me.Document.DocumentProperties.Subject = Me.Subject
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' The new sheet is also selected, so cell, chart and page calls that follow act on it rather
    ''' than on the sheet that was active before.
    ''' </summary>
    Public Sub AddWorkSheet(strName As String)
        If Me.IsOpen Then
            Me.Document.AddWorksheet(strName)
            Me.Document.SelectWorksheet(strName)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' This overload passes a string straight to the library's column-name form of SetColumnWidth,
    ''' so it expects a column letter such as "C"; the Integer overload below sets a range of
    ''' columns instead.
    ''' </summary>
    Public Sub SetColumnWidth(ColumnNumber As String, ColumnWidth As Double)
        If Me.IsOpen Then
            Me.Document.SetColumnWidth(ColumnNumber, ColumnWidth)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Removes the named sheet from the workbook held in memory; the file changes only when the
    ''' workbook is saved.
    ''' </summary>
    Public Sub DeleteWorkSheet(strName As String)
        If Me.IsOpen Then
            Me.Document.DeleteWorksheet(strName)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' The same method undoes a merge: with bMerge set to False the same range is unmerged instead.
    ''' </summary>
    Public Sub MergeCells(FromCellReference As String, ToCellReference As String, Optional ByVal bMerge As Boolean = True)
        If Me.IsOpen Then
            If bMerge Then
                Me.Document.MergeWorksheetCells(FromCellReference, ToCellReference)
            Else
                Me.Document.UnmergeWorksheetCells(FromCellReference, ToCellReference)
            End If
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Rows from StartRow down move further down by NoOfRowsToInsert to make room; for example
    ''' InsertRows(5, 2) leaves rows 5 and 6 empty and moves the old row 5 to row 7.
    ''' </summary>
    Public Sub InsertRows(StartRow As Integer, Optional ByVal NoOfRowsToInsert As Integer = 1)
        If Me.IsOpen Then
            Me.Document.InsertRow(StartRow, NoOfRowsToInsert)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub InsertColumns(StartColumn As Integer, Optional ByVal NoOfColumnsToInsert As Integer = 1)
        If Me.IsOpen Then
            Me.Document.InsertColumn(StartColumn, NoOfColumnsToInsert)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' The counterpart of InsertRows: NoOfRowsToDelete rows starting at StartRow are removed and
    ''' the rows below move up.
    ''' </summary>
    Public Sub DeleteRows(StartRow As Integer, Optional ByVal NoOfRowsToDelete As Integer = 1)
        If Me.IsOpen Then
            Me.Document.DeleteRow(StartRow, NoOfRowsToDelete)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub DeleteColumns(StartColumn As Integer, Optional ByVal NoOfColumnsToDelete As Integer = 1)
        If Me.IsOpen Then
            Me.Document.DeleteColumn(StartColumn, NoOfColumnsToDelete)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub HideRow(RowNumber As Integer)
        If Me.IsOpen Then
            Me.Document.HideRow(RowNumber)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Gives every column from StartColumn to EndColumn the same width.
    ''' </summary>
    Public Sub SetColumnWidth(StartColumn As Integer, EndColumn As Integer, ColumnWidth As Double)
        If Me.IsOpen Then
            Me.Document.SetColumnWidth(StartColumn, EndColumn, ColumnWidth)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Gives every row from StartRow to EndRow the same height; unlike the single-row overload, the
    ''' height here is an Integer.
    ''' </summary>
    Public Sub SetRowHeight(StartRow As Integer, EndRow As Integer, RowHeight As Integer)
        If Me.IsOpen Then
            Me.Document.SetRowHeight(StartRow, EndRow, RowHeight)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' HideColumn and ShowColumn are a pair; ShowColumn calls UnhideColumn to reverse a hide.
    ''' </summary>
    Public Sub HideColumn(ColumnNumber As Integer)
        If Me.IsOpen Then
            Me.Document.HideColumn(ColumnNumber)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub ShowColumn(ColumnNumber As Integer)
        If Me.IsOpen Then
            Me.Document.UnhideColumn(ColumnNumber)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Copies the row and leaves the source in place; the CutAndPaste methods below pass True as
    ''' the extra argument so the source is moved rather than copied.
    ''' </summary>
    Public Sub CopyAndPasteRow(FromRow As Integer, ToRow As Integer)
        If Me.IsOpen Then
            Me.Document.CopyRow(FromRow, ToRow)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub CopyAndPasteColumn(FromColumn As Integer, ToColumn As Integer)
        If Me.IsOpen Then
            Me.Document.CopyColumn(FromColumn, ToColumn)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' The True flag asks the library to cut the column, so FromColumn does not keep its content
    ''' after the paste.
    ''' </summary>
    Public Sub CutAndPasteColumn(FromColumn As Integer, ToColumn As Integer)
        If Me.IsOpen Then
            Me.Document.CopyColumn(FromColumn, ToColumn, True)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Moves the block of rows StartRow to EndRow so it starts at PasteToRow, cutting rather than
    ''' copying because of the True flag.
    ''' </summary>
    Public Sub CutAndPasteRows(StartRow As Integer, EndRow As Integer, PasteToRow As Integer)
        If Me.IsOpen Then
            Me.Document.CopyRow(StartRow, EndRow, PasteToRow, True)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Builds rich text: when strTitle is non-empty it becomes a bold first line in the title font,
    ''' and the comment text follows in the default font. For example title "Note" and comment
    ''' "Check totals" show "Note" in bold above "Check totals".
    ''' </summary>
    Public Sub SetCellComment(CellReference As String, sAuthor As String, strTitle As String, strComment As String, Optional ByVal TitleFontName As String = "Tahoma", Optional ByVal TitleFontSize As Integer = 9)
        ' Comment the Column Header
        If Me.IsOpen Then

            Dim fontTitle As SLFont = Me.Document.CreateFont()
            fontTitle.SetFont(TitleFontName, TitleFontSize)
            fontTitle.Bold = True

            'Similar to the SLFont, create a SLRstType object to hold the text we will
            'insert into the cell. This object will hold text with different font
            'specifications.
            Dim rtxt As SLRstType = Me.Document.CreateRstType()

            'If we have a title, then We add the title and specify the font to use.
            If Len(strTitle) > 0 Then
                ' vbNewLine is what puts the title on a line of its own; with no title the comment
                ' text starts on the first line.
                rtxt.AppendText(String.Concat(strTitle, vbNewLine), fontTitle)
            End If

            'Add the comment to the cell

            rtxt.AppendText(strComment)

            'Finally, declare and instantiate a SLComment object. You need to set the
            'author and the comment text.
            Dim slc As SLComment = Me.Document.CreateComment()
            slc.Author = sAuthor
            slc.SetText(rtxt)

            'Insert the comment into the cell.
            'For the comment to show, by default, you have to move your mouse over the cell.

            Me.Document.InsertComment(CellReference, slc)

        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Applies one of the library's built-in named styles to a single cell; the overload after it
    ''' applies the same kind of style to a whole range.
    ''' </summary>
    Public Sub SetCellStyle(CellReference As String, Optional ByVal cStyle As SLNamedCellStyleValues = SLNamedCellStyleValues.Normal)
        If Me.IsOpen Then
            Me.Document.ApplyNamedCellStyle(CellReference, cStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub SetCellStyle(StartCellReference As String, EndCellReference As String, Optional ByVal cStyle As SLNamedCellStyleValues = SLNamedCellStyleValues.Normal)
        If Me.IsOpen Then
            Me.Document.ApplyNamedCellStyle(StartCellReference, EndCellReference, cStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub SetCellStyle(RowNumber As Integer, ColumnNumber As Integer, CellReference As String, Optional ByVal cStyle As SLNamedCellStyleValues = SLNamedCellStyleValues.Normal)
        If Me.IsOpen Then
            Me.Document.ApplyNamedCellStyle(RowNumber, ColumnNumber, cStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Same rich-text comment as the reference overload, addressed by row and column numbers.
    ''' </summary>
    Public Sub SetCellComment(RowNumber As Integer, ColumnNumber As Integer, sAuthor As String, strTitle As String, strComment As String, Optional ByVal TitleFontName As String = "Tahoma", Optional ByVal TitleFontSize As Integer = 9)
        ' Comment the Column Header
        If Me.IsOpen Then

            Dim fontTitle As SLFont = Me.Document.CreateFont()
            fontTitle.SetFont(TitleFontName, TitleFontSize)
            fontTitle.Bold = True

            'Similar to the SLFont, create a SLRstType object to hold the text we will
            'insert into the cell. This object will hold text with different font
            'specifications.
            Dim rtxt As SLRstType = Me.Document.CreateRstType()

            'If we have a title, then We add the title and specify the font to use.
            If Len(strTitle) > 0 Then
                rtxt.AppendText(String.Concat(strTitle, vbNewLine), fontTitle)
            End If

            'Add the comment to the cell

            rtxt.AppendText(strComment)

            'Finally, declare and instantiate a SLComment object. You need to set the
            'author and the comment text.
            Dim slc As SLComment = Me.Document.CreateComment()
            slc.Author = sAuthor
            slc.SetText(rtxt)

            Me.Document.InsertComment(RowNumber, ColumnNumber, slc)

        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' ActivateWorkSheet and SelectWorkSheet both call this; together with AddWorkSheet,
    ''' CopyWorkSheet and SetTabColor, it decides which sheet all later cell, chart and page calls
    ''' act on.
    ''' </summary>
    Public Sub SetActiveWorkSheet(strName As String)
        If Me.IsOpen Then
            Me.Document.SelectWorksheet(strName)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' The file path is given to SLPicture as is, with no WebSite.MapPath step, and the two numbers
    ''' set the picture's top-left corner.
    ''' </summary>
    Public Sub InsertPicture(BottomOfRow As Integer, RightOfColumn As Integer, picFile As String)
        If Me.IsOpen Then
            Dim slp As New SLPicture(picFile)
            slp.SetPosition(BottomOfRow, RightOfColumn) ' the position of the top-left corner of the picture as well.
            Me.Document.InsertPicture(slp)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' The file path is passed to the library unchanged; RemoveBackgroupPicture removes the picture
    ''' again.
    ''' </summary>
    Public Sub SetBackgroupPicture(picFile As String)
        If Me.IsOpen Then
            Me.Document.AddBackgroundPicture(picFile)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' With bHasHeader the DataTable's column names fill the first row at the given position and
    ''' the data starts on the row below it; without it the data starts on that first row.
    ''' </summary>
    Public Sub WorkSheetFromDataTable(dt As DataTable, PutAtRowNumber As Integer, PutAtColumnNumber As Integer, Optional ByVal bHasHeader As Boolean = True)
        If Me.IsOpen Then
            Me.Document.ImportDataTable(PutAtRowNumber, PutAtColumnNumber, dt, bHasHeader)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub WorkSheetFromDataTable(dt As DataTable, CellReference As String, Optional ByVal bHasHeader As Boolean = True)
        If Me.IsOpen Then
            Me.Document.ImportDataTable(CellReference, dt, bHasHeader)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

#Region "Tables"

    ''' <summary>
    ''' Describes a table for InsertTable. The ColumnsTo* values are comma-separated column
    ''' positions inside the table, such as "2,4", in the same numbering that puts TotalLabel in
    ''' column 1.
    ''' </summary>
    Public Class Table

        Public Property StartCellReference As String = ""
        Public Property EndCellReference As String = ""
        Public Property StyleType As SLTableStyleTypeValues
        Public Property HasTotals As Boolean = False
        Public Property TotalLabel As String = "Totals"
        Public Property ColumnsToSum As String = ""
        Public Property ColumnsToAverage As String = ""
        Public Property ColumnsToGetMinimum As String = ""
        Public Property ColumnsToGetMaximum As String = ""
        Public Property ColumnsToGetStdDeviation As String = ""
        Public Property BandColumns As Boolean = True
        Public Property BandRows As Boolean = True
        Public Property StyleFirstColumn As Boolean = True
        Public Property StyleLastColumn As Boolean = True
        ''' <summary>
        ''' 0 means no sorting; any positive column position makes InsertTable sort by that column,
        ''' in the direction given by SortAscending.
        ''' </summary>
        Public Property SortBy As Integer = 0
        Public Property SortAscending As Boolean = True
    End Class

    Public Sub InsertTable(myTbl As Table)
        If Me.IsOpen Then
            ' StartCellReference and EndCellReference are A1-style corners of the table, such as
            ' "A1" and "D20"; everything after this configures the table before it is inserted.
            Dim oSLTable As SLTable = Me.Document.CreateTable(myTbl.StartCellReference, myTbl.EndCellReference)

            '' Set style of Table
            oSLTable.SetTableStyle(myTbl.StyleType)
            oSLTable.HasTotalRow = myTbl.HasTotals
            ' The label always goes in the table's first column, so a sum or average asked for
            ' column 1 would share that cell.
            oSLTable.SetTotalRowLabel(1, myTbl.TotalLabel) '' Put label in first column

            '' Summing
            Dim ctr As Integer = 0
            Dim ubr As Integer = 0
            Dim ArrList() As String = New String(-1) {}
            ' For example "2, 4" gives Sum totals in columns 2 and 4, since Val skips the leading
            ' space. Split on an empty string gives one empty element, which Val turns into 0, so
            ' each of these five loops runs at least once.
            ArrList = Split(myTbl.ColumnsToSum, ",")
            ubr = UBound(ArrList)
            For ctr = 0 To ubr
                oSLTable.SetTotalRowFunction(Val(ArrList(ctr)), SLTotalsRowFunctionValues.Sum)
            Next

            ''Average
            ArrList = Split(myTbl.ColumnsToAverage, ",")
            ubr = UBound(ArrList)
            For ctr = 0 To ubr
                oSLTable.SetTotalRowFunction(Val(ArrList(ctr)), SLTotalsRowFunctionValues.Average)
            Next

            ''get minimum
            ArrList = Split(myTbl.ColumnsToGetMinimum, ",")
            ubr = UBound(ArrList)
            For ctr = 0 To ubr
                oSLTable.SetTotalRowFunction(Val(ArrList(ctr)), SLTotalsRowFunctionValues.Minimum)
            Next

            ''get maximum
            ArrList = Split(myTbl.ColumnsToGetMaximum, ",")
            ubr = UBound(ArrList)
            For ctr = 0 To ubr
                oSLTable.SetTotalRowFunction(Val(ArrList(ctr)), SLTotalsRowFunctionValues.Maximum)
            Next

            ''get Standard Deviation
            ArrList = Split(myTbl.ColumnsToGetStdDeviation, ",")
            ubr = UBound(ArrList)
            For ctr = 0 To ubr
                oSLTable.SetTotalRowFunction(Val(ArrList(ctr)), SLTotalsRowFunctionValues.StandardDeviation)
            Next

            '' Formating
            oSLTable.HasBandedColumns = myTbl.BandColumns
            oSLTable.HasBandedRows = myTbl.BandRows
            oSLTable.HasFirstColumnStyled = myTbl.StyleFirstColumn
            oSLTable.HasLastColumnStyled = myTbl.StyleLastColumn

            ''Activate sorting for the given column
            If myTbl.SortBy > 0 Then
                ' Sorting is set up only for a positive SortBy, which is how the 0 default turns
                ' it off.
                oSLTable.Sort(myTbl.SortBy, myTbl.SortAscending)
            End If

            ' Added to the document only after all options are set.
            Me.Document.InsertTable(oSLTable)


        Else
            Throw New Exception("The Excel File should be opened.")
        End If


    End Sub

#End Region

#Region "Set Names"

    ''' <summary>
    ''' Keeps only the letters A to Z, upper-cased, in their original order; for example "$b$12"
    ''' gives "B" and "AA7" gives "AA". Any other character is dropped.
    ''' </summary>
    Private Function ExtractAlpha(strValue As String) As String
        Dim ctr As Integer = 0
        Dim ln As Integer = Len(strValue)
        Dim pos As Integer = 0
        Dim sChar As String = ""
        Dim strTemp As String = ""
        For ctr = 1 To ln
            sChar = Mid(strValue, ctr, 1).ToUpper
            pos = InStr(1, "ABCDEFGHIJKLMNOPQRSTUVWXYZ", sChar)
            If pos > 0 Then
                strTemp &= sChar
            End If
        Next
        ExtractAlpha = strTemp
    End Function

    ''' <summary>
    ''' Keeps digits and the minus sign and drops everything else: "c10" gives "10", and "AB-3x4"
    ''' gives "-34".
    ''' </summary>
    Private Function ExtractNumbers(strValue As String) As String
        Dim ctr As Integer = 0
        Dim ln As Integer = Len(strValue)
        Dim pos As Integer = 0
        Dim sChar As String = ""
        Dim strTemp As String = ""
        For ctr = 1 To ln
            sChar = Mid(strValue, ctr, 1).ToUpper
            pos = InStr(1, "-0123456789", sChar)
            If pos > 0 Then
                strTemp &= sChar
            End If
        Next
        ExtractNumbers = strTemp
    End Function


    Public Sub SetRangeName(strRangeName As String, strSheetName As String, StartRange As String, EndRange As String)
        If Me.IsOpen Then
            ' Builds an absolute reference from the letters and digits of each cell, with the
            ' letters upper-cased. Example: sheet "Data", "a1" and "C10" give "Data!$A$1:$C$10".
            Me.Document.SetDefinedName(strRangeName, strSheetName & "!$" & ExtractAlpha(StartRange) & "$" & ExtractNumbers(StartRange) & ":$" & ExtractAlpha(EndRange) & "$" & ExtractNumbers(EndRange))
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Builds a single absolute cell reference in the same way as SetRangeName, so sheet "Data" and
    ''' "b7" give "Data!$B$7".
    ''' </summary>
    Public Sub SetCellName(strRangeName As String, strSheetName As String, CellReference As String)
        If Me.IsOpen Then
            Me.Document.SetDefinedName(strRangeName, strSheetName & "!$" & ExtractAlpha(CellReference) & "$" & ExtractNumbers(CellReference))
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' For example the name "Total" is written into the cell as the text "=Total", through the same
    ''' string SetCellValue that SetCellFormular uses.
    ''' </summary>
    Public Sub SetCellValueAsToRangeName(RowNumber As Integer, ColumnNumber As Integer, strRangeName As String)
        If Me.IsOpen Then
            ''You can specify a defined name as the cell's value.
            Me.Document.SetCellValue(RowNumber, ColumnNumber, "=" + strRangeName)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub RemoveBackgroupPicture()
        If Me.IsOpen Then
            Me.Document.DeleteBackgroundPicture()
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub ActivateWorkSheet(strName As String)
        Me.SetActiveWorkSheet(strName)
    End Sub

    Public Sub SelectWorkSheet(strName As String)
        Me.SetActiveWorkSheet(strName)
    End Sub

    ''' <summary>
    ''' Plain comment with no author and no bold title; the rich-text overloads above add both.
    ''' </summary>
    Public Sub SetCellComment(CellReference As String, ByVal strComment As String)
        ' Comment the Column Header
        If Me.IsOpen Then
            Dim slc As SLComment = Me.Document.CreateComment()
            slc.SetText(strComment)
            Me.Document.InsertComment(CellReference, slc)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub SetCellComment(RowNumber As Integer, ColumnNumber As Integer, ByVal strComment As String)
        '' Comment the Column Header
        If Me.IsOpen Then

            Dim slc As SLComment = Me.Document.CreateComment()
            slc.SetText(strComment)
            Me.Document.InsertComment(RowNumber, ColumnNumber, slc)

        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Reads the cell's current style through GetCellStyle, which also checks IsOpen, adds a single
    ''' underline and writes the style back, so the rest of the cell's formatting is kept.
    ''' </summary>
    Public Sub UnderlineCell(CellReference As String)
        If Me.IsOpen Then
            Dim oSLStyle As SLStyle = Me.GetCellStyle(CellReference)
            oSLStyle.SetFontUnderline(UnderlineValues.Single)
            Me.Document.SetCellStyle(CellReference, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub


    Public Sub UnderlineCell(RowNumber As Integer, ColumnNumber As Integer)
        If Me.IsOpen Then
            Dim oSLStyle As SLStyle = Me.GetCellStyle(RowNumber, ColumnNumber)
            oSLStyle.SetFontUnderline(UnderlineValues.Single)
            Me.Document.SetCellStyle(RowNumber, ColumnNumber, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the cell's style object; changes made to it reach the sheet only when it is passed
    ''' back to SetCellStyle, as UnderlineCell does.
    ''' </summary>
    Public Function GetCellStyle(CellReference As String) As SLStyle
        If Me.IsOpen Then
            Return Me.Document.GetCellStyle(CellReference)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Function

    Public Function GetCellStyle(RowNumber As Integer, ColumnNumber As Integer) As SLStyle
        If Me.IsOpen Then
            Return Me.Document.GetCellStyle(RowNumber, ColumnNumber)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Function

    ''' <summary>
    ''' Returns the cell's content as a string through GetCellValueAsString, whatever type it was
    ''' written as.
    ''' </summary>
    Public Function GetCellValue(RowNumber As Integer, ColumnNumber As Integer) As String
        If Me.IsOpen Then
            Return Me.Document.GetCellValueAsString(RowNumber, ColumnNumber)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Function

#End Region

#Region "Column Width"

    'http://www.xmeta.com/blog/Lists/Posts/Post.aspx?ID=21
    ' http://www.codeproject.com/Articles/46653/Measuring-the-text-dimensions-in-Excel-Character
    ' http://www.pvrtechnologies.com/wordpress/post/2013/10/07/c-net-community-controls-autofit-and-fix-column-with-cell-auto.aspx
    ' http://www.codesolutiononline.com/index.php/technology-tips/516-excel-get-and-set-column-widths.html
    ' http://exceljet.net/excel-column-width-autofit-autofitcolumn
    Private Function GetMaxColumnWidth(ColumnNumber As Integer, Optional ByVal iStartRow As Integer = 1, Optional ByVal iTotalRows As Integer = 0, Optional ByVal bUseHeaderOnly As Boolean = True) As Double
        ' Measures the rendered text of each cell from iStartRow to TotalRows and returns the
        ' widest result. With the default bUseHeaderOnly only the first row is measured, and a
        ' non-zero iTotalRows permanently replaces the TotalRows property.
        If Me.IsOpen Then
            Dim lStart As Integer = 0
            Dim dblColumnWidth As Double = 0
            If iTotalRows <> 0 Then
                TotalRows = iTotalRows
            End If
            For lStart = iStartRow To TotalRows
                Dim oSLStyle As New SLStyle
                oSLStyle = Me.Document.CreateStyle
                oSLStyle = Me.Document.GetCellStyle(lStart, ColumnNumber)
                Dim myStr As String = Me.Document.GetCellValueAsString(lStart, ColumnNumber).ToString()
                ' The measuring font is built from the cell's own font name and size, so a cell
                ' with a larger font produces a wider column.
                Dim myFont As New Font(oSLStyle.Font.FontName, oSLStyle.Font.FontSize)
                Dim mySize As Size = TextRenderer.MeasureText(myStr, myFont)
                ' Converts the measured pixel width into a column width. Example: 70 pixels gives
                ' (70 / 7 * 256 - 18) / 256 = 9.9297, and adding 0.02 then rounding to two places
                ' gives 9.95.
                Dim myWidth As Double = (mySize.Width / 7D * 256 - 18D) / 256D
                myWidth = Decimal.Round(CDec(myWidth) + 2D / 100, 2)
                ' char width(5.43) + padding (pixels=5/7) + gridlines(1)
                If dblColumnWidth < myWidth Then dblColumnWidth = myWidth
                ' In header-only mode the loop stops after the first row, so a single measurement
                ' decides the width.
                If bUseHeaderOnly Then Exit For
            Next
            Return dblColumnWidth
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Function


    ''' <summary>
    ''' Measures "." on its own and the text with "." appended, then subtracts the two widths, so
    ''' the padding TextRenderer adds once per call cancels out. For example 6 pixels for "." and 24
    ''' for "abc." give 18 for "abc".
    ''' </summary>
    Private Function MeasureText(Text As String, Font As Font) As Size
        Dim stringFormatFlags As TextFormatFlags = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix
        Dim proposedSize As Size = New Size(Integer.MaxValue, Integer.MaxValue)
        Dim singleWhiteSpaceSize As Size = TextRenderer.MeasureText(".", Font, proposedSize, stringFormatFlags)
        Dim doubleWhiteSpaceSize As Size = TextRenderer.MeasureText(Text & ".", Font, proposedSize, stringFormatFlags)
        Dim textSizeWithoutExtraPadding As Size = New Size(doubleWhiteSpaceSize.Width - singleWhiteSpaceSize.Width, doubleWhiteSpaceSize.Height)
        MeasureText = textSizeWithoutExtraPadding
    End Function

    ''' <summary>
    ''' Sets the column to the width GetMaxColumnWidth measured, so the column can end narrower as
    ''' well as wider than before.
    ''' </summary>
    Private Sub AutoFitCellWidth(ColumnNumber As Integer, Optional ByVal iStartRow As Integer = 1, Optional ByVal iTotalRows As Integer = 0, Optional ByVal bUseHeaderOnly As Boolean = True)
        If Me.IsOpen Then
            Dim MinWidth As Double = GetMaxColumnWidth(ColumnNumber, iStartRow, TotalRows, bUseHeaderOnly)
            Me.Document.SetColumnWidth(ColumnNumber, MinWidth)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Sets the autofit (fix the colum width of cell content) for a range of columns
    ''' </summary>
    ''' <param name="EndColumn"></param>
    ''' <param name="StartColumn"></param>
    ''' <remarks> http://www.pvrtechnologies.com/wordpress/post/2013/10/07/c-net-community-controls-autofit-and-fix-column-with-cell-auto.aspx</remarks>
    Public Sub SetCellAutoFit(EndColumn As Integer, Optional ByVal StartColumn As Integer = 1)
        ' Relies on the library's own AutoFitColumn across StartColumn to EndColumn. There is no
        ' IsOpen check, and any exception, including one caused by a Nothing Document, is
        ' discarded, so the call returns quietly either way.
        Try
            Me.Document.AutoFitColumn(StartColumn, EndColumn)
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetCellValue(CellReference As String) As String
        If Me.IsOpen Then
            Return Me.Document.GetCellValueAsString(CellReference)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Function


    ''' <summary>
    ''' The formula text goes to the string form of SetCellValue unchanged, for example
    ''' "=SUM(A1:A5)"; the overload below does the same by cell reference.
    ''' </summary>
    Public Sub SetCellFormular(RowNumber As Integer, ColumnNumber As Integer, sFormular As String)
        If Me.IsOpen Then
            Me.Document.SetCellValue(RowNumber, ColumnNumber, sFormular)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub SetCellFormular(CellReferencence As String, sFormular As String)
        If Me.IsOpen Then
            Me.Document.SetCellValue(CellReferencence, sFormular)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Renames the sheet in the workbook held in memory; it does not change which sheet is
    ''' selected.
    ''' </summary>
    Public Sub RenameWorkSheet(strOldName As String, NewName As String)
        If Me.IsOpen Then
            Me.Document.RenameWorksheet(strOldName, NewName)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' The copy is selected straight away, so calls that follow act on NewName rather than on the
    ''' source sheet.
    ''' </summary>
    Public Sub CopyWorkSheet(strOldName As String, NewName As String)
        If Me.IsOpen Then
            Me.Document.CopyWorksheet(strOldName, NewName)
            Me.Document.SelectWorksheet(NewName)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Moves the named sheet to NewPosition in the workbook's sheet order.
    ''' </summary>
    Public Sub MoveWorkSheet(strName As String, NewPosition As Integer)
        If Me.IsOpen Then
            Me.Document.MoveWorksheet(strName, NewPosition)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Starts an empty workbook in memory and only records the names; nothing is written to disk
    ''' until Save or SaveAs, and Save then writes to the mapped FileName.
    ''' </summary>
    Public Sub CreateWorkBook(sFileName As String)
        Me.Document = New SLDocument()
        Me.OriginalFile = sFileName
        Me.FileName = WebSite.MapPath(sFileName)
        Me.IsOpen = True

    End Sub

    ''' <summary>
    ''' Opens a workbook from a template and saves it as a target file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OpenWorkBookFromTemplate()
        ' Both SourceTemplate and TargetFile have to be non-empty. The steps run in this order:
        ' delete any old target, copy the template over it, then open the copy, so the template
        ' itself is never modified.
        If Len(Me.SourceTemplate) > 0 And Len(Me.TargetFile) > 0 Then

            '' Delete the targetfile if it already exists.
            WebSite.File_Delete(Me.TargetFile)

            '' Copy template to targetfile
            WebSite.File_Copy(Me.SourceTemplate, Me.TargetFile, True)

            '' Set file names
            Me.OriginalFile = Me.TargetFile
            Me.FileName = WebSite.MapPath(Me.TargetFile)

            '' Open Workbook
            Me.Document = New SLDocument(Me.FileName)

            '' Set Opened Flag
            Me.IsOpen = True
        Else
            Throw New Exception("The template and target files have not been specified.")
        End If
    End Sub

    ''' <summary>
    ''' Opens an existing workbook in the path specified
    ''' </summary>
    ''' <param name="sFileName"></param>
    ''' <remarks></remarks>
    Public Sub OpenWorkBook(sFileName As String)
        ' The SLDocument constructor reads the mapped file; if it throws, IsOpen is left as it
        ' was, because it is set only after the document has been created.
        Me.OriginalFile = sFileName
        Me.FileName = WebSite.MapPath(sFileName)
        Me.Document = New SLDocument(Me.FileName)
        Me.IsOpen = True

    End Sub

    '' Enables us to view the opened Excel Workbook.
    Public Sub View(sFileName As String)
        ' An empty sFileName keeps the current FileName, which is how a workbook that is already
        ' open gets streamed without naming it again.
        If Len(sFileName) > 0 Then
            Me.FileName = sFileName

        End If


        If Not Me.IsOpen Then
            Me.OpenWorkBook(Me.FileName)
        End If

        ' Clearing the response first makes sure nothing already buffered ends up in front of the
        ' workbook bytes.
        HttpContext.Current.Response.Clear()

        HttpContext.Current.Response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
        ' The attachment disposition makes the browser download the file, using the last part of
        ' FileName as the suggested name.
        HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename=" & Path.GetFileName(Me.FileName))

        ' The workbook in memory is written straight to the response stream, not to disk.
        ' Response.End stops the request in ASP.NET by raising ThreadAbortException, so nothing
        ' after View in the same request runs.
        Me.Document.SaveAs(HttpContext.Current.Response.OutputStream)
        HttpContext.Current.Response.End()

    End Sub

    ''' <summary>
    ''' Reads the cell's existing style, changes only the bold flag and writes it back, so font,
    ''' fill and alignment stay as they were.
    ''' </summary>
    Public Sub SetCellBold(Reference As String, bBold As Boolean)
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(Reference)
            oSLStyle.Font.Bold = bBold
            Me.Document.SetCellStyle(Reference, oSLStyle)

        Else
            Throw New Exception("The Excel file should be opened!")
        End If
    End Sub

    ''' <summary>
    ''' Reads the cell's existing style, lets SetCellStyleBackGround set a solid fill on that
    ''' object, then writes it back to the cell.
    ''' </summary>
    Public Sub SetCellBackColor(Reference As String, BackColor As Color)
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(Reference)
            Me.SetCellStyleBackGround(oSLStyle, BackColor)
            Me.Document.SetCellStyle(Reference, oSLStyle)

        Else
            Throw New Exception("The Excel file should be opened!")
        End If
    End Sub


    ''' <summary>
    ''' Writes the values across one row, starting at StartColumn and moving one column right per
    ''' value, and styles every cell the same way. Example: AddRow(2, 3, Strings, True,
    ''' Color.LightGray, Center, "A", "B") fills C2 and D2 with bold, centred, grey, bordered text.
    ''' </summary>
    Public Sub AddRow(RowNumber As Integer, StartColumn As Integer, ValueTypeOf As ValueTypes, bBold As Boolean, bColor As System.Drawing.Color, hAlignment As HorizontalAlignmentValues, ParamArray Values() As Object)
        If Me.IsOpen Then
            Dim lC As Integer = StartColumn
            For ctr As Integer = LBound(Values) To UBound(Values)

                Select Case ValueTypeOf
                    Case MyExcel.ValueTypes.Numbers
                        ' Numbers go through Val, so text that does not start with a number is
                        ' written as 0.
                        Document.SetCellValueNumeric(RowNumber, lC, Val(Values(ctr)))

                    Case MyExcel.ValueTypes.Dates
                        Document.SetCellValue(RowNumber, lC, CDate(Values(ctr)))

                    Case MyExcel.ValueTypes.Strings
                        Document.SetCellValue(RowNumber, lC, Values(ctr).ToString())

                End Select

                '' Style the cells
                '' http://polymathprogrammer.com/2013/04/02/spreadsheetlight-working-with-cell-styles/
                '' https://spreadsheetlight.com/files/AllowedIndexedColors.pdf
                Dim oSLStyle As New SLStyle
                oSLStyle = Me.Document.CreateStyle
                oSLStyle = Me.Document.GetCellStyle(RowNumber, lC)

                ' SetBorderAroundStyle only changes the style object; the border reaches the sheet
                ' when SetCellStyle writes the style back a few lines below.
                SetBorderAroundStyle(oSLStyle) ' to add a border around the cell.

                oSLStyle.Font.Bold = bBold
                oSLStyle.Fill.SetPattern(PatternValues.Solid, bColor, Color.Black)
                oSLStyle.SetHorizontalAlignment(hAlignment)
                Me.Document.SetCellStyle(RowNumber, lC, oSLStyle)

                lC += 1
            Next
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub SetBorderAroundCells(EndRow As Integer, EndColumn As Integer, Optional ByVal StartRow As Integer = 1, Optional ByVal StartColumn As Integer = 1)
        '''' http://polymathprogrammer.com/2013/04/02/spreadsheetlight-working-with-cell-styles/
        '''' https://spreadsheetlight.com/files/AllowedIndexedColors.pdf

        Try
            ' Adds a thin black border to every cell in the block, row by row. Any exception,
            ' including the not-open one thrown below, is caught and discarded, so the caller
            ' never sees an error from this method.
            If Me.IsOpen Then
                Dim oSLStyle As New SLStyle
                For r As Integer = StartRow To EndRow ' RowNumber
                    For c As Integer = StartColumn To EndColumn ' ColumnNumber
                        oSLStyle = Me.Document.CreateStyle
                        oSLStyle = Me.Document.GetCellStyle(r, c)
                        SetBorderAroundStyle(oSLStyle) ' to add a border around the cell.
                        Me.Document.SetCellStyle(r, c, oSLStyle)
                    Next
                Next
            Else
                Throw New Exception("The Excel File should be opened.")
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Each column number in the list is handed to the single-column overload, so every listed
    ''' column gets the same format code and alignment.
    ''' </summary>
    Public Sub SetColumnFormatAlignment(sFormatCode As String, myAlignment As HorizontalAlignmentValues, ParamArray ColumnNumbers() As Object)
        If Me.IsOpen Then
            For ctr As Integer = LBound(ColumnNumbers) To UBound(ColumnNumbers)
                Me.SetColumnFormatAlignment(ColumnNumbers(ctr), sFormatCode, myAlignment)
            Next
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' For example SetColumnFormat("#,##0.00", 3, 5) gives columns 3 and 5 the same number format
    ''' through the single-column overload.
    ''' </summary>
    Public Sub SetColumnFormat(sFormatCode As String, ParamArray ColumnNumbers() As Object)
        If Me.IsOpen Then
            For ctr As Integer = LBound(ColumnNumbers) To UBound(ColumnNumbers)
                Me.SetColumnFormat(ColumnNumbers(ctr), sFormatCode)
            Next
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Sets the vertical alignment of a column
    ''' </summary>
    ''' <param name="ColumnNumber"></param>
    ''' <param name="myAlignment"></param>
    ''' <remarks></remarks>
    Public Sub SetColumnVerticalAlignment(ColumnNumber As Integer, Optional myAlignment As VerticalAlignmentValues = VerticalAlignmentValues.Top)
        ' Works on the column style rather than on individual cell styles, so it sets the column's
        ' default.
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetColumnStyle(ColumnNumber)
            oSLStyle.SetVerticalAlignment(myAlignment)
            Me.Document.SetColumnStyle(ColumnNumber, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Sets the vertical alignment of a cell
    ''' </summary>
    ''' <param name="RowNumber"></param>
    ''' <param name="ColumnNumber"></param>
    ''' <param name="myAlignment"></param>
    ''' <remarks></remarks>
    Public Sub SetCellVerticalAlignment(RowNumber As Integer, ColumnNumber As Integer, Optional myAlignment As VerticalAlignmentValues = VerticalAlignmentValues.Top)
        ' Reads the cell's style, changes only the vertical alignment and writes it back.
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(RowNumber, ColumnNumber)
            oSLStyle.SetVerticalAlignment(myAlignment)
            Me.Document.SetCellStyle(RowNumber, ColumnNumber, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub SetCellVerticalAlignment(CellReference As String, Optional myAlignment As VerticalAlignmentValues = VerticalAlignmentValues.Top)
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(CellReference)
            oSLStyle.SetVerticalAlignment(myAlignment)
            Me.Document.SetCellStyle(CellReference, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Each listed column is passed on to the single-column overload with the same alignment.
    ''' </summary>
    Public Sub SetColumnVerticalAlignment(myAlignment As VerticalAlignmentValues, ParamArray ColumnNumbers() As Object)
        If Me.IsOpen Then
            For ctr As Integer = LBound(ColumnNumbers) To UBound(ColumnNumbers)
                Me.SetColumnVerticalAlignment(ColumnNumbers(ctr), myAlignment)
            Next
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub SetColumnVerticalAlignment(StartToEndCol As String, myAlignment As VerticalAlignmentValues)
        If Me.IsOpen Then
            ' The text is a range such as "3-6", which aligns columns 3, 4, 5 and 6. Text without
            ' "-" has no second element and raises IndexOutOfRangeException, and non-numeric parts
            ' become 0 through Val.
            Dim StartCol As Integer = Val(Split(StartToEndCol, "-")(0))
            Dim EndCol As Integer = Val(Split(StartToEndCol, "-")(1))
            For ctr As Integer = StartCol To EndCol
                Me.SetColumnVerticalAlignment(ctr, myAlignment)
            Next
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Each listed column goes to SetColumnAlignment, which changes the column style's horizontal
    ''' alignment.
    ''' </summary>
    Public Sub SetColumnHorizontalAlignment(myAlignment As HorizontalAlignmentValues, ParamArray ColumnNumbers() As Object)
        If Me.IsOpen Then
            For ctr As Integer = LBound(ColumnNumbers) To UBound(ColumnNumbers)
                Me.SetColumnAlignment(ColumnNumbers(ctr), myAlignment)
            Next
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Sets the number format and horizontal alignment on the column style in one write; leaving
    ''' out the format code writes "" as the format, and the alignment defaults to Right.
    ''' </summary>
    Public Sub SetColumnFormatAlignment(ColumnNumber As Integer, Optional ByVal sFormatCode As String = "", Optional myAlignment As HorizontalAlignmentValues = HorizontalAlignmentValues.Right)
        If Me.IsOpen Then

            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetColumnStyle(ColumnNumber)
            oSLStyle.FormatCode = sFormatCode
            oSLStyle.SetHorizontalAlignment(myAlignment)
            Me.Document.SetColumnStyle(ColumnNumber, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Replaces only the cell's number format and keeps the rest of its style.
    ''' </summary>
    Public Sub SetCellFormat(RowNumber As Integer, ColumnNumber As Integer, Optional ByVal sFormatCode As String = "")
        If Me.IsOpen Then

            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(RowNumber, ColumnNumber)
            oSLStyle.FormatCode = sFormatCode
            Me.Document.SetCellStyle(RowNumber, ColumnNumber, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub


    Public Sub SetCellFormat(CellReference As String, Optional ByVal sFormatCode As String = "")
        If Me.IsOpen Then

            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(CellReference)
            oSLStyle.FormatCode = sFormatCode
            Me.Document.SetCellStyle(CellReference, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    '' Sets the Data format of a column
    Public Sub SetColumnFormat(ColumnNumber As Integer, Optional ByVal sFormatCode As String = "")
        ' Same read-modify-write as SetColumnFormatAlignment, but only the format code changes.
        If Me.IsOpen Then

            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetColumnStyle(ColumnNumber)
            oSLStyle.FormatCode = sFormatCode
            Me.Document.SetColumnStyle(ColumnNumber, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Every font attribute is written, so any argument left out takes its default rather than
    ''' keeping the cell's current value; for example calling with just a font name also turns bold,
    ''' italic, strike and underline off and sets the colour to black.
    ''' </summary>
    Public Sub SetCellFont(RowNumber As Integer, ColumnNumber As Integer, Optional ByVal sFontName As String = "Tahoma", Optional ByVal iFontSize As Integer = 8, Optional ByVal bFontBold As Boolean = False, Optional ByVal bFontItalic As Boolean = False, Optional ByVal cFontColor As System.Drawing.KnownColor = System.Drawing.KnownColor.Black, Optional ByVal bStrike As Boolean = False, Optional ByVal bUnderline As Boolean = False)
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(RowNumber, ColumnNumber)
            oSLStyle.Font.FontName = sFontName
            oSLStyle.Font.FontSize = iFontSize
            ' The KnownColor argument is turned into a Color here, so only colours named by
            ' KnownColor can be chosen.
            oSLStyle.Font.FontColor = Color.FromKnownColor(cFontColor)
            oSLStyle.Font.Bold = bFontBold
            oSLStyle.Font.Italic = bFontItalic
            '  These values won't affect other cells in the same row or column.
            oSLStyle.Font.Strike = bStrike
            oSLStyle.Font.Underline = If(bUnderline, UnderlineValues.Single, UnderlineValues.None)

            ' Don't forget to save the style to the cell
            Me.Document.SetCellStyle(RowNumber, ColumnNumber, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub SetCellFont(CellReference As String, Optional ByVal sFontName As String = "Tahoma", Optional ByVal iFontSize As Integer = 8, Optional ByVal bFontBold As Boolean = False, Optional ByVal bFontItalic As Boolean = False, Optional ByVal cFontColor As System.Drawing.KnownColor = System.Drawing.KnownColor.Black, Optional ByVal bStrike As Boolean = False, Optional ByVal bUnderline As Boolean = False)
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(CellReference)
            oSLStyle.Font.FontName = sFontName
            oSLStyle.Font.FontSize = iFontSize
            oSLStyle.Font.FontColor = Color.FromKnownColor(cFontColor)
            oSLStyle.Font.Bold = bFontBold
            oSLStyle.Font.Italic = bFontItalic
            '  These values won't affect other cells in the same row or column.
            oSLStyle.Font.Strike = bStrike
            oSLStyle.Font.Underline = If(bUnderline, UnderlineValues.Single, UnderlineValues.None)

            ' Don't forget to save the style to the cell
            Me.Document.SetCellStyle(CellReference, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Writes both alignments into the cell's existing style in one read-modify-write; the
    ''' SetCellValue and SetCellValueByReference overloads end by calling it.
    ''' </summary>
    Public Sub SetCellAlignment(CellReference As String, vAlignment As VerticalAlignmentValues, hAlignment As HorizontalAlignmentValues)
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(CellReference)
            oSLStyle.SetVerticalAlignment(vAlignment)
            oSLStyle.SetHorizontalAlignment(hAlignment)
            Me.Document.SetCellStyle(CellReference, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub
    ''' <summary>
    ''' Turns text wrapping on or off for one cell; passing False removes wrapping that was set
    ''' earlier.
    ''' </summary>
    Public Sub SetCellWrapping(CellReference As String, Optional ByVal bValue As Boolean = True)
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(CellReference)
            oSLStyle.SetWrapText(bValue)
            Me.Document.SetCellStyle(CellReference, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub SetCellWrapping(RowNumber As Integer, ColumnNumber As Integer, Optional ByVal bValue As Boolean = True)
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(RowNumber, ColumnNumber)
            oSLStyle.SetWrapText(bValue)
            Me.Document.SetCellStyle(RowNumber, ColumnNumber, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Sets the horizontal alignment for a given column
    ''' </summary>
    ''' <param name="ColumnNumber"></param>
    ''' <param name="myAlignment"></param>
    ''' <remarks></remarks>
    Public Sub SetColumnAlignment(ColumnNumber As Integer, Optional myAlignment As HorizontalAlignmentValues = HorizontalAlignmentValues.Right)
        ' Changes the column style's horizontal alignment; the default is Right.
        If Me.IsOpen Then
            Dim oSLStyle As New SLStyle
            oSLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetColumnStyle(ColumnNumber)
            oSLStyle.SetHorizontalAlignment(myAlignment)
            Me.Document.SetColumnStyle(ColumnNumber, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Writes the values down one column, starting at RowNumber, one row per value. Unlike AddRow
    ''' it applies no styling, so existing cell formats are kept.
    ''' </summary>
    Public Sub AddColumn(RowNumber As Integer, ColumnNumber As Integer, ValueTypeOf As ValueTypes, ParamArray Values() As Object)
        If Me.IsOpen Then
            Dim lR As Integer = RowNumber

            For ctr As Integer = LBound(Values) To UBound(Values)

                Select Case ValueTypeOf
                    Case MyExcel.ValueTypes.Numbers
                        Document.SetCellValueNumeric(lR, ColumnNumber, Val(Values(ctr)))

                    Case MyExcel.ValueTypes.Dates
                        Document.SetCellValue(lR, ColumnNumber, CDate(Values(ctr)))

                    Case MyExcel.ValueTypes.Strings
                        Document.SetCellValue(lR, ColumnNumber, Values(ctr).ToString())

                End Select

                lR += 1
            Next

        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

#Region "DATA BAR"

    ''' <summary>
    ''' Creates a gradient based data bars within a cell range in an excel sheet.
    ''' </summary>
    ''' <param name="StartCellReference">Cell Reference in REferences format not row colum pairs</param>
    ''' <param name="EndCellReference"></param>
    ''' <remarks>http://polymathprogrammer.com/2013/04/03/spreadsheetlight-working-with-conditional-formatting/</remarks>
    Public Sub SetProgressDataBar(StartCellReference As String, Optional ByVal EndCellReference As String = "")

        ' With no end reference the bar covers just the start cell.
        If Me.IsOpen Then
            If Len(EndCellReference) = 0 Then ''
                EndCellReference = StartCellReference
            End If
            Dim oSLCF As SLConditionalFormatting = New SLConditionalFormatting(StartCellReference, EndCellReference)
            ' The bar's minimum and maximum are the fixed numbers 0 and 1 rather than the smallest
            ' and largest values in the range, so cells are expected to hold fractions such as
            ' 0.25; values above 1 show a full bar.
            oSLCF.SetCustomDataBar(False, 0, 100, SLConditionalFormatMinMaxValues.Number, "0", SLConditionalFormatMinMaxValues.Number, "1", Me.DataBarColor) ' Can change the color here

            ' Finally, add the conditional formatting into the worksheet
            Me.Document.AddConditionalFormatting(oSLCF)
            oSLCF = Nothing
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub
#End Region

    Public Sub SetCellShrinkToFit(RowNumber As Integer, ColumnNumber As Integer, Optional ByVal bValue As Boolean = True)
        If Me.IsOpen Then
            ' Turns shrink-to-fit on or off for one cell in its existing style; the reference
            ' overload below does the same by A1 address.
            Dim oSLStyle As SLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(RowNumber, ColumnNumber)
            oSLStyle.Alignment.ShrinkToFit = bValue
            Me.Document.SetCellStyle(RowNumber, ColumnNumber, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub

    Public Sub SetCellShrinkToFit(CellReference As String, Optional ByVal bValue As Boolean = True)
        If Me.IsOpen Then
            Dim oSLStyle As SLStyle = Me.Document.CreateStyle
            oSLStyle = Me.Document.GetCellStyle(CellReference)
            oSLStyle.Alignment.ShrinkToFit = bValue
            Me.Document.SetCellStyle(CellReference, oSLStyle)
        Else
            Throw New Exception("The Excel File should be opened.")
        End If
    End Sub


    ''' <summary>
    ''' Sets the paper size for the current open worksheet
    ''' </summary>
    ''' <param name="pPaperSize"></param>
    ''' <remarks>The default paper size is A4.</remarks>
    Public Sub SetPaperSize(Optional pPaperSize As SLPaperSizeValues = SLPaperSizeValues.A4Paper)
        ' Like the other page setters, this reads the current page settings, changes one value and
        ' writes them back, so margins, orientation and scaling are kept.
        If Me.IsOpen Then
            Dim oSLPsg As New SLPageSettings
            oSLPsg = Me.Document.GetPageSettings
            oSLPsg.PaperSize = pPaperSize
            Me.Document.SetPageSettings(oSLPsg)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' The default argument is Landscape, so calling this with no argument turns the sheet
    ''' sideways.
    ''' </summary>
    Public Sub SetOrientation(Optional pOrientation As OrientationValues = OrientationValues.Landscape)
        If Me.IsOpen Then
            Dim oSLPsg As New SLPageSettings
            oSLPsg = Me.Document.GetPageSettings
            oSLPsg.Orientation = pOrientation
            Me.Document.SetPageSettings(oSLPsg)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' ScalePage(1, 1) fits the printout to one page wide and one page tall.
    ''' </summary>
    Public Sub FitToPage()
        If Me.IsOpen Then
            Dim oSLPsg As New SLPageSettings
            oSLPsg = Me.Document.GetPageSettings
            oSLPsg.ScalePage(1, 1)
            Me.Document.SetPageSettings(oSLPsg)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Uses the single-argument ScalePage form rather than the fit-to-pages form that FitToPage
    ''' uses, so a later call of either replaces the other's setting.
    ''' </summary>
    Public Sub SetScale(pgSize As Integer)
        If Me.IsOpen Then
            Dim oSLPsg As New SLPageSettings
            oSLPsg = Me.Document.GetPageSettings
            oSLPsg.ScalePage(pgSize)
            Me.Document.SetPageSettings(oSLPsg)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Selects the named sheet before reading its page settings, and that sheet stays selected
    ''' afterwards, so later calls act on it.
    ''' </summary>
    Public Sub SetTabColor(tabName As String, tabColor As Color)
        If Me.IsOpen Then
            Me.Document.SelectWorksheet(tabName)
            Dim oSLPsg As SLPageSettings = Me.Document.GetPageSettings()
            oSLPsg.TabColor = tabColor
            Me.Document.SetPageSettings(oSLPsg, tabName)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Sets up a full print layout in one go: normal view, the given orientation and paper size,
    ''' narrow margins and one page wide by one tall, which replaces any earlier SetMargins,
    ''' SetScale or FitToPage choice.
    ''' </summary>
    Public Sub SetHeaderFooterOrientation(sHeader As String, Optional ByVal sFooter As String = "", Optional pPaperSize As SLPaperSizeValues = SLPaperSizeValues.A4Paper, Optional pOrientation As OrientationValues = OrientationValues.Landscape)
        If Me.IsOpen Then
            Me.IncludeHeader = True
            Dim oSLPsg As New SLPageSettings
            oSLPsg = Me.Document.GetPageSettings
            oSLPsg.View = SheetViewValues.Normal
            oSLPsg.Orientation = pOrientation
            oSLPsg.PaperSize = pPaperSize

            oSLPsg.SetNarrowMargins()
            ' reduce the margins for a narrow spreadsheet. As a starting point.
            ' Modify this page settings object to fit the worksheet by scaling it down. The
            ' width and the height can fit into 1 page.
            oSLPsg.ScalePage(1, 1)

            ' As an example, let's mimic the default page header/footer setup that Excel
            ' actually does. We set the odd header and the odd footer.
            oSLPsg.OddHeaderText = sHeader
            If Len(sFooter) > 0 Then
                ' The footer is built piece by piece: with sFooter "Report" it prints as "Report
                ' Page 3 of 7", and the two format codes keep the page numbers right as the sheet
                ' grows.
                oSLPsg.AppendOddFooter(sFooter & " ")
            End If

            oSLPsg.AppendOddFooter("Page ")

            ' using the format codes allows you to dynamically update the page number and the
            ' total number of pages. You can have something like "Page 1 of 10", and the page
            ' numbers will update regardless of how many rows or columns you move.
            oSLPsg.AppendOddFooter(SLHeaderFooterFormatCodeValues.PageNumber)
            oSLPsg.AppendOddFooter(" of ")

            oSLPsg.AppendOddFooter(SLHeaderFooterFormatCodeValues.NumberOfPages)

            ' Finally, set the page settings into the worksheet.
            Me.Document.SetPageSettings(oSLPsg)
            oSLPsg = Nothing
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the named sheet's page settings; changes to the object take effect only when it is
    ''' passed back to SetPageSettings.
    ''' </summary>
    Public Function PageSettingsOfSheet(strWorkSheet As String) As SLPageSettings
        If Me.IsOpen Then
            Return Me.Document.GetPageSettings(strWorkSheet)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Function

    ''' <summary>
    ''' Changes only the style object that is passed in, so the caller still has to write it to a
    ''' cell. It throws when no workbook is open even though it never touches Document.
    ''' </summary>
    Public Sub SetBorderAroundStyle(myStyle As SLStyle)
        ' Don't know if you want to do this, but you have to take note of what this does.
        ' The "outline" style sets a border around the outside of the cell range.
        ' IOW, setting the cell style to cell range B2:D5 with the outline border style
        ' sets the entire range (not just the individual cell) with a border.
        ' Excel does not literally consider B2:D5 a single cell. If you looked at each
        ' individual cell in the range, you would see that there are fine dotted lines
        ' around each of the cells within that range B2:D5. It's by default, however,
        ' that you cannot see these fine dotted lines, which are the border style "hair".
        ' That's why the outline option makes the range B2:D5 have a border. If you do
        ' not want this outline style, then set the outline boolean with False.
        ' Also, since each cell in the range B2:D5 has a border, you might as well
        ' explicitly set the outline to false (because you aren't overcoating its effect
        ' with the individual border sides like we're doing here).
        ' NOTE: If you set style.Border.Outline = True, but the style is applied to a
        '       single cell, then the outline style does not apply here.
        ' IOW, it does not literally consider a single cell to be a cell range.
        If Me.IsOpen Then
            ' Thin black lines on all four sides follow; AddRow and SetBorderAroundCells apply
            ' this style cell by cell.
            myStyle.Border.Outline = True

            ' set the individual sides
            myStyle.Border.SetBottomBorder(BorderStyleValues.Thin, Color.Black)
            myStyle.Border.SetTopBorder(BorderStyleValues.Thin, Color.Black)
            myStyle.Border.SetLeftBorder(BorderStyleValues.Thin, Color.Black)
            myStyle.Border.SetRightBorder(BorderStyleValues.Thin, Color.Black)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub


    Public Sub SetCellStyleBackGround(myStyle As SLStyle, myColor As Color)
        If Me.IsOpen Then
            ' With a solid pattern the foreground colour, myColor, is the one that fills the cell;
            ' black is only the pattern background.
            myStyle.Fill.SetPattern(PatternValues.Solid, myColor, Color.Black)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub
    Public Sub SetCellStyleAlignment(myStyle As SLStyle, Optional myAlignment As SLHorizontalTextAlignmentValues = SLHorizontalTextAlignmentValues.General)
        If Me.IsOpen Then
            ' Uses the library's own horizontal alignment type rather than the OpenXml one that
            ' the other alignment methods take.
            myStyle.Alignment.Horizontal = myAlignment
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub


    ''' <summary>
    ''' Adds a date 
    ''' </summary>
    ''' <param name="RowNumber"></param>
    ''' <param name="ColumnNumber"></param>
    ''' <param name="sDateValue"></param>
    ''' <remarks></remarks>
    Public Sub AddDate(RowNumber As Integer, ColumnNumber As Integer, sDateValue As String)
        ' CDate parses with the current culture and throws InvalidCastException on text it cannot
        ' read; unlike SetCellValue with Dates, an empty string is not handled separately.
        If Me.IsOpen Then
            Me.Document.SetCellValue(RowNumber, ColumnNumber, CDate(sDateValue))
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

    Public Sub AddDate(CellReference As String, sDateValue As String)
        If Me.IsOpen Then
            Me.Document.SetCellValue(CellReference, CDate(sDateValue))
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

    Public Sub CloseWorkBook()
        ' The Document reference is dropped and IsOpen cleared; the file names are kept, so call
        ' CreateWorkBook, OpenWorkBook or OpenWorkBookFromTemplate before using any other
        ' member.
        Me.Document = Nothing
        Me.IsOpen = False
    End Sub

#Region "SAVING"
    Public Sub Save()
        If Me.IsOpen Then
            ' Writes FileName & ".tmp", then deletes OriginalFile and puts the new file in its
            ' place, so a failed write leaves the old file. These are the name as given and its
            ' WebSite.MapPath form, both set by CreateWorkBook, OpenWorkBook or
            ' OpenWorkBookFromTemplate.
            Me.Document.SaveAs(Me.FileName & ".tmp")
            WebSite.File_Delete(Me.OriginalFile)
            IO.File.Move(Me.FileName & ".tmp", Me.FileName)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

    Public Sub SaveAs(strFileName As String)
        If Me.IsOpen Then
            ' strFileName is used as given, without WebSite.MapPath, and becomes FileName and
            ' OriginalFile for later Save calls. The file it replaces is deleted once the new one
            ' is written.
            Me.FileName = strFileName
            Me.OriginalFile = strFileName
            Me.Document.SaveAs(strFileName & ".tmp")
            WebSite.File_Delete(strFileName)
            IO.File.Move(strFileName & ".tmp", strFileName)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The break is placed above AboveRowNumber; LeftOfColumn defaults to 2.
    ''' </summary>
    Public Sub InsertPageBreak(AboveRowNumber As Integer, Optional ByVal LeftOfColumn As Integer = 2)
        If Me.IsOpen Then
            Me.Document.InsertPageBreak(AboveRowNumber, LeftOfColumn)
        Else
            Throw New Exception("The Excel file should be opened.")
        End If
    End Sub

#Region "PDF and Images"

    ''' <summary>
    ''' Sets OriginalFile so that the parameterless overload converts this file instead of the
    ''' current workbook's.
    ''' </summary>
    Public Sub SaveAsPDF(SourceFile As String)
        OriginalFile = SourceFile
        SaveAsPDF()
    End Sub

    Public Sub SaveAsPDF()

        ' Uses Excel automation, so Excel has to be installed on the machine running this code. It
        ' converts the file on disk named by OriginalFile, so changes held only in Document are
        ' left out until Save is called.
        Dim oExcel As New Microsoft.Office.Interop.Excel.Application   ' Excel application


        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

        Dim pathname As String = WebSite.MapPath(OriginalFile)
        Dim filename As String = WebSite.MapPath(OriginalFile & ".pdf")

        Dim fileFormat As Microsoft.Office.Interop.Excel.XlFixedFormatType = _
                   Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF


        ' Excel quality setting
        Dim quality As Microsoft.Office.Interop.Excel.XlFixedFormatQuality = _
                   Microsoft.Office.Interop.Excel.XlFixedFormatQuality.xlQualityStandard
        Dim includeDocProperties As Boolean = False
        Dim ignorePrintAreas As Boolean = True
        Dim openAfterPublish As Boolean = True
        ' Type.Missing tells the COM call to use Excel's own default for these optional arguments.
        Dim UserMissing As Object = Type.Missing 'value missing, sent by reference
        Dim missingFileName As Object = Type.Missing 'value missing, sent by reference


        '' Set Property
        Me.PDFFileName = OriginalFile & ".pdf"

        ''Always Delete if it exists
        WebSite.File_Delete(OriginalFile & ".pdf")

        '''http://www.c-sharpcorner.com/UploadFile/nipuntomar/convert-excel-to-pdf-C-Sharp/
        ''http://www.codeproject.com/Articles/30896/Exporting-DataSet-to-a-Formatted-Excel-Worksheet

        Try

            ' Any error from opening or exporting is caught and discarded, and PDFFileName was set
            ' before this point, so it names the expected PDF whether or not the export worked.
            workbook = oExcel.Workbooks.Open(pathname)

            ' Save it in PDF format    
            ' You can ignore any error message if raised, it is, in fact, an error in 
            '     Microsoft documentation. For more details, please, read the comments section
            If Not workbook Is Nothing Then
                workbook.ExportAsFixedFormat(fileFormat, filename, quality, _
                                             ignorePrintAreas, openAfterPublish, UserMissing, _
                                             missingFileName, includeDocProperties)
            End If

        Catch ex As Exception
        Finally
            ' The workbook is closed without saving and Excel quits in every case, so the source
            ' file is never changed by the conversion.
            If Not workbook Is Nothing Then
                workbook.Close(False) ' The parameter force this closing without saving
                workbook = Nothing
            End If

            If Not oExcel Is Nothing Then
                oExcel.Quit()
                oExcel = Nothing
            End If

            ' We need to enforce garbage collecting
            GC.Collect()
            ' Collecting twice and waiting for finalizers each time releases the COM wrappers, so
            ' the Excel process behind them can exit.
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub

    ''' <summary>
    ''' Saves the excel workbook in PDF or Image format.
    ''' </summary>
    ''' <param name="SourceFile"></param>
    ''' <param name="bSaveAsPDF"></param>
    ''' <remarks></remarks>
    Public Sub SaveAsImage(SourceFile As String, Optional bSaveAsPDF As Boolean = False)
        ' OriginalFile is the base name for both the PDF read and the PNG written.
        OriginalFile = SourceFile
        SaveAsImage(True)
    End Sub


    ''' <summary>
    ''' Renders only the first page of the PDF to a PNG saved next to it as OriginalFile &amp;
    ''' ".pdf.png". Without bSaveAsPDF the PDF has to exist already, for example from an earlier
    ''' SaveAsPDF call.
    ''' </summary>
    Public Sub SaveAsImage(Optional bSaveAsPDF As Boolean = False)
        If bSaveAsPDF Then
            Me.SaveAsPDF()
        End If

        Dim pageIndex As Integer = 1
        Dim sPath As String = ""
        Dim saveTo As String = ""

        sPath = WebSite.MapPath(OriginalFile & ".pdf")
        saveTo = sPath & ".png"

        WebSite.File_Delete(OriginalFile & ".pdf.png")

        ' Uses the Cyotek GhostScript wrapper to rasterise the mapped PDF path; pageIndex 1 is the
        ' first page.
        Dim conversion As New Cyotek.GhostScript.PdfConversion.Pdf2Image(sPath)

        Dim image As Bitmap = conversion.GetImage(pageIndex)

        image.Save(saveTo)
        ' Stores the unmapped name, in the same form as PDFFileName, rather than the mapped saveTo
        ' path.
        Me.ImageFileName = OriginalFile & ".pdf.png"
    End Sub

#End Region

#Region "Extra Excel Sample Generators"

    ''' <summary>
    ''' Converts a 1-based column number to letters: 1 gives "A", 26 "Z", 28 "AB" and 52 "AZ"; 0
    ''' gives an empty string because the loop never runs.
    ''' </summary>
    Public Function ColumnNameFromIndex(ByVal columnIndex As UInteger) As String
        Dim name As String = ""
        While columnIndex > 0
            Dim modulo As UInteger = (columnIndex - 1) Mod 26
            name = Convert.ToChar(65 + modulo).ToString() + name
            ' columnIndex - modulo is always one more than a multiple of 26, so the "/" quotient
            ' is k + 1/26 and the implicit conversion back to UInteger rounds it to k. For 28:
            ' modulo is 1 giving "B", then 27 / 26 becomes 1, giving "A" in front.
            columnIndex = (columnIndex - modulo) / 26
        End While
        Return name
    End Function

    ''' <summary>
    ''' Opens the file named by OriginalFile in a hidden Excel instance with alerts off, saves its
    ''' first worksheet as a web archive, and returns the unmapped name of that archive.
    ''' </summary>
    Public Function SaveAsMHTML() As String
        'This function is used to convert an Excel file to a web page and downloads files associated with the Web page such as graphics linked to css and other scripts.

        Dim excelapp As Microsoft.Office.Interop.Excel.Application = Nothing

        Dim readLine As String = ""

        Dim workbook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try
            'create a new instance
            excelapp = New Microsoft.Office.Interop.Excel.Application()

            'make excel invisible and don't want any alerts on screen
            Dim objectmissingvalue As Object = Type.Missing

            ' objectvalue is passed as Open's third argument, the read-only flag, so the source
            ' workbook is opened read-only.
            Dim objectvalue As Object = True
            excelapp.Visible = False
            excelapp.DisplayAlerts = False

            'Open the existing file
            workbook = excelapp.Workbooks.Open(WebSite.MapPath(Me.OriginalFile), objectmissingvalue, objectvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue, _
                     objectmissingvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue)

            'save the workbook in web page format
            Dim fileformat As Object = Microsoft.Office.Interop.Excel.XlFileFormat.xlWebArchive

            'walk through the sheets of the workbook
            Dim sheets As IEnumerator = excelapp.ActiveWorkbook.Worksheets.GetEnumerator()

            Dim i As Integer = 1
            Dim workSheet As Microsoft.Office.Interop.Excel.Worksheet
            ' The loop exits after the first sheet, so the output is always named OriginalFile &
            ' ".1.mhtml".
            While sheets.MoveNext()
                workSheet = sheets.Current
                readLine = Me.OriginalFile & "." & i.ToString() + ".mhtml"
                workSheet.SaveAs(WebSite.MapPath(readLine), fileformat, objectmissingvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue, objectmissingvalue, _
                  objectmissingvalue)
                Exit While ' We just want to save the first sheet
            End While

            excelapp.Quit()
            excelapp = Nothing

            ' The returned name is unmapped, in the same form as OriginalFile, so the caller can
            ' build a link from it.
            Return readLine
        Catch ex As System.Runtime.InteropServices.COMException
            ' Only COM errors are rewrapped, keeping just their message; other exception types
            ' propagate unchanged.
            Throw New Exception(ex.Message)
        End Try

    End Function
#End Region


#Region "Class Constructor"
    ''' <summary>
    ''' Creates the field dictionary, the data point colour queue and the colour palette, so
    ''' AddField, SetChartDataPointColor and AddColor can be called without further setup.
    ''' </summary>
    Public Sub New()
        MyFields = New Dictionary(Of String, String)

        DataBarColor = Color.LightBlue
        DataPointColors = New List(Of MyExcel.DataPointColor)

        SystemColours = New List(Of Color)
        ' The 49 colours are used in this order by SetChartDataPointToDifferentColors, so point 1
        ' is Blue and point 2 is Aqua; HotPink and Teal each appear twice, so two points in a long
        ' series can share a colour.
        SystemColours.Add(Color.Blue)
        SystemColours.Add(Color.Aqua)
        SystemColours.Add(Color.BlueViolet)
        SystemColours.Add(Color.Coral)
        SystemColours.Add(Color.Brown)
        SystemColours.Add(Color.CadetBlue)
        SystemColours.Add(Color.Crimson)
        SystemColours.Add(Color.YellowGreen)
        SystemColours.Add(Color.Teal)
        SystemColours.Add(Color.DeepSkyBlue)
        SystemColours.Add(Color.Firebrick)
        SystemColours.Add(Color.Gold)
        SystemColours.Add(Color.Green)
        SystemColours.Add(Color.Cyan)
        SystemColours.Add(Color.Chocolate)
        SystemColours.Add(Color.GreenYellow)
        SystemColours.Add(Color.HotPink)
        SystemColours.Add(Color.Indigo)
        SystemColours.Add(Color.Khaki)
        SystemColours.Add(Color.Gray)
        SystemColours.Add(Color.LawnGreen)
        SystemColours.Add(Color.HotPink)
        SystemColours.Add(Color.LightGreen)
        SystemColours.Add(Color.Magenta)
        SystemColours.Add(Color.Maroon)
        SystemColours.Add(Color.MediumOrchid)
        SystemColours.Add(Color.MidnightBlue)
        SystemColours.Add(Color.Moccasin)
        SystemColours.Add(Color.Navy)
        SystemColours.Add(Color.Olive)
        SystemColours.Add(Color.Orange)
        SystemColours.Add(Color.Peru)
        SystemColours.Add(Color.Orchid)
        SystemColours.Add(Color.Pink)
        SystemColours.Add(Color.Plum)
        SystemColours.Add(Color.Purple)
        SystemColours.Add(Color.Red)
        SystemColours.Add(Color.RoyalBlue)
        SystemColours.Add(Color.Salmon)
        SystemColours.Add(Color.Sienna)
        SystemColours.Add(Color.Silver)
        SystemColours.Add(Color.Tan)
        SystemColours.Add(Color.Teal)
        SystemColours.Add(Color.Tomato)
        SystemColours.Add(Color.Violet)
        SystemColours.Add(Color.Wheat)
        SystemColours.Add(Color.White)
        SystemColours.Add(Color.Black)
        SystemColours.Add(Color.Yellow)
    End Sub
#End Region
End Class
