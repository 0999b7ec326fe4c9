' Stand-in for SpreadsheetLight's helper types (document properties, comments, rich text, tables,
' conditional formatting, page settings, SLConvert) and the enums the library uses. SLDocument turns
' them into EPPlus objects.
Imports System.Drawing
Imports UnderlineValues = DocumentFormat.OpenXml.Spreadsheet.UnderlineValues
Imports PatternValues = DocumentFormat.OpenXml.Spreadsheet.PatternValues
Imports BorderStyleValues = DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues
Imports HorizontalAlignmentValues = DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues
Imports VerticalAlignmentValues = DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues
Imports OrientationValues = DocumentFormat.OpenXml.Spreadsheet.OrientationValues
Imports SheetViewValues = DocumentFormat.OpenXml.Spreadsheet.SheetViewValues
Imports OfficeOpenXml

Namespace SpreadsheetLight

    Public Enum SLNamedCellStyleValues
        Normal
        Bad
        Good
        Neutral
        Calculation
        CheckCell
        ExplanatoryText
        Input
        LinkedCell
        Note
        Output
        WarningText
        Heading1
        Heading2
        Heading3
        Heading4
        Title
        Total
        Comma
        Comma0
        Currency
        Currency0
        Percent
    End Enum

    ' Excel's paper numbering, which EPPlus's ePaperSize shares.
    Public Enum SLPaperSizeValues
        LetterPaper = 1
        TabloidPaper = 3
        LegalPaper = 5
        A3Paper = 8
        A4Paper = 9
        A5Paper = 11
    End Enum

    Public Enum SLHeaderFooterFormatCodeValues
        PageNumber
        NumberOfPages
        SheetName
        FileName
        CurrentDate
        CurrentTime
    End Enum

    Public Enum SLTotalsRowFunctionValues
        None
        Sum
        Minimum
        Maximum
        Average
        Count
        CountNumbers
        StandardDeviation
        Variance
    End Enum

    Public Enum SLConditionalFormatMinMaxValues
        Automatic
        Number
        Percent
        Percentile
        Formula
        Value
    End Enum

    ' Numbered as OpenXml's HorizontalAlignmentValues, so SLAlignment.Horizontal takes it as it is.
    Public Enum SLHorizontalTextAlignmentValues
        General = 0
        Left = 1
        Center = 2
        Right = 3
        Justify = 5
        Distributed = 7
    End Enum

    Public Enum SLTableStyleTypeValues
        Light1
        Light2
        Light3
        Light4
        Light5
        Light6
        Light7
        Light8
        Light9
        Light10
        Light11
        Light12
        Light13
        Light14
        Light15
        Light16
        Light17
        Light18
        Light19
        Light20
        Light21
        Medium1
        Medium2
        Medium3
        Medium4
        Medium5
        Medium6
        Medium7
        Medium8
        Medium9
        Medium10
        Medium11
        Medium12
        Medium13
        Medium14
        Medium15
        Medium16
        Medium17
        Medium18
        Medium19
        Medium20
        Medium21
        Medium22
        Medium23
        Medium24
        Medium25
        Medium26
        Medium27
        Medium28
        Dark1
        Dark2
        Dark3
        Dark4
        Dark5
        Dark6
        Dark7
        Dark8
        Dark9
        Dark10
        Dark11
    End Enum

    Public Enum SLThemeColorIndexValues
        Dark1Color
        Light1Color
        Dark2Color
        Light2Color
        Accent1Color
        Accent2Color
        Accent3Color
        Accent4Color
        Accent5Color
        Accent6Color
        Hyperlink
        FollowedHyperlinkColor
    End Enum

    Public Class SLConvert
        Public Shared Function ToCellReference(row As Integer, column As Integer) As String
            Return ExcelCellBase.GetAddress(row, column)
        End Function
    End Class

    Public Class SLDocumentProperties
        Public Property Creator As String = ""
        Public Property ContentStatus As String = ""
        Public Property Title As String = ""
        Public Property Description As String = ""
        Public Property Category As String = ""
        Public Property Subject As String = ""
    End Class

    ''' <summary>Rich text: runs of text, each with its own font (Nothing for the default).</summary>
    Public Class SLRstType
        Friend Runs As New List(Of KeyValuePair(Of String, SLFont))

        Public Sub AppendText(text As String, font As SLFont)
            Runs.Add(New KeyValuePair(Of String, SLFont)(text, If(font Is Nothing, Nothing, font.Clone())))
        End Sub
        Public Sub AppendText(text As String)
            AppendText(text, Nothing)
        End Sub
    End Class

    Public Class SLComment
        Public Property Author As String = ""
        Friend Text As New SLRstType

        Public Sub SetText(rst As SLRstType)
            Text = rst
        End Sub
        Public Sub SetText(s As String)
            Text = New SLRstType
            Text.AppendText(s)
        End Sub
    End Class

    Public Class SLTable
        Friend StartRef, EndRef As String
        Friend Style As SLTableStyleTypeValues = SLTableStyleTypeValues.Medium9
        Friend TotalLabels As New Dictionary(Of Integer, String)
        Friend TotalFunctions As New Dictionary(Of Integer, SLTotalsRowFunctionValues)
        Friend SortColumn As Integer = 0
        Friend SortAscending As Boolean = True
        Public Property HasTotalRow As Boolean
        Public Property HasBandedColumns As Boolean
        Public Property HasBandedRows As Boolean = True
        Public Property HasFirstColumnStyled As Boolean
        Public Property HasLastColumnStyled As Boolean

        Friend Sub New(startRef As String, endRef As String)
            Me.StartRef = startRef
            Me.EndRef = endRef
        End Sub

        Friend ReadOnly Property ColumnCount As Integer
            Get
                Return New ExcelAddress(StartRef & ":" & EndRef).Columns
            End Get
        End Property

        Public Sub SetTableStyle(style As SLTableStyleTypeValues)
            Me.Style = style
        End Sub

        Public Function SetTotalRowLabel(tableColumn As Integer, label As String) As Boolean
            If tableColumn < 1 OrElse tableColumn > ColumnCount Then Return False
            TotalLabels(tableColumn) = label
            Return True
        End Function

        Public Function SetTotalRowFunction(tableColumn As Integer, fn As SLTotalsRowFunctionValues) As Boolean
            If tableColumn < 1 OrElse tableColumn > ColumnCount Then Return False
            TotalFunctions(tableColumn) = fn
            Return True
        End Function

        Public Function Sort(tableColumn As Integer, ascending As Boolean) As Boolean
            If tableColumn < 1 OrElse tableColumn > ColumnCount Then Return False
            SortColumn = tableColumn
            SortAscending = ascending
            Return True
        End Function
    End Class

    Public Class SLConditionalFormatting
        Friend StartRef, EndRef As String
        Friend HasDataBar As Boolean
        Friend ShowBarOnly As Boolean
        Friend MinType, MaxType As SLConditionalFormatMinMaxValues
        Friend MinValue, MaxValue As String
        Friend BarColor As Color

        Public Sub New(startRef As String, endRef As String)
            Me.StartRef = startRef
            Me.EndRef = endRef
        End Sub

        Public Sub SetCustomDataBar(showBarOnly As Boolean, minLength As Integer, maxLength As Integer, minType As SLConditionalFormatMinMaxValues, minValue As String, maxType As SLConditionalFormatMinMaxValues, maxValue As String, barColor As Color)
            HasDataBar = True
            Me.ShowBarOnly = showBarOnly
            Me.MinType = minType : Me.MinValue = minValue
            Me.MaxType = maxType : Me.MaxValue = maxValue
            Me.BarColor = barColor
        End Sub
    End Class

    Public Class SLPageSettings
        Public Property TopMargin As Double = 0.75
        Public Property BottomMargin As Double = 0.75
        Public Property LeftMargin As Double = 0.7
        Public Property RightMargin As Double = 0.7
        Friend HeaderMargin As Double = 0.3
        Friend FooterMargin As Double = 0.3
        Public Property PaperSize As SLPaperSizeValues = SLPaperSizeValues.LetterPaper
        Public Property Orientation As OrientationValues = OrientationValues.Default
        Public Property TabColor As Color = Color.Empty
        Public Property View As SheetViewValues = SheetViewValues.Normal
        Public Property OddHeaderText As String = ""
        Friend OddFooterText As String = ""
        Friend FitToPage As Boolean
        Friend FitWidth, FitHeight As Integer
        Friend ScalePercent As Integer = 100

        Private Sub Margins(top As Double, bottom As Double, left As Double, right As Double, header As Double, footer As Double)
            TopMargin = top : BottomMargin = bottom : LeftMargin = left : RightMargin = right
            HeaderMargin = header : FooterMargin = footer
        End Sub
        Public Sub SetNormalMargins()
            Margins(0.75, 0.75, 0.7, 0.7, 0.3, 0.3)
        End Sub
        Public Sub SetNarrowMargins()
            Margins(0.75, 0.75, 0.25, 0.25, 0.3, 0.3)
        End Sub
        Public Sub SetWideMargins()
            Margins(1, 1, 1, 1, 0.5, 0.5)
        End Sub

        Public Sub ScalePage(percent As Integer)
            FitToPage = False
            ScalePercent = percent
        End Sub
        Public Sub ScalePage(fitWidth As Integer, fitHeight As Integer)
            FitToPage = True
            Me.FitWidth = fitWidth
            Me.FitHeight = fitHeight
        End Sub

        Public Sub AppendOddFooter(text As String)
            OddFooterText &= text.Replace("&", "&&")
        End Sub
        Public Sub AppendOddFooter(code As SLHeaderFooterFormatCodeValues)
            Select Case code
                Case SLHeaderFooterFormatCodeValues.PageNumber : OddFooterText &= "&P"
                Case SLHeaderFooterFormatCodeValues.NumberOfPages : OddFooterText &= "&N"
                Case SLHeaderFooterFormatCodeValues.SheetName : OddFooterText &= "&A"
                Case SLHeaderFooterFormatCodeValues.FileName : OddFooterText &= "&F"
                Case SLHeaderFooterFormatCodeValues.CurrentDate : OddFooterText &= "&D"
                Case SLHeaderFooterFormatCodeValues.CurrentTime : OddFooterText &= "&T"
            End Select
        End Sub
    End Class

End Namespace
