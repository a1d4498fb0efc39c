Imports System.Web
Imports System.Web.Services
Imports System.Net
Imports System.IO

''' <summary>
''' Relays the caller's request body to a remote web API and writes the API's reply back as plain
''' text. ProcessRequest reads the incoming body and the Authorization, suffix and dbHttpMethod
''' headers, builds the target URL, then posts the body or issues a GET. Progress markers, the URL
''' and body lengths are appended to a debug log file through qqq.
''' </summary>
Public Class BPOINT
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim client As New WebClient()
        ' Sets the protocol for the whole process, so later outbound connections use TLS 1.2 too,
        ' not just this client.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim strOutbuff As String = ""

        Dim ms As New System.IO.MemoryStream()
        context.Request.InputStream.CopyTo(ms)
        ' CopyTo leaves the position at the end, so without rewinding the reader would return an
        ' empty string.
        ms.Position = 0
        Using inStream As New System.IO.StreamReader(ms)
            strOutbuff = inStream.ReadToEnd()
        End Using


        client.Headers.Add(HttpRequestHeader.ContentType, "application/json; charset=utf-8")
      ' Only the scheme prefix is removed: "Basic abc" is forwarded as "abc".
      client.Headers.Add(HttpRequestHeader.Authorization, Trim(Replace(context.Request.Headers("Authorization"), "Basic ", "")))

        Dim suffix As String = Trim(context.Request.Headers("suffix"))
        Dim dbHttpMethod As String = ""
        Try
         dbHttpMethod = Trim(context.Request.Headers("dbHttpMethod"))
        Catch ex As Exception
            dbHttpMethod = "POST"
        End Try

      ' The suffix header is appended as-is, so the caller chooses the endpoint path. An empty
      ' suffix targets the base path.
      Dim url As String = "https://www.bpoint.com.au/webapi/v2/" & suffix
      qqq("SENT****", context)
      qqq(url, context)
      qqq("Request body: " & strOutbuff.Length & " characters", context)

        Dim response As String

        ' The comparison is case-sensitive. A value such as "post", or a missing header (Trim
        ' gives ""), leads to a GET, and the body is not sent.
        If dbHttpMethod = "POST" Then
            response = client.UploadString(url, strOutbuff)
        Else
            response = client.DownloadString(url)
        End If

      qqq("RECEIVED****", context)
      qqq("Response body: " & response.Length & " characters", context)

      context.Response.ContentType = "text/plain"
        context.Response.Write(response)

    End Sub

    Friend Function convertToBase64(ByVal s As String) As String
        Dim b As Byte() = System.Text.Encoding.UTF8.GetBytes(s)
        Dim ret As String = Convert.ToBase64String(b)
        Return ret
    End Function
    ''' <summary>
    ''' Appends a line to debug/debugBPINT.txt, creating the file if it is absent. Once the file
    ''' exceeds 750000 bytes, nothing more is written. All exceptions are swallowed, so logging
    ''' never fails the request.
    ''' </summary>
    Private Sub qqq(ByVal intext As String, ByVal context As HttpContext)
        Dim path As String = context.Server.MapPath("debug/debugBPINT.txt")
        Dim patha As String = context.Server.MapPath("debug")


        Try
            Dim sw As StreamWriter
            If Not System.IO.File.Exists(path) Then
                ' Create a file to write to.
                sw = File.CreateText(path)
            Else
                Dim fileInfo As FileInfo = New FileInfo(path)
                Dim intsize As Long = fileInfo.Length
                If intsize > 750000 Then
                    Return
                End If
                sw = File.AppendText(path)
            End If
            Dim gwt As String = Now()
            Dim sessionids As String = ""
            Dim rawUrl As String = context.Request.Url.ToString
            sw.WriteLine(intext)
            sw.Close()

        Catch s As Exception
        End Try

    End Sub
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new handler instance for each request.
            Return False
        End Get
    End Property

End Class
