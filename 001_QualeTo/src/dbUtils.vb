''' <summary>
''' Helpers of the sign-in pages.
''' </summary>
Public Class dbUtils

    ''' <summary>The absolute URL of a page of this site, beside the page now running.</summary>
    Public Function getPageUrl(ByVal pageName As String) As String
        Return New Uri(HttpContext.Current.Request.Url, pageName).AbsoluteUri
    End Function

    Public Function GetGUID() As String
        Return Replace(Guid.NewGuid.ToString(), "-", "")
    End Function

End Class
