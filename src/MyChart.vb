' Wraps an ASP.NET Chart control inside a WebControl, forwarding properties and Series_ helpers to
' the inner chart's first chart area, first legend, first title and named series. Clear fills the
' SystemColours list, creates the "Default" chart area and legend and applies a default look;
' properties that address ChartAreas(0) or Legends(0) depend on it having run first. Data arrives
' through Series_Add, Series_AddXY and AddPiePoint, which split delimited strings into points, and
' styling calls then locate series by name after a case-insensitive check in Series_Search.
' RenderContents writes the chart followed by Text, and Save writes a PNG under a Charts folder
' and records its relative path in SavedTo.
Imports System.Web.UI.DataVisualization.Charting
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Drawing

''' <summary>
''' The ToolboxData markup is what a designer inserts when the control is dropped on a page; {0} is
''' replaced by the registered tag prefix.
''' </summary>
<ToolboxData("<{0}:MyChart runat=server></{0}:MyChart>"), _
 DefaultProperty("Text")> _
Public Class MyChart
    Inherits WebControl


    <Category("Appearance"), DefaultValue(""), _
    Bindable(True), Localizable(True)> _
    Property [Text]() As String
        Get
            ' ViewState returns Nothing for a key never set, so the getter maps that to an empty
            ' string and callers never see Nothing.
            Dim s As String = CStr(ViewState("Text"))
            Return If(s Is Nothing, String.Empty, s)
        End Get

        Set(ByVal value As String)
            ViewState("Text") = value
        End Set

    End Property

    ''' <summary>
    ''' The attributes are written first, then the inner chart's own markup, then the Text string,
    ''' so any Text appears after the chart image.
    ''' </summary>
    Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
        AddAttributesToRender(writer)
        Chart1.RenderControl(writer)
        writer.Write([Text])
    End Sub

    ''' <summary>
    ''' The inner chart that every property and Series_ method forwards to; it is created with the
    ''' control and written out explicitly by RenderContents.
    ''' </summary>
    Protected WithEvents Chart1 As Chart = New Chart

    ''' <summary>
    ''' Backing store for RecordSource; it starts as an empty DataTable rather than Nothing.
    ''' </summary>
    Dim mRecordSource As DataTable = New DataTable
    ''' <summary>
    ''' Backing store for ParentFolder, which Save uses to choose the folder prefix; Clear resets it
    ''' to an empty string.
    ''' </summary>
    Private mParentFolder As String

    ''' <summary>
    ''' One-based VB Collection of colours used by the colour helpers; it stays Nothing until Clear
    ''' fills it with 49 named colours, so Series_DifferentColors, Series_Colourize and
    ''' Series_Color(name, position) need Clear first.
    ''' </summary>
    Public SystemColours As Collection

#Region "Fonts"

    ''' <summary>
    ''' Font name kept so SetTitle can build the title font later; SetFont updates it.
    ''' </summary>
    Private _FontName As String
    Private Property FontName As String
        Get
            Return _FontName
        End Get
        Set(value As String)
            _FontName = value
        End Set
    End Property

    ''' <summary>
    ''' Font size in points; titles are drawn two points larger, so the default of 8 gives 10-point
    ''' bold titles.
    ''' </summary>
    Private _FontSize As Integer
    Private Property FontSize As Integer
        Get
            Return _FontSize
        End Get
        Set(value As Integer)
            _FontSize = value
        End Set
    End Property
#End Region

    Public Property SavedTo As String

    ''' <summary>
    ''' Backing flag for Plain; it is public, so assigning it directly skips the styling that the
    ''' Plain setter applies.
    ''' </summary>
    Public Property _plain As Boolean
    Public Property _pieLabelsOutside As Boolean
    Public Property _pieLabelsInside As Boolean

    Public Sub New()

        ' Only the stored font values and the chart size are set here; no chart area, legend or
        ' colour list exists until Clear is called.
        FontName = "Tahoma"
        FontSize = 8
        SavedTo = ""
        _plain = False

        Chart1.Visible = True
        Chart1.Enabled = True
        Chart1.Width = 500
        Chart1.Height = 500

    End Sub

    ''' <summary>
    ''' Stores the font values even when applying them fails, so a later SetTitle still uses them.
    ''' </summary>
    Public Sub SetFont(ByVal sFontName As String, ByVal sFontSize As Integer)

        FontName = sFontName
        FontSize = sFontSize

        ' The four assignments run in order and the first failure ends the block, so with no title
        ' yet (for example right after Clear) the axis and legend fonts are applied and only the
        ' title font is skipped, without any error reaching the caller.
        Try
            Chart1.ChartAreas(0).AxisX.LabelStyle.Font = New System.Drawing.Font(FontName, FontSize)
            Chart1.ChartAreas(0).AxisY.LabelStyle.Font = New System.Drawing.Font(FontName, FontSize)
            Chart1.Legends(0).Font = New System.Drawing.Font(FontName, FontSize)
            ' Titles get the same face two points larger and bold; with SetFont("Tahoma", 8) the
            ' first title becomes Tahoma 10 bold.
            Chart1.Titles(0).Font = New System.Drawing.Font(FontName, FontSize + 2, System.Drawing.FontStyle.Bold)
        Catch ex As Exception

        End Try

    End Sub

#Region "Save"

    ''' <summary>
    ''' The name is cleaned and ".png" is appended. With ParentFolder "Reports", the file is mapped
    ''' from "Reports/Charts/name.png". With no ParentFolder, it is mapped from "Charts/name.png"
    ''' relative to the current request, and SavedTo becomes "Charts/name.png". Any failure is
    ''' swallowed and leaves SavedTo empty.
    ''' </summary>
    Public Sub Save(ByVal FileName As String)

        Try
            Dim sPath As String = ""
            If Len(ParentFolder) > 0 Then
                ' The file name passes through Files.File_CleanName before the .png extension is
                ' added, and the same cleaned name is used for both the physical path and SavedTo.
                sPath = System.Web.HttpContext.Current.Server.MapPath(ParentFolder & "/Charts/" & Files.File_CleanName(FileName) & ".png")
                SavedTo = ParentFolder & "/Charts/" & Files.File_CleanName(FileName) & ".png"
            Else
                sPath = System.Web.HttpContext.Current.Server.MapPath("Charts/" & Files.File_CleanName(FileName) & ".png")
                SavedTo = "Charts/" & Files.File_CleanName(FileName) & ".png"
            End If
            ' SavedTo is assigned before the image is written, so if SaveImage throws, the Catch
            ' block is what sets it back to an empty string.
            Chart1.SaveImage(sPath, ChartImageFormat.Png)
        Catch ex As Exception
            SavedTo = ""

        End Try

    End Sub

#End Region

    Public Property XAxisVertical As Boolean
        Get
            ' Any non-zero angle reads back as True, so an angle of 45 set through XAxisLabelAngle
            ' reports True here even though the setter only writes -90 or 0.
            Return Chart1.ChartAreas(0).AxisX.LabelStyle.Angle <> 0
        End Get
        Set(ByVal value As Boolean)
            If value Then
                Chart1.ChartAreas(0).AxisX.LabelStyle.Angle = -90
            Else
                Chart1.ChartAreas(0).AxisX.LabelStyle.Angle = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the X axis label style's TruncatedLabels flag on the first chart area.
    ''' </summary>
    Public Property XAxisTruncateLabels As Boolean
        Get
            Return Chart1.ChartAreas(0).AxisX.LabelStyle.TruncatedLabels
        End Get
        Set(ByVal value As Boolean)
            Chart1.ChartAreas(0).AxisX.LabelStyle.TruncatedLabels = value
        End Set
    End Property

    Public Property YAxisTruncateLabels As Boolean
        Get
            Return Chart1.ChartAreas(0).AxisY.LabelStyle.TruncatedLabels
        End Get
        Set(ByVal value As Boolean)
            Chart1.ChartAreas(0).AxisY.LabelStyle.TruncatedLabels = value
        End Set
    End Property

    Property ParentFolder As String

        Get
            Return mParentFolder
        End Get
        Set(ByVal value As String)
            mParentFolder = value
        End Set

    End Property

    ''' <summary>
    ''' Mirrors XAxisVertical for the Y axis: any non-zero angle reads as True, and the setter
    ''' writes -90 or 0.
    ''' </summary>
    Public Property YAxisVertical As Boolean
        Get
            Return Chart1.ChartAreas(0).AxisY.LabelStyle.Angle <> 0
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                Chart1.ChartAreas(0).AxisY.LabelStyle.Angle = -90
            Else
                Chart1.ChartAreas(0).AxisY.LabelStyle.Angle = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Raw label angle in degrees for the X axis; XAxisVertical reads and writes the same value.
    ''' </summary>
    Property XAxisLabelAngle As Integer
        Get
            Return Chart1.ChartAreas(0).AxisX.LabelStyle.Angle
        End Get
        Set(ByVal value As Integer)
            Chart1.ChartAreas(0).AxisX.LabelStyle.Angle = value
        End Set
    End Property

    Property YAxisLabelAngle As Integer
        Get
            Return Chart1.ChartAreas(0).AxisY.LabelStyle.Angle
        End Get
        Set(ByVal value As Integer)
            Chart1.ChartAreas(0).AxisY.LabelStyle.Angle = value
        End Set
    End Property

    Public Property ImageType As ChartImageType
        Get
            Return Chart1.ImageType
        End Get
        Set(ByVal value As ChartImageType)
            Chart1.ImageType = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a DataTable for callers; no member here binds it to the chart, so points still have to
    ''' be added through the Series_ methods.
    ''' </summary>
    Property RecordSource As DataTable
        Get
            Return mRecordSource
        End Get
        Set(ByVal value As DataTable)
            mRecordSource = value
        End Set
    End Property

    ''' <summary>
    ''' Dash style of the first chart area's border, distinct from BorderlineDashStyle, which
    ''' applies to the whole chart control.
    ''' </summary>
    Property BorderStyle As ChartDashStyle
        Get
            Return Chart1.ChartAreas(0).BorderDashStyle
        End Get
        Set(ByVal value As ChartDashStyle)
            Chart1.ChartAreas(0).BorderDashStyle = value
        End Set
    End Property

    ' Set the Axis titles
    Public Property XAxisTitle As String
        Get
            Return Chart1.ChartAreas(0).AxisX.Title
        End Get
        Set(ByVal value As String)
            Chart1.ChartAreas(0).AxisX.Title = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the first legend, so it needs a legend to exist, which Clear provides.
    ''' </summary>
    Public Property Legend_IsTextAutoFit As Boolean
        Get
            Return Chart1.Legends(0).IsTextAutoFit
        End Get
        Set(ByVal value As Boolean)
            Chart1.Legends(0).IsTextAutoFit = value
        End Set
    End Property

    ' Set if you want the X Axis labels to be auto fitted

    Public Property XLabelAutoFit As Boolean
        Get
            Return Chart1.ChartAreas(0).AxisX.IsLabelAutoFit
        End Get
        Set(ByVal value As Boolean)
            ' Turning auto-fit on also picks grow, shrink and word-wrap as the allowed fit styles;
            ' turning it off leaves the previous styles in place but inactive.
            Chart1.ChartAreas(0).AxisX.IsLabelAutoFit = value

            If value = True Then
                Chart1.ChartAreas(0).AxisX.LabelAutoFitStyle = LabelAutoFitStyles.IncreaseFont Or LabelAutoFitStyles.DecreaseFont Or LabelAutoFitStyles.WordWrap
            End If
        End Set
    End Property

    Public Property YLabelAutoFit As Boolean
        Get
            Return Chart1.ChartAreas(0).AxisY.IsLabelAutoFit
        End Get
        Set(ByVal value As Boolean)
            ' Same pattern as XLabelAutoFit for the Y axis: True also sets increase-font,
            ' decrease-font and word-wrap fitting.
            Chart1.ChartAreas(0).AxisY.IsLabelAutoFit = value
            If value = True Then
                Chart1.ChartAreas(0).AxisY.LabelAutoFitStyle = LabelAutoFitStyles.IncreaseFont Or LabelAutoFitStyles.DecreaseFont Or LabelAutoFitStyles.WordWrap
            End If
        End Set
    End Property

    Public Property YAxisTitle As String
        Get
            Return Chart1.ChartAreas(0).AxisY.Title
        End Get
        Set(ByVal value As String)
            Chart1.ChartAreas(0).AxisY.Title = value
        End Set
    End Property

    ''' <summary>
    ''' .NET format string for Y axis labels, for example "N0" or "C2".
    ''' </summary>
    Public Property YAxisLabelFormat As String
        Get
            Return Chart1.ChartAreas(0).AxisY.LabelStyle.Format
        End Get
        Set(ByVal value As String)
            Chart1.ChartAreas(0).AxisY.LabelStyle.Format = value
        End Set
    End Property

    ''' <summary>
    ''' Every Series_ method that first calls Series_Exists silently does nothing for an unknown
    ''' name instead of raising an error.
    ''' </summary>
    Public Sub Series_LabelFormat(ByVal SeriesName As String, ByVal SeriesFormat As String)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).LabelFormat = SeriesFormat
    End Sub

    Public Sub Series_ShowPercentage(ByVal SeriesName As String)
        If Series_Exists(SeriesName) = False Then Exit Sub
        ' #PERCENT is a chart keyword replaced by each point's share of the series total; {P2}
        ' formats it as a percentage with two decimal places.
        Chart1.Series(SeriesName).Label = "#PERCENT{P2}"
    End Sub

    Public Sub Series_ShowName(ByVal SeriesName As String)
        If Series_Exists(SeriesName) = False Then Exit Sub
        ' #VALX is replaced by each point's X value, which for points added through Series_AddXY
        ' or AddPiePoint is the column name.
        Chart1.Series(SeriesName).Label = "#VALX"
    End Sub

    Public Sub Series_LegendShowNameAndPercent(ByVal SeriesName As String)
        If Series_Exists(SeriesName) = False Then Exit Sub
        ' Changes the legend entry text rather than the label drawn on the chart, combining the X
        ' value with its two-decimal percentage.
        Chart1.Series(SeriesName).LegendText = "#VALX (#PERCENT{P2})"
    End Sub

    Public Sub Series_ShowNameAndPercent(ByVal SeriesName As String)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).Label = "#VALX (#PERCENT{P2})"
    End Sub

    Public Sub Series_LegendShowPercentage(ByVal SeriesName As String)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).LegendText = "#PERCENT{P2}"
    End Sub

    ''' <summary>
    ''' Gives both axes solid major tick marks and one-pixel DimGray major grid lines; Clear calls
    ''' it as the last step of the default look.
    ''' </summary>
    Public Sub MajorGridLines()

        Chart1.ChartAreas(0).AxisX.MajorTickMark.LineDashStyle = DataVisualization.Charting.ChartDashStyle.Solid
        Chart1.ChartAreas(0).AxisX.MajorGrid.LineWidth = 1
        Chart1.ChartAreas(0).AxisX.MajorGrid.LineColor = Color.DimGray

        Chart1.ChartAreas(0).AxisY.MajorTickMark.LineDashStyle = DataVisualization.Charting.ChartDashStyle.Solid
        Chart1.ChartAreas(0).AxisY.MajorGrid.LineWidth = 1
        Chart1.ChartAreas(0).AxisY.MajorGrid.LineColor = Color.DimGray

    End Sub

    Public Sub Series_URL(ByVal SeriesName As String, ByVal URL As String, Optional OpenNewPage As Boolean = True)
        If Series_Exists(SeriesName) = False Then Exit Sub
        ' The attribute string goes into the generated image map areas, so with OpenNewPage True
        ' clicking a point or its legend entry opens the URL in a new window.
        Dim sNewPage As String = "target='_blank'"
        If OpenNewPage = False Then sNewPage = ""
        Chart1.Series(SeriesName).Url = URL
        Chart1.Series(SeriesName).LegendUrl = URL
        ' An empty string is written when OpenNewPage is False, which removes any target attribute
        ' set by an earlier call.
        Chart1.Series(SeriesName).MapAreaAttributes = sNewPage
        Chart1.Series(SeriesName).LegendMapAreaAttributes = sNewPage
    End Sub

    Public Sub Series_DifferentColors(ByVal SeriesName As String)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Dim i As Integer
        ' Point i takes SystemColours(i + 1) because the Collection is one-based: the first point
        ' gets Blue and the second Aqua after Clear, and the list holds 49 colours.
        For i = 0 To Chart1.Series(SeriesName).Points.Count - 1
            Chart1.Series(SeriesName).Points(i).Color = SystemColours(i + 1)
        Next
    End Sub

    ''' <summary>
    ''' The overload without a name applies the same per-point colouring to every series, so the
    ''' first point of each series shares one colour.
    ''' </summary>
    Public Sub Series_DifferentColors()
        Dim iSerie As Integer
        Dim iPoint As Integer
        For iSerie = 0 To Chart1.Series.Count - 1
            For iPoint = 0 To Chart1.Series(iSerie).Points.Count - 1
                Chart1.Series(iSerie).Points(iPoint).Color = SystemColours(iPoint + 1)
            Next
        Next
    End Sub

    ' all series will be of a different color
    Public Sub Series_Colourize()
        ' Colours whole series instead of points: series 0 takes SystemColours(1), series 1 takes
        ' SystemColours(2), and so on.
        Dim iSerie As Integer
        For iSerie = 0 To Chart1.Series.Count - 1
            Chart1.Series(iSerie).Color = SystemColours(iSerie + 1)
        Next
    End Sub

    Public Property XAxisLabelFormat As String
        Get
            Return Chart1.ChartAreas(0).AxisX.LabelStyle.Format
        End Get
        Set(ByVal value As String)
            Chart1.ChartAreas(0).AxisX.LabelStyle.Format = value
        End Set
    End Property
    ''' <summary>
    ''' If set to True all elements on the chart use the same font
    ''' If set to False, labels can have different font style
    ''' </summary>
    Public Property UseSameFont As Boolean
        Get
            Return Chart1.ChartAreas(0).IsSameFontSizeForAllAxes
        End Get
        Set(ByVal value As Boolean)
            Chart1.ChartAreas(0).IsSameFontSizeForAllAxes = value
        End Set
    End Property
    ''' <summary>
    ''' The setter colours both the chart and its first chart area, while the getter reads only the
    ''' chart's colour.
    ''' </summary>
    Public Property BackColor As System.Drawing.Color
        Get
            Return Chart1.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            Chart1.ChartAreas(0).BackColor = value
            Chart1.BackColor = value
        End Set
    End Property

    ''' <remarks>Gradient style</remarks>
    Public Property BackSecondaryColor As System.Drawing.Color
        Get
            Return Chart1.BackSecondaryColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            Chart1.BackSecondaryColor = value
        End Set
    End Property

    ''' <summary>
    ''' Applies the gradient to both the chart background and the first chart area so the two blend
    ''' the same way.
    ''' </summary>
    Public Property Gradient As DataVisualization.Charting.GradientStyle
        Get
            Return Chart1.BackGradientStyle
        End Get
        Set(ByVal value As DataVisualization.Charting.GradientStyle)
            Chart1.BackGradientStyle = value
            Chart1.ChartAreas(0).BackGradientStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Indexes the series by name directly, without the Series_Exists check the other Series_
    ''' helpers use.
    ''' </summary>
    Public Sub Series_GradientStyle(ByVal SeriesName As String, ByVal grdStyle As DataVisualization.Charting.GradientStyle)
        Chart1.Series(SeriesName).BackGradientStyle = grdStyle
    End Sub

    Public Property BorderColor As System.Drawing.Color
        Get
            Return Chart1.ChartAreas(0).BorderColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            Chart1.ChartAreas(0).BorderColor = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the chart to a single empty "Default" chart area and legend, drops all series and
    ''' titles, and applies the house style; it has to run before properties that index
    ''' ChartAreas(0) or Legends(0).
    ''' </summary>
    Public Sub Clear()

        ' A new Collection is built on each call, so any colours added by callers are discarded;
        ' some names appear twice (HotPink, Teal), so those positions share a colour.
        SystemColours = New Collection
        SystemColours.Add(Color.FromName("Blue"))
        SystemColours.Add(Color.FromName("Aqua"))
        SystemColours.Add(Color.FromName("BlueViolet"))
        SystemColours.Add(Color.FromName("Coral"))
        SystemColours.Add(Color.FromName("Brown"))
        SystemColours.Add(Color.FromName("CadetBlue"))
        SystemColours.Add(Color.FromName("Crimson"))
        SystemColours.Add(Color.FromName("YellowGreen"))
        SystemColours.Add(Color.FromName("Teal"))
        SystemColours.Add(Color.FromName("DeepSkyBlue"))
        SystemColours.Add(Color.FromName("FireBrick"))
        SystemColours.Add(Color.FromName("Gold"))
        SystemColours.Add(Color.FromName("Green"))
        SystemColours.Add(Color.FromName("Cyan"))
        SystemColours.Add(Color.FromName("Chocolate"))
        SystemColours.Add(Color.FromName("GreenYellow"))
        SystemColours.Add(Color.FromName("HotPink"))
        SystemColours.Add(Color.FromName("Indigo"))
        SystemColours.Add(Color.FromName("Khaki"))
        SystemColours.Add(Color.FromName("Gray"))
        SystemColours.Add(Color.FromName("LawnGreen"))
        SystemColours.Add(Color.FromName("HotPink"))
        SystemColours.Add(Color.FromName("LightGreen"))
        SystemColours.Add(Color.FromName("Magenta"))
        SystemColours.Add(Color.FromName("Maroon"))
        SystemColours.Add(Color.FromName("MediumOrchid"))
        SystemColours.Add(Color.FromName("MidnightBlue"))
        SystemColours.Add(Color.FromName("Moccasin"))
        SystemColours.Add(Color.FromName("Navy"))
        SystemColours.Add(Color.FromName("Olive"))
        SystemColours.Add(Color.FromName("Orange"))
        SystemColours.Add(Color.FromName("Peru"))
        SystemColours.Add(Color.FromName("Orchid"))
        SystemColours.Add(Color.FromName("Pink"))
        SystemColours.Add(Color.FromName("Plum"))
        SystemColours.Add(Color.FromName("Purple"))
        SystemColours.Add(Color.FromName("Red"))
        SystemColours.Add(Color.FromName("RoyalBlue"))
        SystemColours.Add(Color.FromName("Salmon"))
        SystemColours.Add(Color.FromName("Sienna"))
        SystemColours.Add(Color.FromName("Silver"))
        SystemColours.Add(Color.FromName("Tan"))
        SystemColours.Add(Color.FromName("Teal"))
        SystemColours.Add(Color.FromName("Tomato"))
        SystemColours.Add(Color.FromName("Violet"))
        SystemColours.Add(Color.FromName("Wheat"))
        SystemColours.Add(Color.FromName("White"))
        SystemColours.Add(Color.FromName("Black"))
        SystemColours.Add(Color.FromName("Yellow"))


        ' Areas, series, legends and titles are all removed before the defaults are added back, so
        ' existing data points are gone after Clear.
        Chart1.ChartAreas.Clear()
        Chart1.Series.Clear()
        Chart1.Legends.Clear()
        Chart1.Titles.Clear()

        ' The area and legend must be added before the property assignments below, because those
        ' setters write to ChartAreas(0) and Legends(0).
        Chart1.ChartAreas.Add("Default")
        Chart1.ChartAreas("Default").Visible = True
        Chart1.Legends.Add("Default")
        Chart1.Compression = 100

        ' The setters are invoked through the wrapper properties so each one's side effects also
        ' apply, for example Legend_Visible making the legend background transparent.
        Legend_Visible = True
        Legend_Title = ""
        Legend_Location = DataVisualization.Charting.Docking.Top
        ImageLocation = ""
        IsMapEnabled = False
        BorderWidth = 1
        EnableViewState = False
        BorderSkinStyle = BorderSkinStyle.Emboss
        Enable3D = False
        BackColor = System.Drawing.Color.AliceBlue
        BackSecondaryColor = System.Drawing.Color.LightSkyBlue
        Gradient = GradientStyle.LeftRight
        XMarginVisible = True
        BorderWidthExternal = 0
        RenderType = DataVisualization.Charting.RenderType.ImageTag
        Palette = DataVisualization.Charting.ChartColorPalette.BrightPastel
        BorderlineDashStyle = DataVisualization.Charting.ChartDashStyle.Solid
        ' ShowMarkers and ShowToolTips loop over existing series, and Series was emptied above, so
        ' series added after Clear get neither setting unless these setters are called again or
        ' the per-series helpers are used.
        ShowMarkers = True
        Legend_TitleAlignment = StringAlignment.Near

        ' Titles were cleared above, so SetFont applies the axis and legend fonts here and its
        ' title step fails quietly.
        SetFont("Tahoma", 8)
        UseSameFont = True

        BorderColor = System.Drawing.Color.Black
        BorderStyle = DataVisualization.Charting.ChartDashStyle.NotSet

        ParentFolder = ""

        ' An interval of 1 sets both the grid and the label step, so every X category is labelled.
        XAxisGridInterval = 1
        XLabelAutoFit = True
        ' Labels are turned to -90 degrees, the vertical reading used by XAxisVertical.
        XAxisVertical = True

        ShowToolTips = True

        MajorGridLines()

    End Sub

    ''' <summary>
    ''' ColorTranslator.FromHtml accepts "#RRGGBB" strings and named colours, for example "#DFE8F6"
    ''' as used by Plain.
    ''' </summary>
    Public Function SystemDrawingColorFromHTMLColor(ByVal sHTMLColor As String) As System.Drawing.Color

        Return System.Drawing.ColorTranslator.FromHtml(sHTMLColor)

    End Function

#Region "User-friendlier Properties"

    ''' <summary>
    ''' Is this a plain chart? 
    ''' If set to true, the chart will look plain, no gradient / no 3d ....
    ''' Series_GradientStyle is not affected
    ''' </summary>
    ''' <remarks>True : the chart will be plain</remarks>
    Property Plain As Boolean

        Get
            Return _plain
        End Get
        Set(ByVal value As Boolean)
            ' Only True applies styling; setting False records the flag but does not bring back
            ' the border skin, 3D or gradient.
            _plain = value
            If Not value Then Exit Property
            BorderWidth = 0
            BorderSkinStyle = DataVisualization.Charting.BorderSkinStyle.None
            Enable3D = False
            ' Both background colours are set to the same value and the gradient is turned off,
            ' giving a flat fill.
            BackSecondaryColor = SystemDrawingColorFromHTMLColor("#DFE8F6")
            BackColor = SystemDrawingColorFromHTMLColor("#DFE8F6")
            Gradient = DataVisualization.Charting.GradientStyle.None
        End Set

    End Property

    Property XAxisGridInterval As Integer
        Get
            ' The grid interval is a floating-point value in the charting library, so reading it
            ' as Integer rounds, for example 0.5 becomes 0.
            Return Chart1.ChartAreas(0).AxisX.MajorGrid.Interval
        End Get
        Set(ByVal value As Integer)
            ' The X setter changes both the grid line spacing and the axis label interval, while
            ' YAxisGridInterval below changes only the grid.
            Chart1.ChartAreas(0).AxisX.MajorGrid.Interval = value
            Chart1.ChartAreas(0).AxisX.Interval = value
        End Set
    End Property

    Property YAxisGridInterval As Integer
        Get
            Return Chart1.ChartAreas(0).AxisY.MajorGrid.Interval
        End Get
        Set(ByVal value As Integer)
            Chart1.ChartAreas(0).AxisY.MajorGrid.Interval = value
        End Set
    End Property

    Public Sub Series_ShowSmartLabels(ByVal SeriesName As String, Optional ByVal SeriesVisible As Boolean = True)
        If Series_Exists(SeriesName) = False Then Exit Sub

        ' Passing False only disables smart labels; the callout settings from an earlier True call
        ' stay on the series.
        Chart1.Series(SeriesName).SmartLabelStyle.Enabled = SeriesVisible

        If SeriesVisible = True Then
            ' Labels may extend partly outside the plot area; callouts are turned off, so the red
            ' diamond-capped line settings have no visible effect while CalloutStyle is None.
            Chart1.Series(SeriesName).SmartLabelStyle.AllowOutsidePlotArea = LabelOutsidePlotAreaStyle.Partial
            Chart1.Series(SeriesName).SmartLabelStyle.CalloutLineAnchorCapStyle = LineAnchorCapStyle.Diamond
            Chart1.Series(SeriesName).SmartLabelStyle.CalloutLineColor = System.Drawing.Color.Red
            Chart1.Series(SeriesName).SmartLabelStyle.CalloutLineWidth = 1
            Chart1.Series(SeriesName).SmartLabelStyle.CalloutStyle = LabelCalloutStyle.None
        End If

    End Sub

    Property BorderlineDashStyle As ChartDashStyle
        Get
            Return Chart1.BorderlineDashStyle
        End Get
        Set(ByVal value As ChartDashStyle)
            Chart1.BorderlineDashStyle = value
        End Set
    End Property

    Property Legend_Visible As Boolean
        Get
            Return Chart1.Legends(0).Enabled
        End Get
        Set(ByVal value As Boolean)
            Chart1.Legends(0).Enabled = value
            ' Every assignment, True or False, also makes the legend background transparent.
            Chart1.Legends(0).BackColor = System.Drawing.Color.Transparent
        End Set
    End Property

    ''' <summary>
    ''' Set the location of the legend
    ''' </summary>
    Property Legend_Location As Docking
        Get
            Return Chart1.Legends(0).Docking
        End Get
        Set(ByVal value As Docking)
            Chart1.Legends(0).Docking = value
        End Set
    End Property

    ''' <summary>
    ''' Legend title
    ''' </summary>
    Property Legend_Title As String
        Get
            Return Chart1.Legends(0).Title
        End Get
        Set(ByVal value As String)
            Chart1.Legends(0).Title = value
        End Set
    End Property

    ''' <summary>
    ''' Title alignment
    ''' </summary>
    Property Legend_TitleAlignment As StringAlignment
        Get
            Return Chart1.Legends(0).TitleAlignment
        End Get
        Set(ByVal value As StringAlignment)
            Chart1.Legends(0).TitleAlignment = value
        End Set
    End Property

    ''' <summary>
    ''' Horizontal alignment
    ''' </summary>
    Property Legend_Alignment As StringAlignment
        Get
            Return Chart1.Legends(0).Alignment
        End Get
        Set(ByVal value As StringAlignment)
            Chart1.Legends(0).Alignment = value
        End Set
    End Property

    ''' <summary>
    ''' Border color
    ''' </summary>
    Property Legend_BorderColor As System.Drawing.Color
        Get
            Return Chart1.Legends(0).BorderColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            Chart1.Legends(0).BorderColor = value
        End Set
    End Property

    ''' <summary>
    ''' Set border width
    ''' </summary>
    Property Legend_BorderWidth As Integer
        Get
            Return Chart1.Legends(0).BorderWidth
        End Get
        Set(ByVal value As Integer)
            Chart1.Legends(0).BorderWidth = value
        End Set
    End Property

    ''' <summary>
    ''' If set to True, Border Width is set to 1
    ''' If set to False, Border Width is set to 0 and Border color is Transparent
    ''' </summary>
    WriteOnly Property Legend_BorderVisible As Boolean
        Set(ByVal value As Boolean)
            If value = True Then
                ' Showing the border uses a fixed blue one-pixel line; hiding it sets width 0 and
                ' a transparent colour rather than only the width.
                Legend_BorderColor = System.Drawing.Color.Blue
                Legend_BorderWidth = 1
            Else
                Legend_BorderColor = System.Drawing.Color.Transparent
                Legend_BorderWidth = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Set chart type for all series
    ''' </summary>
    WriteOnly Property ChartType As SeriesChartType

        Set(ByVal value As SeriesChartType)
            Dim i As Integer
            ' Only series that already exist are changed; series added later keep their own type,
            ' which Series_AddXY sets per call.
            For i = 0 To Chart1.Series.Count - 1
                Chart1.Series(i).ChartType = value
                Select Case value
                    Case SeriesChartType.Pie
                        ' Pie slices drop their gradient, and after the loop the chart area is
                        ' switched to 3D, so choosing Pie here also turns on Enable3D.
                        Chart1.Series(i).BackGradientStyle = GradientStyle.None
                End Select
            Next
            Select Case value
                Case SeriesChartType.Pie
                    Enable3D = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Sets value labels on every existing series at once; Series_ShowValueLabel does the same for
    ''' one named series.
    ''' </summary>
    Public WriteOnly Property ShowValueLabels As Boolean
        Set(ByVal value As Boolean)
            Dim iSerie As Integer
            For iSerie = 0 To Chart1.Series.Count - 1
                Chart1.Series(iSerie).IsValueShownAsLabel = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Display Marker lines
    ''' </summary>
    ''' <remarks>If False don't display</remarks>
    WriteOnly Property ShowMarkers As Boolean
        Set(ByVal value As Boolean)
            Dim iSerie As Integer
            For iSerie = 0 To Chart1.Series.Count - 1
                ' ShowMarkerLines is a custom series property stored as text, so CStr gives "True"
                ' or "False".
                Chart1.Series(iSerie).Item("ShowMarkerLines") = CStr(value)
            Next
        End Set
    End Property

    Public Sub Series_ShowMarkerLines(ByVal SeriesName As String, Optional ShowMarker As Boolean = False)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).Item("ShowMarkerLines") = CStr(ShowMarker)
    End Sub

#End Region

    ''' <summary>
    ''' Case-insensitive search that returns the index of the last matching series or -1; for series
    ''' "Sales" and "Cost", searching "sales" returns 0.
    ''' </summary>
    Public Function Series_Search(ByVal SeriesName As String) As Integer

        Dim i As Integer
        Dim s As String
        Dim r As Integer = -1

        For i = 0 To Chart1.Series.Count - 1
            s = Chart1.Series(i).Name
            If LCase(s) = LCase(SeriesName) Then r = i
        Next

        Return r

    End Function


    Public Function Series_Exists(ByVal SeriesName As String) As Boolean

        Dim lngSeries As Integer = Series_Search(SeriesName)
        ' Any index other than -1 means the name exists.
        Return (IIf(lngSeries = -1, False, True))

    End Function

    Public Sub Series_Add(ByVal SeriesName As String)

        ' An existing name is left as it is, so calling Series_Add twice never creates a duplicate
        ' series.
        If Series_Exists(SeriesName) = True Then
        Else
            Chart1.Series.Add(SeriesName)
        End If

    End Sub

    ''' <summary>
    ''' Appends one Y value per delimited item and leaves X to the chart; "3*5*8" adds three points
    ''' with Y values 3, 5 and 8, and an existing series keeps its earlier points.
    ''' </summary>
    Public Sub Series_Add(ByVal SeriesName As String, ByVal Points As String, Optional Delim As String = "*")

        Dim lngSeries As Integer
        Dim iX As Integer
        Dim sPoint As String

        lngSeries = Me.Series_Search(SeriesName) 'this is if you've already used this series...
        If lngSeries = -1 Then
            ' Only a newly created series gets the gray border; reusing a series keeps whatever
            ' border it already had.
            Chart1.Series.Add(SeriesName)
            Chart1.Series(SeriesName).BorderColor = Color.Gray
        End If

        Dim theLBound As Integer, theUBound As Integer

        ' Split out the columns
        Dim arr() As String = Split(Points, Delim)
        theUBound = UBound(arr)
        theLBound = LBound(arr)


        For iX = theLBound To theUBound
            sPoint = arr(iX)
            ' Each item is passed as a string inside an object array, leaving conversion to a
            ' number to the charting library.
            Chart1.Series(SeriesName).Points.AddY(New Object() {sPoint})
        Next iX

    End Sub

    ''' <summary>
    ''' Pairs the i-th column name with the i-th point value; ColumnNames "Jan*Feb" and Points
    ''' "10*20" add (Jan, 10) and (Feb, 20). Unlike the optional-argument overload, the delimiter
    ''' here has no default and the cylinder style is applied to existing series too.
    ''' </summary>
    Public Sub Series_AddXY(ByVal SeriesName As String, ByVal ColumnNames As String, ByVal Points As String, ByVal Delim As String, ByVal IsCylinder As Boolean)

        Dim lngSeries As Integer
        Dim iX As Integer
        Dim sPoint As String
        Dim sColumn As String

        lngSeries = Me.Series_Search(SeriesName) 'this is if you've already used this series...
        If lngSeries = -1 Then
            Chart1.Series.Add(SeriesName)
            Chart1.Series(SeriesName).BorderColor = Color.Gray
        End If

        Dim theColumnNames() As String
        theColumnNames = Split(ColumnNames, Delim)

        Dim theLBound As Integer, theUBound As Integer

        ' Split out the columns
        Dim arr() As String = Split(Points, Delim)
        theUBound = UBound(arr)
        theLBound = LBound(arr)

        ' The point array is resized to the number of column names, but the loop bounds were
        ' captured from the split before this resize, so the loop still runs over the original
        ' point count.
        ReDim Preserve arr(UBound(theColumnNames))

        For iX = theLBound To theUBound
            sPoint = arr(iX)
            sColumn = theColumnNames(iX)
            Chart1.Series(SeriesName).Points.AddXY(sColumn, New Object() {sPoint})
            ' Sets the cylinder drawing style on each pass, so it is applied once per point with
            ' the same result.
            If IsCylinder Then Chart1.Series(SeriesName)("DrawingStyle") = "Cylinder"
        Next iX
    End Sub

    ''' <summary>
    ''' Adds one slice to a pie series (by default "Default"), which is created if missing; pieColor
    ''' is a colour name such as "Red", and an empty string leaves the slice on the palette colour.
    ''' </summary>
    Public Sub AddPiePoint(ByVal ColumnName As String, ByVal Value As String, ByVal pieColor As String, Optional ByVal bShowPercentage As Boolean = False, Optional ByVal SeriesName As String = "Default")

        Dim LngSeries As Integer
        LngSeries = Series_Search(SeriesName)
        If LngSeries = -1 Then Chart1.Series.Add(SeriesName)

        Chart1.Series(SeriesName).Points.AddXY(ColumnName, New Object() {Value})

        ' The new point is always last, so Count - 1 is its index.
        Dim iIndex As Integer = Chart1.Series(SeriesName).Points.Count - 1

        ' Set pie to specific color
        If Len(pieColor) > 0 Then
            Chart1.Series(SeriesName).Points(iIndex).Color = System.Drawing.Color.FromName(pieColor)
        End If

        ' Set Pie Percentage
        If bShowPercentage = True Then
            ' The label format is set on the whole series, so one call with bShowPercentage True
            ' shows whole-number percentages on every slice, for example 25 %.
            Chart1.Series(SeriesName).Label = "#PERCENT{P0}"
        End If

    End Sub

    ''' <summary>
    ''' The optional-argument overload: the cylinder style applies only when the series is created
    ''' here, while chart type, colour, marker style and the percentage label are reapplied on every
    ''' loop pass with the same values.
    ''' </summary>
    Public Sub Series_AddXY(ByVal SeriesName As String, ByVal ColumnNames As String, ByVal Points As String, _
                            Optional Delim As String = "*", _
                            Optional SeriesChartType As SeriesChartType = SeriesChartType.Column, _
                            Optional SeriesColor As String = "DarkBlue", _
                            Optional IsCylinder As Boolean = True, _
                            Optional mStyle As MarkerStyle = MarkerStyle.None, _
                            Optional bShowPercentage As Boolean = False)


        Dim lngSeries As Integer
        Dim iX As Integer
        Dim sPoint As String
        Dim sColumn As String

        lngSeries = Me.Series_Search(SeriesName) 'this is if you've already used this series...
        If lngSeries = -1 Then
            Chart1.Series.Add(SeriesName)
            Chart1.Series(SeriesName).BorderColor = Color.Gray
            If IsCylinder Then Chart1.Series(SeriesName)("DrawingStyle") = "Cylinder"
        End If

        Dim theColumnNames() As String
        theColumnNames = Split(ColumnNames, Delim)

        Dim theLBound As Integer, theUBound As Integer

        ' Split out the columns
        Dim arr() As String = Split(Points, Delim)
        theUBound = UBound(arr)
        theLBound = LBound(arr)

        ' As in the other overload, the loop bounds come from the point split taken before this
        ' resize, so ColumnNames with more items than Points only extends the array; the extra
        ' names get no points.
        ReDim Preserve arr(UBound(theColumnNames))

        For iX = theLBound To theUBound
            sPoint = arr(iX)
            sColumn = theColumnNames(iX)
            Chart1.Series(SeriesName).Points.AddXY(sColumn, New Object() {sPoint})
            Chart1.Series(SeriesName).ChartType = SeriesChartType

            ' Set series to specific color
            If Len(SeriesColor) > 0 Then
                ' Color.FromName takes a known colour name; the default "DarkBlue" colours the
                ' whole series, and an empty SeriesColor leaves the series colour unchanged.
                Chart1.Series(SeriesName).Color = System.Drawing.Color.FromName(SeriesColor)
            End If

            ' Marker style
            Chart1.Series(SeriesName).MarkerStyle = mStyle

            ' Set Pie Percentage
            If bShowPercentage = True Then
                Chart1.Series(SeriesName).Label = "#PERCENT{P0}"
            End If

        Next iX

    End Sub

    ''' <summary>
    ''' A BorderWidth of -1 (the default) or 0 keeps the current border width; only positive values
    ''' are applied.
    ''' </summary>
    Public Sub Series_ChartType(ByVal SeriesName As String, Optional SeriesChartType As SeriesChartType = SeriesChartType.Column, Optional BorderWidth As Integer = -1)
        If Series_Exists(SeriesName) = False Then Exit Sub

        Chart1.Series(SeriesName).ChartType = SeriesChartType
        If BorderWidth > 0 Then Chart1.Series(SeriesName).BorderWidth = BorderWidth

        Select Case SeriesChartType
            ' As with the ChartType property, choosing Pie removes this series' gradient and turns
            ' 3D on for the whole chart area.
            Case SeriesChartType.Pie
                Chart1.Series(SeriesName).BackGradientStyle = GradientStyle.None
                Enable3D = True
        End Select

    End Sub

    Public Sub Series_ShowValueLabel(ByVal SeriesName As String, Optional ShowLabel As Boolean = False)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).IsValueShownAsLabel = ShowLabel
    End Sub

    Public Sub Series_MarkerStyle(ByVal SeriesName As String, ByVal mStyle As MarkerStyle)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).MarkerStyle = mStyle
    End Sub

    Public Sub Series_PointWidth(ByVal SeriesName As String, PointWidth As String)
        If Series_Exists(SeriesName) = False Then Exit Sub
        ' PointWidth is a custom property given as text, for example ".5" for bars half the
        ' category width.
        Chart1.Series(SeriesName).Item("PointWidth") = PointWidth '.5'
    End Sub

    Public Sub Series_Color(ByVal SeriesName As String, ByVal SeriesColor As System.Drawing.Color)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).Color = SeriesColor
    End Sub

    Public Sub Series_Color(ByVal SeriesName As String, ByVal ColorPos As Integer)
        If Series_Exists(SeriesName) = False Then Exit Sub

        ' ColorPos is one-based into SystemColours, so 1 gives Blue after Clear.
        Chart1.Series(SeriesName).Color = SystemColours(ColorPos)
    End Sub

    Public Sub Series_BorderWidth(ByVal SeriesName As String, Optional BorderWidth As Integer = 3)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).BorderWidth = BorderWidth
    End Sub

    Public Sub Series_ShadowOffset(ByVal SeriesName As String, Optional ShadowOffset As Integer = 2)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).ShadowOffset = ShadowOffset
    End Sub

    Public Sub Series_Visible(ByVal SeriesName As String, Optional SeriesVisible As Boolean = True)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).Enabled = SeriesVisible
    End Sub

    Public Sub Series_IsCylinder(ByVal SeriesName As String, Optional IsCylinder As Boolean = True)
        If Series_Exists(SeriesName) = False Then Exit Sub
        ' Passing False writes an empty DrawingStyle value instead of a named style.
        Chart1.Series(SeriesName)("DrawingStyle") = IIf(IsCylinder, "Cylinder", "")
    End Sub

    Property XMarginVisible As Boolean
        Get
            Return Chart1.ChartAreas(0).AxisX.IsMarginVisible
        End Get
        Set(ByVal value As Boolean)
            Chart1.ChartAreas(0).AxisX.IsMarginVisible = value
        End Set
    End Property

    Public Sub Series_ShowMarker(ByVal SeriesName As String, ByVal MarkerStyle As DataVisualization.Charting.MarkerStyle, ByVal MarkerSize As Integer, ByVal MarkerColor As System.Drawing.Color)
        If Series_Exists(SeriesName) = False Then Exit Sub
        Chart1.Series(SeriesName).MarkerStyle = MarkerStyle
        Chart1.Series(SeriesName).MarkerSize = MarkerSize
        Chart1.Series(SeriesName).MarkerColor = MarkerColor
    End Sub


    Sub Series_ShowToolTips(SeriesName As String)
        If Series_Exists(SeriesName) = False Then Exit Sub
        ' #VALX and #VALY are replaced by each point's X and Y values when the tooltip is shown;
        ' tooltips need image maps, which Clear turns off through IsMapEnabled.
        Chart1.Series(SeriesName).ToolTip = "X value " & vbTab & "= #VALX" & vbLf & _
                                            "Y value " & vbTab & "= #VALY" & vbLf
    End Sub

    WriteOnly Property ShowToolTips As Boolean
        Set(ByVal value As Boolean)
            Dim iSerie As Integer
            For iSerie = 0 To Chart1.Series.Count - 1
                ' True writes the X/Y tooltip to each existing series, and False clears it with an
                ' empty string.
                If value Then
                    Chart1.Series(iSerie).ToolTip = "X value " & vbTab & "= #VALX" & vbLf & _
                                                     "Y value " & vbTab & "= #VALY" & vbLf
                Else
                    Chart1.Series(iSerie).ToolTip = ""
                End If
            Next
        End Set
    End Property

    Property Enable3D As Boolean
        Get
            Return Chart1.ChartAreas(0).Area3DStyle.Enable3D
        End Get
        Set(ByVal value As Boolean)
            Chart1.ChartAreas(0).Area3DStyle.Enable3D = value
        End Set
    End Property

    Property BorderSkinStyle As BorderSkinStyle
        Get
            Return Chart1.BorderSkin.SkinStyle
        End Get
        Set(ByVal value As BorderSkinStyle)
            Chart1.BorderSkin.SkinStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to the inner chart's size, which the constructor sets to 500 by 500; the wrapper's
    ''' own size attributes are separate.
    ''' </summary>
    Public Property Width As Unit
        Get
            Return Chart1.Width
        End Get
        Set(ByVal value As Unit)
            Chart1.Width = value
        End Set
    End Property

    Public Property Height As Unit
        Get
            Return Chart1.Height
        End Get
        Set(ByVal value As Unit)
            Chart1.Height = value
        End Set
    End Property

    ''' <summary>
    ''' Border width of the chart control as a whole, as a Unit, distinct from BorderWidth, which
    ''' sets the first chart area's border in pixels.
    ''' </summary>
    Property BorderWidthExternal As Unit
        Get
            Return Chart1.BorderWidth
        End Get
        Set(ByVal value As Unit)
            Chart1.BorderWidth = value
        End Set
    End Property

    Property BorderWidth As Integer
        Get
            Return Chart1.ChartAreas(0).BorderWidth
        End Get
        Set(ByVal value As Integer)
            Chart1.ChartAreas(0).BorderWidth = value
        End Set
    End Property

    Property ImageLocation As String
        Get
            Return Chart1.ImageLocation
        End Get
        Set(ByVal value As String)
            Chart1.ImageLocation = value
        End Set
    End Property

    Property Palette As ChartColorPalette
        Get
            Return Chart1.Palette
        End Get
        Set(ByVal value As ChartColorPalette)
            Chart1.Palette = value
        End Set
    End Property

    Property RenderType As RenderType
        Get
            Return Chart1.RenderType
        End Get
        Set(ByVal value As RenderType)
            Chart1.RenderType = value
        End Set
    End Property

    ''' <summary>
    ''' Get the title
    ''' </summary>
    ReadOnly Property Title As String
        Get
            ' Reads the first title, so it needs SetTitle to have been called since the last
            ' Clear.
            Return Chart1.Titles(0).Text
        End Get
    End Property
    ''' <summary>
    ''' Add a title to the chart. (docking is where the title displays)
    ''' </summary>
    Public Sub SetTitle(ByVal Title As String, Optional Docking As DataVisualization.Charting.Docking = DataVisualization.Charting.Docking.Top)
        ' A new title is added on every call, but the bold font is set only on Titles(0), so the
        ' second and later titles keep the library's default font.
        Dim theTitle As New DataVisualization.Charting.Title(Title, Docking)
        Chart1.Titles.Add(theTitle)
        Chart1.Titles(0).Font = New System.Drawing.Font(FontName, FontSize + 2, Drawing.FontStyle.Bold)
    End Sub

    Property IsMapEnabled As Boolean
        Get
            Return Chart1.IsMapEnabled
        End Get
        Set(ByVal value As Boolean)
            Chart1.IsMapEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Overrides the control's view state flag so it is stored on the inner chart instead; Clear
    ''' turns it off.
    ''' </summary>
    Public Overrides Property EnableViewState As Boolean
        Get
            Return Chart1.EnableViewState
        End Get
        Set(ByVal value As Boolean)
            Chart1.EnableViewState = value
        End Set
    End Property

#Region "Pie Chart"

    ' ThresHold = 15%
    ' UsePercent = true
    ' CollectedLabel = "Others"
    ' ExplodeCollected = true
    Public Sub Pie_CollectSlices(ByVal SeriesName As String, ByVal ThresHold As Integer, ByVal UsePercent As Boolean, ByVal CollectedLabel As String, ByVal ExplodeCollected As Boolean, ByVal CollectedColor As System.Drawing.Color)
        ' Writes the pie collected-slice custom properties: slices under the threshold are merged
        ' into one slice named CollectedLabel, for example ThresHold 15 with UsePercent True
        ' merges every slice under 15 % into "Others".
        With Chart1.Series(SeriesName)
            .Item("CollectedThreshold") = ThresHold
            .Item("CollectedThresholdUsePercent") = UsePercent
            .Item("CollectedLabel") = CollectedLabel
            .Item("CollectedLegendText") = CollectedLabel
            .Item("CollectedSliceExploded") = ExplodeCollected
            ' The colour is stored as an HTML string because custom series properties hold text,
            ' for example a colour of Red becomes "Red" or a "#RRGGBB" value.
            .Item("CollectedColor") = System.Drawing.ColorTranslator.ToHtml(CollectedColor)
            .Item("CollectedToolTip") = CollectedLabel
        End With
    End Sub

    Property PieLabelsOutside As Boolean
        Get
            Return _pieLabelsOutside
        End Get
        Set(ByVal value As Boolean)
            ' The flag drops back to False when there is no "Default" series, so it only reads
            ' True when the style was actually applied; False never rewrites the label style.
            _pieLabelsOutside = value
            If Series_Exists("Default") = False Then
                _pieLabelsOutside = False
                Exit Property
            End If
            If value Then Chart1.Series("Default").Item("PieLabelStyle") = "Outside"
        End Set
    End Property

    Property PieLabelsInside As Boolean
        Get
            Return _pieLabelsInside
        End Get
        Set(ByVal value As Boolean)
            ' Writes the same PieLabelStyle custom property as PieLabelsOutside, so whichever was
            ' last set True decides the style even if both flags read True.
            _pieLabelsInside = value
            If Series_Exists("Default") = False Then
                _pieLabelsInside = False
                Exit Property
            End If
            If value Then Chart1.Series("Default").Item("PieLabelStyle") = "Inside"
        End Set
    End Property

    Sub Pie_ExplodePoint(ByVal pointNumber As Integer, Optional ByVal SeriesName As String = "Default")
        If Series_Exists(SeriesName) = False Then Exit Sub
        ' Point numbers are zero-based: with 3 points, pointNumber 3 exceeds Count - 1 = 2 and the
        ' call does nothing.
        If Chart1.Series(SeriesName).Points.Count - 1 < pointNumber Then Exit Sub
        Chart1.Series(SeriesName).Points(pointNumber).Item("Exploded") = "true"
    End Sub

    ''' <summary>
    ''' Only the member names matter: Pie_Setup writes LabelStyle.ToString, so Inside becomes the
    ''' text "Inside".
    ''' </summary>
    Public Enum PieLabelStyle As Integer
        Outside = 0
        Inside = 1
        Disabled = 2
    End Enum

    ''' <summary>
    ''' Pie_Setup maps these members to the drawing style names, with Normal written as "Default".
    ''' </summary>
    Public Enum PieDrawingStyle As Integer
        Normal = 0
        SoftEdge = 1
        Concave = 2
    End Enum

    ''' <summary>
    ''' Configures the "Default" series that AddPiePoint fills by default; it only creates the
    ''' series if missing, so slices added before or after the call stay in place.
    ''' </summary>
    Sub Pie_Setup(Optional ByVal ChartType As SeriesChartType = SeriesChartType.Pie,
                  Optional ByVal LabelStyle As PieLabelStyle = PieLabelStyle.Inside,
                  Optional ByVal ExplodedPoint As Integer = -1,
                  Optional ByVal Radius As Integer = 70,
                  Optional ByVal PieStyle As PieDrawingStyle = PieDrawingStyle.Normal,
                  Optional ByVal bShowValues As Boolean = True)

        Dim SeriesName As String = "Default"
        Series_Add(SeriesName)

        Chart1.Series(SeriesName).ChartType = ChartType
        Chart1.Series(SeriesName).Item("PieLabelStyle") = LabelStyle.ToString
        ' DoughnutRadius is a percentage stored as text, so the default 70 becomes "70"; it only
        ' affects doughnut chart types.
        Chart1.Series(SeriesName).Item("DoughnutRadius") = Radius.ToString
        If ExplodedPoint >= 0 Then
            ' ExplodedPoint indexes points already in the series, so exploding a slice requires
            ' adding the slices before calling Pie_Setup; -1 skips this step.
            Chart1.Series(SeriesName).Points(ExplodedPoint).Item("Exploded") = "true"
        End If
        ' Value labels are enabled or disabled for the series, and a later Series_ShowPercentage
        ' or AddPiePoint with percentages changes what those labels show.
        Chart1.Series(SeriesName).IsValueShownAsLabel = bShowValues
        ' Overrides this
        Select Case PieStyle
            Case PieDrawingStyle.Concave
                Chart1.Series(SeriesName).Item("PieDrawingStyle") = "Concave"
            Case PieDrawingStyle.Normal
                Chart1.Series(SeriesName).Item("PieDrawingStyle") = "Default"
            Case PieDrawingStyle.SoftEdge
                Chart1.Series(SeriesName).Item("PieDrawingStyle") = "SoftEdge"
        End Select

    End Sub

#End Region

End Class
