''' <summary>
''' Helpers of the site's pages.
''' </summary>
Public Class dbUtils

    ''' <summary>The absolute URL of a page of this site, beside the page now running.</summary>
    Public Function getPageUrl(ByVal pageName As String) As String
        Return New Uri(HttpContext.Current.Request.Url, pageName).AbsoluteUri
    End Function

    Public Function GetGUID() As String
        Return Replace(Guid.NewGuid.ToString(), "-", "")
    End Function

    ''' <summary>Whether a file's path stays inside a folder, once its ".." and "\" are resolved.</summary>
    Public Function isInFolder(ByVal folder As String, ByVal filePath As String) As Boolean
        Dim sep As Char = IO.Path.DirectorySeparatorChar
        Return IO.Path.GetFullPath(Replace(filePath, "\", sep)).StartsWith(IO.Path.GetFullPath(Replace(folder, "\", sep)).TrimEnd(sep) & sep)
    End Function

End Class
