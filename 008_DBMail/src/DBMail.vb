Imports System.Net.Mail
Imports System.Net
Imports System.Xml
Imports System.Data.SqlClient

Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Imports HiQPdf
Imports OfficeOpenXml
Imports ABCpdf10

''' <summary>
''' Sends email described by an XML document through SmtpClient, using SMTP settings read from
''' dbmail.config when the object is built. SendDBMail and QuickMail both pass the document to
''' SendMail. SendMail builds one MailMessage with the sender, reply-to, CC, BCC, attachments and
''' inline resources. Attachments may first be converted to PDF or XLSX, or zipped. It then sends a
''' separate copy to each "to" address and logs every outcome through mailLog. The public fields
''' customHeaders and sendGridtxt are read at send time, so callers must set them before calling
''' SendDBMail.
''' </summary>
Public Class DBMail

    Public eAuthenticationMethod As String = ""
    Public eSmtpPassword As String = ""
    Public eSmtpHost As String = ""
    Public eSmtpPort As String = ""
    Public eEnableSsl As String = ""
    Public eSmtpLogin As String = ""
    Public eTimeout As String = ""
    Public eSmtpUseCommaDelimiter As String = ""
    ''' <summary>
    ''' Every entry is copied into each message's headers in SendMail.
    ''' </summary>
    Public customHeaders As New Dictionary(Of String, String)()

    ''' <summary>
    ''' Each setup call reloads dbmail.config, so six settings mean six file reads. A missing file
    ''' or element leaves the field as an empty string, and SendMail then falls back to its
    ''' defaults.
    ''' </summary>
    Public Sub New()

        eSmtpPassword = setup("smtpPassword")
        eSmtpHost = setup("smtpHost")
        eSmtpPort = setup("smtpPort")
        eEnableSsl = setup("smtpEnableSsl")
        eSmtpLogin = setup("smtpLogin")
        eSmtpUseCommaDelimiter = setup("smtpUseCommaDelimiter")

    End Sub

    ''' <summary>
    ''' Added to every log line written by this class, so callers can tag log entries.
    ''' </summary>
    Public sendGridtxt = ""

    ''' <summary>
    ''' Returns "OK", or the message of the first exception that escapes SendMail. A failure for a
    ''' single recipient is logged inside SendMail and still returns "OK".
    ''' </summary>
    Public Function SendDBMail(ByVal xEmlFileName As String, ByVal xmldom As XmlDocument) As String
        Dim ret As String = ""

        Try

            SendMail(xEmlFileName, xmldom)
            ret = "OK"

        Catch ex As Exception
            Dim smtpLog As New mailLog
            smtpLog.LogIt("FAILURE IN PROCESSING - " & sendGridtxt & " - " & xEmlFileName & ".  Error:" & ex.Message)
            ret = ex.Message
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Builds a minimal plain-text document and sends it with an empty file name. Any error is
    ''' swallowed, so the caller gets no sign of failure.
    ''' </summary>
    Public Sub QuickMail(ByVal emTo, ByVal emFrom, ByVal emSubject, ByVal emBody)

        Try
            Dim xmldom As XmlDocument
            Dim s As String = "<email><to></to><from></from><subject></subject><message><![CDATA[]]></message><eFormat>TEXT</eFormat></email>"
            xmldom = New XmlDocument
            xmldom.LoadXml(s)

            xmldom.SelectSingleNode("//to").InnerText = emTo
            xmldom.SelectSingleNode("//from").InnerText = emFrom
            xmldom.SelectSingleNode("//subject").InnerText = emSubject
            xmldom.SelectSingleNode("//message").InnerText = emBody
            SendMail("", xmldom)

        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' The document must contain subject and message nodes, and every other node is optional. An
    ''' exception before the recipient loop aborts the whole send and reaches SendDBMail.
    ''' </summary>
    Private Sub SendMail(ByVal xEmlFileName As String, ByVal xmldom As XmlDocument)

        Dim xFrom = "", sFrom = "", sSubject = "", sBody = "", sSender = "", eFormat = ""
        Dim sReplyToAddress As String
        Dim xccAdr As String, xbccAdr As String

        Dim mLog As mailLog

        Dim mName As String, contDis As String, cid As String

        Dim largestAttachment As Int64
        Dim largeAttachmentUrl As String
        Dim largeAttachemtnPath As String
        Dim attSize As Int64

        Dim oFilesToAttachF As List(Of String)
        Dim attachmentFiles As String
        Dim localFilePath As String

        Dim dbFl As New DBFile

        Dim SmtpMail As SmtpClient = New SmtpClient
        Dim mailMsg As New MailMessage


        ' With no settings, the client uses localhost on port 25 without credentials or SSL.
        If Len(eSmtpHost) < 1 Then eSmtpHost = "localhost"
        SmtpMail.Host = eSmtpHost
        If Len(eSmtpPort) < 1 Then eSmtpPort = 25
        eSmtpPort = CType(eSmtpPort, Integer)
        SmtpMail.Port = eSmtpPort


        If Len(eSmtpLogin) > 0 Then
            SmtpMail.UseDefaultCredentials = False
            SmtpMail.Credentials = New NetworkCredential(eSmtpLogin, eSmtpPassword)
        End If

        If Len(eEnableSsl) > 0 Then
            ' A value that cannot convert to Boolean throws here, and the send fails.
            SmtpMail.EnableSsl = CType(eEnableSsl, Boolean)
        Else
            SmtpMail.EnableSsl = False
        End If

        Dim key As String

        For Each key In customHeaders.Keys
            mailMsg.Headers.Add(key, customHeaders(key))
        Next

        If Not IsNothing(xmldom.SelectSingleNode("//from")) Then xFrom = xmldom.SelectSingleNode("//from").InnerText
        If Not IsNothing(xmldom.SelectSingleNode("//fromName")) Then sFrom = xmldom.SelectSingleNode("//fromName").InnerText

        sSubject = xmldom.SelectSingleNode("//subject").InnerText
        sBody = xmldom.SelectSingleNode("//message").InnerText

        ' A missing eFormat node or an empty one means HTML. Only "HTML" exactly also means HTML,
        ' and any other value, such as "TEXT", gives plain text.
        If Not IsNothing(xmldom.SelectSingleNode("//eFormat")) Then eFormat = xmldom.SelectSingleNode("//eFormat").InnerText Else eFormat = "HTML"
        If Not IsNothing(xmldom.SelectSingleNode("//sender")) Then sSender = xmldom.SelectSingleNode("//sender").InnerText


        mailMsg.Subject = sSubject
        If Len(eFormat) < 1 Then
            ' From here on eFormat holds "True" or "False" as text. The large-attachment branch
            ' reads it back with CBool.
            eFormat = True
        ElseIf eFormat = "HTML" Then
            eFormat = True
        Else
            eFormat = False
        End If
        mailMsg.IsBodyHtml = CType(eFormat, Boolean)

        mailMsg.Body = sBody

        If Len(xFrom) > 0 Then
            If Len(sFrom) > 0 Then
                mailMsg.From = New MailAddress(xFrom, sFrom)
            Else
                mailMsg.From = New MailAddress(xFrom)
            End If
        End If
        If Len(sSender) > 0 Then
            mailMsg.Sender = New MailAddress(sSender)
        End If

        Dim oNodeL As XmlNodeList
        Dim sAdr As Object

        ' One replyTo node may list several addresses. Each is added on its own, so a malformed
        ' address is skipped without losing the others.
        oNodeL = xmldom.SelectNodes("//replyTo")

        For Each oNode As XmlNode In oNodeL
            sReplyToAddress = oNode.InnerText


            sAdr = getDelimitedAddresses(sReplyToAddress)
            For Each sxdr In sAdr
                Try
                    mailMsg.ReplyToList.Add(sxdr)

                Catch ex As Exception

                End Try
            Next
        Next

        oNodeL = xmldom.SelectNodes("//CC")

        For Each oNode As XmlNode In oNodeL
            xccAdr = oNode.InnerText

            sAdr = getDelimitedAddresses(xccAdr)
            For Each sxdr In sAdr
                Try
                    mailMsg.CC.Add(sxdr)

                Catch ex As Exception

                End Try
            Next
        Next

        oNodeL = xmldom.SelectNodes("//BCC")

        For Each oNode As XmlNode In oNodeL
            xbccAdr = oNode.InnerText

            sAdr = getDelimitedAddresses(xbccAdr)
            For Each sxdr In sAdr
                Try
                    mailMsg.Bcc.Add(sxdr)

                Catch ex As Exception

                End Try
            Next
        Next


        oFilesToAttachF = New List(Of String)


        Dim oAtNodeL As XmlNodeList = xmldom.SelectNodes("//attachment")

        For Each oNode As XmlNode In oAtNodeL

            Dim convertType As String = ""
            If Not IsNothing(oNode.Attributes.GetNamedItem("convert")) Then convertType = oNode.Attributes.GetNamedItem("convert").InnerText
            ' Every file is recorded in oFilesToAttachF, including one later replaced by a link,
            ' so HOLD@ recipients still get a copy of it.
            attachmentFiles = Convert(oNode, convertType)
            oFilesToAttachF.Add(attachmentFiles)

            ' The threshold is in thousands of bytes, so the default of 30000 is about 30 MB.
            ' maxAttachmentSize wins over maxPDFAttachmentSize when both are present.
            largestAttachment = 30000

            If Not IsNothing(oNode.SelectSingleNode("maxAttachmentSize")) Then
                largestAttachment = CType(oNode.SelectSingleNode("maxAttachmentSize").InnerText, Int64)
            ElseIf Not IsNothing(oNode.SelectSingleNode("maxPDFAttachmentSize")) Then
                largestAttachment = CType(oNode.SelectSingleNode("maxPDFAttachmentSize").InnerText, Int64)
            End If

            largeAttachmentUrl = ""
            If Not IsNothing(oNode.SelectSingleNode("largeAttachmentUrl")) Then
                largeAttachmentUrl = oNode.SelectSingleNode("largeAttachmentUrl").InnerText
            End If

            largeAttachemtnPath = ""
            If Not IsNothing(oNode.SelectSingleNode("largeAttachmentPath")) Then
                largeAttachemtnPath = oNode.SelectSingleNode("largeAttachmentPath").InnerText
            End If

            Dim fi As New FileInfo(attachmentFiles)

            ' FileInfo.Length throws if the converted file does not exist, which aborts the whole
            ' send.
            attSize = CType(fi.Length, Int64)
            ' The division gives a Double that is rounded back into Int64. For example, 45,600
            ' bytes becomes 45.6 and then 46.
            attSize = attSize / 1000

            ' An oversized file is linked only when both largeAttachmentUrl and
            ' largeAttachmentPath are given. Otherwise it is attached whatever its size.
            If Len(largeAttachmentUrl) > 0 And _
            Len(largeAttachemtnPath) > 0 And _
            attSize > largestAttachment Then

                ' largeAttachmentPath is the destination file name and is overwritten. The link
                ' text is appended per file, so several large files add several links.
                File.Copy(attachmentFiles, largeAttachemtnPath, True)
                If CBool(eFormat) Then
                    sBody = sBody & "<p>" & "Please follow this link to open the attachment: <a href='" & largeAttachmentUrl & "'>" & largeAttachmentUrl & "</a></p>"
                Else
                    sBody = sBody & vbCrLf & vbCrLf & "Please follow this link to open the attachment: " & largeAttachmentUrl
                End If
                mailMsg.Body = sBody
                Continue For


            End If


            Dim attach As Attachment = New Attachment(attachmentFiles)

            mailMsg.Attachments.Add(attach)

        Next

        Dim oResourceL As XmlNodeList = xmldom.SelectNodes("//resource")


        ' The view is built after the attachment loop, so it contains any appended links. It is
        ' added even when no resource nodes exist.
        Dim mView As AlternateView = AlternateView.CreateAlternateViewFromString(mailMsg.Body, Nothing, If(mailMsg.IsBodyHtml, Mime.MediaTypeNames.Text.Html, Mime.MediaTypeNames.Text.Plain))
        For Each oNode As XmlNode In oResourceL

            If Not IsNothing(oNode.Attributes.GetNamedItem("cid")) Then
                cid = oNode.Attributes.GetNamedItem("cid").InnerText

                ' The resource file path is read from the first child of the node's first child. A
                ' cid in the HTML body then refers to it.
                mName = oNode.FirstChild.FirstChild.InnerText
                contDis = GetMimeType(mName)

                Dim img As LinkedResource = New LinkedResource(mName, contDis)
                img.ContentId = cid
                mView.LinkedResources.Add(img)
            End If
        Next

        mailMsg.AlternateViews.Add(mView)

        oNodeL = xmldom.SelectNodes("//to")
        mLog = New mailLog

        For Each oNode As XmlNode In oNodeL
            localFilePath = ""
            Dim sTo As String = oNode.InnerText
            ' Passing the field name makes an empty "to" list log a failure.
            sAdr = getDelimitedAddresses(sTo, "to", xEmlFileName, xmldom)
            For Each sxdr In sAdr


                Try

                    ' An address such as HOLD@C:\drop makes C:\drop a folder into which every
                    ' attachment file is copied. Nothing is sent for it, yet it is still logged as
                    ' OK.
                    If Left(sxdr, 5) = "HOLD@" Then

                        localFilePath = Mid(sxdr, 6)
                        For Each xFileName As String In oFilesToAttachF

                            Dim fN As String = Path.GetFileName(xFileName)
                            Dim addToPath As String = Path.Combine(localFilePath, fN)
                            copyFile(xFileName, addToPath)
                        Next

                        GoTo SKP
                    End If

                    ' Only one "to" address is on the message at a time, so each recipient gets a
                    ' separate send and sees only themselves. CC and BCC go out on every send.
                    mailMsg.To.Add(sxdr)

                    ' Each send reads the parts' streams to their end; the next recipient needs them from the start.
                    For Each att As Attachment In mailMsg.Attachments
                        att.ContentStream.Position = 0
                    Next
                    For Each view As AlternateView In mailMsg.AlternateViews
                        view.ContentStream.Position = 0
                        For Each res As LinkedResource In view.LinkedResources
                            res.ContentStream.Position = 0
                        Next
                    Next
                    SmtpMail.Send(mailMsg)
SKP:

                    mLog.logMail("OK - " & sendGridtxt & " - ", xEmlFileName, sxdr, "", xmldom)
                Catch ex As Exception
                    mLog.logMail("FAILED  - " & sendGridtxt & " - ", xEmlFileName, sxdr, " ERROR:" & ex.ToString, xmldom)
                End Try


                Try
                    ' Removing the address keeps the next recipient's send to a single "to"
                    ' address. A HOLD@ entry was never added, and any error from the removal is
                    ' ignored.
                    mailMsg.To.Remove(New MailAddress(sxdr))

                Catch ex As Exception

                End Try


            Next
        Next

        ' Disposing the attachments releases their file handles. Errors are ignored so that
        ' disposing the message still runs.
        Try
            Dim att As Attachment
            For Each att In mailMsg.Attachments
                att.Dispose()
            Next
        Catch ex As Exception

        End Try
        Try
            mailMsg.Dispose()

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Looks up the "Content Type" value under the extension's HKEY_CLASSES_ROOT key. When the key
    ''' is missing it uses MimeMapping. When the key exists without that value, the result stays
    ''' "application/unknown".
    ''' </summary>
    Public Function GetMimeType(ByVal filePath As String) As String
        Dim mimeType As String = "application/unknown"
        Dim ext As String = Path.GetExtension(filePath).ToLower()
        Dim rk As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(ext)
        If rk IsNot Nothing AndAlso Not rk.GetValue("Content Type") _
            Is Nothing Then
            mimeType = rk.GetValue("Content Type").ToString()

        End If
        If rk Is Nothing Then mimeType = System.Web.MimeMapping.GetMimeMapping(filePath)

        Return mimeType
    End Function

    Private Function getDelimitedAddresses(ByVal xAdr As String, Optional fieldName As String = "", Optional xEmlFileName As String = "", Optional xmldom As XmlDocument = Nothing) As Object

        Dim ret As Object() = {}

        Dim mLog As New mailLog

        If eSmtpUseCommaDelimiter = "true" Then
            '' Deal with comma delimited
            If Len(xAdr) < 3 Then mLog.logMail("FAILED - " & sendGridtxt & " - ", xEmlFileName, xAdr, " ERROR: No email address in '" & fieldName & "' field..", xmldom) : Return ret

            Dim parts As Object() = {}
            Dim xAdr2 As String = Replace(xAdr, ";", ",")
            parts = xAdr2.Split(","c)
            Dim nonEmpty(-1) As Object : Dim count As Integer = 0 : Dim joined As String = ""

            For Each part In parts
                If (part.length) > 0 Then
                    ReDim Preserve nonEmpty(count)
                    nonEmpty(count) = part
                    count += 1
                End If
            Next

            joined = Join(nonEmpty, ",")
            ret = Split(joined, ",")
            If ret.Length < 1 And Len(fieldName) > 0 Then mLog.logMail("FAILED - " & sendGridtxt & " - ", xEmlFileName, xAdr, " ERROR: No email address in '" & fieldName & "' field..", xmldom) : Return nonEmpty
            Return ret
        End If

        Dim vAdr() As String = Split(xAdr, ";")
        Dim rtn As String = ""

        For Each xA As String In vAdr
            If Len(xA) > 3 Then
                If InStr(xA, "@") > 0 Then rtn &= "|" & xA
            End If
        Next

        rtn = Mid(rtn, 2)

        If Len(rtn) > 5 Then ret = Split(rtn, "|")
        If ret.Length < 1 And Len(fieldName) > 0 Then mLog.logMail("FAILED - " & sendGridtxt & " - ", xEmlFileName, xAdr, " ERROR: No email address found in '" & fieldName & "' field..", xmldom)

        Return ret

    End Function

    ''' <summary>
    ''' Returns the text of the first element anywhere in dbmail.config whose name is sKey. The file
    ''' is looked for in the application's startup folder. A missing file or element, or a parse
    ''' error, gives an empty string.
    ''' </summary>
    Private Function setup(ByVal sKey As String) As String

        Try
            Dim xmldom As New XmlDocument


            xmldom.Load(Application.StartupPath & "\dbmail.config")

            If IsNothing(xmldom.SelectSingleNode("//" & sKey)) Then Return ""
            Return xmldom.SelectSingleNode("//" & sKey).InnerText

        Catch ex As Exception
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Returns the path of the file to attach. For "PDF", the path is attPath with every ".html"
    ''' replaced by ".pdf" regardless of case, so C:\out\r.HTML becomes C:\out\r.pdf.
    ''' </summary>
    Private Function Convert(ByVal oNode As XmlNode, convType As String) As String

        Select Case convType
            Case "PDF"
                convPDF(oNode)
                Return Replace(oNode.SelectSingleNode("attPath").InnerText, ".html", ".pdf", 1, -1, CompareMethod.Text)
            Case "XLS"

                Return convXLS(oNode)

            Case Else

                Return convNone(oNode)
        End Select

        Return ""

    End Function

    ''' <summary>
    ''' When enableABCPDF is "true", pdfMode is left empty. Any other value, including a missing
    ''' setting, selects "hiqpdf".
    ''' </summary>
    Public Sub convPDF(ByVal actionNode As XmlNode)

        Dim dbPdf As New dbToPDF
        If setup("enableABCPDF") = "true" Then
            dbPdf.pdfMode = ""
        Else
            dbPdf.pdfMode = "hiqpdf"
        End If
        dbPdf.ConvertToPDF(actionNode)
        dbPdf = Nothing

    End Sub
    ''' <summary>
    ''' The wks, formatDelimiter, textDelimiterASCI and rowDelimiterASCI nodes are required, and a
    ''' missing one throws. Other options default to a header row, no table, UTF8 and en-AU. The
    ''' workbook path is the CSV path with ".csv" replaced by ".xlsx", ignoring case.
    ''' </summary>
    Private Function convXLS(ByVal oNode As XmlNode)

        Dim dbXl As New dbToXLS

        dbXl.csvPath = oNode.SelectSingleNode("attPath").InnerText
        dbXl.excelPath = Replace(dbXl.csvPath, ".csv", ".xlsx", Compare:=CompareMethod.Text)

        dbXl.wks = oNode.SelectSingleNode("wks").InnerText
        If Not IsNothing(oNode.SelectSingleNode("firstRowIsHeader")) Then
            dbXl.firstRowIsHeader = CType(oNode.SelectSingleNode("firstRowIsHeader").InnerText, Boolean)
        Else
            dbXl.firstRowIsHeader = True
        End If

        If Not IsNothing(oNode.SelectSingleNode("presentTable")) Then
            dbXl.presentTable = CType(oNode.SelectSingleNode("presentTable").InnerText, Boolean)
        Else
            dbXl.presentTable = False
        End If

        If Not IsNothing(oNode.SelectSingleNode("tableFormat")) Then
            dbXl.tableFormat = oNode.SelectSingleNode("tableFormat").InnerText
        Else
            dbXl.tableFormat = ""
        End If

        dbXl.formatDelimiter = oNode.SelectSingleNode("formatDelimiter").FirstChild.InnerText
        dbXl.textDelimiterASCI = oNode.SelectSingleNode("textDelimiterASCI").InnerText
        dbXl.rowDelimiterASCI = oNode.SelectSingleNode("rowDelimiterASCI").InnerText


        If Not IsNothing(oNode.SelectSingleNode("textEncoding")) Then
            dbXl.textEncoding = oNode.SelectSingleNode("textEncoding").InnerText
        Else
            dbXl.textEncoding = "UTF8"
        End If
        If Not IsNothing(oNode.SelectSingleNode("dataCulture")) Then
            dbXl.dataCulture = oNode.SelectSingleNode("dataCulture").InnerText
        Else
            dbXl.dataCulture = "en-AU"
        End If

        If Not IsNothing(oNode.SelectSingleNode("columnType")) Then dbXl.columnType = oNode.SelectSingleNode("columnType").InnerText
        If Not IsNothing(oNode.SelectSingleNode("dateFormat")) Then dbXl.dateFormat = oNode.SelectSingleNode("dateFormat").InnerText
        If Not IsNothing(oNode.SelectSingleNode("timeFormat")) Then dbXl.timeFormat = oNode.SelectSingleNode("timeFormat").InnerText
        If Not IsNothing(oNode.SelectSingleNode("decimals")) Then dbXl.decimals = oNode.SelectSingleNode("decimals").InnerText
        If Not IsNothing(oNode.SelectSingleNode("prefix")) Then dbXl.prefix = oNode.SelectSingleNode("prefix").InnerText
        If Not IsNothing(oNode.SelectSingleNode("groupSeparator")) Then dbXl.groupSeparator = oNode.SelectSingleNode("groupSeparator").InnerText
        If Not IsNothing(oNode.SelectSingleNode("decimalSeparator")) Then dbXl.decimalSeparator = oNode.SelectSingleNode("decimalSeparator").InnerText
        If Not IsNothing(oNode.SelectSingleNode("suffix")) Then dbXl.suffix = oNode.SelectSingleNode("suffix").InnerText

        Dim xlf As String
        Dim excFile As String

        xlf = dbXl.convertCSVtoXLS

        ' Any result other than "OK" is raised as an exception, which aborts the send.
        If xlf <> "OK" Then Throw New ApplicationException(xlf)

        excFile = dbXl.excelPath

        If Not IsNothing(oNode.Attributes.GetNamedItem("zip")) Then
            ' The zip attribute is parsed as a Boolean, so "True" or "true" both zip, and text
            ' that cannot convert throws. The path returned by Zip replaces the workbook path.
            If CType(oNode.Attributes.GetNamedItem("zip").InnerText, Boolean) = True Then
                Dim exten As String = Path.GetExtension(excFile)
                Dim zipper As New dbZip
                excFile = zipper.Zip(excFile)
            End If
        End If

        Return excFile

    End Function


    ''' <summary>
    ''' Attaches the file named in attPath's first child. The file is zipped only when the zip
    ''' attribute is exactly "true".
    ''' </summary>
    Private Function convNone(ByVal oNode As XmlNode)
        Dim fN As String = oNode.SelectSingleNode("attPath").FirstChild.InnerText

        If Not IsNothing(oNode.Attributes.GetNamedItem("zip")) Then
            Dim zipCode As String = oNode.Attributes.GetNamedItem("zip").InnerText
            If zipCode = "true" Then
                Dim zipper As New dbZip
                Return zipper.Zip(fN)

            Else
                Return fN
            End If
        Else
            Return fN
        End If

    End Function

    Private Sub setUTF8(ByRef doc As XmlDocument)

        Dim xmlDeclaration As XmlDeclaration = _
        doc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        xmlDeclaration.Encoding = "UTF-8"
        xmlDeclaration.Standalone = "yes"

    End Sub

    ''' <summary>
    ''' Overwrites any file already at saveLocation.
    ''' </summary>
    Private Sub copyFile(ByVal thisFile As String, ByVal saveLocation As String)

        File.Copy(thisFile, saveLocation, True)

    End Sub



End Class
