' Stand-in for SpreadsheetLight.Charts: SLChart keeps what the caller sets and SLDocument.InsertChart
' builds it as an EPPlus chart. Each chart type enum value carries the number of EPPlus's eChartType.
Imports System.Drawing
Imports OfficeOpenXml.Drawing.Chart
Imports DataLabelPositionValues = DocumentFormat.OpenXml.Drawing.Charts.DataLabelPositionValues

Namespace SpreadsheetLight.Charts

    ''' <summary>
    ''' SpreadsheetLight's SLChartStyle lists many more chart styles than the two this stub
    ''' declares.
    ''' </summary>
    Public Enum SLChartStyle
        Style1
        Style2
    End Enum

    Public Enum SLAreaChartType
        Area = eChartType.Area
        Area3D = eChartType.Area3D
        StackedArea = eChartType.AreaStacked
        StackedArea100 = eChartType.AreaStacked100
        StackedArea3D = eChartType.AreaStacked3D
        StackedArea1003D = eChartType.AreaStacked1003D
    End Enum

    ''' <summary>
    ''' SpreadsheetLight also offers radar with markers and filled radar, but this stub has only the
    ''' plain radar type.
    ''' </summary>
    Public Enum SLRadarChartType
        Radar = eChartType.Radar
    End Enum

    ''' <summary>
    ''' This stub declares one scatter type. SpreadsheetLight also lists scatter with markers only,
    ''' and scatter with straight or smooth lines, with or without markers.
    ''' </summary>
    Public Enum SLScatterChartType
        ScatterWithSmoothLinesAndMarkers = eChartType.XYScatterSmooth
    End Enum

    ''' <summary>
    ''' SpreadsheetLight's pie types also include the exploded pies and bar of pie, which this stub
    ''' leaves out.
    ''' </summary>
    Public Enum SLPieChartType
        Pie = eChartType.Pie
        Pie3D = eChartType.Pie3D
        PieOfPie = eChartType.PieOfPie
    End Enum

    ''' <summary>
    ''' This stub leaves out SpreadsheetLight's exploded doughnut and keeps only the plain doughnut.
    ''' </summary>
    Public Enum SLDoughnutChartType
        Doughnut = eChartType.Doughnut
    End Enum

    Public Enum SLBarChartType
        ClusteredBar = eChartType.BarClustered
        ClusteredBar3D = eChartType.BarClustered3D
        StackedBar = eChartType.BarStacked
        StackedBar100 = eChartType.BarStacked100
        StackedBar3D = eChartType.BarStacked3D
        StackedBar1003D = eChartType.BarStacked1003D
        ClusteredHorizontalCylinder = eChartType.CylinderBarClustered
        StackedHorizontalCylinder = eChartType.CylinderBarStacked
        StackedHorizontalCylinder100 = eChartType.CylinderBarStacked100
        ClusteredHorizontalCone = eChartType.ConeBarClustered
        StackedHorizontalCone = eChartType.ConeBarStacked
        StackedHorizontalCone100 = eChartType.ConeBarStacked100
        ClusteredHorizontalPyramid = eChartType.PyramidBarClustered
        StackedHorizontalPyramid = eChartType.PyramidBarStacked
        StackedHorizontalPyramid100 = eChartType.PyramidBarStacked100
    End Enum

    Public Enum SLSurfaceChartType
        Surface3D = eChartType.Surface
        WireframeSurface3D = eChartType.SurfaceWireframe
        Contour = eChartType.SurfaceTopView
        WireframeContour = eChartType.SurfaceTopViewWireframe
    End Enum

    Public Enum SLBubbleChartType
        Bubble = eChartType.Bubble
        Bubble3D = eChartType.Bubble3DEffect
    End Enum

    Public Enum SLColumnChartType
        ClusteredColumn = eChartType.ColumnClustered
        StackedColumn = eChartType.ColumnStacked
        StackedColumn100 = eChartType.ColumnStacked100
        ClusteredColumn3D = eChartType.ColumnClustered3D
        StackedColumn3D = eChartType.ColumnStacked3D
        StackedColumn1003D = eChartType.ColumnStacked1003D
        Column3D = eChartType.Column3D
        ClusteredCylinder = eChartType.CylinderColClustered
        StackedCylinder = eChartType.CylinderColStacked
        StackedCylinder100 = eChartType.CylinderColStacked100
        Cylinder3D = eChartType.CylinderCol
        ClusteredCone = eChartType.ConeColClustered
        StackedCone = eChartType.ConeColStacked
        StackedCone100 = eChartType.ConeColStacked100
        Cone3D = eChartType.ConeCol
        ClusteredPyramid = eChartType.PyramidColClustered
        StackedPyramid = eChartType.PyramidColStacked
        StackedPyramid100 = eChartType.PyramidColStacked100
        Pyramid3D = eChartType.PyramidCol
    End Enum

    Public Enum SLLineChartType
        Line = eChartType.Line
        StackedLine = eChartType.LineStacked
        StackedLine100 = eChartType.LineStacked100
        LineWithMarkers = eChartType.LineMarkers
        StackedLineWithMarkers = eChartType.LineMarkersStacked
        StackedLineWithMarkers100 = eChartType.LineMarkersStacked100
        Line3D = eChartType.Line3D
    End Enum

    Public Class SLTitle
        Friend Value As String = ""
        Public Property Text As String
            Get
                Return Value
            End Get
            Set(v As String)
                Value = v
            End Set
        End Property
        Public Sub SetTitle(v As String)
            Value = v
        End Sub
    End Class

    Public Class SLPlotArea
        Public ReadOnly Property Fill As New SpreadsheetLight.Drawing.SLFill
    End Class

    Public Class SLTextAxis
        Friend Rotated As Boolean
        Public Property ShowTitle As Boolean
        Public ReadOnly Property Title As New SLTitle
        Public Sub SetTextRotated270Degrees()
            Rotated = True
        End Sub
    End Class

    Public Class SLValueAxis
        Friend Rotated As Boolean
        Public Property ShowTitle As Boolean
        Public ReadOnly Property Title As New SLTitle
        Public Sub SetTextRotated270Degrees()
            Rotated = True
        End Sub
    End Class

    Public Class SLGroupDataLabelOptions
        Public Property ShowValue As Boolean
        Public Property ShowPercentage As Boolean
        Public Property ShowCategoryName As Boolean
        Public Property ShowSeriesName As Boolean
        Friend Position As DataLabelPositionValues = DataLabelPositionValues.BestFit
        Friend HasPosition As Boolean
        Public Sub SetLabelPosition(p As DataLabelPositionValues)
            Position = p
            HasPosition = True
        End Sub
        Friend Function Clone() As SLGroupDataLabelOptions
            Return DirectCast(MemberwiseClone(), SLGroupDataLabelOptions)
        End Function
    End Class

    Public Class SLDataPointOptions
        Public ReadOnly Property Fill As New SpreadsheetLight.Drawing.SLFill
    End Class

    Public Class SLChart
        Friend Sheet As String
        Friend Row1, Col1, Row2, Col2 As Integer
        Friend ChartType As eChartType = eChartType.ColumnClustered
        Friend Top, Left, Bottom, Right As Double
        Friend TitleShown As Boolean = True
        Friend TitleOverlay As Boolean
        Friend LegendShown As Boolean = True
        Friend DataLabels As New Dictionary(Of Integer, SLGroupDataLabelOptions)
        Friend PointFills As New Dictionary(Of Tuple(Of Integer, Integer), SpreadsheetLight.Drawing.SLFill)
        Public ReadOnly Property Title As New SLTitle
        Public Property RoundedCorners As Boolean
        Public ReadOnly Property Fill As New SpreadsheetLight.Drawing.SLFill
        Public ReadOnly Property PlotArea As New SLPlotArea
        Public ReadOnly Property PrimaryTextAxis As New SLTextAxis
        Public ReadOnly Property PrimaryValueAxis As New SLValueAxis

        Friend Sub New(sheet As String, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer)
            Me.Sheet = sheet
            Me.Row1 = row1 : Me.Col1 = col1 : Me.Row2 = row2 : Me.Col2 = col2
            ' The default place is just to the right of the data.
            SetChartPosition(row1 - 1, col2 + 1, row1 + 14, col2 + 8)
        End Sub

        ''' <summary>Rows are the series when the range is at least as wide as it is tall.</summary>
        Friend ReadOnly Property RowsAreSeries As Boolean
            Get
                Return (Col2 - Col1) >= (Row2 - Row1)
            End Get
        End Property

        Friend ReadOnly Property SeriesCount As Integer
            Get
                Return If(RowsAreSeries, Row2 - Row1, Col2 - Col1)
            End Get
        End Property

        Public Sub SetChartType(t As SLAreaChartType)
            ChartType = CType(t, eChartType)
        End Sub
        Public Sub SetChartType(t As SLRadarChartType)
            ChartType = CType(t, eChartType)
        End Sub
        Public Sub SetChartType(t As SLScatterChartType)
            ChartType = CType(t, eChartType)
        End Sub
        Public Sub SetChartType(t As SLPieChartType)
            ChartType = CType(t, eChartType)
        End Sub
        Public Sub SetChartType(t As SLDoughnutChartType)
            ChartType = CType(t, eChartType)
        End Sub
        Public Sub SetChartType(t As SLBarChartType)
            ChartType = CType(t, eChartType)
        End Sub
        Public Sub SetChartType(t As SLSurfaceChartType)
            ChartType = CType(t, eChartType)
        End Sub
        Public Sub SetChartType(t As SLBubbleChartType)
            ChartType = CType(t, eChartType)
        End Sub
        Public Sub SetChartType(t As SLColumnChartType)
            ChartType = CType(t, eChartType)
        End Sub
        Public Sub SetChartType(t As SLLineChartType)
            ChartType = CType(t, eChartType)
        End Sub

        ''' <summary>0-based cell coordinates of the corners; fractions reach into the cell.</summary>
        Public Sub SetChartPosition(top As Double, left As Double, bottom As Double, right As Double)
            Me.Top = top : Me.Left = left : Me.Bottom = bottom : Me.Right = right
        End Sub

        Public Sub ShowChartTitle(overlay As Boolean)
            TitleShown = True
            TitleOverlay = overlay
        End Sub
        Public Sub HideChartTitle()
            TitleShown = False
        End Sub
        Public Sub HideChartLegend()
            LegendShown = False
        End Sub

        Public Function CreateGroupDataLabelOptions() As SLGroupDataLabelOptions
            Return New SLGroupDataLabelOptions
        End Function

        Public Sub SetGroupDataLabelOptions(seriesIndex As Integer, options As SLGroupDataLabelOptions)
            If SeriesCount < 1 Then Exit Sub
            seriesIndex = Math.Max(1, Math.Min(SeriesCount, seriesIndex))
            DataLabels(seriesIndex) = options.Clone()
        End Sub

        Public Function CreateDataPointOptions() As SLDataPointOptions
            Return New SLDataPointOptions
        End Function

        Public Sub SetDataPointOptions(seriesIndex As Integer, pointIndex As Integer, options As SLDataPointOptions)
            If seriesIndex < 1 OrElse seriesIndex > SeriesCount OrElse pointIndex < 1 Then Exit Sub
            Dim f As New SpreadsheetLight.Drawing.SLFill
            f.SetSolidFill(options.Fill.Color, options.Fill.Transparency)
            PointFills(Tuple.Create(seriesIndex, pointIndex)) = f
        End Sub
    End Class

End Namespace
