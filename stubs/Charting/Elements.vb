' Stand-in for the chart elements of System.Web.UI.DataVisualization.Charting (ASP.NET chart control):
' chart areas with their axes, legends, titles, series and data points, as plain objects holding what is set.
Imports System.Drawing
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace System.Web.UI.DataVisualization.Charting

    Public Class ChartArea
        Inherits ChartNamedElement
        Public Property Visible As Boolean = True
        Public Property BackColor As Color
        Public Property BackGradientStyle As GradientStyle = GradientStyle.None
        Public Property BorderColor As Color = Color.Black
        Public Property BorderDashStyle As ChartDashStyle = ChartDashStyle.NotSet
        Public Property BorderWidth As Integer = 1
        Public Property IsSameFontSizeForAllAxes As Boolean
        Public ReadOnly Property Area3DStyle As New ChartArea3DStyle
        Public ReadOnly Property AxisX As New Axis
        Public ReadOnly Property AxisY As New Axis
        Public Sub New()
        End Sub
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class ChartArea3DStyle
        Public Property Enable3D As Boolean
    End Class

    Public Class Axis
        Public Property Title As String = ""
        ' 0 lets the chart choose the interval.
        Public Property Interval As Double
        Public Property IsLabelAutoFit As Boolean = True
        Public Property LabelAutoFitStyle As LabelAutoFitStyles = LabelAutoFitStyles.IncreaseFont Or LabelAutoFitStyles.DecreaseFont Or LabelAutoFitStyles.OffsetLabels Or LabelAutoFitStyles.LabelsAngleStep30 Or LabelAutoFitStyles.WordWrap
        Public Property IsMarginVisible As Boolean = True
        Public ReadOnly Property LabelStyle As New LabelStyle
        Public ReadOnly Property MajorTickMark As New TickMark
        Public ReadOnly Property MajorGrid As New Grid
    End Class

    Public Class LabelStyle
        Private mFont As Font
        Private mAngle As Integer
        Public Property Font As Font
            Get
                If mFont Is Nothing Then mFont = New Font("Microsoft Sans Serif", 8)
                Return mFont
            End Get
            Set(ByVal value As Font)
                mFont = value
            End Set
        End Property
        ' Labels turn from -90 to 90 degrees.
        Public Property Angle As Integer
            Get
                Return mAngle
            End Get
            Set(ByVal value As Integer)
                If value < -90 OrElse value > 90 Then Throw New ArgumentOutOfRangeException("value", "The label angle must be from -90 to 90 degrees.")
                mAngle = value
            End Set
        End Property
        Public Property TruncatedLabels As Boolean
        Public Property Format As String = ""
    End Class

    Public Class Grid
        Public Property Enabled As Boolean = True
        ' NaN: the axis interval applies.
        Public Property Interval As Double = Double.NaN
        Public Property LineColor As Color = Color.Black
        Public Property LineWidth As Integer = 1
        Public Property LineDashStyle As ChartDashStyle = ChartDashStyle.Solid
    End Class

    Public Class TickMark
        Inherits Grid
    End Class

    Public Class Legend
        Inherits ChartNamedElement
        Private mFont As Font
        Public Property Font As Font
            Get
                If mFont Is Nothing Then mFont = New Font("Microsoft Sans Serif", 8)
                Return mFont
            End Get
            Set(ByVal value As Font)
                mFont = value
            End Set
        End Property
        Public Property Enabled As Boolean = True
        Public Property IsTextAutoFit As Boolean = True
        Public Property BackColor As Color
        Public Property Docking As Docking = Docking.Right
        Public Property Title As String = ""
        Public Property TitleAlignment As StringAlignment = StringAlignment.Center
        Public Property Alignment As StringAlignment = StringAlignment.Near
        Public Property BorderColor As Color
        Public Property BorderWidth As Integer = 1
    End Class

    Public Class Title
        Inherits ChartNamedElement
        Private mFont As Font
        Public Property Text As String = ""
        Public Property Docking As Docking = Docking.Top
        Public Property Font As Font
            Get
                If mFont Is Nothing Then mFont = New Font("Microsoft Sans Serif", 8)
                Return mFont
            End Get
            Set(ByVal value As Font)
                mFont = value
            End Set
        End Property
        Public Sub New()
        End Sub
        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub
        Public Sub New(ByVal text As String, ByVal docking As Docking)
            Me.Text = text
            Me.Docking = docking
        End Sub
    End Class

    Public Class BorderSkin
        Public Property SkinStyle As BorderSkinStyle = BorderSkinStyle.None
    End Class

    Public Class SmartLabelStyle
        Public Property Enabled As Boolean = True
        Public Property AllowOutsidePlotArea As LabelOutsidePlotAreaStyle = LabelOutsidePlotAreaStyle.Partial
        Public Property CalloutLineAnchorCapStyle As LineAnchorCapStyle = LineAnchorCapStyle.Arrow
        Public Property CalloutLineColor As Color = Color.Black
        Public Property CalloutLineWidth As Integer = 1
        Public Property CalloutStyle As LabelCalloutStyle = LabelCalloutStyle.Underlined
    End Class

    ''' <summary>What a series and a single point share: look, labels, links and named custom properties.</summary>
    Public Class DataPointCustomProperties
        Inherits ChartNamedElement
        Private ReadOnly mCustom As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Public Property Color As Color
        Public Property BorderColor As Color
        Public Property BorderWidth As Integer = 1
        Public Property BackGradientStyle As GradientStyle = GradientStyle.None
        Public Property Label As String = ""
        Public Property LabelFormat As String = ""
        Public Property LegendText As String = ""
        Public Property IsValueShownAsLabel As Boolean
        Public Property ToolTip As String = ""
        Public Property Url As String = ""
        Public Property LegendUrl As String = ""
        Public Property MapAreaAttributes As String = ""
        Public Property LegendMapAreaAttributes As String = ""
        Public Property MarkerStyle As MarkerStyle = MarkerStyle.None
        Public Property MarkerSize As Integer = 5
        Public Property MarkerColor As Color

        ''' <summary>A custom property by name (e.g. "PieLabelStyle"); Nothing when not set.</summary>
        Default Public Property Item(ByVal name As String) As String
            Get
                Dim v As String = Nothing
                mCustom.TryGetValue(name, v)
                Return v
            End Get
            Set(ByVal value As String)
                mCustom(name) = value
            End Set
        End Property
    End Class

    Public Class Series
        Inherits DataPointCustomProperties
        Public Property ChartType As SeriesChartType = SeriesChartType.Column
        Public Property Enabled As Boolean = True
        Public Property ShadowOffset As Integer
        Public ReadOnly Property SmartLabelStyle As New SmartLabelStyle
        Public ReadOnly Property Points As New DataPointCollection
        Public Sub New()
        End Sub
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class DataPoint
        Inherits DataPointCustomProperties
        Public Property XValue As Double
        Public Property AxisLabel As String = ""
        Public Property YValues As Double() = New Double() {0}
        ' An empty point holds no Y value (added from Nothing, DBNull or empty text).
        Public Property IsEmpty As Boolean
    End Class

    Public Class DataPointCollection
        Inherits Collection(Of DataPoint)

        Public Function AddY(ByVal ParamArray yValue() As Object) As Integer
            Return AddXY(Nothing, yValue)
        End Function

        ''' <summary>Text X values become the point's axis label; numbers and dates its X value.</summary>
        Public Function AddXY(ByVal xValue As Object, ByVal ParamArray yValue() As Object) As Integer
            If yValue Is Nothing OrElse yValue.Length = 0 Then Throw New ArgumentOutOfRangeException("yValue", "At least one Y value must be given.")
            Dim p As New DataPoint
            If TypeOf xValue Is String Then
                p.AxisLabel = CStr(xValue)
            ElseIf TypeOf xValue Is Date Then
                p.XValue = CDate(xValue).ToOADate
            ElseIf xValue IsNot Nothing AndAlso Not IsDBNull(xValue) Then
                p.XValue = Convert.ToDouble(xValue, CultureInfo.InvariantCulture)
            End If
            Dim ys(yValue.Length - 1) As Double
            For i As Integer = 0 To yValue.Length - 1
                Dim v As Object = yValue(i)
                If v Is Nothing OrElse IsDBNull(v) OrElse (TypeOf v Is String AndAlso CStr(v).Trim = "") Then
                    p.IsEmpty = True
                ElseIf TypeOf v Is Date Then
                    ys(i) = CDate(v).ToOADate
                ElseIf TypeOf v Is String Then
                    If Not Double.TryParse(CStr(v), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, ys(i)) Then
                        Throw New ArgumentException("The Y value '" & CStr(v) & "' is not a number.")
                    End If
                Else
                    ys(i) = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                End If
            Next
            p.YValues = ys
            Add(p)
            Return Count - 1
        End Function
    End Class

End Namespace
