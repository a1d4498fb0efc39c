Option Strict Off
Imports System.Web
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

''' <summary>
''' Relays the body and filtered headers of an incoming request to the URL given in the finalurl
''' header, then writes the remote reply back. The method, Expect-100 behaviour, client certificate
''' and Basic authorization come from control headers, which are consumed rather than forwarded.
''' </summary>
Public Class callhttp
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim webClient As New WebClient2
        ' The caller check runs before anything is read or logged, so a rejected request gets a
        ' bare 403 with no body.
        If Not fromDatabase(context) Then
            context.Response.StatusCode = 403
            Exit Sub
        End If

        'Limit Microsoft cryptogrpahic service provider provider (CPS) may be conducted via the earlier versions of the transport layer security (TLS) protocol in .NET framework
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12


        ' The callback is set on ServicePointManager, which is shared by the whole process, so it
        ' applies to every outgoing connection and not only to this relay. It accepts a server
        ' certificate only when there are no SSL policy errors.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
        Dim postdata As String = ""
        ' The input stream is copied into memory and rewound so the whole body can be read as one
        ' string. An empty body stays "", and that later decides between an upload and
        ' DownloadString.
        Dim mstream As New MemoryStream()
        context.Request.InputStream.CopyTo(mstream)
        mstream.Position = 0
        Using reader As StreamReader = New StreamReader(mstream)
            postdata = reader.ReadToEnd()
        End Using
        qqq("STARTING RECEIVED FROM U2=============================", context)
        qqq(postdata, context)
        Dim wsUrl As String = ""
        Dim strMethod As String = ""
        Dim expect100 As String = ""

        ' Each header goes through every If block below on its own, so one key can be both
        ' forwarded and handled as a control header. This is why the control blocks remove their
        ' key from webClient.Headers again.
        For Each c As String In context.Request.Headers.AllKeys
            ' Headers named in this list, and any whose name contains "dddx-" anywhere, are not
            ' copied to the outgoing request. The comparisons are case-insensitive through LCase.
            If Not LCase(c) = "pragma" And _
                   Not LCase(c) = "accept" And _
                   Not LCase(c) = "accept-encoding" And _
                   Not LCase(c) = "accept-language" And _
                   Not LCase(c) = "user-agent" And _
                   Not LCase(c) = "ua-cpu" And _
                   Not LCase(c) = "cookie" And _
                   Not LCase(c) = "date" And _
                   Not LCase(c) = "db100" And _
                   Not LCase(c) = "finalurl" And _
                   Not LCase(c) = "finalmethod" And _
                   Not LCase(c) = "content-length" And _
                   Not LCase(c) = "host" And _
                   Not LCase(c) = "connection" And _
                   Not LCase(c) = "clientcert" And _
                   Not LCase(c) = "clientcertpass" And _
                   InStr(LCase(c), "dddx-") = 0 Then

                qqq(c & "=" & safeLogValue(c, context.Request.Headers.Item(c)), context)
                webClient.Headers.Add(c, context.Request.Headers.Item(c))
            Else
                qqq(c & "=NOT ADDED=" & safeLogValue(c, context.Request.Headers.Item(c)), context)
            End If

            ' A header with the prefix "dbais_" (in any case) carries a header for the remote
            ' call. The six-character prefix is cut off with Mid(c, 7), so "dbais_X-Key: v" is
            ' sent as "X-Key: v". The prefixed original is then removed, because the filter above
            ' has already forwarded it.
            If Left(LCase(c), 6) = "dbais_" Then
                Dim hk As String = Mid(c, 7)
                Dim hv As String = context.Request.Headers.Item(c)
                ' The suffix comparison is case-sensitive, so only "dbais_PASS" becomes an
                ' Authorization header. For example, a value of user:pw is sent as "Basic
                ' dXNlcjpwdw==".
                If hk = "PASS" Then
                    'pass if base64 will already be fully Base64 "username:password" - 
                    'see https://www.w3.org/Protocols/HTTP/1.0/spec.html
                    hk = "Authorization"
                    hv = "Basic " & convertToBase64(hv)
                End If
                qqq("Adding dbais key " & hk & ":" & safeLogValue(hk, hv), context)
                webClient.Headers.Add(hk, hv)
                webClient.Headers.Remove(c)
            End If
            If LCase(c) = "finalurl" Then
                qqq("final=" & context.Request.Headers.Item(c), context)
                wsUrl = context.Request.Headers.Item(c)
                webClient.Headers.Remove(c)
            End If
            If LCase(c) = "finalmethod" Then
                qqq("finalMethod=" & context.Request.Headers.Item(c), context)
                strMethod = context.Request.Headers.Item(c)
                webClient.Headers.Remove(c)
            End If
            If LCase(c) = "db100" Then
                qqq("db100=" & context.Request.Headers.Item(c), context)
                expect100 = context.Request.Headers.Item(c)
                qqq("expect100 = " & CBool(expect100), context)
                ' CBool accepts words such as "true" or numbers ("0" gives False). Any other value
                ' throws an exception that nothing here catches, so the request fails. Like the
                ' certificate callback, this setting is process-wide.
                System.Net.ServicePointManager.Expect100Continue = CBool(expect100)
                webClient.Headers.Remove(c)
            End If
            If LCase(c) = "clientcert" Then 'add this to the Request direct
                qqq("clientcert=" & context.Request.Headers.Item(c), context)
                qqq("clientcertPass=" & safeLogValue("clientcertPass", context.Request.Headers.Item("clientcertPass")), context)
                ' MapPath resolves the header value below CertificatesDB, and isInFolder is
                ' checked before the file is opened. Any failure, including a wrong password,
                ' writes the exception message to the response and stops without contacting the
                ' remote URL.
                Dim certPath As String = context.Server.MapPath("CertificatesDB/" & context.Request.Headers.Item(c))
                qqq("certPath=" & certPath, context)

                Try
                    If Not (New dbUtils).isInFolder(context.Server.MapPath("CertificatesDB"), certPath) Then Throw New FileNotFoundException("Certificate not found")
                    Dim objCertificate As X509Certificates.X509Certificate = _
                    New X509Certificates.X509Certificate(certPath, context.Request.Headers.Item("clientcertPass"))
                    webClient.ClientCertificates.Add(objCertificate)

                Catch ex As Exception
                    qqq("CERTIFICATE ERROR:" & ex.Message & vbCrLf & certPath, context)
                    qqq("FILE CHECK IF EXISTS:" & certPath & "...:" & File.Exists(certPath), context)
                    context.Response.Write(ex.Message)

                    Exit Sub
                End Try
            End If
        Next

        qqq("wsUrl=============================", context)
        qqq(wsUrl, context)
        qqq("SENT TO " & wsUrl & "=============================", context)
        qqq(postdata, context)
        qqq("RECEIVED FROM " & wsUrl & "=============================", context)
        Dim data As String = ""
        ' The header dump is for logging only, so its errors are swallowed and never stop the
        ' relay.
        Try
            qqq("////////////////////////////////////////////////////////////////////////", context)
            qqq("REQUEST HEADERS", context)
            qqq("======================================", context)
            For Each k As String In webClient.Headers.AllKeys
                qqq(k & "=" & safeLogValue(k, webClient.Headers(k)), context)
            Next
            qqq("////////////////////////////////////////////////////////////////////////", context)
        Catch ex As Exception
        End Try

        Try
            ' With a body, PATCH and PUT are kept, and any other method is sent with
            ' UploadString's default POST. With no body, only POST uploads the empty string, and
            ' every other method becomes a GET through DownloadString.
            If Len(postdata) > 0 Then
                If strMethod = "PATCH" Then
                    data = webClient.UploadString(wsUrl, "PATCH", postdata)
                ElseIf strMethod = "PUT" Then
                    data = webClient.UploadString(wsUrl, "PUT", postdata)
                Else
                    data = webClient.UploadString(wsUrl, postdata)
                End If
            Else
                If strMethod = "POST" Then
                    data = webClient.UploadString(wsUrl, postdata)
                Else
                    data = webClient.DownloadString(wsUrl)
                End If
            End If

            qqq("RESPONSE HEADERS", context)
            qqq("======================================", context)
            For Each rk As String In webClient.ResponseHeaders.AllKeys
                qqq(rk & "=" & safeLogValue(rk, webClient.ResponseHeaders(rk)), context)
            Next
            qqq("////////////////////////////////////////////////////////////////////////", context)
        Catch wex As System.Net.WebException
            qqq("ERROR OCCURED-1:" & wex.ToString, context)
            If wex.Response IsNot Nothing Then
                data = New StreamReader(wex.Response.GetResponseStream).ReadToEnd
            Else
                data = wex.Message
            End If
        End Try

        qqq("RETURNED:" & data, context)
        context.Response.Write(data)
    End Sub
    ''' <summary>Only this machine and the database servers of db.config relay through here.</summary>
    Private Function fromDatabase(context As HttpContext) As Boolean
        If context.Request.IsLocal Then Return True
        Dim oConfig As New dbConfig
        oConfig.selectPath = "//connectionSpecs"
        ' Each host attribute under connectionSpecs is resolved through DNS on every request and
        ' compared with the caller's IP. A resolve or parse failure skips that host, so an empty
        ' or unresolvable list gives False.
        For Each host As System.Xml.XmlNode In oConfig.GetSection().SelectNodes("connectionSpec/@host")
            Try
                If Array.IndexOf(System.Net.Dns.GetHostAddresses(host.Value), System.Net.IPAddress.Parse(context.Request.UserHostAddress)) >= 0 Then Return True
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function
    ''' <summary>
    ''' The string is encoded as UTF-8 before Base64, so non-ASCII characters in credentials are
    ''' sent as multi-byte sequences.
    ''' </summary>
    Friend Function convertToBase64(ByVal s As String) As String
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(s)
        Dim base64String As String = Convert.ToBase64String(bytes)
        Return base64String
    End Function
    ''' <summary>
    ''' The key is matched case-insensitively against whole header names. Both "dbais_pass" and the
    ''' "Authorization" key made from it are masked.
    ''' </summary>
    Private Function safeLogValue(ByVal key As String, ByVal value As String) As String
        Select Case LCase(key)
            Case "authorization", "proxy-authorization", "cookie", "set-cookie", "clientcertpass", "dbais_pass"
                Return "***"
        End Select
        Return value
    End Function
    ''' <summary>
    ''' Appends a timestamped line, followed by a blank line, to debug/debugCALLHTTP.txt, opening
    ''' and closing the file for each message. Once the file passes 750000 bytes, new messages are
    ''' dropped rather than rotated. Any I/O error is swallowed, so logging never stops the relay.
    ''' </summary>
    Private Sub qqq(intext As String, context As HttpContext)
        Dim sPath As String = context.Server.MapPath("debug/debugCALLHTTP.txt")
        Dim odir As String = context.Server.MapPath("debug")
        Try
            Dim dblen As Long
            Dim sw As System.IO.StreamWriter
            If Not System.IO.File.Exists(sPath) Then
                sw = System.IO.File.CreateText(sPath)
            Else
                Dim fi As FileInfo = New FileInfo(sPath)
                dblen = fi.Length
                If dblen > 750000 Then
                    Exit Sub
                End If
                sw = System.IO.File.AppendText(sPath)
            End If
            Dim sDate As String = Now()
            Dim scode As String = ""
            Dim sURL As String = context.Request.Url.ToString
            sw.WriteLine(sDate & "   " & intext & vbCrLf)
            sw.Close()
        Catch ex As Exception
        End Try
    End Sub
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
    Private Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
End Class
