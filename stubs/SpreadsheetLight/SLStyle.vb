' Stand-in for SpreadsheetLight's cell styles (SLStyle, SLFont, SLFill, SLBorder, SLAlignment),
' holding plain values that SLDocument reads from and writes to EPPlus cell styles.
Imports System.Drawing
Imports UnderlineValues = DocumentFormat.OpenXml.Spreadsheet.UnderlineValues
Imports PatternValues = DocumentFormat.OpenXml.Spreadsheet.PatternValues
Imports BorderStyleValues = DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues
Imports HorizontalAlignmentValues = DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues
Imports VerticalAlignmentValues = DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues
Imports OrientationValues = DocumentFormat.OpenXml.Spreadsheet.OrientationValues
Imports SheetViewValues = DocumentFormat.OpenXml.Spreadsheet.SheetViewValues
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Namespace SpreadsheetLight

    ''' <summary>
    ''' Converts enums between OpenXml and EPPlus by member name, falling back to a default when a
    ''' name has no match. ApplyTo flattens this style and an optional baseline into keyed values
    ''' and writes only the keys whose values differ, so without a baseline nothing is skipped for
    ''' being unchanged. Empty colors are never written, and a blank format code is written as
    ''' General.
    ''' </summary>
    Public Class SLFont
        Public Property FontName As String = "Calibri"
        Public Property FontSize As Double = 11
        Public Property FontColor As Color = Color.Empty
        Public Property Bold As Boolean
        Public Property Italic As Boolean
        Public Property Strike As Boolean
        Public Property Underline As UnderlineValues = UnderlineValues.None

        Public Sub SetFont(name As String, size As Double)
            FontName = name
            FontSize = size
        End Sub

        Friend Function Clone() As SLFont
            Return DirectCast(MemberwiseClone(), SLFont)
        End Function
    End Class

    Public Class SLFill
        Friend Pattern As PatternValues = PatternValues.None
        Friend Foreground As Color = Color.Empty
        Friend Background As Color = Color.Empty

        Public Sub SetPattern(pattern As PatternValues, foregroundColor As Color, backgroundColor As Color)
            Me.Pattern = pattern
            Foreground = foregroundColor
            Background = backgroundColor
        End Sub
    End Class

    Public Class SLBorder
        Public Property Outline As Boolean
        ' Top, Bottom, Left, Right.
        Friend Styles() As BorderStyleValues = {BorderStyleValues.None, BorderStyleValues.None, BorderStyleValues.None, BorderStyleValues.None}
        Friend Colors() As Color = {Color.Empty, Color.Empty, Color.Empty, Color.Empty}

        Public Sub SetTopBorder(style As BorderStyleValues, c As Color)
            Styles(0) = style : Colors(0) = c
        End Sub
        Public Sub SetBottomBorder(style As BorderStyleValues, c As Color)
            Styles(1) = style : Colors(1) = c
        End Sub
        Public Sub SetLeftBorder(style As BorderStyleValues, c As Color)
            Styles(2) = style : Colors(2) = c
        End Sub
        Public Sub SetRightBorder(style As BorderStyleValues, c As Color)
            Styles(3) = style : Colors(3) = c
        End Sub
    End Class

    Public Class SLAlignment
        Public Property Horizontal As HorizontalAlignmentValues = HorizontalAlignmentValues.General
        Public Property Vertical As VerticalAlignmentValues = VerticalAlignmentValues.Bottom
        Public Property WrapText As Boolean
        Public Property ShrinkToFit As Boolean
    End Class

    Public Class SLStyle
        Public ReadOnly Property Font As New SLFont
        Public ReadOnly Property Fill As New SLFill
        Public ReadOnly Property Border As New SLBorder
        Public ReadOnly Property Alignment As New SLAlignment
        Public Property FormatCode As String = "General"

        Public Sub SetFontUnderline(u As UnderlineValues)
            Font.Underline = u
        End Sub
        Public Sub SetHorizontalAlignment(h As HorizontalAlignmentValues)
            Alignment.Horizontal = h
        End Sub
        Public Sub SetVerticalAlignment(v As VerticalAlignmentValues)
            Alignment.Vertical = v
        End Sub
        Public Sub SetWrapText(wrap As Boolean)
            Alignment.WrapText = wrap
        End Sub

        ' The style's values as name/value pairs, so two styles can be compared field by field.
        Private Function Values() As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)
            d("fn") = Font.FontName : d("fs") = Font.FontSize : d("fc") = Font.FontColor.ToArgb()
            d("b") = Font.Bold : d("i") = Font.Italic : d("s") = Font.Strike : d("u") = Font.Underline
            d("fp") = Fill.Pattern : d("ff") = Fill.Foreground.ToArgb() : d("fb") = Fill.Background.ToArgb()
            For k As Integer = 0 To 3
                d("bs" & k) = Border.Styles(k) : d("bc" & k) = Border.Colors(k).ToArgb()
            Next
            d("h") = Alignment.Horizontal : d("v") = Alignment.Vertical
            d("w") = Alignment.WrapText : d("sh") = Alignment.ShrinkToFit : d("nf") = FormatCode
            Return d
        End Function

        ' Reads the style an EPPlus range has now.
        Friend Shared Function FromExcel(s As ExcelStyle) As SLStyle
            Dim st As New SLStyle
            st.Font.FontName = s.Font.Name
            st.Font.FontSize = s.Font.Size
            st.Font.FontColor = ReadColor(s.Font.Color)
            st.Font.Bold = s.Font.Bold
            st.Font.Italic = s.Font.Italic
            st.Font.Strike = s.Font.Strike
            st.Font.Underline = If(s.Font.UnderLine, ByName(s.Font.UnderLineType.ToString(), UnderlineValues.Single), UnderlineValues.None)
            st.Fill.Pattern = ByName(s.Fill.PatternType.ToString(), PatternValues.None)
            st.Fill.Foreground = ReadColor(s.Fill.BackgroundColor)
            st.Fill.Background = ReadColor(s.Fill.PatternColor)
            Dim sides() As ExcelBorderItem = {s.Border.Top, s.Border.Bottom, s.Border.Left, s.Border.Right}
            For k As Integer = 0 To 3
                st.Border.Styles(k) = ByName(sides(k).Style.ToString(), BorderStyleValues.None)
                st.Border.Colors(k) = ReadColor(sides(k).Color)
            Next
            st.Alignment.Horizontal = ByName(s.HorizontalAlignment.ToString(), HorizontalAlignmentValues.General)
            st.Alignment.Vertical = ByName(s.VerticalAlignment.ToString(), VerticalAlignmentValues.Bottom)
            st.Alignment.WrapText = s.WrapText
            st.Alignment.ShrinkToFit = s.ShrinkToFit
            st.FormatCode = s.Numberformat.Format
            Return st
        End Function

        ' Writes the style to an EPPlus range. With a baseline, only the values that differ from it
        ' are written (that is how a column style is merged into the cells the column has).
        Friend Sub ApplyTo(s As ExcelStyle, Optional baseline As SLStyle = Nothing)
            Dim mine = Values()
            Dim old = If(baseline Is Nothing, Nothing, baseline.Values())
            Dim changed = Function(key As String) old Is Nothing OrElse Not Object.Equals(mine(key), old(key))
            If changed("fn") Then s.Font.Name = Font.FontName
            If changed("fs") Then s.Font.Size = CSng(Font.FontSize)
            If changed("fc") AndAlso Not Font.FontColor.IsEmpty Then s.Font.Color.SetColor(Font.FontColor)
            If changed("b") Then s.Font.Bold = Font.Bold
            If changed("i") Then s.Font.Italic = Font.Italic
            If changed("s") Then s.Font.Strike = Font.Strike
            If changed("u") Then
                s.Font.UnderLine = Font.Underline <> UnderlineValues.None
                If Font.Underline <> UnderlineValues.None Then s.Font.UnderLineType = ByName(Font.Underline.ToString(), ExcelUnderLineType.Single)
            End If
            If changed("fp") OrElse changed("ff") OrElse changed("fb") Then
                s.Fill.PatternType = ByName(Fill.Pattern.ToString(), ExcelFillStyle.None)
                If Fill.Pattern <> PatternValues.None Then
                    If Not Fill.Foreground.IsEmpty Then s.Fill.BackgroundColor.SetColor(Fill.Foreground)
                    If Not Fill.Background.IsEmpty Then s.Fill.PatternColor.SetColor(Fill.Background)
                End If
            End If
            Dim sides() As ExcelBorderItem = {s.Border.Top, s.Border.Bottom, s.Border.Left, s.Border.Right}
            For k As Integer = 0 To 3
                If changed("bs" & k) OrElse changed("bc" & k) Then
                    sides(k).Style = ByName(Border.Styles(k).ToString(), ExcelBorderStyle.None)
                    If Not Border.Colors(k).IsEmpty AndAlso Border.Styles(k) <> BorderStyleValues.None Then sides(k).Color.SetColor(Border.Colors(k))
                End If
            Next
            If changed("h") Then s.HorizontalAlignment = ByName(Alignment.Horizontal.ToString(), ExcelHorizontalAlignment.General)
            If changed("v") Then s.VerticalAlignment = ByName(Alignment.Vertical.ToString(), ExcelVerticalAlignment.Bottom)
            If changed("w") Then s.WrapText = Alignment.WrapText
            If changed("sh") Then s.ShrinkToFit = Alignment.ShrinkToFit
            If changed("nf") Then s.Numberformat.Format = If(String.IsNullOrEmpty(FormatCode), "General", FormatCode)
        End Sub

        Private Shared Function ReadColor(c As ExcelColor) As Color
            Dim rgb As String = c.Rgb
            If String.IsNullOrEmpty(rgb) Then Return Color.Empty
            If rgb.Length = 6 Then rgb = "FF" & rgb
            Return Color.FromArgb(Convert.ToInt32(rgb, 16))
        End Function

        ' Maps between the OpenXml enums and EPPlus's, which share their member names.
        Friend Shared Function ByName(Of T As Structure)(name As String, fallback As T) As T
            Dim v As T
            If [Enum].TryParse(name, True, v) Then Return v
            Return fallback
        End Function
    End Class

End Namespace
