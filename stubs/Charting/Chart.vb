' Stand-in for System.Web.UI.DataVisualization.Charting.Chart (ASP.NET chart control), which Mono does not
' ship. It holds the object model the caller sets; it draws nothing: RenderControl writes an img tag of the
' chart's size and SaveImage writes a blank image of that size.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace System.Web.UI.DataVisualization.Charting

    Public Class Chart
        Inherits WebControl

        Public ReadOnly Property ChartAreas As New ChartAreaCollection
        Public ReadOnly Property Series As New SeriesCollection
        Public ReadOnly Property Legends As New LegendCollection
        Public ReadOnly Property Titles As New TitleCollection
        Public ReadOnly Property BorderSkin As New BorderSkin

        Public Property Compression As Integer
        Public Property ImageType As ChartImageType = ChartImageType.Png
        Public Property BackSecondaryColor As Color
        Public Property BackGradientStyle As GradientStyle = GradientStyle.None
        Public Property BorderlineDashStyle As ChartDashStyle = ChartDashStyle.NotSet
        Public Property ImageLocation As String = ""
        Public Property Palette As ChartColorPalette = ChartColorPalette.BrightPastel
        Public Property RenderType As RenderType = RenderType.ImageTag
        Public Property IsMapEnabled As Boolean = True
        Public Property AlternateText As String = ""

        Public Sub New()
            Width = Unit.Pixel(300)
            Height = Unit.Pixel(300)
        End Sub

        Private Shared Function Pixels(ByVal u As Unit) As Integer
            If u.IsEmpty OrElse u.Type <> UnitType.Pixel OrElse u.Value < 1 Then Return 300
            Return CInt(u.Value)
        End Function

        ' One img tag of the chart's size; the picture itself is served from ImageLocation.
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            ' RenderType and IsMapEnabled are not read here, so no image map is written even when
            ' points set Url or ToolTip. The ASP.NET chart adds a map element for those.
            If Not String.IsNullOrEmpty(ID) Then writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID)
            writer.AddAttribute(HtmlTextWriterAttribute.Src, If(String.IsNullOrEmpty(ImageLocation), "ChartImg.axd", ImageLocation))
            writer.AddAttribute(HtmlTextWriterAttribute.Alt, AlternateText)
            writer.AddAttribute(HtmlTextWriterAttribute.Width, Pixels(Width).ToString)
            writer.AddAttribute(HtmlTextWriterAttribute.Height, Pixels(Height).ToString)
            writer.AddStyleAttribute(HtmlTextWriterStyle.BorderWidth, If(BorderWidth.IsEmpty, "0px", BorderWidth.ToString))
            writer.RenderBeginTag(HtmlTextWriterTag.Img)
            writer.RenderEndTag()
        End Sub

        ''' <summary>Writes a blank image of the chart's size, filled with its back colour.</summary>
        Public Sub SaveImage(ByVal imageFileName As String, ByVal format As ChartImageFormat)
            Dim fmt As ImageFormat
            Select Case format
                Case ChartImageFormat.Jpeg : fmt = ImageFormat.Jpeg
                Case ChartImageFormat.Bmp : fmt = ImageFormat.Bmp
                Case ChartImageFormat.Gif : fmt = ImageFormat.Gif
                Case ChartImageFormat.Tiff : fmt = ImageFormat.Tiff
                Case ChartImageFormat.Png : fmt = ImageFormat.Png
                ' The Emf formats throw in this stub, while the ASP.NET chart saves them as well.
                Case Else : Throw New NotSupportedException("Image format " & format.ToString & " is not supported here.")
            End Select
            Using bmp As New Bitmap(Pixels(Width), Pixels(Height))
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(If(BackColor.IsEmpty, Color.White, BackColor))
                End Using
                bmp.Save(imageFileName, fmt)
            End Using
        End Sub

    End Class

End Namespace
