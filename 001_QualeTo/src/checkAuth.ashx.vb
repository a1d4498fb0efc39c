Option Strict On
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script

Public Class checkAuth
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Reuse across requests is allowed because the class keeps no instance state.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' On failure, an HttpException carrying 401 is thrown instead of writing a reply, so ASP.NET's
    ''' error handling produces the response. On success, the file behind the requested URL is
    ''' streamed.
    ''' </summary>
    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        If testAuth(context) = False Then
            resultFail(context)
        Else
            resultOK(context)
        End If
    End Sub
    Private Function testAuth(context As HttpContext) As Boolean
        Try
            ' The local-only header bypass is checked first, and any exception there falls through
            ' to the cookie check.
            If context.Request.Headers.Get("PDFConsole") = "GalbeZa" And context.Request.IsLocal Then
                Return True 'call when needed from the PDF maker on this machine
            End If
        Catch ex As Exception
        End Try
        Dim oEnc As encdec
        Try
            oEnc = New encdec()
            ' A missing dbtoken cookie makes .Value throw, and the catch turns that into False,
            ' just as for an empty cookie.
            Dim cookieVal As String = context.Request.Cookies("dbtoken").Value
            If Len(cookieVal) = 0 Then
                Return False
            End If
            Dim sauthkey As String = (New dbConfig).Setup("tokenCookieKey")
            Dim sFullToken As String = oEnc.AES_Decrypt(cookieVal, sauthkey)
            ' The first twelve characters of the decrypted token are read as yyyyMMddHHmm, and
            ' anything after them is ignored. A shorter or non-numeric prefix makes ParseExact
            ' throw, and the token is rejected.
            Dim token_year As String = Mid(sFullToken, 1, 4)
            Dim token_month As String = Mid(sFullToken, 5, 2)
            Dim token_day As String = Mid(sFullToken, 7, 2)
            Dim token_hour As String = Mid(sFullToken, 9, 2)
            Dim token_minutes As String = Mid(sFullToken, 11, 2)
            Dim sTokenDateTime As String = token_year & "-" & token_month & "-" & token_day & " " & token_hour & ":" & token_minutes & ":00"
            Dim dateTokenValue As DateTime = DateTime.ParseExact(sTokenDateTime, "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            Dim dateNow As DateTime = Now()
            ' Compare returns 1 only when the stamp is strictly later than the server's local
            ' time, so a stamp equal to now, or older, fails.
            Dim i As Integer = DateTime.Compare(dateTokenValue, dateNow)
            If i = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub resultOK(context As HttpContext)
        'if auth success, return 200 and the file
        Dim FilePath As String = context.Request.PhysicalPath
        ' The content type comes from the file extension of the requested physical path.
        context.Response.ContentType = System.Web.MimeMapping.GetMimeMapping(FilePath)
        context.Response.TransmitFile(FilePath)
    End Sub

    Private Sub resultFail(context As HttpContext)
        Throw New HttpException(401, "Unauthorised. Please login using the link below and then try the links in your email again.")

    End Sub
End Class
