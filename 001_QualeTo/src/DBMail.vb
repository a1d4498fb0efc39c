Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Holds one outgoing message as public string fields. The constructor fills the SMTP defaults from
''' the //setup config, callers fill the rest directly or through BuildFromXML, and SendMail then
''' sends it, returns a Boolean and leaves the outcome text in eSendResult.
''' </summary>
Public Class DBMail

    Public eFrom As String = ""
    Public eSender As String = ""
    Public eTo As String = ""
    Public eReplyTo As String = ""
    Public eCc As String = ""
    Public eBcc As String = ""
    Public eSubject As String = ""
    Public eMessage As String = ""
    Public ePlainMessage As String = ""
    ''' <summary>
    ''' Semicolon-separated paths: an entry containing "/" is mapped from a virtual path with
    ''' Server.MapPath, and any other entry is used as a physical path.
    ''' </summary>
    Public eAttachments As String = ""
    Public eFormat As String = ""
    ''' <summary>
    ''' eEnableSsl and eFormat are strings that SendMail converts implicitly to Boolean, so they
    ''' must hold text such as "True" or "False"; other non-empty text throws and fails the send.
    ''' </summary>
    Public eEnableSsl As String = ""
    Public eSmtpHost As String = ""
    Public eSmtpPort As String = ""
    Public eTimeout As String = ""
    Public eAuthenticationMethod As String = ""
    Public eSmtpLogin As String = ""
    Public eSmtpPassword As String = ""
    Public eIsPasswordEndrypted As String = ""
    Public eEncodingType As String = ""
    Public eImages As String = ""
    Public eDeliveryNotificationOptions As String = ""
    Public ePriority As String = ""
    ''' <summary>
    ''' When True, SendMail appends a summary line to a per-machine log file after every attempt,
    ''' whether or not the send succeeded.
    ''' </summary>
    Public eLog As Boolean = True
    ''' <summary>
    ''' Set by SendMail to "Success" or to the full exception text.
    ''' </summary>
    Public eSendResult As String = ""

    Dim oSetup As New dbConfig
    ''' <summary>
    ''' Outer XML captured by BuildFromXML and written only into failure log entries; it stays empty
    ''' when the message was not built from XML.
    ''' </summary>
    Dim sXToLog As String = ""

    Public Sub New()
        ' The select path is set before any setup() call, so every key below is read with it in
        ' place.
        oSetup.selectPath = "//setup"
        eSmtpLogin = setup("smtpLogin")
        eSmtpPassword = setup("smtpPassword")
        eSmtpHost = setup("smtpHost")
        eSmtpPort = setup("smtpPort")
        eEnableSsl = setup("smtpEnableSsl")
        eFormat = setup("smtpHTMLFormat")

    End Sub
    ''' <summary>
    ''' Every failure inside the Try (bad port text, a malformed address, a missing attachment file,
    ''' an SMTP error) is caught into eSendResult and yields False; logging then runs for both
    ''' outcomes.
    ''' </summary>
    Public Function SendMail()

        Dim oFile As New DBFile

        Dim cResult As Boolean = False

        Dim oMAIL As System.Net.Mail.MailMessage

        Dim oSMTP As New System.Net.Mail.SmtpClient

        oMAIL = New System.Net.Mail.MailMessage


        Try

            ' An empty host falls back to localhost and an empty port to 25; CInt throws on
            ' non-numeric port text.
            If Len(eSmtpHost) < 1 Then
                eSmtpHost = "localhost"
            End If
            oSMTP.Host = eSmtpHost
            If Len(eSmtpPort) < 1 Then
                eSmtpPort = 25
            End If
            eSmtpPort = CInt(eSmtpPort)

            oSMTP.Port = eSmtpPort

            ' Credentials are attached only when a login is configured; otherwise the client keeps
            ' its defaults.
            If Len(eSmtpLogin) > 0 Then
                ' Login with username and password
                oSMTP.UseDefaultCredentials = False
                oSMTP.Credentials = New System.Net.NetworkCredential(eSmtpLogin, eSmtpPassword)
            End If

            If Len(eEnableSsl) > 0 Then
                oSMTP.EnableSsl = eEnableSsl
            Else
                oSMTP.EnableSsl = False
            End If

            oMAIL = New System.Net.Mail.MailMessage

            oMAIL.Subject = eSubject

            If Len(eFormat) < 1 Then
                eFormat = True
            End If
            oMAIL.IsBodyHtml = eFormat

            oMAIL.Body = eMessage
            If Len(eSender) > 0 Then
                ' check if just a displayname
                If isSenderJustADisplayName() = False Then
                    oMAIL.Sender = New System.Net.Mail.MailAddress(eSender)
                End If
            End If
            If Len(eFrom) > 0 Then
                If Len(eSender) > 0 Then
                    If isSenderJustADisplayName() = False Then
                        oMAIL.From = New System.Net.Mail.MailAddress(eFrom)
                    Else
                        oMAIL.From = New System.Net.Mail.MailAddress(eFrom, eSender)
                    End If
                Else
                    oMAIL.From = New System.Net.Mail.MailAddress(eFrom)
                End If
            End If

            Dim aTo() As String = Split(eTo, ";")
            Dim sTo As String
            For Each sTo In aTo
                If Len(sTo) > 0 Then
                    oMAIL.To.Add(sTo)
                End If
            Next

            Dim aCc() As String = Split(eCc, ";")
            Dim sCc As String
            For Each sCc In aCc
                If Len(sCc) > 0 Then
                    oMAIL.CC.Add(sCc)
                End If

            Next

            Dim aBcc() As String = Split(eBcc, ";")
            Dim sBcc As String
            For Each sBcc In aBcc
                If Len(sBcc) > 0 Then
                    oMAIL.Bcc.Add(sBcc)
                End If
            Next

            ' ======================================================
            '   get attachments
            If Len(eAttachments) > 0 Then
                Dim aAttachments() As String = Split(eAttachments, ";")
                Dim sAttachments As String
                Dim sAttachPath As String
                Dim oAttachments As System.Net.Mail.Attachment
                For Each sAttachments In aAttachments
                    If Len(sAttachments) > 0 Then
                        ' For example, "/uploads/a.pdf" is mapped under the site root, while
                        ' "C:\files\a.pdf" is used as given; the mapping needs a current
                        ' HttpContext.
                        If InStr(1, sAttachments, "/") > 0 Then
                            sAttachPath = HttpContext.Current.Server.MapPath(sAttachments)
                        Else
                            sAttachPath = sAttachments
                        End If

                        oAttachments = New System.Net.Mail.Attachment(sAttachPath)
                        oMAIL.Attachments.Add(oAttachments)
                    End If
                Next
            End If

            oSMTP.Send(oMAIL)

            ' Attachments and the message are disposed only after Send, which releases the
            ' attachment files.
            Dim oAttachments2 As System.Net.Mail.Attachment
            For Each oAttachments2 In oMAIL.Attachments
                oAttachments2.Dispose()
            Next

            oMAIL.Dispose()

            cResult = True

            eSendResult = "Success"

        Catch ex As Exception
            eSendResult = ex.ToString
            cResult = False
        End Try

        If eLog = True Then

            Dim oFileToLog As New DBFile
            oFileToLog.truncateSize = 200000
            ' The log name is the machine name reduced to letters, digits, spaces and hyphens and
            ' cut to 12 characters, placed under the application's emailLog folder.
            oFileToLog.filePath = HttpContext.Current.Request.ApplicationPath & "/emailLog/" & getNormalisedText(GetComputerName, 12) & "_emailLog.txt"
            oFileToLog.fileAppend = 8
            ' Commas in the subject become hyphens so the comma-separated summary keeps its
            ' fields; for example, "Hi, there" is logged as "Hi- there".
            Dim emailSummary As String = eTo & "," & eFrom & "," & Replace(eSubject, ",", "-") & ",LENGTH:" & Len(eMessage) & ",ATT:" & eAttachments & "............" & Now & vbCrLf

            If cResult = True Then

                oFileToLog.fileContent = emailSummary

            Else
                ' Failure entries also carry the captured input XML and the exception text, framed
                ' by blank lines and a dashed separator.
                oFileToLog.fileContent = vbCrLf & "ERROR:" & emailSummary & vbCrLf & "INPUT XML:" & vbCrLf & sXToLog & vbCrLf & eSendResult & vbCrLf & "---------------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            End If

            oFileToLog.WriteToFile()

        End If

        Return cResult

    End Function

    Public Function isSenderJustADisplayName() As Boolean

        ' test if it's just a name - exception throws true
        Try
            Dim oTestSenderFormat As New System.Net.Mail.MailAddress(eSender)
            Return False
        Catch ex As Exception
            Return True
        End Try

    End Function

    Public Function setup(sKey As String) As String
        setup = oSetup.GetValue(sKey, False)
    End Function

    ''' <summary>
    ''' The XML is captured first, so a later failure can log it. The to, subject and message nodes
    ''' must exist, or .InnerText throws on Nothing. The optional nodes override fields only when
    ''' present, each "//" query takes the first match anywhere, and the upper-case CC and BCC names
    ''' must match exactly.
    ''' </summary>
    Public Sub BuildFromXML(ByVal xmldom As XmlDocument)

        Call getXMLInput(xmldom)

        '   LOAD INPUT VARS
        eTo = xmldom.SelectSingleNode("//to").InnerText
        eSubject = xmldom.SelectSingleNode("//subject").InnerText
        eMessage = xmldom.SelectSingleNode("//message").InnerText
        If IsNothing(xmldom.SelectSingleNode("//from")) = False Then
            eFrom = xmldom.SelectSingleNode("//from").InnerText
        End If
        If IsNothing(xmldom.SelectSingleNode("//sender")) = False Then
            eSender = xmldom.SelectSingleNode("//sender").InnerText
        End If
        If IsNothing(xmldom.SelectSingleNode("//CC")) = False Then
            eCc = xmldom.SelectSingleNode("//CC").InnerText
        End If
        If IsNothing(xmldom.SelectSingleNode("//BCC")) = False Then
            eBcc = xmldom.SelectSingleNode("//BCC").InnerText
        End If
        If IsNothing(xmldom.SelectSingleNode("//attachment")) = False Then
            eAttachments = xmldom.SelectSingleNode("//attachment").InnerText
        End If

    End Sub

    ''' <summary>
    ''' Caches the machine name in Application state under "sComputer": the first call stores it,
    ''' and later calls read it back.
    ''' </summary>
    Friend Function GetComputerName()

        Dim m_oApp As Object = HttpContext.Current.Application
        Dim sComputer As String
        sComputer = m_oApp("sComputer")
        If Len(sComputer) < 1 Then
            sComputer = System.Environment.MachineName
            m_oApp("sComputer") = sComputer
        End If

        Return sComputer

    End Function


    ''' <summary>
    ''' Strips every character other than letters, digits, spaces and hyphens, then truncates when
    ''' maxLen is above zero. For example, "WEB_SRV.01" with maxLen 12 gives "WEBSRV01". If Replace
    ''' throws, such as on a null input, the fallback text is returned instead.
    ''' </summary>
    Private Function getNormalisedText(ByVal inText As String, Optional ByVal maxLen As Integer = 0) As Object
        Dim outString As String = "COULDnotDECODE"
        Try
            Dim r As Regex = New Regex("[^a-zA-Z0-9 -]")
            outString = r.Replace(inText, "")
        Catch ex As Exception
        End Try
        If maxLen > 0 Then
            outString = Left(outString, maxLen)
        End If
        Return outString


    End Function

    Private Sub getXMLInput(ByVal ox As XmlDocument)

        Try
            ' Reading OuterXml is wrapped so that a failure still leaves a note for the error log.
            sXToLog = ox.OuterXml
        Catch ex As Exception
            sXToLog = "XML: Could not be parsed." & ex.ToString
        End Try

    End Sub
End Class
