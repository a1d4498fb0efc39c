Imports System.Net.Mail

''' <summary>
''' One plain mail through an SMTP server, sent as DBMail.SendMail sends the site's mail.
''' </summary>
Public Class genericMail
    Public eFrom As String = ""
    Public eTo As String = ""
    Public eSubject As String = ""
    Public eMessage As String = ""
    Public eSmtpHost As String = "localhost"
    Public eSmtpPort As Integer = 25
    Public eEnableSsl As Boolean = False
    Public eSmtpLogin As String = ""
    Public eSmtpPassword As String = ""

    Public Sub SendMail()
        Dim oSMTP As New SmtpClient(eSmtpHost, eSmtpPort)
        oSMTP.EnableSsl = eEnableSsl
        ' Credentials are set only when a login is given; with an empty login, no name or password
        ' is sent.
        If Len(eSmtpLogin) > 0 Then
            oSMTP.UseDefaultCredentials = False
            oSMTP.Credentials = New System.Net.NetworkCredential(eSmtpLogin, eSmtpPassword)
        End If
        ' With the default empty eFrom or eTo, the MailMessage constructor throws before any
        ' connection. Send blocks until the server takes the mail or throws.
        Using oMAIL As New MailMessage(eFrom, eTo, eSubject, eMessage)
            oSMTP.Send(oMAIL)
        End Using
    End Sub
End Class
