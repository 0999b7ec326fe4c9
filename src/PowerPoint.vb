' Fills in a PowerPoint file on disk and then exports it. The Open XML SDK is used to rewrite text
' placeholders on the first slide and the first bar chart, and PowerPoint automation is used to
' save the file as PDF or publish a range of slides. Ghostscript renders the PDF's first page to
' PNG. Callers set FileName and queue values with AddField and AddChartValues before calling
' Process or ProcessChart. The exports read whatever is on disk, so they must come after those
' edits. SaveAsImage needs the PDF that SaveAsPDF writes.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Presentation
Imports DocumentFormat.OpenXml
Imports Drawing = DocumentFormat.OpenXml.Drawing
Imports Cyotek.GhostScript.PdfConversion
Imports System.Drawing
Imports DocumentFormat.OpenXml.Drawing
Imports Microsoft.Office.Core

Public Class PowerPoint

    ''' <summary>
    ''' Maps each placeholder text to its replacement and is used by Process in insertion order;
    ''' adding the same key twice throws.
    ''' </summary>
    Private MyFields As New Dictionary(Of String, String)
    ''' <summary>
    ''' Maps category names to bar values for ProcessChart; a repeated category name throws on Add.
    ''' </summary>
    Dim MyChart As New Dictionary(Of String, Double)
    ''' <summary>
    ''' The automation methods strip "~/" from this path, but Process and ProcessChart open it
    ''' exactly as given.
    ''' </summary>
    Public Property FileName As String = ""

    Public Sub AddChartValues(ColumnA As String, ColumnB As Double)
        MyChart.Add(ColumnA, ColumnB)
    End Sub


    Public Sub AddField(FieldName As String, FieldValue As String)
        MyFields.Add(FieldName, FieldValue)
    End Sub

    ''' <summary>
    ''' Writes a PDF next to the presentation by opening it in a hidden PowerPoint instance and
    ''' saving it in PDF format.
    ''' </summary>
    Public Sub SaveAsPDF()

        Dim PowerPoint1 As Microsoft.Office.Interop.PowerPoint.Application
        PowerPoint1 = New Microsoft.Office.Interop.PowerPoint.Application
        Try
            PowerPoint1.Visible = MsoTriState.msoFalse
        Catch ex As Exception
        End Try
        Try
            ' The flags open the file writable, as the named file rather than untitled, and with a
            ' window.
            PowerPoint1.Presentations.Open(FileName.Replace("~/", ""), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
            ' For example, "~/out/report.pptx" is saved as "out/report.pdf".
            PowerPoint1.ActivePresentation.SaveAs(FileName.Replace("~/", "").Replace(".pptx", ".pdf"), Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsPDF, MsoTriState.msoTriStateMixed)

        Finally
            ' Quitting in Finally closes PowerPoint even when opening or saving throws.
            PowerPoint1.Quit()
        End Try
        While (PowerPoint1 IsNot Nothing)
            PowerPoint1 = Nothing
        End While
        ' Two collect-and-wait rounds let the finalizers of the COM wrappers run, so the
        ' PowerPoint process can end.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub

    ''' <summary>
    ''' Returns the path of a PNG of the first PDF page. Without bSaveAsPDF, the PDF from an earlier
    ''' SaveAsPDF must already exist.
    ''' </summary>
    Public Function SaveAsImage(Optional bSaveAsPDF As Boolean = False) As String
        If bSaveAsPDF Then
            SaveAsPDF()
        End If
        Dim PageToConvert As Integer = 1


        Dim PDFfile As String = ""
        Dim ImageNaam As String = ""
        ' For example, "~/out/report.pptx" gives "out/report.pdf" and then "out/report.png".
        PDFfile = FileName.Replace("~/", "").Replace(".pptx", ".pdf")
        ImageNaam = PDFfile.Replace(".pdf", ".png")
        Dim PdfDocument As Pdf2Image = New Pdf2Image(PDFfile)
        ' Pages here are counted from 1, so this is the first page.
        Dim Pg1 As Bitmap = PdfDocument.GetImage(PageToConvert)
        Pg1.Save(ImageNaam)
        Pg1.Dispose()
        Return ImageNaam
    End Function

    ''' <summary>
    ''' Publishes the slides from startSlide to endSlide, inclusive, to libraryUrl. An endSlide
    ''' below 1 means the last slide.
    ''' </summary>
    Public Sub PublishSlides(libraryUrl As String, Optional OverWrite As Boolean = True, Optional startSlide As Integer = 1, Optional endSlide As Integer = -1)

        Dim PowerPoint1 As Microsoft.Office.Interop.PowerPoint.Application
        PowerPoint1 = New Microsoft.Office.Interop.PowerPoint.Application
        Try
            PowerPoint1.Visible = MsoTriState.msoFalse
        Catch ex As Exception
        End Try
        Try
            PowerPoint1.Presentations.Open(FileName.Replace("~/", ""), MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)

            ' Clamping happens after opening, because it needs the real slide count.
            If (endSlide < 1) Then
                endSlide = PowerPoint1.ActivePresentation.Slides.Count
            End If

            If (startSlide < 1) Then
                startSlide = 1
            End If

            If (endSlide > PowerPoint1.ActivePresentation.Slides.Count) Then
                endSlide = PowerPoint1.ActivePresentation.Slides.Count
            End If

            ' The bound is the last index, so the array holds endSlide - startSlide + 1 items.
            ' Slides 2 to 4 give a bound of 2 and the items {2, 3, 4}.
            Dim SlideArray(endSlide - startSlide) As Integer

            Dim Qt As Integer = 0
            For i As Integer = startSlide To endSlide
                SlideArray(Qt) = i
                Qt = Qt + 1
            Next

            Dim sr As Microsoft.Office.Interop.PowerPoint.SlideRange = Nothing
            ' Range takes an array of slide numbers and selects exactly those slides.
            sr = PowerPoint1.ActivePresentation.Slides.Range(SlideArray)
            sr.PublishSlides(libraryUrl, OverWrite, False)

        Finally
            ' Quit PowerPoint and release the COM object.
            PowerPoint1.Quit()
        End Try
        While (PowerPoint1 IsNot Nothing)
            PowerPoint1 = Nothing
        End While

    End Sub

    ''' <summary>
    ''' Replaces the data of the first chart on the first slide with MyChart, as one series titled
    ''' strCategory.
    ''' </summary>
    Public Sub ProcessChart(strCategory As String)

        Using presentationDocument As PresentationDocument = PresentationDocument.Open(FileName, True)

            If presentationDocument Is Nothing Then
                Throw New ArgumentNullException("Error opening presentation")
            End If

            Dim presentationPart As PresentationPart = presentationDocument.PresentationPart
            Dim slideParts As IEnumerable(Of SlidePart) = presentationPart.SlideParts
            Dim slidePart As SlidePart = slideParts.First
            ' First throws when the slide has no chart part, so the first slide must contain a
            ' chart.
            Dim chartpart As ChartPart = slidePart.ChartParts.First
            If chartpart Is Nothing Then
                Throw New ArgumentNullException("Error opening chart")
            End If

            ReplaceValuesInChartInSlide(chartpart, Me.MyChart, strCategory)

            presentationDocument.PresentationPart.Presentation.Save()
            presentationDocument.Close()

        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the bar chart's data as inline literals rather than cell references, so the chart
    ''' shows these values without reading its embedded workbook.
    ''' </summary>
    Private Sub ReplaceValuesInChartInSlide(chartPart As ChartPart, data As Dictionary(Of String, Double), CategoryTitle As String)
        Dim chartSpace As DocumentFormat.OpenXml.Drawing.Charts.ChartSpace = chartPart.ChartSpace
        Dim seriesProcessed As New List(Of Integer)()

        ' The chart must contain a bar chart; FirstOrDefault gives Nothing otherwise, and the next
        ' call fails.
        Dim barchart As Drawing.Charts.BarChart = chartSpace.Descendants(Of Drawing.Charts.BarChart)().FirstOrDefault
        ' Only the first bar chart in the chart is touched, and every one of its series is
        ' replaced.
        barchart.RemoveAllChildren(Of Drawing.Charts.BarChartSeries)()
        ' One series titled CategoryTitle holds the names and numbers given to AddChartValues.
        Dim names As New Drawing.Charts.StringLiteral(New Drawing.Charts.PointCount With {.Val = CUInt(data.Count)})
        Dim numbers As New Drawing.Charts.NumberLiteral(New Drawing.Charts.PointCount With {.Val = CUInt(data.Count)})
        For Each item As KeyValuePair(Of String, Double) In data
            ' seriesProcessed.Count is the number of items already added, so points are indexed 0,
            ' 1, 2 in dictionary order. For {"Q1": 10.5, "Q2": 7}, point 0 is "Q1"/"10.5" and
            ' point 1 is "Q2"/"7".
            names.Append(New Drawing.Charts.StringPoint(New Drawing.Charts.NumericValue(item.Key)) With {.Index = CUInt(seriesProcessed.Count)})
            ' The invariant culture keeps the decimal point as "." whatever the machine's locale.
            numbers.Append(New Drawing.Charts.NumericPoint(New Drawing.Charts.NumericValue(item.Value.ToString(Globalization.CultureInfo.InvariantCulture))) With {.Index = CUInt(seriesProcessed.Count)})
            seriesProcessed.Add(seriesProcessed.Count)
        Next
        ' Index and Order 0 make this the only and first series. Its title is the literal
        ' CategoryTitle text.
        barchart.AddChild(New Drawing.Charts.BarChartSeries(New Drawing.Charts.Index With {.Val = 0UI}, New Drawing.Charts.Order With {.Val = 0UI},
            New Drawing.Charts.SeriesText(New Drawing.Charts.NumericValue(CategoryTitle)), New Drawing.Charts.CategoryAxisData(names), New Drawing.Charts.Values(numbers)))

        ' The chart part has its own XML, so it is saved separately from the presentation.
        chartSpace.Save()

    End Sub

    ''' <summary>
    ''' Replaces every queued field on the first slide only, since SlideNummer stays 0.
    ''' </summary>
    Public Sub Process()

        'Slide ophalen en velden aanpassen
        Dim SlideNummer As Integer = 0

        Using presentationDocument As PresentationDocument = PresentationDocument.Open(FileName, True)
            If presentationDocument Is Nothing Then
                Throw New ArgumentNullException("Error opening presentation")
            End If

            ' Validate the presentationPart and presentation
            Dim presentationPart As PresentationPart = presentationDocument.PresentationPart

            If presentationPart IsNot Nothing AndAlso presentationPart.Presentation IsNot Nothing Then
                Dim presentation As DocumentFormat.OpenXml.Presentation.Presentation = presentationPart.Presentation
                ' Validate the slideIdList
                If presentation.SlideIdList IsNot Nothing Then
                    Dim slideIds As OpenXmlElementList = presentation.SlideIdList.ChildElements

                    ' Make sure the index is zero based and within range of elements
                    ' then locate the relationship from the slide to presentation
                    If SlideNummer < slideIds.Count Then
                        ' Slides are reached through the presentation's ordered slide id list.
                        ' Each id's relationship id names the slide part.
                        Dim relId As String = (TryCast(slideIds(SlideNummer), DocumentFormat.OpenXml.Presentation.SlideId)).RelationshipId
                        Dim slidePart As SlidePart = CType(presentationPart.GetPartById(relId), SlidePart)
                        ' Call the UpdatePlaceHolder method for each field.
                        For Each field As KeyValuePair(Of String, String) In Me.MyFields
                            Me.UpdatePlaceHolder(slidePart, field.Key, field.Value)
                        Next
                    End If
                End If
            End If
            presentationPart.Presentation.Save()
        End Using

    End Sub

    ''' <summary>
    ''' Replaces a whole text run only when its text equals the lowercased placeholder. The
    ''' comparison is case-sensitive, so the run must already be lowercase.
    ''' </summary>
    Private Sub UpdatePlaceHolderStrict(slidePart As SlidePart, placeholder As String, value As String)
        Dim placeholders() As Drawing.Text = slidePart.Slide.Descendants(Of Drawing.Text)().Where(Function(t) (t.Text.Equals(placeholder.ToLower))).ToArray()
        For Each ph As Drawing.Text In placeholders

            ph.Text = value
        Next
    End Sub

    ''' <summary>
    ''' A placeholder is found only if it lies inside a single text run. One split across formatting
    ''' runs is not matched.
    ''' </summary>
    Private Sub UpdatePlaceHolder(slidePart As SlidePart, placeHolder As String, Value As String)
        If slidePart Is Nothing Then
            Throw New ArgumentNullException("slidePart error")
        End If
        Dim iPos As Integer = 0
        If (slidePart.Slide IsNot Nothing) Then
            For Each paragraph As Drawing.Paragraph In slidePart.Slide.Descendants(Of Drawing.Paragraph)()
                For Each text As Drawing.Text In paragraph.Descendants(Of Drawing.Text)()
                    ' The match ignores case, and a hit replaces the placeholder within the text
                    ' run. Only the first matching run in each paragraph is changed.
                    iPos = InStr(1, text.Text.ToLower, placeHolder.ToLower)
                    If iPos > 0 Then
                        ' Every occurrence in the run is replaced, ignoring case. For example, a
                        ' run "Dear {NAME}," with placeholder "{name}" and value "Ann" becomes
                        ' "Dear Ann,".
                        text.Text = Replace(text.Text, placeHolder, Value, 1, -1, CompareMethod.Text)
                        Exit For
                    End If
                Next
            Next
        End If

    End Sub

End Class
