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

Namespace SpreadsheetLight

    Public Class SLDocument
        Implements IDisposable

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
            style.ApplyTo(c.Style)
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
            style.ApplyTo(column.Style)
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
            Package.Workbook.View.ActiveTab = ws.Index - Package.Workbook.Worksheets.First().Index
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
                Sheet.Column(c).Width = width
            Next
            Return True
        End Function

        Public Function SetRowHeight(row As Integer, height As Double) As Boolean
            Return SetRowHeight(row, row, height)
        End Function

        Public Function SetRowHeight(row1 As Integer, row2 As Integer, height As Double) As Boolean
            If row1 < 1 OrElse row2 < row1 Then Return False
            For r As Integer = row1 To row2
                Sheet.Row(r).Height = height
            Next
            Return True
        End Function

        Public Sub AutoFitColumn(col1 As Integer, col2 As Integer)
            If Sheet.Dimension Is Nothing OrElse col1 < 1 OrElse col2 < col1 Then Exit Sub
            Sheet.Cells(1, col1, Sheet.Dimension.End.Row, col2).AutoFitColumns()
        End Sub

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
            Dim cm = Sheet.Comments.Add(Sheet.Cells(row, col), "", comment.Author)
            cm.RichText.Clear()
            For Each run In comment.Text.Runs
                Dim rt = cm.RichText.Add(run.Key)
                If run.Value IsNot Nothing Then
                    rt.FontName = run.Value.FontName
                    rt.Size = CSng(run.Value.FontSize)
                    rt.Bold = run.Value.Bold
                    rt.Italic = run.Value.Italic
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

        Public Function InsertTable(table As SLTable) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function AddConditionalFormatting(cf As SLConditionalFormatting) As Boolean
            Throw New NotImplementedException()
        End Function

#End Region

#Region "Page settings"

        Public Function GetPageSettings() As SLPageSettings
            Return GetPageSettings(Selected)
        End Function

        Public Function GetPageSettings(sheetName As String) As SLPageSettings
            Throw New NotImplementedException()
        End Function

        Public Sub SetPageSettings(ps As SLPageSettings)
            SetPageSettings(ps, Selected)
        End Sub

        Public Function SetPageSettings(ps As SLPageSettings, sheetName As String) As Boolean
            Throw New NotImplementedException()
        End Function

#End Region

#Region "Charts"

        Public Function CreateChart(row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer) As SLChart
            Return New SLChart(Selected, Math.Min(row1, row2), Math.Min(col1, col2), Math.Max(row1, row2), Math.Max(col1, col2))
        End Function

        Public Function InsertChart(chart As SLChart) As Boolean
            Throw New NotImplementedException()
        End Function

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

        Public Sub Dispose() Implements IDisposable.Dispose
            If Package IsNot Nothing Then Package.Dispose()
            Package = Nothing
        End Sub

#End Region

    End Class

End Namespace
