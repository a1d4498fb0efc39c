Imports System.Text
Imports System.Web

Public Class dbRemoteService
    Private wc As WebClient2 = New WebClient2
    Public wcMethod As String = ""
    Public wsUrl As String
    Public wsData As String
    Public username As String
    Public password As String
    Public wcProxyUrl As String
    Public wcProxyPort As Integer
    Public wcRemoveBasic As String
    Public wcIgnoreSSLErrors As String
    Public useTLS12 As Boolean = True


    Public Function wsAddHeader(ByVal sHeader, ByVal sValue) As Boolean
        wsAddHeader = wc.Headers.Add(sHeader, sValue)
    End Function


    Public Function CallWebService() As String
        Dim sys As New dbSystem

        If useTLS12 = True Then
            '-- enable the TLS 1.2 option in .NET
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        End If

        If wcMethod = "" Then
            wcMethod = "POST"
        End If

        If wcIgnoreSSLErrors = "yes" Then
            '-- Ignore any errors that may be on the SSL certificate
            wc.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) True)
        End If

        If Len(wcProxyUrl) > 0 And wcProxyPort > 0 Then
            '-- setup a proxy web server and port if needed
            Dim myProxy As New System.Net.WebProxy(wcProxyUrl, wcProxyPort)
            wc.Proxy = myProxy
        End If

        If Len(username) > 0 Then
            If wcRemoveBasic = "yes" Then
                '-- basic is already added into web.config binding, don't duplicate the authorization!
                Dim cred64 As String
                cred64 = convertToBase64(username & ":" & password)
                wc.Headers.Add(System.Net.HttpRequestHeader.Authorization, cred64)
            Else
                '-- include username and password in the request
                wc.Credentials = New System.Net.NetworkCredential(username, password)
            End If
        End If

        sys.sss("SENDING TO EXTERNAL WEB SERVICE:" & vbCrLf & wsUrl & vbCrLf & wsData)

        Dim sResponse As String = ""
        Dim bFlag As Boolean = False

        '-- send the request out using our credentials and proxy server
        Try
            If UCase(wcMethod) = "POST" Then
                sResponse = wc.UploadString(wsUrl, wsData)
            Else
                sResponse = wc.DownloadString(wsUrl)
            End If
        Catch ex As Exception
            '-- unable to call web service
            bFlag = True
        End Try

        If bFlag = True Then
            '-- retry a second time
            Try
                If UCase(wcMethod) = "POST" Then
                    sResponse = wc.UploadString(wsUrl, wsData)
                Else
                    sResponse = wc.DownloadString(wsUrl)
                End If
            Catch ex As Exception
                '-- unable to call web service
                sResponse = ex.Message
                bFlag = True
            End Try
        End If

        sys.sss("RECEIVED FROM EXTERNAL WEB SERVICE:" & vbCrLf & sResponse)


        Return sResponse
    End Function


    Friend Function convertToBase64(ByVal s As String) As String
        Dim bytes() As Byte
        bytes = System.Text.Encoding.UTF8.GetBytes(s)
        convertToBase64 = System.Convert.ToBase64String(bytes)
    End Function


End Class
