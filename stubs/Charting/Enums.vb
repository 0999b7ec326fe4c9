' Stand-in for the enumerations of System.Web.UI.DataVisualization.Charting (ASP.NET chart control),
' which Mono does not ship. Only the names the library and its callers use, plus their neighbours.
Namespace System.Web.UI.DataVisualization.Charting

    ''' <summary>
    ''' The library's ChartImageFormat also has EmfDual and EmfPlus, which this stub lacks.
    ''' </summary>
    Public Enum ChartImageFormat
        Jpeg
        Png
        Bmp
        Tiff
        Gif
        Emf
    End Enum

    Public Enum ChartImageType
        Bmp
        Jpeg
        Png
        Emf
    End Enum

    Public Enum ChartDashStyle
        NotSet
        Dash
        DashDot
        DashDotDot
        Dot
        Solid
    End Enum

    <Flags()> _
    Public Enum LabelAutoFitStyles
        None = 0
        IncreaseFont = 1
        DecreaseFont = 2
        OffsetLabels = 4
        LabelsAngleStep30 = 8
        LabelsAngleStep45 = 16
        LabelsAngleStep90 = 32
        WordWrap = 64
    End Enum

    Public Enum GradientStyle
        None
        LeftRight
        TopBottom
        Center
        DiagonalLeft
        DiagonalRight
        HorizontalCenter
        VerticalCenter
    End Enum

    Public Enum Docking
        Top
        Right
        Bottom
        Left
    End Enum

    ''' <summary>
    ''' Only the first frame skins are here; the library's BorderSkinStyle goes on with further
    ''' FrameThin and the FrameTitle styles.
    ''' </summary>
    Public Enum BorderSkinStyle
        None
        Emboss
        Raised
        Sunken
        FrameThin1
        FrameThin2
    End Enum

    Public Enum RenderType
        ImageTag
        BinaryStreaming
        ImageMap
    End Enum

    Public Enum ChartColorPalette
        None
        Bright
        Grayscale
        Excel
        Light
        Pastel
        EarthTones
        SemiTransparent
        Berry
        Chocolate
        Fire
        SeaGreen
        BrightPastel
    End Enum

    Public Enum SeriesChartType
        Point
        FastPoint
        Bubble
        Line
        Spline
        StepLine
        FastLine
        Bar
        StackedBar
        StackedBar100
        Column
        StackedColumn
        StackedColumn100
        Area
        SplineArea
        StackedArea
        StackedArea100
        Pie
        Doughnut
        Stock
        Candlestick
        Range
        SplineRange
        RangeBar
        RangeColumn
        Radar
        Polar
        ErrorBar
        BoxPlot
        Renko
        ThreeLineBreak
        Kagi
        PointAndFigure
        Funnel
        Pyramid
    End Enum

    Public Enum MarkerStyle
        None
        Square
        Circle
        Diamond
        Triangle
        Cross
        Star4
        Star5
        Star6
        Star10
    End Enum

    Public Enum LabelOutsidePlotAreaStyle
        Yes
        No
        [Partial]
    End Enum

    Public Enum LineAnchorCapStyle
        None
        Arrow
        Diamond
        Square
        Round
    End Enum

    Public Enum LabelCalloutStyle
        None
        Underlined
        Box
    End Enum

End Namespace
