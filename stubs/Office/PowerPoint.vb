' Stand-in for Microsoft.Office.Interop.PowerPoint: the members the library calls. Open keeps the
' file, SaveAs writes a PDF through LibreOffice, Slides reads the .pptx package and PublishSlides
' writes one presentation per slide into a folder.
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint
    Public Enum PpSaveAsFileType
        ppSaveAsPDF = 32
    End Enum

    Public Class Application
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public ReadOnly Property Presentations As New Presentations(Me)
        Public Property ActivePresentation As Presentation

        ''' <summary>
        ''' Quit only clears ActivePresentation, unlike PowerPoint, which closes its presentations
        ''' and ends the application.
        ''' </summary>
        Public Sub Quit()
            ActivePresentation = Nothing
        End Sub
    End Class

    Public Class Presentations
        Private ReadOnly App As Application

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        ''' <summary>
        ''' ReadOnly, Untitled and WithWindow are ignored here, unlike PowerPoint; the file is only
        ''' checked to exist, not loaded.
        ''' </summary>
        Public Function Open(FileName As String, Optional [ReadOnly] As MsoTriState = MsoTriState.msoFalse,
                             Optional Untitled As MsoTriState = MsoTriState.msoFalse,
                             Optional WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            App.ActivePresentation = New Presentation(LibreOffice.OpenFile(FileName))
            Return App.ActivePresentation
        End Function
    End Class

    Public Class Presentation
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Slides As Slides

        Friend Sub New(file As String)
            FullName = file
            Slides = New Slides(Me)
        End Sub

        ''' <summary>
        ''' FileFormat and EmbedTrueTypeFonts are ignored and a PDF is always written, unlike
        ''' PowerPoint, which defaults FileFormat to ppSaveAsDefault and saves in whatever format is
        ''' given.
        ''' </summary>
        Public Sub SaveAs(FileName As String, Optional FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsPDF,
                          Optional EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            LibreOffice.ConvertToPdf(FullName, Path.GetFullPath(FileName))
        End Sub
    End Class

    Public Class Slides
        Private ReadOnly Owner As Presentation

        Friend Sub New(owner As Presentation)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Package.SlideIds(Owner.FullName).Count
            End Get
        End Property

        ''' <summary>Index: one slide number or an array of them (1-based).</summary>
        Public Function Range(Optional Index As Object = Nothing) As SlideRange
            Dim numbers As New List(Of Integer)
            If Index Is Nothing Then
                numbers.AddRange(Enumerable.Range(1, Count))
            ElseIf TypeOf Index Is IEnumerable AndAlso Not TypeOf Index Is String Then
                For Each n As Object In CType(Index, IEnumerable)
                    numbers.Add(CInt(n))
                Next
            Else
                numbers.Add(CInt(Index))
            End If
            Dim total As Integer = Count
            For Each n As Integer In numbers
                If n < 1 OrElse n > total Then Throw New COMException("Slides.Range : Integer out of range. " & n & " is not in the valid range of 1 to " & total & ".")
            Next
            Return New SlideRange(Owner, numbers)
        End Function
    End Class

    Public Class SlideRange
        Private ReadOnly Owner As Presentation
        Private ReadOnly Numbers As List(Of Integer)

        Friend Sub New(owner As Presentation, numbers As List(Of Integer))
            Me.Owner = owner
            Me.Numbers = numbers
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Numbers.Count
            End Get
        End Property

        ''' <summary>Writes each slide of the range as its own presentation, named
        ''' name_slideid.pptx (name_number_slideid.pptx with UseSlideOrder), into the folder that
        ''' SlideLibraryUrl names (a path or a file:// URL). Existing files stay unless Overwrite.</summary>
        Public Sub PublishSlides(SlideLibraryUrl As String, Optional Overwrite As Boolean = False, Optional UseSlideOrder As Boolean = False)
            Dim folder As String = SlideLibraryUrl
            Dim url As Uri = Nothing
            If Uri.TryCreate(SlideLibraryUrl, UriKind.Absolute, url) AndAlso url.IsFile Then folder = url.LocalPath
            If Not Directory.Exists(folder) Then Throw New COMException("The slide library " & SlideLibraryUrl & " cannot be found.")
            Dim ids As List(Of String) = Package.SlideIds(Owner.FullName)
            For Each n As Integer In Numbers
                Dim target As String = Path.Combine(folder, Path.GetFileNameWithoutExtension(Owner.FullName) & "_" &
                                                    If(UseSlideOrder, n & "_", "") & ids(n - 1) & ".pptx")
                If File.Exists(target) AndAlso Not Overwrite Then Continue For
                File.Copy(Owner.FullName, target, True)
                Package.KeepOnlySlide(target, n)
            Next
        End Sub
    End Class

    ''' <summary>Reads and trims the .pptx package directly.</summary>
    Friend Module Package
        ReadOnly P As XNamespace = "http://schemas.openxmlformats.org/presentationml/2006/main"
        ReadOnly R As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        ReadOnly PR As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
        ReadOnly CT As XNamespace = "http://schemas.openxmlformats.org/package/2006/content-types"

        Function SlideIds(file As String) As List(Of String)
            Try
                Using zip As ZipArchive = ZipFile.OpenRead(file)
                    Dim doc As XDocument = Load(zip, "ppt/presentation.xml")
                    Return doc.Root.Elements(P + "sldIdLst").Elements(P + "sldId").Select(Function(e) e.Attribute("id").Value).ToList()
                End Using
            Catch ex As InvalidDataException
                Throw New COMException("PowerPoint can't read " & file & ".")
            End Try
        End Function

        Sub KeepOnlySlide(file As String, number As Integer)
            Using zip As ZipArchive = ZipFile.Open(file, ZipArchiveMode.Update)
                Dim pres As XDocument = Load(zip, "ppt/presentation.xml")
                Dim rels As XDocument = Load(zip, "ppt/_rels/presentation.xml.rels")
                Dim types As XDocument = Load(zip, "[Content_Types].xml")
                Dim slides = pres.Root.Element(P + "sldIdLst").Elements(P + "sldId").ToList()
                For i As Integer = 0 To slides.Count - 1
                    If i = number - 1 Then Continue For
                    Dim id As String = slides(i).Attribute("id").Value
                    Dim relId As String = slides(i).Attribute(R + "id").Value
                    Dim rel As XElement = rels.Root.Elements(PR + "Relationship").First(Function(e) e.Attribute("Id").Value = relId)
                    Dim part As String = "ppt/" & rel.Attribute("Target").Value.TrimStart("/"c).Replace("ppt/", "")
                    rel.Remove()
                    ' Slide ids may also be listed in sections and custom shows.
                    pres.Root.Descendants().Where(Function(e) e.Name.LocalName = "sldId" AndAlso CStr(e.Attribute("id")) = id).ToList().ForEach(Sub(e) e.Remove())
                    types.Root.Elements(CT + "Override").Where(Function(e) e.Attribute("PartName").Value = "/" & part).ToList().ForEach(Sub(e) e.Remove())
                    Dim relsPart As String = Path.GetDirectoryName(part).Replace("\", "/") & "/_rels/" & Path.GetFileName(part) & ".rels"
                    For Each name As String In {part, relsPart}
                        Dim entry As ZipArchiveEntry = zip.GetEntry(name)
                        If entry IsNot Nothing Then entry.Delete()
                    Next
                Next
                Save(zip, "ppt/presentation.xml", pres)
                Save(zip, "ppt/_rels/presentation.xml.rels", rels)
                Save(zip, "[Content_Types].xml", types)
            End Using
        End Sub

        Private Function Load(zip As ZipArchive, name As String) As XDocument
            Using s As Stream = zip.GetEntry(name).Open()
                Return XDocument.Load(s)
            End Using
        End Function

        Private Sub Save(zip As ZipArchive, name As String, doc As XDocument)
            zip.GetEntry(name).Delete()
            Using s As Stream = zip.CreateEntry(name).Open()
                doc.Save(s)
            End Using
        End Sub
    End Module
End Namespace
