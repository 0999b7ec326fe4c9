' Helper of the stand-in for the Office interop assemblies: hands a conversion on to
' LibreOffice headless (soffice), each run with its own user profile folder.
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop
    Friend Module LibreOffice
        ''' <summary>Converts SourceFile to Format (e.g. "pdf", "html") and returns the folder
        ''' holding the results; the caller deletes it.</summary>
        Function Convert(SourceFile As String, Format As String) As String
            Dim work As String = Path.Combine(Path.GetTempPath(), "lo-" & Guid.NewGuid().ToString("N"))
            Dim outDir As String = Path.Combine(work, "out")
            Directory.CreateDirectory(outDir)
            Dim info As New ProcessStartInfo("soffice")
            info.Arguments = "-env:UserInstallation=" & New Uri(Path.Combine(work, "profile")).AbsoluteUri &
                " --headless --norestore --nologo --convert-to " & Format &
                " --outdir """ & outDir & """ """ & SourceFile & """"
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            info.RedirectStandardError = True
            Dim errors As String
            Using p As Process = Process.Start(info)
                Dim errTask = p.StandardError.ReadToEndAsync()
                p.StandardOutput.ReadToEnd()
                If Not p.WaitForExit(180000) Then
                    p.Kill()
                    Throw New COMException("LibreOffice did not finish converting " & SourceFile)
                End If
                errors = errTask.Result
            End Using
            Try
                Directory.Delete(Path.Combine(work, "profile"), True)
            Catch ex As IOException
            End Try
            Dim produced As String = Path.Combine(outDir, Path.GetFileNameWithoutExtension(SourceFile) & "." & Format.Split(":"c)(0))
            If Not File.Exists(produced) Then
                Directory.Delete(work, True)
                Throw New COMException("LibreOffice could not convert " & SourceFile & ": " & errors.Trim())
            End If
            Return outDir
        End Function

        ''' <summary>Converts SourceFile to a PDF written at Target.</summary>
        Sub ConvertToPdf(SourceFile As String, Target As String)
            Dim outDir As String = Convert(SourceFile, "pdf")
            Try
                If File.Exists(Target) Then File.Delete(Target)
                File.Move(Path.Combine(outDir, Path.GetFileNameWithoutExtension(SourceFile) & ".pdf"), Target)
            Finally
                Directory.Delete(Path.GetDirectoryName(outDir), True)
            End Try
        End Sub

        ''' <summary>
        ''' OpenFile only checks that the file exists and returns its full path, unlike Office,
        ''' which loads the document on open and reports an unreadable file there; here a bad file
        ''' surfaces only when a later call reads it.
        ''' </summary>
        Function OpenFile(FileName As String) As String
            Dim full As String = Path.GetFullPath(FileName)
            If Not File.Exists(full) Then
                Throw New COMException("Sorry, we couldn't find " & FileName & ".")
            End If
            Return full
        End Function
    End Module
End Namespace
