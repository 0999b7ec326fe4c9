' Stand-in for Cyotek.GhostScript.PdfConversion.Pdf2Image: renders one page of a PDF as a Bitmap
' by handing on to Ghostscript (gs).
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO

Namespace Cyotek.GhostScript.PdfConversion
    Public Class Pdf2Image
        Public Property PdfFileName As String
        Public Property Dpi As Integer = 96

        Public Sub New()
        End Sub

        Public Sub New(pdfFileName As String)
            Me.PdfFileName = pdfFileName
        End Sub

        ''' <summary>Page pageNumber (1-based) of the PDF as a Bitmap.</summary>
        Public Function GetImage(Optional pageNumber As Integer = 1) As Bitmap
            If Not File.Exists(PdfFileName) Then Throw New FileNotFoundException("Cannot find the PDF file.", PdfFileName)
            If pageNumber < 1 Then Throw New ArgumentOutOfRangeException("pageNumber")
            Dim png As String = Path.Combine(Path.GetTempPath(), "gs-" & Guid.NewGuid().ToString("N") & ".png")
            ' Runs the gs command-line program as a child process, looked up on the PATH, and
            ' reads the page back from a temporary PNG file, whereas the Cyotek library calls the
            ' Ghostscript DLL in-process.
            Dim info As New ProcessStartInfo("gs", "-q -dSAFER -dBATCH -dNOPAUSE -sDEVICE=png16m -dTextAlphaBits=4 -dGraphicsAlphaBits=4 -r" & Dpi &
                                             " -dFirstPage=" & pageNumber & " -dLastPage=" & pageNumber &
                                             " -sOutputFile=""" & png & """ """ & PdfFileName & """")
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            info.RedirectStandardError = True
            Dim errors As String
            Using p As Process = Process.Start(info)
                Dim errTask = p.StandardError.ReadToEndAsync()
                p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                errors = errTask.Result
            End Using
            If Not File.Exists(png) Then
                Throw New ArgumentException("Ghostscript gave no image of page " & pageNumber & " of " & PdfFileName & ". " & errors.Trim(), "pageNumber")
            End If
            Try
                Using loaded As New Bitmap(png)
                    Return New Bitmap(loaded)
                End Using
            Finally
                File.Delete(png)
            End Try
        End Function
    End Class
End Namespace
