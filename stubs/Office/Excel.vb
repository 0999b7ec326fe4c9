' Stand-in for Microsoft.Office.Interop.Excel: the members the library calls. Open keeps the
' workbook file, ExportAsFixedFormat writes a PDF through LibreOffice and Worksheet.SaveAs writes
' a web archive (the sheet as HTML from LibreOffice inside a MIME multipart file).
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml.Linq

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum

    Public Enum XlFixedFormatQuality
        xlQualityStandard = 0
        xlQualityMinimum = 1
    End Enum

    Public Enum XlFileFormat
        xlWebArchive = 45
    End Enum

    Public Class Application
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean = True
        Public ReadOnly Property Workbooks As New Workbooks(Me)
        Public Property ActiveWorkbook As Workbook

        ''' <summary>
        ''' Quit here only clears ActiveWorkbook and releases nothing else, unlike Excel, which
        ''' closes every open workbook and ends the application.
        ''' </summary>
        Public Sub Quit()
            ActiveWorkbook = Nothing
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly App As Application

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        ''' <summary>
        ''' Every argument but Filename is ignored here, so ReadOnly, Password and the rest have no
        ''' effect, unlike Excel, which honours them; the file is only checked to exist, not loaded.
        ''' </summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing,
                             Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing,
                             Optional Editable As Object = Nothing, Optional Notify As Object = Nothing, Optional Converter As Object = Nothing,
                             Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            App.ActiveWorkbook = New Workbook(App, LibreOffice.OpenFile(Filename))
            Return App.ActiveWorkbook
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Property Application As Application
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Worksheets As Sheets

        Friend Sub New(app As Application, file As String)
            Application = app
            FullName = file
            Worksheets = New Sheets(Me)
        End Sub

        ''' <summary>Writes the workbook as PDF; Filename missing gives the workbook's name with .pdf.</summary>
        Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Optional Filename As Object = Nothing, Optional Quality As Object = Nothing,
                                       Optional IncludeDocProperties As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing,
                                       Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional OpenAfterPublish As Object = Nothing,
                                       Optional FixedFormatExtClassPtr As Object = Nothing)
            ' Quality, IgnorePrintAreas, From, To and OpenAfterPublish are ignored, so the whole
            ' workbook is always exported, unlike Excel, which can limit the pages with From and
            ' To.
            Dim target As String = If(TypeOf Filename Is String, CStr(Filename), Path.ChangeExtension(FullName, ".pdf"))
            LibreOffice.ConvertToPdf(FullName, Path.GetFullPath(target))
        End Sub

        ''' <summary>
        ''' SaveChanges and Filename are ignored and nothing is ever saved, unlike Excel, which
        ''' saves the workbook when SaveChanges is True.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            If Application.ActiveWorkbook Is Me Then Application.ActiveWorkbook = Nothing
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly Owner As Workbook

        Friend Sub New(owner As Workbook)
            Me.Owner = owner
        End Sub

        Private Function Items() As List(Of Worksheet)
            Dim main As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
            Try
                Using zip As ZipArchive = ZipFile.OpenRead(Owner.FullName)
                    Using s As Stream = zip.GetEntry("xl/workbook.xml").Open()
                        Dim names = XDocument.Load(s).Root.Element(main + "sheets").Elements(main + "sheet").Select(Function(e) e.Attribute("name").Value).ToList()
                        Return names.Select(Function(n, i) New Worksheet(Owner, n, i + 1)).ToList()
                    End Using
                End Using
            Catch ex As InvalidDataException
                Throw New COMException("Excel cannot read " & Owner.FullName & ".")
            End Try
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items().Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items().GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly Owner As Workbook
        Public ReadOnly Property Name As String
        Public ReadOnly Property Index As Integer

        Friend Sub New(owner As Workbook, name As String, index As Integer)
            Me.Owner = owner
            Me.Name = name
            Me.Index = index
        End Sub

        ''' <summary>Writes this sheet as a web archive (.mht): LibreOffice's HTML of the
        ''' workbook cut down to this sheet, with its pictures, as MIME multipart/related.</summary>
        Public Sub SaveAs(Filename As String, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing,
                          Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing,
                          Optional CreateBackup As Object = Nothing, Optional AddToMru As Object = Nothing, Optional TextCodepage As Object = Nothing,
                          Optional TextVisualLayout As Object = Nothing, Optional Local As Object = Nothing)
            If Not TypeOf FileFormat Is XlFileFormat AndAlso Not TypeOf FileFormat Is Integer Then FileFormat = XlFileFormat.xlWebArchive
            ' Only the web archive format is written and this stub throws for any other, whereas
            ' Excel writes many file formats from SaveAs.
            If CInt(FileFormat) <> XlFileFormat.xlWebArchive Then Throw New NotImplementedException("Only xlWebArchive is written.")
            Dim target As String = Path.GetFullPath(Filename)
            If File.Exists(target) AndAlso Owner.Application.DisplayAlerts Then
                Throw New COMException("A file named " & Filename & " already exists in this location.")
            End If
            Dim outDir As String = LibreOffice.Convert(Owner.FullName, "html")
            Try
                Dim htmlFile As String = Path.Combine(outDir, Path.GetFileNameWithoutExtension(Owner.FullName) & ".html")
                Dim html As String = SheetOnly(File.ReadAllText(htmlFile))
                Dim boundary As String = "----=_NextPart_" & Guid.NewGuid().ToString("N")
                Dim sb As New StringBuilder()
                sb.Append("MIME-Version: 1.0" & vbCrLf)
                sb.Append("Content-Type: multipart/related; boundary=""" & boundary & """; type=""text/html""" & vbCrLf & vbCrLf)
                sb.Append("This document is a Single File Web Page, also known as a Web Archive file." & vbCrLf & vbCrLf)
                sb.Append("--" & boundary & vbCrLf)
                sb.Append("Content-Location: file:///" & Path.GetFileNameWithoutExtension(Filename) & ".htm" & vbCrLf)
                sb.Append("Content-Transfer-Encoding: base64" & vbCrLf)
                sb.Append("Content-Type: text/html; charset=""utf-8""" & vbCrLf & vbCrLf)
                sb.Append(Base64Lines(Encoding.UTF8.GetBytes(html)))
                For Each extra As String In Directory.GetFiles(outDir)
                    If extra = htmlFile OrElse Not html.Contains(Path.GetFileName(extra)) Then Continue For
                    sb.Append(vbCrLf & "--" & boundary & vbCrLf)
                    sb.Append("Content-Location: " & Path.GetFileName(extra) & vbCrLf)
                    sb.Append("Content-Transfer-Encoding: base64" & vbCrLf)
                    sb.Append("Content-Type: " & If(extra.EndsWith(".png"), "image/png", If(extra.EndsWith(".jpg"), "image/jpeg", "application/octet-stream")) & vbCrLf & vbCrLf)
                    sb.Append(Base64Lines(File.ReadAllBytes(extra)))
                Next
                sb.Append(vbCrLf & "--" & boundary & "--" & vbCrLf)
                File.WriteAllText(target, sb.ToString(), New UTF8Encoding(False))
            Finally
                Directory.Delete(Path.GetDirectoryName(outDir), True)
            End Try
        End Sub

        ' With more than one sheet LibreOffice writes an overview of links and then every sheet,
        ' each from an anchor "tableN" and separated by a comment line of stars; keep this sheet's part.
        Private Function SheetOnly(html As String) As String
            Dim bodyStart As Integer = html.IndexOf(">", html.IndexOf("<body")) + 1
            Dim bodyEnd As Integer = html.LastIndexOf("</body>")
            Dim parts() As String = html.Substring(bodyStart, bodyEnd - bodyStart).Split(New String() {"<!-- *****"}, StringSplitOptions.None)
            Dim anchor As Integer = If(parts.Length < Index, -1, parts(Index - 1).IndexOf("<A NAME=""table", StringComparison.OrdinalIgnoreCase))
            If anchor < 0 Then Return html
            Return html.Substring(0, bodyStart) & vbLf & parts(Index - 1).Substring(anchor) & html.Substring(bodyEnd)
        End Function

        Private Shared Function Base64Lines(data As Byte()) As String
            Return System.Convert.ToBase64String(data, Base64FormattingOptions.InsertLineBreaks) & vbCrLf
        End Function
    End Class
End Namespace
