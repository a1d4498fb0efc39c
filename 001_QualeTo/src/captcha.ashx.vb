Option Strict Off
Imports System.Web

Public Class captcha
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Hands the whole response to dbCaptcha.GetCaptcha. IsReusable returns False, so each request
    ''' gets a new handler instance.
    ''' </summary>
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim oCaptcha As New dbCaptcha
        oCaptcha.GetCaptcha(context)
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
