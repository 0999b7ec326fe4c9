' Builds a tabular report from column definitions and exports it to an Excel workbook. Callers run
' Reset to create the column list, register columns with AddColumn, AddTextImage or AddImageText,
' then call BuildSelectCommand. BuildSelectCommand turns the list into a SELECT statement plus
' three semicolon-joined strings of header names, formats and alignments. PrintToExcel reads those
' strings and SelectCommand back, writes a header row and one row per record from the query, and
' places pictures for image fields. It then saves the workbook and stores the exported file name
' as a setting.
Imports System.Data.SqlServerCe

Imports DocumentFormat.OpenXml.Spreadsheet

Public Class MyDashboard

    ''' <summary>
    ''' One report column: ColumnFormat is a composite format such as {0:#,##0.00}, and DataField
    ''' holds the one or two comma-separated source fields that BuildSelectCommand selects for it.
    ''' </summary>
    Private Class MyColumn
        Public Property ColumnID As String = ""
        Public Property ColumnName As String = ""
        Public Property ColumnFormat As String = "{0}"
        Public Property ColumnAlignment As FineUI.TextAlign = FineUI.TextAlign.None
        Public Property ImgColumnID As String = ""
        Public Property DataField As String = ""

    End Class


    ''' <summary>
    ''' Created only by Reset, so Reset must run before any Add method or BuildSelectCommand.
    ''' </summary>
    Private Property Columns As List(Of MyColumn)

    Public Property FileName As String = ""
    Public Property Filter As String = ""
    Public Property OrderBy As String = ""
    Public Property SelectCommand As String = ""
    Public Property Top200 As Boolean = False
    Public Property TableName As String = ""
    ''' <summary>
    ''' BuildSelectCommand fills these with one semicolon-separated entry per column, in the same
    ''' order as Columns, and PrintToExcel splits them back by position.
    ''' </summary>
    Public Property ColumnNames As System.Text.StringBuilder
    Public Property ColumnFormats As System.Text.StringBuilder
    Public Property ColumnAlignment As System.Text.StringBuilder
    Public Property Title As String = ""

    Sub New()

    End Sub

    Sub Reset()

        Me.Columns = New List(Of MyColumn)

        Me.ColumnNames = New System.Text.StringBuilder
        Me.ColumnFormats = New System.Text.StringBuilder
        Me.ColumnAlignment = New System.Text.StringBuilder

    End Sub

    Sub BuildSelectCommand()
        Dim i As Integer = 0
        Dim SelectFields As String = ""
        Dim LastColumn As Integer = 0
        Dim cmd As String = ""
        Dim ColumnFields As String = ""
        Dim j As Integer = 0
        Dim cnt As Integer = 0
        Dim FieldList() As String = {}
        Dim FieldName As String

        ' Rebuilt on every call so that a second call does not append to the previous lists.
        Me.ColumnNames = New System.Text.StringBuilder
        Me.ColumnFormats = New System.Text.StringBuilder
        Me.ColumnAlignment = New System.Text.StringBuilder

        LastColumn = Me.Columns.Count - 1
        For i = 0 To LastColumn
            ColumnFields = Me.Columns(i).DataField.Trim

            If Me.ColumnNames.Length > 0 Then
                Me.ColumnNames.Append(";")
            End If
            Me.ColumnNames.Append(Me.Columns(i).ColumnName)

            If Me.ColumnFormats.Length > 0 Then
                Me.ColumnFormats.Append(";")
            End If
            Me.ColumnFormats.Append(Me.Columns(i).ColumnFormat)

            If Me.ColumnAlignment.Length > 0 Then
                Me.ColumnAlignment.Append(";")
            End If
            Me.ColumnAlignment.Append(Me.Columns(i).ColumnAlignment.ToString)

            ' Len returns a non-zero count for a non-empty field list, which converts to True; a
            ' column with no data field still gets header, format and alignment entries.
            If Len(ColumnFields) Then
                FieldList = Split(ColumnFields, ",")
                cnt = UBound(FieldList)
                For j = 0 To cnt
                    FieldName = FieldList(j)
                    ' Each name is bracket-quoted with ] doubled, so fields Amount and
                    ' Budget,BudgetImage give [Amount],[Budget],[BudgetImage], with a trailing
                    ' comma.
                    SelectFields = SelectFields & "[" & Replace(FieldName, "]", "]]") & "],"
                Next
            End If

        Next

        ' The accumulated list ends with a comma and is handed to RemDelim with that delimiter
        ' before it goes into the statement.
        SelectFields = clsDL.RemDelim(SelectFields, ",")

        cmd = "select " & IIf(Me.Top200 = True, "TOP 200 ", "") & SelectFields.Trim & " from [" & Replace(Me.TableName, "]", "]]") & "]"

        ' Filter and OrderBy are appended exactly as given, with no quoting, so they must already
        ' be valid SQL for the table.
        If Len(Me.Filter) > 0 Then
            cmd += " where " & Me.Filter
        End If

        If Len(Me.OrderBy) > 0 Then
            cmd += " order by " & Me.OrderBy
        End If

        Me.SelectCommand = cmd


    End Sub


    ''' <summary>
    ''' The text field is selected before its picture field; PrintToExcel places budgetimage and
    ''' percentageimage pictures at i - 1, which matches this order.
    ''' </summary>
    Sub AddTextImage(ByVal colID As String, ByVal ImgColID As String, _
                     Optional ByVal colName As String = "", _
                     Optional ByVal colFormat As String = "{0}", _
                     Optional ByVal colAlignment As FineUI.TextAlign = FineUI.TextAlign.None)

        Dim c As New MyColumn

        If Len(colName) = 0 Then
            colName = colID
        End If

        c.ColumnID = colID
        c.ColumnName = colName
        c.ColumnFormat = colFormat
        c.ColumnAlignment = colAlignment
        c.ImgColumnID = ImgColID
        c.DataField = colID & "," & ImgColID

        Me.Columns.Add(c)

    End Sub

    ''' <summary>
    ''' The picture field is selected before its text field, which matches PrintToExcel placing a
    ''' categoryimage picture at the not-yet-advanced index i.
    ''' </summary>
    Sub AddImageText(ByVal ImgColID As String, ByVal colID As String, _
                     Optional ByVal colName As String = "", _
                     Optional ByVal colFormat As String = "{0}", _
                     Optional ByVal colAlignment As FineUI.TextAlign = FineUI.TextAlign.None)

        Dim c As New MyColumn

        If Len(colName) = 0 Then
            colName = colID
        End If

        c.ColumnID = colID
        c.ColumnName = colName
        c.ColumnFormat = colFormat
        c.ColumnAlignment = colAlignment
        c.ImgColumnID = ImgColID
        c.DataField = ImgColID & "," & colID

        Me.Columns.Add(c)

    End Sub

    ''' <summary>
    ''' The header name defaults to the field ID when colName is empty.
    ''' </summary>
    Sub AddColumn(ByVal colID As String, _
                  Optional ByVal colName As String = "", _
                  Optional ByVal colFormat As String = "{0}", _
                  Optional ByVal colAlignment As FineUI.TextAlign = FineUI.TextAlign.None)

        Dim c As New MyColumn

        If Len(colName) = 0 Then
            colName = colID
        End If

        c.ColumnID = colID
        c.ColumnName = colName
        c.ColumnFormat = colFormat
        c.ColumnAlignment = colAlignment
        c.DataField = colID

        Me.Columns.Add(c)

    End Sub

    ''' <summary>
    ''' Requires BuildSelectCommand to have run, because it reads SelectCommand and the three joined
    ''' strings and indexes them by column position.
    ''' </summary>
    Sub PrintToExcel()

        Dim sCmd As String = Me.SelectCommand
        Dim cnt As Integer
        Dim i As Integer = 0
        Dim ColumnName As String = ""
        Dim TotalColumns As Integer = 0
        Dim str As String = ""
        Dim ColAlignment As String = ""
        Dim ColFormat As String = ""
        Dim ExcelIcon As String = ""
        Dim ImageFile As String = ""
        Dim cellAlign As HorizontalAlignmentValues
        Dim FormattedTitle As String = Me.Title.Replace(":", "").Replace("\", " - ")
        Dim FieldNames As String = Me.ColumnNames.ToString
        Dim ColFormats As String = Me.ColumnFormats.ToString
        Dim ColAlign As String = Me.ColumnAlignment.ToString


        Dim ColNames() As String = Split(FieldNames, ";")
        Dim ColFmts() As String = Split(ColFormats, ";")
        Dim ColAligns() As String = Split(ColAlign, ";")


        ' UBound gives the last index, so TotalColumns is one less than the column count; the
        ' workbook is given the count itself.
        TotalColumns = UBound(ColNames)

        Dim FieldName As String = ""
        Dim Align As String = ""

        Dim oExcel As New MyExcel

        oExcel.Title = FormattedTitle
        ' The title has its colons removed and backslashes turned into " - " before it is cleaned
        ' into the target file name under ~/Files.
        oExcel.TargetFile = "~/Files/" & Files.File_CleanName(oExcel.Title) & ".xlsx"
        oExcel.CreateWorkBook(oExcel.TargetFile)

        With oExcel
            .TotalColumns = TotalColumns + 1
            For i = 0 To TotalColumns
                ColumnName = ColNames(i)
                Align = ColAligns(i)
                ' Strips the composite wrapper, so {0:#,##0.00} becomes #,##0.00 and the default
                ' {0} becomes 0.
                ColFormat = ColFmts(i).Replace("{", "").Replace("}", "").Replace("0:", "")
                ' Any other alignment, such as None, gives General.
                Select Case Align.ToLower
                    Case "left"
                        cellAlign = HorizontalAlignmentValues.Left
                    Case "right"
                        cellAlign = HorizontalAlignmentValues.Right
                    Case "center"
                        cellAlign = HorizontalAlignmentValues.Center
                    Case Else
                        cellAlign = HorizontalAlignmentValues.General
                End Select
                .SetColumnFormatAlignment(i + 1, ColFormat, cellAlign)
                ' The header goes in row 1, and columns are 1-based, hence i + 1.
                .AddRow(1, i + 1, MyExcel.ValueTypes.Strings, True, System.Drawing.Color.LightBlue, cellAlign, ColumnName)
            Next
        End With

        oExcel.StartRow = 2

        Dim dt As DataTable = SQLCompact.OpenDataTable(sCmd)

        cnt = oExcel.StartRow
        For Each dr As DataRow In dt.Rows
            i = 0
            ' i counts only non-image fields, so it matches the ith column definition, whose text
            ' field is the only one not named categoryimage, budgetimage or percentageimage.
            For Each dc As DataColumn In dt.Columns
                FieldName = dc.ColumnName
                Select Case FieldName.ToLower
                    Case "categoryimage", "budgetimage", "percentageimage"
                        ExcelIcon = dr(dc).ToString

                        ImageFile = "~/images/" & ExcelIcon & ".gif"
                        Select Case FieldName.ToLower
                            Case "categoryimage"
                                ' i has not yet advanced, so a picture field that comes right
                                ' before its text column gets that column's zero-based index; the
                                ' row passed is one less than the 1-based row cnt.
                                oExcel.SetCellPicture(ImageFile, cnt - 1, i)
                            Case "budgetimage", "percentageimage"
                                ' i was already advanced past the preceding text column, so i - 1
                                ' gives that text column's zero-based index.
                                oExcel.SetCellPicture(ImageFile, cnt - 1, i - 1)

                        End Select
                    Case Else
                        ColFormat = ColFmts(i).Replace("{", "").Replace("}", "").Replace("0:", "")
                        ColAlignment = ColAligns(i)
                        ' Advanced before writing, so SetValue receives the 1-based column number.
                        i += 1


                        str = dr(dc).ToString.Trim
                        Select Case FieldName.ToLower
                            Case "projectname"
                                ' Project names are indented by four spaces in the sheet.
                                str = "    " & str
                        End Select

                        ' Only these formats write a value; a cell whose stripped format is
                        ' anything else stays empty.
                        Select Case ColFormat
                            Case "0"
                                oExcel.SetValue(cnt, i, str, MyExcel.ValueTypes.Strings)
                            Case "dd/MM/yyyy"
                                If Len(str) = 0 Then
                                    ' An empty date cell is written as today's date rather than
                                    ' left blank.
                                    str = Today.Date
                                End If
                                str = CDate(str)
                                oExcel.SetValue(cnt, i, str, MyExcel.ValueTypes.Dates)
                            Case "#,##0", "#,##0.00"
                                oExcel.SetValue(cnt, i, str, MyExcel.ValueTypes.Numbers)
                        End Select

                End Select

            Next

            cnt += 1
        Next

        dt.Dispose()

        With oExcel
            .Document.AutoFitColumn(1, .TotalColumns)
            ' cnt is one past the last written row, so cnt - 1 is the last data row, or the header
            ' row when the query returns no records.
            .SetBorderAroundCells(cnt - 1, .TotalColumns, .StartRow, 1)
            .SetHeaderFooterOrientation(.Title, "Report.Show", SpreadsheetLight.SLPaperSizeValues.A3Paper, OrientationValues.Landscape)

            .Save()
            .CloseWorkBook()

            ' Runs after the workbook is saved and closed, and its PDFFileName is then stored
            ' under the "file" setting.
            .SaveAsImage(True)

            clsDL.SaveSetting("file", .PDFFileName)


        End With

    End Sub

End Class
