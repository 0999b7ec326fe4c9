''' <summary>
''' File name and file helpers on physical paths.
''' </summary>
Public Class Files
    Public Enum FileTokenType
        FileName
        Extension
        FileNameOnly
    End Enum

    ''' <summary>
    ''' One part of a path: the file name ("x.mdf"), its extension ("mdf") or the name without
    ''' the extension ("x"). The folders are split at sDelim (and at "/"); bWithDelimiter keeps
    ''' the "." before an extension.
    ''' </summary>
    Public Shared Function File_Token(ByVal sPath As String, ByVal TokenType As FileTokenType, Optional ByVal sDelim As String = "\", Optional ByVal bWithDelimiter As Boolean = False) As String
        Dim sName As String = Split(Replace(sPath, "/", sDelim), sDelim).Last
        Dim iDot As Integer = InStrRev(sName, ".")
        Select Case TokenType
            Case FileTokenType.Extension
                If iDot = 0 Then Return ""
                Return Mid(sName, IIf(bWithDelimiter, iDot, iDot + 1))
            Case FileTokenType.FileNameOnly
                If iDot = 0 Then Return sName
                Return Left(sName, iDot - 1)
            Case Else
                Return sName
        End Select
    End Function

    ''' <summary>
    ''' The name without the characters that a file name cannot hold.
    ''' </summary>
    Public Shared Function File_CleanName(ByVal sName As String) As String
        For Each c As Char In "\/:*?""<>|" & New String(IO.Path.GetInvalidFileNameChars)
            sName = Replace(sName, c, "")
        Next
        Return sName
    End Function

    Public Shared Sub File_Delete(ByVal sFile As String)
        If IO.File.Exists(sFile) Then IO.File.Delete(sFile)
    End Sub

    Public Shared Function File_Exists(ByVal sFile As String) As Boolean
        Return IO.File.Exists(sFile)
    End Function

    ''' <summary>
    ''' Appends sText to the file (made when missing), with a line end when bNewLine.
    ''' </summary>
    Public Shared Sub File_Update(ByVal sFile As String, ByVal sText As String, Optional ByVal bNewLine As Boolean = False)
        IO.File.AppendAllText(sFile, sText & IIf(bNewLine, vbCrLf, ""))
    End Sub
End Class
