' Stand-in for SpreadsheetLight's SLDocument: a workbook with a selected sheet, kept as an EPPlus
' package. Only the members Seldeto calls are here.
Imports System.Data
Imports System.Drawing
Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.ConditionalFormatting
Imports OfficeOpenXml.Table
Imports UnderlineValues = DocumentFormat.OpenXml.Spreadsheet.UnderlineValues
Imports PatternValues = DocumentFormat.OpenXml.Spreadsheet.PatternValues
Imports BorderStyleValues = DocumentFormat.OpenXml.Spreadsheet.BorderStyleValues
Imports HorizontalAlignmentValues = DocumentFormat.OpenXml.Spreadsheet.HorizontalAlignmentValues
Imports VerticalAlignmentValues = DocumentFormat.OpenXml.Spreadsheet.VerticalAlignmentValues
Imports OrientationValues = DocumentFormat.OpenXml.Spreadsheet.OrientationValues
Imports SheetViewValues = DocumentFormat.OpenXml.Spreadsheet.SheetViewValues
Imports SpreadsheetLight.Charts
Imports SpreadsheetLight.Drawing
Imports OfficeOpenXml.Drawing.Chart

Namespace SpreadsheetLight

    Public Class SLDocument

        Private Package As ExcelPackage
        Private Selected As String
        Public ReadOnly Property DocumentProperties As New SLDocumentProperties

        Public Sub New()
            Package = New ExcelPackage()
            Package.Workbook.Worksheets.Add("Sheet1")
            Selected = "Sheet1"
        End Sub

        ''' <summary>Opens a workbook; the file is read into memory and not held open.</summary>
        Public Sub New(fileName As String)
            Load(File.ReadAllBytes(fileName))
            Dim p = Package.Workbook.Properties
            DocumentProperties.Creator = p.Author : DocumentProperties.Title = p.Title
            DocumentProperties.Subject = p.Subject : DocumentProperties.Category = p.Category
            DocumentProperties.Description = p.Comments : DocumentProperties.ContentStatus = p.Status
        End Sub

        Private Sub Load(bytes() As Byte)
            Package = New ExcelPackage(New MemoryStream(bytes))
            If Selected Is Nothing OrElse Package.Workbook.Worksheets(Selected) Is Nothing Then
                Selected = Package.Workbook.Worksheets.First().Name
            End If
        End Sub

        Private ReadOnly Property Sheet As ExcelWorksheet
            Get
                Return Package.Workbook.Worksheets(Selected)
            End Get
        End Property

        Private Function SheetNamed(name As String) As ExcelWorksheet
            Return Package.Workbook.Worksheets.FirstOrDefault(Function(w) String.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Sub RowCol(reference As String, ByRef row As Integer, ByRef col As Integer)
            reference = reference.Replace("$", "")
            If Not ExcelCellBase.IsValidCellAddress(reference) Then Throw New ArgumentException("Not a cell reference: " & reference)
            Dim a As New ExcelCellAddress(reference)
            row = a.Row
            col = a.Column
        End Sub

        Private Function Exists(row As Integer, col As Integer) As Boolean
            Return Sheet.Cells(row, col).Any()
        End Function

        ' A new cell takes the row's style, else the column's.
        Private Function Cell(row As Integer, col As Integer) As ExcelRange
            Dim c = Sheet.Cells(row, col)
            If Not Exists(row, col) Then
                Dim sid As Integer = c.StyleID
                c.Value = Nothing
                c.StyleID = sid
            End If
            Return c
        End Function

#Region "Values"

        Public Function SetCellValue(row As Integer, col As Integer, value As String) As Boolean
            If row < 1 OrElse col < 1 Then Return False
            If String.IsNullOrEmpty(value) Then
                If Exists(row, col) Then
                    Sheet.Cells(row, col).Formula = ""
                    Sheet.Cells(row, col).Value = ""
                End If
            ElseIf value.StartsWith("=") Then
                Cell(row, col).Formula = value.Substring(1)
            ElseIf value.StartsWith("'") Then
                Cell(row, col).Value = value.Substring(1)
            Else
                Dim c = Cell(row, col)
                c.Formula = ""
                c.Value = value
            End If
            Return True
        End Function

        Public Function SetCellValue(row As Integer, col As Integer, value As Date) As Boolean
            Return SetCellValueNumeric(row, col, value.ToOADate())
        End Function

        Public Function SetCellValue(row As Integer, col As Integer, value As Double) As Boolean
            Return SetCellValueNumeric(row, col, value)
        End Function

        Public Function SetCellValue(row As Integer, col As Integer, value As Boolean) As Boolean
            If row < 1 OrElse col < 1 Then Return False
            Dim c = Cell(row, col)
            c.Formula = ""
            c.Value = value
            Return True
        End Function

        Public Function SetCellValueNumeric(row As Integer, col As Integer, value As Double) As Boolean
            If row < 1 OrElse col < 1 Then Return False
            Dim c = Cell(row, col)
            c.Formula = ""
            c.Value = value
            Return True
        End Function

        Public Function SetCellValue(reference As String, value As String) As Boolean
            Dim r, c As Integer
            RowCol(reference, r, c)
            Return SetCellValue(r, c, value)
        End Function
        Public Function SetCellValue(reference As String, value As Date) As Boolean
            Dim r, c As Integer
            RowCol(reference, r, c)
            Return SetCellValue(r, c, value)
        End Function
        Public Function SetCellValue(reference As String, value As Double) As Boolean
            Dim r, c As Integer
            RowCol(reference, r, c)
            Return SetCellValue(r, c, value)
        End Function
        Public Function SetCellValue(reference As String, value As Boolean) As Boolean
            Dim r, c As Integer
            RowCol(reference, r, c)
            Return SetCellValue(r, c, value)
        End Function

        Public Function GetCellValueAsString(row As Integer, col As Integer) As String
            If Not Exists(row, col) Then Return ""
            Dim v = Sheet.Cells(row, col).Value
            If v Is Nothing Then Return ""
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is Double Then Return CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture)
            If TypeOf v Is Date Then Return CDate(v).ToOADate().ToString(Globalization.CultureInfo.InvariantCulture)
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function GetCellValueAsString(reference As String) As String
            Dim r, c As Integer
            RowCol(reference, r, c)
            Return GetCellValueAsString(r, c)
        End Function

        Public Function ImportDataTable(row As Integer, col As Integer, dt As DataTable, includeHeader As Boolean) As Boolean
            If row < 1 OrElse col < 1 Then Return False
            Dim r As Integer = row
            If includeHeader Then
                For k As Integer = 0 To dt.Columns.Count - 1
                    SetCellValue(r, col + k, dt.Columns(k).ColumnName)
                Next
                r += 1
            End If
            For Each dr As DataRow In dt.Rows
                For k As Integer = 0 To dt.Columns.Count - 1
                    Dim v = dr(k)
                    If v Is DBNull.Value OrElse v Is Nothing Then Continue For
                    If TypeOf v Is Date Then
                        SetCellValue(r, col + k, CDate(v))
                    ElseIf TypeOf v Is Boolean Then
                        SetCellValue(r, col + k, CBool(v))
                    ElseIf IsNumeric(v) AndAlso Not TypeOf v Is String Then
                        SetCellValueNumeric(r, col + k, Convert.ToDouble(v))
                    Else
                        SetCellValue(r, col + k, "'" & v.ToString())
                    End If
                Next
                r += 1
            Next
            Return True
        End Function

        Public Function ImportDataTable(reference As String, dt As DataTable, includeHeader As Boolean) As Boolean
            Dim r, c As Integer
            RowCol(reference, r, c)
            Return ImportDataTable(r, c, dt, includeHeader)
        End Function

        Public Function SetDefinedName(name As String, text As String) As Boolean
            Dim names = Package.Workbook.Names
            If names.ContainsKey(name) Then names.Remove(name)
            names.AddFormula(name, text)
            Return True
        End Function

#End Region

#Region "Styles"

        Public Function CreateStyle() As SLStyle
            Return New SLStyle
        End Function

        Public Function CreateFont() As SLFont
            Return New SLFont
        End Function

        Public Function GetCellStyle(row As Integer, col As Integer) As SLStyle
            If Not Exists(row, col) Then Return New SLStyle
            Return SLStyle.FromExcel(Sheet.Cells(row, col).Style)
        End Function

        Public Function GetCellStyle(reference As String) As SLStyle
            Dim r, c As Integer
            RowCol(reference, r, c)
            Return GetCellStyle(r, c)
        End Function

        Public Function SetCellStyle(row As Integer, col As Integer, style As SLStyle) As Boolean
            If row < 1 OrElse col < 1 Then Return False
            Dim c = Sheet.Cells(row, col)
            c.StyleID = 0
            style.ApplyTo(c.Style, SLStyle.FromExcel(c.Style))
            Return True
        End Function

        Public Function SetCellStyle(reference As String, style As SLStyle) As Boolean
            Dim r, c As Integer
            RowCol(reference, r, c)
            Return SetCellStyle(r, c, style)
        End Function

        Public Function GetColumnStyle(col As Integer) As SLStyle
            Return SLStyle.FromExcel(Sheet.Column(col).Style)
        End Function

        ''' <summary>Sets the column's style and merges it into the cells the column has.</summary>
        Public Function SetColumnStyle(col As Integer, style As SLStyle) As Boolean
            If col < 1 Then Return False
            Dim before = GetColumnStyle(col)
            Dim column = Sheet.Column(col)
            column.StyleID = 0
            style.ApplyTo(column.Style, SLStyle.FromExcel(column.Style))
            If Sheet.Dimension IsNot Nothing Then
                For Each c In Sheet.Cells(1, col, Sheet.Dimension.End.Row, col)
                    style.ApplyTo(c.Style, before)
                Next
            End If
            Return True
        End Function

        Public Function ApplyNamedCellStyle(row As Integer, col As Integer, named As SLNamedCellStyleValues) As Boolean
            Return ApplyNamedCellStyle(SLConvert.ToCellReference(row, col), SLConvert.ToCellReference(row, col), named)
        End Function

        Public Function ApplyNamedCellStyle(reference As String, named As SLNamedCellStyleValues) As Boolean
            Return ApplyNamedCellStyle(reference, reference, named)
        End Function

        Public Function ApplyNamedCellStyle(startReference As String, endReference As String, named As SLNamedCellStyleValues) As Boolean
            Dim r1, c1, r2, c2 As Integer
            RowCol(startReference, r1, c1)
            RowCol(endReference, r2, c2)
            Dim st = NamedStyle(named)
            For r As Integer = Math.Min(r1, r2) To Math.Max(r1, r2)
                For c As Integer = Math.Min(c1, c2) To Math.Max(c1, c2)
                    SetCellStyle(r, c, st)
                Next
            Next
            Return True
        End Function

        ' Excel's built-in cell styles, as their formats.
        Private Shared Function NamedStyle(named As SLNamedCellStyleValues) As SLStyle
            Dim st As New SLStyle
            Dim fillFont = Sub(fill As String, font As String)
                               st.Fill.SetPattern(PatternValues.Solid, ColorTranslator.FromHtml(fill), ColorTranslator.FromHtml(fill))
                               st.Font.FontColor = ColorTranslator.FromHtml(font)
                           End Sub
            Dim box = Sub(c As String)
                          Dim k = ColorTranslator.FromHtml(c)
                          st.Border.SetTopBorder(BorderStyleValues.Thin, k) : st.Border.SetBottomBorder(BorderStyleValues.Thin, k)
                          st.Border.SetLeftBorder(BorderStyleValues.Thin, k) : st.Border.SetRightBorder(BorderStyleValues.Thin, k)
                      End Sub
            Select Case named
                Case SLNamedCellStyleValues.Bad : fillFont("#FFC7CE", "#9C0006")
                Case SLNamedCellStyleValues.Good : fillFont("#C6EFCE", "#006100")
                Case SLNamedCellStyleValues.Neutral : fillFont("#FFEB9C", "#9C6500")
                Case SLNamedCellStyleValues.Calculation : fillFont("#F2F2F2", "#FA7D00") : st.Font.Bold = True : box("#7F7F7F")
                Case SLNamedCellStyleValues.CheckCell : fillFont("#A5A5A5", "#FFFFFF") : st.Font.Bold = True : box("#3F3F3F")
                Case SLNamedCellStyleValues.ExplanatoryText : st.Font.Italic = True : st.Font.FontColor = ColorTranslator.FromHtml("#7F7F7F")
                Case SLNamedCellStyleValues.Input : fillFont("#FFCC99", "#3F3F76") : box("#7F7F7F")
                Case SLNamedCellStyleValues.LinkedCell : st.Font.FontColor = ColorTranslator.FromHtml("#FA7D00") : st.Border.SetBottomBorder(BorderStyleValues.Double, ColorTranslator.FromHtml("#FF8001"))
                Case SLNamedCellStyleValues.Note : st.Fill.SetPattern(PatternValues.Solid, ColorTranslator.FromHtml("#FFFFCC"), ColorTranslator.FromHtml("#FFFFCC")) : box("#B2B2B2")
                Case SLNamedCellStyleValues.Output : fillFont("#F2F2F2", "#3F3F3F") : st.Font.Bold = True : box("#3F3F3F")
                Case SLNamedCellStyleValues.WarningText : st.Font.FontColor = Color.Red
                Case SLNamedCellStyleValues.Heading1 : st.Font.Bold = True : st.Font.FontSize = 15 : st.Border.SetBottomBorder(BorderStyleValues.Thick, ColorTranslator.FromHtml("#4F81BD"))
                Case SLNamedCellStyleValues.Heading2 : st.Font.Bold = True : st.Font.FontSize = 13 : st.Border.SetBottomBorder(BorderStyleValues.Thick, ColorTranslator.FromHtml("#A7BFDE"))
                Case SLNamedCellStyleValues.Heading3 : st.Font.Bold = True : st.Border.SetBottomBorder(BorderStyleValues.Medium, ColorTranslator.FromHtml("#95B3D7"))
                Case SLNamedCellStyleValues.Heading4 : st.Font.Bold = True
                Case SLNamedCellStyleValues.Title : st.Font.Bold = True : st.Font.FontSize = 18 : st.Font.FontName = "Cambria"
                Case SLNamedCellStyleValues.Total : st.Font.Bold = True : st.Border.SetTopBorder(BorderStyleValues.Thin, ColorTranslator.FromHtml("#4F81BD")) : st.Border.SetBottomBorder(BorderStyleValues.Double, ColorTranslator.FromHtml("#4F81BD"))
                Case SLNamedCellStyleValues.Comma : st.FormatCode = "#,##0.00"
                Case SLNamedCellStyleValues.Comma0 : st.FormatCode = "#,##0"
                Case SLNamedCellStyleValues.Currency : st.FormatCode = """$""#,##0.00"
                Case SLNamedCellStyleValues.Currency0 : st.FormatCode = """$""#,##0"
                Case SLNamedCellStyleValues.Percent : st.FormatCode = "0%"
            End Select
            Return st
        End Function

#End Region

#Region "Sheets"

        Public Function AddWorksheet(name As String) As Boolean
            If SheetNamed(name) IsNot Nothing Then Return False
            Package.Workbook.Worksheets.Add(name)
            Return True
        End Function

        Public Function SelectWorksheet(name As String) As Boolean
            Dim ws = SheetNamed(name)
            If ws Is Nothing Then Return False
            Selected = ws.Name
            ws.Select()
            Return True
        End Function

        ''' <summary>The selected sheet and the only sheet can't be deleted.</summary>
        Public Function DeleteWorksheet(name As String) As Boolean
            Dim ws = SheetNamed(name)
            If ws Is Nothing OrElse ws.Name = Selected OrElse Package.Workbook.Worksheets.Count = 1 Then Return False
            Package.Workbook.Worksheets.Delete(ws)
            SelectWorksheet(Selected)
            Return True
        End Function

        Public Function RenameWorksheet(oldName As String, newName As String) As Boolean
            Dim ws = SheetNamed(oldName)
            If ws Is Nothing OrElse String.IsNullOrEmpty(newName) OrElse SheetNamed(newName) IsNot Nothing Then Return False
            Dim wasSelected As Boolean = ws.Name = Selected
            ws.Name = newName
            If wasSelected Then Selected = newName
            Return True
        End Function

        Public Function CopyWorksheet(existingName As String, newName As String) As Boolean
            Dim ws = SheetNamed(existingName)
            If ws Is Nothing OrElse SheetNamed(newName) IsNot Nothing Then Return False
            Package.Workbook.Worksheets.Add(newName, ws)
            Return True
        End Function

        ''' <summary>Moves the sheet to the 1-based position.</summary>
        Public Function MoveWorksheet(name As String, position As Integer) As Boolean
            Dim ws = SheetNamed(name)
            If ws Is Nothing Then Return False
            Dim order = Package.Workbook.Worksheets.Select(Function(w) w.Name).ToList()
            order.Remove(ws.Name)
            order.Insert(Math.Max(0, Math.Min(order.Count, position - 1)), ws.Name)
            For Each n In order
                Package.Workbook.Worksheets.MoveToEnd(n)
            Next
            SelectWorksheet(Selected)
            Return True
        End Function

#End Region

#Region "Rows and columns"

        Private Shared Function ColumnIndex(columnName As String) As Integer
            If IsNumeric(columnName) Then Return CInt(columnName)
            Dim r, c As Integer
            RowCol(columnName & "1", r, c)
            Return c
        End Function

        Public Function SetColumnWidth(columnName As String, width As Double) As Boolean
            Return SetColumnWidth(ColumnIndex(columnName), width)
        End Function

        Public Function SetColumnWidth(col As Integer, width As Double) As Boolean
            Return SetColumnWidth(col, col, width)
        End Function

        Public Function SetColumnWidth(col1 As Integer, col2 As Integer, width As Double) As Boolean
            If col1 < 1 OrElse col2 < col1 Then Return False
            For c As Integer = col1 To col2
                ' EPPlus shows a hidden column again when its width is set.
                Dim hidden = Sheet.Column(c).Hidden
                Sheet.Column(c).Width = width
                Sheet.Column(c).Hidden = hidden
            Next
            Return True
        End Function

        Public Function SetRowHeight(row As Integer, height As Double) As Boolean
            Return SetRowHeight(row, row, height)
        End Function

        Public Function SetRowHeight(row1 As Integer, row2 As Integer, height As Double) As Boolean
            If row1 < 1 OrElse row2 < row1 Then Return False
            For r As Integer = row1 To row2
                Dim hidden = Sheet.Row(r).Hidden
                Sheet.Row(r).Height = height
                Sheet.Row(r).Hidden = hidden
            Next
            Return True
        End Function

        Public Sub AutoFitColumn(col1 As Integer, col2 As Integer)
            If Sheet.Dimension Is Nothing OrElse col1 < 1 OrElse col2 < col1 Then Exit Sub
            Sheet.Cells(1, col1, Sheet.Dimension.End.Row, col2).AutoFitColumns()
        End Sub

        ''' <summary>
        ''' This stub returns True for every merge. SpreadsheetLight's MergeWorksheetCells returns
        ''' False when the merge can't be made, for example when the range is a single cell or
        ''' overlaps cells that are already merged.
        ''' </summary>
        Public Function MergeWorksheetCells(startReference As String, endReference As String) As Boolean
            Sheet.Cells(startReference & ":" & endReference).Merge = True
            Return True
        End Function

        Public Function UnmergeWorksheetCells(startReference As String, endReference As String) As Boolean
            Dim address = New ExcelAddress(startReference & ":" & endReference).Address
            Dim found = Sheet.MergedCells.Cast(Of String)().Where(Function(m) m IsNot Nothing AndAlso String.Equals(m, address, StringComparison.OrdinalIgnoreCase)).ToList()
            If found.Count = 0 Then Return False
            Sheet.Cells(address).Merge = False
            Return True
        End Function

        Public Function InsertRow(startRow As Integer, count As Integer) As Boolean
            If startRow < 1 OrElse count < 1 Then Return False
            Sheet.InsertRow(startRow, count)
            Return True
        End Function

        Public Function InsertColumn(startColumn As Integer, count As Integer) As Boolean
            If startColumn < 1 OrElse count < 1 Then Return False
            Sheet.InsertColumn(startColumn, count)
            Return True
        End Function

        Public Function DeleteRow(startRow As Integer, count As Integer) As Boolean
            If startRow < 1 OrElse count < 1 Then Return False
            Sheet.DeleteRow(startRow, count)
            Return True
        End Function

        Public Function DeleteColumn(startColumn As Integer, count As Integer) As Boolean
            If startColumn < 1 OrElse count < 1 Then Return False
            Sheet.DeleteColumn(startColumn, count)
            Return True
        End Function

        Public Function HideRow(row As Integer) As Boolean
            If row < 1 Then Return False
            Sheet.Row(row).Hidden = True
            Return True
        End Function

        Public Function HideColumn(col As Integer) As Boolean
            If col < 1 Then Return False
            Sheet.Column(col).Hidden = True
            Return True
        End Function

        Public Function UnhideColumn(col As Integer) As Boolean
            If col < 1 Then Return False
            Sheet.Column(col).Hidden = False
            Return True
        End Function

        ' Copies (or cuts) the cells of a block so that its top-left corner lands at (toRow, toCol).
        Private Sub CopyBlock(row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer, toRow As Integer, toCol As Integer, cut As Boolean)
            If Sheet.Dimension Is Nothing Then Exit Sub
            row2 = Math.Min(row2, Sheet.Dimension.End.Row)
            col2 = Math.Min(col2, Sheet.Dimension.End.Column)
            If row2 < row1 OrElse col2 < col1 Then Exit Sub
            Dim cells As New List(Of Tuple(Of Integer, Integer, Object, String, Integer))
            For Each c In Sheet.Cells(row1, col1, row2, col2)
                cells.Add(Tuple.Create(c.Start.Row, c.Start.Column, c.Value, c.Formula, c.StyleID))
            Next
            If cut Then Sheet.Cells(row1, col1, row2, col2).Clear()
            For Each t In cells
                Dim d = Sheet.Cells(t.Item1 - row1 + toRow, t.Item2 - col1 + toCol)
                If String.IsNullOrEmpty(t.Item4) Then
                    d.Formula = ""
                    d.Value = t.Item3
                Else
                    d.Formula = t.Item4
                End If
                d.StyleID = t.Item5
            Next
        End Sub

        Public Function CopyRow(row As Integer, anchorRow As Integer) As Boolean
            Return CopyRow(row, row, anchorRow, False)
        End Function

        Public Function CopyRow(row1 As Integer, row2 As Integer, anchorRow As Integer, toCut As Boolean) As Boolean
            If row1 < 1 OrElse row2 < row1 OrElse anchorRow < 1 Then Return False
            CopyBlock(row1, 1, row2, ExcelPackage.MaxColumns, anchorRow, 1, toCut)
            Return True
        End Function

        Public Function CopyColumn(col As Integer, anchorCol As Integer) As Boolean
            Return CopyColumn(col, anchorCol, False)
        End Function

        Public Function CopyColumn(col As Integer, anchorCol As Integer, toCut As Boolean) As Boolean
            If col < 1 OrElse anchorCol < 1 Then Return False
            CopyBlock(1, col, ExcelPackage.MaxRows, col, 1, anchorCol, toCut)
            Return True
        End Function

        Public Sub InsertPageBreak(row As Integer, col As Integer)
            If row > 1 Then Sheet.Row(row - 1).PageBreak = True
            If col > 1 Then Sheet.Column(col - 1).PageBreak = True
        End Sub

#End Region

#Region "Comments, pictures, tables, conditional formatting"

        Public Function CreateRstType() As SLRstType
            Return New SLRstType
        End Function

        Public Function CreateComment() As SLComment
            Return New SLComment
        End Function

        Public Function InsertComment(row As Integer, col As Integer, comment As SLComment) As Boolean
            If row < 1 OrElse col < 1 Then Return False
            Dim old = Sheet.Comments(New ExcelCellAddress(row, col))
            If old IsNot Nothing Then Sheet.Comments.Remove(old)
            Dim runs = comment.Text.Runs
            Dim cm = Sheet.Comments.Add(Sheet.Cells(row, col), If(runs.Count = 0, "", runs(0).Key), comment.Author)
            ' EPPlus leaves out the authorId of an empty author; setting it gives the empty author an entry.
            cm.Author = comment.Author
            For k As Integer = 0 To runs.Count - 1
                Dim run = runs(k)
                Dim rt = If(k = 0, cm.RichText(0), cm.RichText.Add(run.Key))
                If run.Value IsNot Nothing Then
                    rt.FontName = run.Value.FontName
                    rt.Size = CSng(run.Value.FontSize)
                    rt.Bold = run.Value.Bold
                    rt.Italic = run.Value.Italic
                Else
                    ' EPPlus starts a run with the previous one's font.
                    rt.Bold = False
                    rt.Italic = False
                End If
            Next
            Return True
        End Function

        Public Function InsertComment(reference As String, comment As SLComment) As Boolean
            Dim r, c As Integer
            RowCol(reference, r, c)
            Return InsertComment(r, c, comment)
        End Function

        ' Default cell size in pixels, used for the part of a position that falls inside a cell.
        Private Const RowPixels As Double = 20, ColumnPixels As Double = 64

        Public Function InsertPicture(picture As SLPicture) As Boolean
            Dim name = "Picture " & (Sheet.Drawings.Count + 1)
            Dim pic = Sheet.Drawings.AddPicture(name, New FileInfo(picture.FileName))
            Dim r = Math.Floor(picture.Top), c = Math.Floor(picture.Left)
            pic.SetPosition(CInt(r), CInt((picture.Top - r) * RowPixels), CInt(c), CInt((picture.Left - c) * ColumnPixels))
            Return True
        End Function

        Public Function AddBackgroundPicture(fileName As String) As Boolean
            If Not File.Exists(fileName) Then Return False
            Sheet.BackgroundImage.SetFromFile(New FileInfo(fileName))
            Return True
        End Function

        Public Sub DeleteBackgroundPicture()
            Sheet.BackgroundImage.Image = Nothing
        End Sub

        Public Function CreateTable(startReference As String, endReference As String) As SLTable
            Return New SLTable(startReference, endReference)
        End Function

        ''' <summary>The range's first row holds the headers; a total row is added below it.</summary>
        Public Function InsertTable(table As SLTable) As Boolean
            Dim a As New ExcelAddress(table.StartRef & ":" & table.EndRef)
            If a.Rows < 2 Then Return False
            If table.SortColumn > 0 Then
                Sheet.Cells(a.Start.Row + 1, a.Start.Column, a.End.Row, a.End.Column).Sort(table.SortColumn - 1, Not table.SortAscending)
            End If
            Dim n As Integer = 1
            While Package.Workbook.Worksheets.Any(Function(w) w.Tables.Any(Function(t) t.Name = "Table" & n))
                n += 1
            End While
            Dim tbl = Sheet.Tables.Add(Sheet.Cells(a.Address), "Table" & n)
            If table.HasTotalRow Then
                tbl.ShowTotal = True
                For Each kv In table.TotalLabels
                    tbl.Columns(kv.Key - 1).TotalsRowLabel = kv.Value
                Next
                For Each kv In table.TotalFunctions
                    tbl.Columns(kv.Key - 1).TotalsRowFunction = TotalsFunction(kv.Value)
                Next
            End If
            ' The style is written straight into the table's XML: EPPlus drops the whole
            ' tableStyleInfo when banded columns are switched off.
            Dim x = tbl.TableXml
            Dim ns = x.DocumentElement.NamespaceURI
            Dim info = x.DocumentElement.Item("tableStyleInfo", ns)
            If info Is Nothing Then info = DirectCast(x.DocumentElement.AppendChild(x.CreateElement("tableStyleInfo", ns)), Xml.XmlElement)
            info.SetAttribute("name", "TableStyle" & table.Style.ToString())
            info.SetAttribute("showFirstColumn", If(table.HasFirstColumnStyled, "1", "0"))
            info.SetAttribute("showLastColumn", If(table.HasLastColumnStyled, "1", "0"))
            info.SetAttribute("showRowStripes", If(table.HasBandedRows, "1", "0"))
            info.SetAttribute("showColumnStripes", If(table.HasBandedColumns, "1", "0"))
            If table.SortColumn > 0 Then
                ' Records the sort in the table, as Excel does.
                Dim ss = x.CreateElement("sortState", ns)
                ss.SetAttribute("ref", ExcelCellBase.GetAddress(a.Start.Row + 1, a.Start.Column, a.End.Row, a.End.Column))
                Dim sc = x.CreateElement("sortCondition", ns)
                If Not table.SortAscending Then sc.SetAttribute("descending", "1")
                Dim col = a.Start.Column + table.SortColumn - 1
                sc.SetAttribute("ref", ExcelCellBase.GetAddress(a.Start.Row + 1, col, a.End.Row, col))
                ss.AppendChild(sc)
                Dim af = x.DocumentElement.Item("autoFilter", ns)
                If af IsNot Nothing Then x.DocumentElement.InsertAfter(ss, af) Else x.DocumentElement.PrependChild(ss)
            End If
            Return True
        End Function

        Private Shared Function TotalsFunction(f As SLTotalsRowFunctionValues) As RowFunctions
            Select Case f
                Case SLTotalsRowFunctionValues.Sum : Return RowFunctions.Sum
                Case SLTotalsRowFunctionValues.Average : Return RowFunctions.Average
                Case SLTotalsRowFunctionValues.Minimum : Return RowFunctions.Min
                Case SLTotalsRowFunctionValues.Maximum : Return RowFunctions.Max
                Case SLTotalsRowFunctionValues.StandardDeviation : Return RowFunctions.StdDev
            End Select
            Return RowFunctions.None
        End Function

        Public Function AddConditionalFormatting(cf As SLConditionalFormatting) As Boolean
            ' Only data-bar rules are added here, and any other rule returns False without
            ' changing the sheet. SpreadsheetLight's AddConditionalFormatting also adds its other
            ' kinds of conditional formatting, such as colour scales, icon sets and highlight
            ' rules.
            If Not cf.HasDataBar Then Return False
            Dim a As New ExcelAddress(cf.StartRef & ":" & cf.EndRef)
            Dim bar = Sheet.ConditionalFormatting.AddDatabar(New ExcelAddress(ExcelCellBase.GetAddress(a.Start.Row, a.Start.Column, a.End.Row, a.End.Column)), cf.BarColor)
            bar.ShowValue = Not cf.ShowBarOnly
            SetBarValue(bar.LowValue, cf.MinType, cf.MinValue)
            SetBarValue(bar.HighValue, cf.MaxType, cf.MaxValue)
            Return True
        End Function

        Private Shared Sub SetBarValue(v As ExcelConditionalFormattingIconDataBarValue, t As SLConditionalFormatMinMaxValues, value As String)
            ' Automatic leaves EPPlus's lowest and highest value.
            If t = SLConditionalFormatMinMaxValues.Number Then
                v.Type = eExcelConditionalFormattingValueObjectType.Num
                v.Value = Val(value)
            End If
        End Sub

#End Region

#Region "Page settings"

        Public Function GetPageSettings() As SLPageSettings
            Return GetPageSettings(Selected)
        End Function

        Public Function GetPageSettings(sheetName As String) As SLPageSettings
            Dim ws = SheetNamed(sheetName)
            Dim ps As New SLPageSettings
            If ws Is Nothing Then Return ps
            Dim pr = ws.PrinterSettings
            If pr.TopMargin <> 0 OrElse pr.LeftMargin <> 0 Then
                ps.TopMargin = pr.TopMargin : ps.BottomMargin = pr.BottomMargin
                ps.LeftMargin = pr.LeftMargin : ps.RightMargin = pr.RightMargin
                ps.HeaderMargin = pr.HeaderMargin : ps.FooterMargin = pr.FooterMargin
            End If
            ' EPPlus throws on reading a setting the sheet does not have yet.
            Dim paper = Safe(Function() CInt(pr.PaperSize), 0)
            If paper <> 0 Then ps.PaperSize = CType(paper, SLPaperSizeValues)
            Dim landscape = Safe(Function() pr.Orientation = eOrientation.Landscape, False)
            Dim portrait = Safe(Function() pr.Orientation = eOrientation.Portrait, False)
            If landscape Then ps.Orientation = OrientationValues.Landscape Else If portrait Then ps.Orientation = OrientationValues.Portrait
            ps.FitToPage = Safe(Function() pr.FitToPage, False)
            ps.FitWidth = Safe(Function() pr.FitToWidth, 1) : ps.FitHeight = Safe(Function() pr.FitToHeight, 1)
            ps.ScalePercent = Safe(Function() pr.Scale, 100)
            If ps.ScalePercent <= 0 Then ps.ScalePercent = 100
            ps.TabColor = ws.TabColor
            ps.View = If(ws.View.PageLayoutView, SheetViewValues.PageLayout, If(ws.View.PageBreakView, SheetViewValues.PageBreakPreview, SheetViewValues.Normal))
            ps.OddHeaderText = If(ws.HeaderFooter.OddHeader.CenteredText, "")
            ps.OddFooterText = If(ws.HeaderFooter.OddFooter.CenteredText, "")
            Return ps
        End Function

        Private Shared Function Safe(Of T)(f As Func(Of T), fallback As T) As T
            Try
                Return f()
            Catch ex As Exception
                Return fallback
            End Try
        End Function

        Public Sub SetPageSettings(ps As SLPageSettings)
            SetPageSettings(ps, Selected)
        End Sub

        Public Function SetPageSettings(ps As SLPageSettings, sheetName As String) As Boolean
            Dim ws = SheetNamed(sheetName)
            If ws Is Nothing Then Return False
            Dim pr = ws.PrinterSettings
            pr.TopMargin = CDec(ps.TopMargin) : pr.BottomMargin = CDec(ps.BottomMargin)
            pr.LeftMargin = CDec(ps.LeftMargin) : pr.RightMargin = CDec(ps.RightMargin)
            pr.HeaderMargin = CDec(ps.HeaderMargin) : pr.FooterMargin = CDec(ps.FooterMargin)
            pr.PaperSize = CType(ps.PaperSize, ePaperSize)
            If ps.Orientation <> OrientationValues.Default Then
                pr.Orientation = If(ps.Orientation = OrientationValues.Landscape, eOrientation.Landscape, eOrientation.Portrait)
            End If
            pr.FitToPage = ps.FitToPage
            If ps.FitToPage Then
                pr.FitToWidth = ps.FitWidth : pr.FitToHeight = ps.FitHeight
            Else
                pr.Scale = ps.ScalePercent
            End If
            If Not ps.TabColor.IsEmpty Then ws.TabColor = ps.TabColor
            ws.View.PageLayoutView = ps.View = SheetViewValues.PageLayout
            ws.View.PageBreakView = ps.View = SheetViewValues.PageBreakPreview
            ws.HeaderFooter.OddHeader.CenteredText = ps.OddHeaderText
            ws.HeaderFooter.OddFooter.CenteredText = ps.OddFooterText
            Return True
        End Function

#End Region

#Region "Charts"

        Public Function CreateChart(row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer) As SLChart
            Return New SLChart(Selected, Math.Min(row1, row2), Math.Min(col1, col2), Math.Max(row1, row2), Math.Max(col1, col2))
        End Function

        ''' <summary>Builds the chart on the sheet it was created on, with one series for each row or column after the first.</summary>
        Public Function InsertChart(chart As SLChart) As Boolean
            Dim ws = SheetNamed(chart.Sheet)
            If ws Is Nothing OrElse chart.SeriesCount < 1 Then Return False
            ' EPPlus has no plain 3-D column: it is made as a clustered one and regrouped in ChartXml.
            Dim ch = ws.Drawings.AddChart("Chart " & (ws.Drawings.Count + 1), If(chart.ChartType = eChartType.Column3D, eChartType.ColumnClustered3D, chart.ChartType))
            For k As Integer = 1 To chart.SeriesCount
                Dim vals, cats As String, header As ExcelRange
                If chart.RowsAreSeries Then
                    vals = ExcelCellBase.GetAddress(chart.Row1 + k, chart.Col1 + 1, chart.Row1 + k, chart.Col2)
                    cats = ExcelCellBase.GetAddress(chart.Row1, chart.Col1 + 1, chart.Row1, chart.Col2)
                    header = ws.Cells(chart.Row1 + k, chart.Col1)
                Else
                    vals = ExcelCellBase.GetAddress(chart.Row1 + 1, chart.Col1 + k, chart.Row2, chart.Col1 + k)
                    cats = ExcelCellBase.GetAddress(chart.Row1 + 1, chart.Col1, chart.Row2, chart.Col1)
                    header = ws.Cells(chart.Row1, chart.Col1 + k)
                End If
                Dim s As ExcelChartSerie
                If TypeOf ch Is ExcelBubbleChart Then
                    s = DirectCast(ch, ExcelBubbleChart).Series.Add(vals, cats, vals)
                Else
                    s = ch.Series.Add(vals, cats)
                End If
                s.HeaderAddress = New ExcelAddress(header.FullAddressAbsolute)
            Next

            If chart.TitleShown Then
                ch.Title.Text = chart.Title.Text
                ch.Title.Overlay = chart.TitleOverlay
            End If
            If Not chart.LegendShown Then ch.Legend.Remove()
            ch.RoundedCorners = chart.RoundedCorners
            SolidFill(ch.Fill, chart.Fill)
            SolidFill(ch.PlotArea.Fill, chart.PlotArea.Fill)
            If ch.XAxis IsNot Nothing AndAlso chart.PrimaryTextAxis.ShowTitle Then ch.XAxis.Title.Text = chart.PrimaryTextAxis.Title.Text
            If ch.YAxis IsNot Nothing AndAlso chart.PrimaryValueAxis.ShowTitle Then ch.YAxis.Title.Text = chart.PrimaryValueAxis.Title.Text
            If ch.XAxis IsNot Nothing AndAlso chart.PrimaryTextAxis.Rotated Then ch.XAxis.Font.Bold = False
            If ch.YAxis IsNot Nothing AndAlso chart.PrimaryValueAxis.Rotated Then ch.YAxis.Font.Bold = False

            Dim top = Math.Floor(chart.Top), left = Math.Floor(chart.Left)
            ch.SetPosition(CInt(top), CInt((chart.Top - top) * RowPixels), CInt(left), CInt((chart.Left - left) * ColumnPixels))
            ch.SetSize(CInt(Math.Max(1, chart.Right - chart.Left) * ColumnPixels), CInt(Math.Max(1, chart.Bottom - chart.Top) * RowPixels))
            ChartXml.Write(ch, chart)
            Return True
        End Function

        Private Shared Sub SolidFill(target As OfficeOpenXml.Drawing.ExcelDrawingFill, f As SpreadsheetLight.Drawing.SLFill)
            If f.Color.IsEmpty Then Exit Sub
            target.Style = Global.eFillStyle.SolidFill
            ' Transparency first: EPPlus puts its own default colour in when it is set on a new fill.
            target.Transparancy = CInt(f.Transparency)
            target.Color = f.Color
        End Sub

#End Region

#Region "Saving"

        Private Function Bytes() As Byte()
            Dim p = Package.Workbook.Properties
            p.Author = DocumentProperties.Creator : p.Title = DocumentProperties.Title
            p.Subject = DocumentProperties.Subject : p.Category = DocumentProperties.Category
            p.Comments = DocumentProperties.Description : p.Status = DocumentProperties.ContentStatus
            ' EPPlus closes a package once it has been saved, so it is opened again from what was written.
            Dim data() As Byte = Package.GetAsByteArray()
            Load(data)
            Return data
        End Function

        Public Sub SaveAs(fileName As String)
            File.WriteAllBytes(fileName, Bytes())
        End Sub

        Public Sub SaveAs(stream As Stream)
            Dim data = Bytes()
            stream.Write(data, 0, data.Length)
        End Sub

#End Region

    End Class

End Namespace
