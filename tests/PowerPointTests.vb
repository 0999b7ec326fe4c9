Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports P = DocumentFormat.OpenXml.Presentation
Imports A = DocumentFormat.OpenXml.Drawing
Imports C = DocumentFormat.OpenXml.Drawing.Charts

Public Class PowerPointTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp folder named from a fresh GUID, so decks from repeated
    ''' or parallel runs never share files; Dispose deletes it with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "seldeto-ppt-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The existence check matters because Directory.Delete throws when the folder is missing,
        ' which happens for a test that never called MakeDeck.
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub

    ' A deck with one text box per slide (each paragraph one run); slide 1 can hold a bar chart.
    Private Function MakeDeck(name As String, withChart As Boolean, ParamArray slides As String()()) As String
        ' CreateDirectory does nothing if the folder already exists, so one test can build several
        ' decks.
        Directory.CreateDirectory(Folder)
        Dim file As String = Path.Combine(Folder, name)
        Using doc As PresentationDocument = PresentationDocument.Create(file, PresentationDocumentType.Presentation)
            Dim pp As PresentationPart = doc.AddPresentationPart()
            ' The slide size is in EMU at 914400 per inch: 9144000 by 6858000 is 10 by 7.5 inches,
            ' a landscape page, which is why the image test expects width greater than height.
            pp.Presentation = New P.Presentation(New P.SlideIdList(), New P.SlideSize() With {.Cx = 9144000, .Cy = 6858000}, New P.NotesSize() With {.Cx = 6858000, .Cy = 9144000})
            For i As Integer = 0 To slides.Length - 1
                ' The relationship id "rIdS" plus the index is used again for the SlideId entry at
                ' the end of the loop, and SlideTexts resolves slides through that id, so the two
                ' must match.
                Dim sp As SlidePart = pp.AddNewPart(Of SlidePart)("rIdS" & i)
                Dim body As New P.TextBody(New A.BodyProperties(), New A.ListStyle())
                For Each line As String In slides(i)
                    ' Putting each line in a single run keeps every placeholder inside one A.Text
                    ' element, so replacement never has to join text split across runs.
                    body.Append(New A.Paragraph(New A.Run(New A.RunProperties() With {.Language = "en-US"}, New A.Text(line))))
                Next
                ' The group shape has drawing id 1 and the text shape id 2, so the two ids on the
                ' slide differ.
                Dim tree As New P.ShapeTree(
                    New P.NonVisualGroupShapeProperties(New P.NonVisualDrawingProperties() With {.Id = 1UI, .Name = ""}, New P.NonVisualGroupShapeDrawingProperties(), New P.ApplicationNonVisualDrawingProperties()),
                    New P.GroupShapeProperties(New A.TransformGroup()),
                    New P.Shape(New P.NonVisualShapeProperties(New P.NonVisualDrawingProperties() With {.Id = 2UI, .Name = "Text"}, New P.NonVisualShapeDrawingProperties(), New P.ApplicationNonVisualDrawingProperties()),
                                New P.ShapeProperties(New A.Transform2D(New A.Offset() With {.X = 500000, .Y = 500000}, New A.Extents() With {.Cx = 8000000, .Cy = 2000000})), body))
                sp.Slide = New P.Slide(New P.CommonSlideData(tree))
                ' Only the first slide gets a chart part, and only when withChart is set.
                If i = 0 AndAlso withChart Then
                    ' No shape on the slide points at this chart part; the chart test reaches it
                    ' through the slide part's ChartParts collection.
                    Dim cp As ChartPart = sp.AddNewPart(Of ChartPart)("rIdC")
                    Dim bars As New C.BarChart(New C.BarDirection() With {.Val = C.BarDirectionValues.Column}, New C.BarGrouping() With {.Val = C.BarGroupingValues.Clustered})
                    ' Two empty bar series, indexes 0 and 1, are made; the chart test expects
                    ' exactly one bar series after ProcessChart, so it checks that the existing
                    ' ones are replaced.
                    For s As UInteger = 0 To 1
                        bars.Append(New C.BarChartSeries(New C.Index() With {.Val = s}, New C.Order() With {.Val = s}))
                    Next
                    bars.Append(New C.AxisId() With {.Val = 1UI}, New C.AxisId() With {.Val = 2UI})
                    ' A line chart series with index 2 shares the plot area and axis ids 1 and 2
                    ' with the bars; the chart test expects it to survive ProcessChart untouched.
                    cp.ChartSpace = New C.ChartSpace(New C.Chart(New C.PlotArea(New C.Layout(), bars,
                        New C.LineChart(New C.Grouping() With {.Val = C.GroupingValues.Standard}, New C.LineChartSeries(New C.Index() With {.Val = 2UI}, New C.Order() With {.Val = 2UI}), New C.AxisId() With {.Val = 1UI}, New C.AxisId() With {.Val = 2UI}))))
                End If
                ' Slide ids begin at 256, the lowest value the presentation schema allows, so the
                ' first slide is 256 and the second 257.
                pp.Presentation.SlideIdList.Append(New P.SlideId() With {.Id = CUInt(256 + i), .RelationshipId = "rIdS" & i})
            Next
        End Using
        Return file
    End Function

    ' The texts of each slide of a deck, in slide order.
    Private Shared Function SlideTexts(file As String) As List(Of String)
        ' The deck is opened read-only and walked in SlideIdList order, not part order, so index 0
        ' of the result is the first slide shown.
        Dim result As New List(Of String)
        Using doc As PresentationDocument = PresentationDocument.Open(file, False)
            For Each id As P.SlideId In doc.PresentationPart.Presentation.SlideIdList.Elements(Of P.SlideId)()
                Dim sp As SlidePart = CType(doc.PresentationPart.GetPartById(id.RelationshipId), SlidePart)
                ' All text elements of a slide are joined with "|"; for example a slide holding
                ' "Dear Anna", "Total 12.50" and "none" gives "Dear Anna|Total 12.50|none".
                result.Add(String.Join("|", sp.Slide.Descendants(Of A.Text)().Select(Function(t) t.Text)))
            Next
        End Using
        Return result
    End Function

    <Fact>
    Public Sub ProcessFillsThePlaceholdersOfSlide1()
        ' The deck spells the placeholders "{Name}" and "{amount}", while the fields below use
        ' other casing, to show matching ignores case.
        Dim ppt As New PowerPoint With {.FileName = MakeDeck("letter.pptx", False, {"Dear {Name}", "Total {amount}", "none"}, {"{Name} again"})}
        ppt.AddField("{name}", "Anna")
        ppt.AddField("{AMOUNT}", "12.50")
        ppt.Process()
        ' Case is ignored and the placeholder is replaced within its run; slide 2 is not touched.
        Assert.Equal({"Dear Anna|Total 12.50|none", "{Name} again"}, SlideTexts(ppt.FileName))
        ' Adding a key that is already present raises ArgumentException instead of replacing the
        ' value.
        Assert.Throws(Of ArgumentException)(Sub() ppt.AddField("{name}", "Bob"))
    End Sub

    <Fact>
    Public Sub ProcessChartPutsTheValuesInSlide1sBarChart()
        Dim ppt As New PowerPoint With {.FileName = MakeDeck("chart.pptx", True, {"Sales"}, {"Notes"})}
        ppt.AddChartValues("North", 3)
        ppt.AddChartValues("South", 5)
        ' The third value is fractional, so the test also checks that 7.5 is written with a
        ' period, not a culture-specific separator.
        ppt.AddChartValues("East", 7.5)
        ppt.ProcessChart("Region")
        Using doc As PresentationDocument = PresentationDocument.Open(ppt.FileName, False)
            Dim part As ChartPart = doc.PresentationPart.SlideParts.First().ChartParts.First()
            Dim space As C.ChartSpace = part.ChartSpace
            ' Single fails if the two original bar series remain, so the chart ends up with
            ' exactly one series named by ProcessChart's argument.
            Dim series As C.BarChartSeries = space.Descendants(Of C.BarChartSeries)().Single()
            Assert.Equal("Region", series.SeriesText.InnerText)
            Assert.Equal({"North", "South", "East"}, series.Descendants(Of C.StringPoint)().Select(Function(p) p.InnerText))
            Assert.Equal({"3", "5", "7.5"}, series.Elements(Of C.Values)().Single().Descendants(Of C.NumericPoint)().Select(Function(p) p.InnerText))
            Assert.Single(space.Descendants(Of C.LineChartSeries)())
            ' An empty validation result means the rewritten chart part still matches the Open XML
            ' schema.
            Assert.Empty(New DocumentFormat.OpenXml.Validation.OpenXmlValidator().Validate(part))
        End Using
        ' Slide 1 without a chart.
        Dim plain As New PowerPoint With {.FileName = MakeDeck("plain.pptx", False, {"Sales"})}
        ' A deck whose first slide has no chart part makes ProcessChart throw
        ' InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() plain.ProcessChart("Region"))
    End Sub

    <Fact>
    Public Sub SaveAsImageWritesThePdfAndAPngOfPage1()
        ' The deck is written into Folder, but the object below refers to it only through a "~/"
        ' path.
        MakeDeck("deck.pptx", False, {"First page"}, {"Second page"})
        ' "~/" is dropped: the deck, the PDF and the PNG are all in the current folder.
        Dim ppt As New PowerPoint With {.FileName = "~/deck.pptx"}
        Dim cwd As String = Environment.CurrentDirectory
        ' The working directory is process-wide, so it is switched to Folder just for the calls
        ' that resolve relative names and is restored in Finally even when an assertion fails.
        Environment.CurrentDirectory = Folder
        Dim png As String
        Try
            ' Without bSaveAsPDF the PDF must already be there.
            Assert.Throws(Of FileNotFoundException)(Function() ppt.SaveAsImage())
            png = ppt.SaveAsImage(True)
        Finally
            Environment.CurrentDirectory = cwd
        End Try
        ' The returned name is relative, "deck.png", so it is combined with Folder before the file
        ' is opened.
        Assert.Equal("deck.png", png)
        png = Path.Combine(Folder, png)
        Dim pdf As String = File.ReadAllText(Path.Combine(Folder, "deck.pdf"))
        Assert.StartsWith("%PDF", pdf)
        ' The pattern counts page objects but not the "/Pages" tree node, because "[^s]" rejects
        ' the trailing s; two slides should give 2 pages.
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(pdf, "/Type\s*/Page[^s]").Count)
        Using image As New System.Drawing.Bitmap(png)
            Assert.True(image.Width > image.Height)
        End Using
    End Sub

    <Fact>
    Public Sub PublishSlidesWritesOneDeckPerChosenSlide()
        ' With three slides, asking for slides 2 to 9 gives files for slides 2 and 3 only.
        Dim ppt As New PowerPoint With {.FileName = MakeDeck("talk.pptx", False, {"One"}, {"Two"}, {"Three"})}
        Dim outDir As String = Path.Combine(Folder, "library")
        Directory.CreateDirectory(outDir)
        ' An end past the last slide stops at the last one.
        ppt.PublishSlides(outDir, True, 2, 9)
        ' The output file names are not checked, so each file's single slide text is compared
        ' after sorting; ordinal order puts "Three" before "Two".
        Assert.Equal({"Three", "Two"}, Directory.GetFiles(outDir).Select(Function(f) SlideTexts(f).Single()).OrderBy(Function(t) t))
        ' A start below 1 starts at slide 1; the default end is the last slide.
        Directory.Delete(outDir, True)
        Directory.CreateDirectory(outDir)
        ' The folder is passed as a file URI, so PublishSlides accepts that form as well as a
        ' plain path.
        ppt.PublishSlides(New Uri(outDir).AbsoluteUri, True, 0)
        Assert.Equal({"One", "Three", "Two"}, Directory.GetFiles(outDir).Select(Function(f) SlideTexts(f).Single()).OrderBy(Function(t) t))
    End Sub
End Class

' Job X11: the exports of a workbook that MyExcel wrote.
Public Class ExcelExportTests
    Implements IDisposable

    ''' <summary>
    ''' A different prefix from the slide tests keeps the two classes' temporary folders apart.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "seldeto-xls-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub SaveAsImageWritesThePdfAndAPngOfPage1()
        Directory.CreateDirectory(Folder)
        Dim xl As New MyExcel
        xl.CreateWorkBook(Path.Combine(Folder, "sales.xlsx"))
        xl.SetCellValue(1, 1, "North")
        xl.Save()
        xl.SaveAsImage(True)
        ' The PDF name is the full workbook name with ".pdf" added, and the image name is the PDF
        ' name with ".png" added.
        Assert.Equal(Path.Combine(Folder, "sales.xlsx.pdf"), xl.PDFFileName)
        Assert.Equal(Path.Combine(Folder, "sales.xlsx.pdf.png"), xl.ImageFileName)
        Assert.StartsWith("%PDF", File.ReadAllText(xl.PDFFileName))
        Using image As New System.Drawing.Bitmap(xl.ImageFileName)
            ' A worksheet page prints in portrait, so the image is taller than it is wide, unlike
            ' the landscape slide image.
            Assert.True(image.Height > image.Width)
        End Using
        ' A workbook that cannot be opened gives no PDF and no exception; an old PDF is removed.
        File.WriteAllText(Path.Combine(Folder, "gone.xlsx.pdf"), "old")
        ' "gone.xlsx" was never created, so SaveAsPDF cannot open it; the test checks that the
        ' earlier "old" file is deleted and no exception escapes.
        xl.SaveAsPDF(Path.Combine(Folder, "gone.xlsx"))
        Assert.False(File.Exists(Path.Combine(Folder, "gone.xlsx.pdf")))
    End Sub

    ''' <summary>
    ''' This page is not a test on its own; it runs inside WebHost.Run, which supplies
    ''' HttpContext.Current and gives back the text the page writes to the response.
    ''' </summary>
    Public Shared Sub MhtmlPage()
        Dim xl As New MyExcel
        xl.CreateWorkBook("~/sales.xlsx")
        xl.SetCellValue(1, 1, "North")
        ' Adding a second sheet and writing "Elsewhere" into it lets the test check that only the
        ' first sheet goes into the archive.
        xl.AddWorkSheet("Other")
        xl.SetCellValue(1, 1, "Elsewhere")
        xl.Save()
        ' SaveAsMHTML returns the virtual path of the archive, and the test expects
        ' "~/sales.xlsx.1.mhtml", with the sheet number in the name.
        HttpContext.Current.Response.Write(xl.SaveAsMHTML())
    End Sub

    Public Shared Sub MissingMhtmlPage()
        ' OriginalFile points at a workbook that does not exist, so SaveAsMHTML fails.
        Dim xl As New MyExcel With {.OriginalFile = "~/missing.xlsx"}
        Try
            xl.SaveAsMHTML()
        Catch ex As Exception
            ' Only the exception's type name is written, so the test can compare exactly which
            ' type SaveAsMHTML throws.
            HttpContext.Current.Response.Write(ex.GetType().FullName)
        End Try
    End Sub

    <Fact>
    Public Sub SaveAsMHTMLWritesTheFirstSheetAsAWebArchive()
        Assert.Equal("~/sales.xlsx.1.mhtml", WebHost.Run(AddressOf MhtmlPage))
        Dim archive As String = File.ReadAllText(Path.Combine(WebHost.Folder, "sales.xlsx.1.mhtml"))
        ' The MIME boundary is read from the header's boundary="..." parameter so the archive can
        ' be split into its parts.
        Dim boundary As String = Text.RegularExpressions.Regex.Match(archive, "boundary=""([^""]+)""").Groups(1).Value
        ' Splitting on "--" plus the boundary leaves the headers at index 0, so index 1 is the
        ' first part, which must be the HTML.
        Dim htmlPart As String = archive.Split({"--" & boundary}, StringSplitOptions.None)(1)
        Assert.Contains("Content-Type: text/html", htmlPart)
        ' The part body starts after the first blank line; it is base64 UTF-8, and
        ' Convert.FromBase64String skips the surrounding line breaks.
        Dim html As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(htmlPart.Substring(htmlPart.IndexOf(vbCrLf & vbCrLf))))
        Assert.Contains("North", html)
        Assert.DoesNotContain("Elsewhere", html)
        ' Excel's COMException comes out as a plain Exception.
        Assert.Equal("System.Exception", WebHost.Run(AddressOf MissingMhtmlPage))
    End Sub
End Class
