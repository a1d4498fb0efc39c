Imports System.Net

''' <summary>
''' A WebClient that gives each request a timeout, client certificates and its own server
''' certificate check (when one is set), and keeps the HTTP
''' status code of the last response, also when the request ends in a WebException.
''' </summary>
Public Class WebClient2
    Inherits WebClient

    Public dbTimeoutMsec As Long = 100000
    Public StatusCode As Integer = 0
    Public ReadOnly ClientCertificates As New System.Security.Cryptography.X509Certificates.X509CertificateCollection
    Public ServerCertificateValidationCallback As System.Net.Security.RemoteCertificateValidationCallback

    Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
        Dim request As WebRequest = MyBase.GetWebRequest(address)
        request.Timeout = CInt(dbTimeoutMsec)
        If TypeOf request Is HttpWebRequest Then CType(request, HttpWebRequest).ClientCertificates.AddRange(ClientCertificates)
        If TypeOf request Is HttpWebRequest And ServerCertificateValidationCallback IsNot Nothing Then CType(request, HttpWebRequest).ServerCertificateValidationCallback = ServerCertificateValidationCallback
        Return request
    End Function

    Protected Overrides Function GetWebResponse(ByVal request As WebRequest) As WebResponse
        Try
            Dim response As WebResponse = MyBase.GetWebResponse(request)
            If TypeOf response Is HttpWebResponse Then StatusCode = CType(response, HttpWebResponse).StatusCode
            Return response
        Catch ex As WebException
            If TypeOf ex.Response Is HttpWebResponse Then StatusCode = CType(ex.Response, HttpWebResponse).StatusCode
            Throw
        End Try
    End Function
End Class
