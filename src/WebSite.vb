''' <summary>
''' File helpers on the web site's paths: "~/..." maps through the current request, a physical
''' path stays as it is.
''' </summary>
Public Class WebSite
    Public Shared Function MapPath(ByVal sPath As String) As String
        If sPath.StartsWith("~") Then Return HttpContext.Current.Server.MapPath(sPath)
        Return sPath
    End Function

    Public Shared Function URLEncode(ByVal sText As String) As String
        Return HttpUtility.UrlEncode(sText)
    End Function

    Public Shared Sub File_Delete(ByVal sPath As String)
        Files.File_Delete(MapPath(sPath))
    End Sub

    Public Shared Sub File_Copy(ByVal sSource As String, ByVal sTarget As String, Optional ByVal bOverWrite As Boolean = True)
        IO.File.Copy(MapPath(sSource), MapPath(sTarget), bOverWrite)
    End Sub

    Public Shared Sub File_Update(ByVal sPath As String, ByVal sText As String)
        Files.File_Update(MapPath(sPath), sText)
    End Sub
End Class
