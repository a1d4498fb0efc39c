Option Strict On
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script
Imports System.IO

Public Class getckcss
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Serves clientcss/&lt;dbCssCode&gt;.css as text/css. It falls back to dbonform.css when that
    ''' file does not exist, which includes a missing parameter, since clientcss/.css is then
    ''' checked.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim sstyle As String = context.Request.QueryString("dbCssCode")
        Dim cssPath As String = context.Server.MapPath("clientcss/" & sstyle & ".css")
        If Not File.Exists(cssPath) Then
            cssPath = context.Server.MapPath("dbonform.css")
        End If
        context.Response.ContentType = "text/css"
        context.Response.Write(File.ReadAllText(cssPath))
    End Sub

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
