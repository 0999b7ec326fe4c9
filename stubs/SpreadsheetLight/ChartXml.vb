' Part of the SpreadsheetLight stand-in: what EPPlus 4.5 has no members for or writes wrongly (hidden title,
' the grouping of two 100% stacked types, rotated axis text, data labels of each series, colours of series
' and of single data points) is written into the chart's XML directly.
Imports System.Xml
Imports OfficeOpenXml.Drawing.Chart
Imports SpreadsheetLight.Charts
Imports DataLabelPositionValues = DocumentFormat.OpenXml.Drawing.Charts.DataLabelPositionValues

Namespace SpreadsheetLight

    Friend Module ChartXml
        Private Const C As String = "http://schemas.openxmlformats.org/drawingml/2006/chart"
        Private Const A As String = "http://schemas.openxmlformats.org/drawingml/2006/main"

        Friend Sub Write(ch As ExcelChart, chart As SLChart)
            Dim x = ch.ChartXml
            Dim ns As New XmlNamespaceManager(x.NameTable)
            ns.AddNamespace("c", C)
            ns.AddNamespace("a", A)

            ' EPPlus writes these where the schema does not allow them.
            Dim rc = x.SelectSingleNode("/c:chartSpace/c:roundedCorners", ns)
            If rc IsNot Nothing Then
                rc.ParentNode.InsertBefore(rc, x.SelectSingleNode("/c:chartSpace/c:clrMapOvr|/c:chartSpace/c:pivotSource|/c:chartSpace/c:protection|/c:chartSpace/c:chart", ns))
            End If
            For Each vc As XmlNode In x.SelectNodes("//c:surfaceChart/c:varyColors|//c:surface3DChart/c:varyColors|//c:line3DChart/c:smooth", ns)
                vc.ParentNode.RemoveChild(vc)
            Next

            ' A 3-D chart whose series stand one behind the other needs the depth (series) axis.
            Dim group = DirectCast(x.SelectSingleNode("//c:plotArea/c:line3DChart|//c:plotArea/c:bar3DChart|//c:plotArea/c:area3DChart", ns), XmlElement)
            If group IsNot Nothing Then
                Dim grouping = DirectCast(group.SelectSingleNode("c:grouping", ns), XmlElement)
                If chart.ChartType = eChartType.Column3D Then grouping.SetAttribute("val", "standard")
                ' EPPlus writes these two 100% stacked types as "standard" and without a grouping.
                If chart.ChartType = eChartType.CylinderColStacked100 OrElse chart.ChartType = eChartType.AreaStacked1003D Then
                    If grouping Is Nothing Then grouping = DirectCast(group.PrependChild(x.CreateElement("c", "grouping", C)), XmlElement)
                    grouping.SetAttribute("val", "percentStacked")
                End If
                Dim ids = group.SelectNodes("c:axId", ns)
                If ids.Count = 2 AndAlso (grouping Is Nothing OrElse grouping.GetAttribute("val") = "standard") Then
                    Dim newId = (CLng(DirectCast(ids(1), XmlElement).GetAttribute("val")) + 1).ToString()
                    Dim axId = x.CreateElement("c", "axId", C)
                    axId.SetAttribute("val", newId)
                    group.InsertAfter(axId, ids(1))
                    Dim serAx = x.CreateElement("c", "serAx", C)
                    Value(serAx, "axId", newId)
                    Dim scaling = x.CreateElement("c", "scaling", C)
                    Value(scaling, "orientation", "minMax")
                    serAx.AppendChild(scaling)
                    Value(serAx, "delete", 0)
                    Value(serAx, "axPos", "b")
                    Value(serAx, "majorTickMark", "out")
                    Value(serAx, "minorTickMark", "none")
                    Value(serAx, "tickLblPos", "nextTo")
                    Value(serAx, "crossAx", DirectCast(ids(1), XmlElement).GetAttribute("val"))
                    Value(serAx, "crosses", "autoZero")
                    Dim lastAxis = x.SelectNodes("//c:plotArea/c:catAx|//c:plotArea/c:valAx|//c:plotArea/c:dateAx", ns)
                    group.ParentNode.InsertAfter(serAx, lastAxis(lastAxis.Count - 1))
                End If
            End If

            If Not chart.TitleShown Then
                Dim chartNode = x.SelectSingleNode("/c:chartSpace/c:chart", ns)
                Dim t = chartNode.SelectSingleNode("c:title", ns)
                If t IsNot Nothing Then chartNode.RemoveChild(t)
                Dim atd = DirectCast(chartNode.SelectSingleNode("c:autoTitleDeleted", ns), XmlElement)
                If atd Is Nothing Then
                    atd = x.CreateElement("c", "autoTitleDeleted", C)
                    chartNode.PrependChild(atd)
                End If
                atd.SetAttribute("val", "1")
            End If

            Dim axes = x.SelectNodes("//c:plotArea/c:catAx|//c:plotArea/c:valAx|//c:plotArea/c:dateAx", ns)
            Dim rotated() As Boolean = {chart.PrimaryTextAxis.Rotated, chart.PrimaryValueAxis.Rotated}
            For k As Integer = 0 To Math.Min(1, axes.Count - 1)
                If Not rotated(k) Then Continue For
                Dim bodyPr = DirectCast(axes(k).SelectSingleNode("c:txPr/a:bodyPr", ns), XmlElement)
                If bodyPr IsNot Nothing Then bodyPr.SetAttribute("rot", "-5400000") : bodyPr.SetAttribute("vert", "horz")
            Next

            ' Each series gets its colour written out (readers without the workbook theme draw
            ' nothing otherwise): lines for line, scatter and radar series, fills for the rest.
            Dim series = x.SelectNodes("//c:plotArea/*/c:ser", ns)
            Dim lines = x.SelectSingleNode("//c:plotArea/c:lineChart|//c:plotArea/c:scatterChart|//c:plotArea/c:radarChart", ns) IsNot Nothing
            For k As Integer = 1 To series.Count
                Dim ser = series(k - 1)
                If ser.SelectSingleNode("c:spPr", ns) Is Nothing Then
                    Dim f As New SpreadsheetLight.Drawing.SLFill
                    f.SetSolidFill(Palette(k - 1), 0)
                    Dim spPr = SolidFill(x, f)
                    If lines Then
                        Dim ln = x.CreateElement("a", "ln", A)
                        ln.SetAttribute("w", "28575")
                        ln.AppendChild(spPr.FirstChild)
                        spPr.AppendChild(ln)
                    End If
                    ser.InsertAfter(spPr, If(ser.SelectSingleNode("c:tx", ns), ser.SelectSingleNode("c:order", ns)))
                End If
            Next

            ' Surface series take neither data labels nor point colours.
            If x.SelectSingleNode("//c:surfaceChart|//c:surface3DChart", ns) IsNot Nothing Then Exit Sub
            ' Pie slices each take their own colour, as the chart's varied colours would give them.
            Dim pie = x.SelectSingleNode("//c:plotArea/c:pieChart|//c:plotArea/c:pie3DChart|//c:plotArea/c:ofPieChart|//c:plotArea/c:doughnutChart", ns) IsNot Nothing
            Dim points = If(chart.RowsAreSeries, chart.Col2 - chart.Col1, chart.Row2 - chart.Row1)
            For k As Integer = 1 To series.Count
                Dim ser = series(k - 1)
                Dim fills As New SortedDictionary(Of Integer, SpreadsheetLight.Drawing.SLFill)
                If pie Then
                    For i As Integer = 1 To points
                        fills(i) = New SpreadsheetLight.Drawing.SLFill
                        fills(i).SetSolidFill(Palette(i - 1), 0)
                    Next
                End If
                For Each kv In chart.PointFills.Where(Function(p) p.Key.Item1 = k)
                    fills(kv.Key.Item2) = kv.Value
                Next
                For Each kv In fills
                    Dim dPt = x.CreateElement("c", "dPt", C)
                    Value(dPt, "idx", kv.Key - 1)
                    dPt.AppendChild(SolidFill(x, kv.Value))
                    InsertBeforeData(ser, dPt, ns)
                Next
                Dim opt As SLGroupDataLabelOptions = Nothing
                If chart.DataLabels.TryGetValue(k, opt) Then
                    Dim dl = x.CreateElement("c", "dLbls", C)
                    If opt.HasPosition AndAlso TakesLabelPosition(ch.ChartType) Then
                        Value(dl, "dLblPos", PositionToken(opt.Position))
                    End If
                    ' This stub always writes legend keys and bubble sizes as off, because its
                    ' label options have no switch for them. SpreadsheetLight's data label options
                    ' carry ShowLegendKey and ShowBubbleSize settings.
                    Value(dl, "showLegendKey", 0)
                    Value(dl, "showVal", If(opt.ShowValue, 1, 0))
                    Value(dl, "showCatName", If(opt.ShowCategoryName, 1, 0))
                    Value(dl, "showSerName", If(opt.ShowSeriesName, 1, 0))
                    Value(dl, "showPercent", If(opt.ShowPercentage, 1, 0))
                    Value(dl, "showBubbleSize", 0)
                    Dim old = ser.SelectSingleNode("c:dLbls", ns)
                    If old IsNot Nothing Then ser.RemoveChild(old)
                    InsertBeforeData(ser, dl, ns)
                End If
            Next
        End Sub

        Private Function Palette(i As Integer) As System.Drawing.Color
            Dim colours() As String = {"#4F81BD", "#C0504D", "#9BBB59", "#8064A2", "#4BACC6", "#F79646"}
            Return System.Drawing.ColorTranslator.FromHtml(colours(i Mod colours.Length))
        End Function

        Private Sub Value(parent As XmlElement, name As String, v As Object)
            Dim e = parent.OwnerDocument.CreateElement("c", name, C)
            e.SetAttribute("val", Convert.ToString(v))
            parent.AppendChild(e)
        End Sub

        Private Function SolidFill(x As XmlDocument, f As SpreadsheetLight.Drawing.SLFill) As XmlElement
            Dim spPr = x.CreateElement("c", "spPr", C)
            Dim fill = x.CreateElement("a", "solidFill", A)
            Dim clr = x.CreateElement("a", "srgbClr", A)
            clr.SetAttribute("val", (f.Color.ToArgb() And &HFFFFFF).ToString("X6"))
            If f.Transparency > 0 Then
                Dim alpha = x.CreateElement("a", "alpha", A)
                alpha.SetAttribute("val", CInt((100 - f.Transparency) * 1000).ToString())
                clr.AppendChild(alpha)
            End If
            fill.AppendChild(clr)
            spPr.AppendChild(fill)
            Return spPr
        End Function

        ' Point colours and labels go before the series' trend lines, error bars and data, in that order.
        Private Sub InsertBeforeData(ser As XmlNode, e As XmlElement, ns As XmlNamespaceManager)
            Dim before = ser.SelectSingleNode("c:dLbls|c:trendline|c:errBars|c:cat|c:val|c:xVal|c:yVal", ns)
            If e.LocalName = "dLbls" Then before = ser.SelectSingleNode("c:trendline|c:errBars|c:cat|c:val|c:xVal|c:yVal", ns)
            If before Is Nothing Then ser.AppendChild(e) Else ser.InsertBefore(e, before)
        End Sub

        Private Function TakesLabelPosition(t As eChartType) As Boolean
            Select Case t
                Case eChartType.ColumnClustered, eChartType.BarClustered, eChartType.Line, eChartType.LineMarkers,
                     eChartType.XYScatterSmooth, eChartType.Pie, eChartType.Bubble
                    Return True
            End Select
            Return False
        End Function

        Private Function PositionToken(p As DataLabelPositionValues) As String
            Select Case p
                Case DataLabelPositionValues.BestFit : Return "bestFit"
                Case DataLabelPositionValues.Bottom : Return "b"
                Case DataLabelPositionValues.InsideBase : Return "inBase"
                Case DataLabelPositionValues.InsideEnd : Return "inEnd"
                Case DataLabelPositionValues.Left : Return "l"
                Case DataLabelPositionValues.OutsideEnd : Return "outEnd"
                Case DataLabelPositionValues.Right : Return "r"
                Case DataLabelPositionValues.Top : Return "t"
            End Select
            Return "ctr"
        End Function
    End Module

End Namespace
