' Handles an HTTP request whose body is XML listing SMS messages, each with phone numbers and
' attributes. It logs the body with webServiceKey masked and checks that key through
' dbSecure.checkToken. It then sends every message to every phone through Amazon SNS and answers
' with smsStatus XML holding one phoneStatus per attempted phone. A failure in parsing, the key
' check or setup is answered with a single msgError. Real publishing happens only when the query
' string has live=yes, which ProcessRequest stores in sLiveMode for SendOnePhone to read.
Imports System
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Xml
Imports Newtonsoft
Imports Amazon.SimpleNotificationService
Imports Amazon.SimpleNotificationService.Model

Public Class dbsms
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' Set per request from the "live" query value; only the exact, case-sensitive "yes" turns on
    ''' real publishing.
    ''' </summary>
    Private sLiveMode As String = ""
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim xmlDataIn As String
        Dim statusPrefix As String
        Dim statusSuffix As String
        Dim oLog As New dbLogs
        Dim oSecure As New dbSecure
        Dim oxIn As New xml.XmlDocument
        Dim oxOut As xml.XmlDocument
        Dim oReader As System.IO.StreamReader
        Dim returnValue As String
        Dim sPrefix As String = "SMS"
        Dim msgStatus As String

        msgStatus = ""
        sLiveMode = context.Request.QueryString.Item("live")
        oReader = New System.IO.StreamReader(context.Request.InputStream)
        xmlDataIn = oReader.ReadToEnd
        statusPrefix = "<smsStatus><msgError><![CDATA["
        statusSuffix = "]]></msgError></smsStatus>"

        Try
            oxIn.LoadXml(xmlDataIn)
            ' The parsed document is logged through maskedXml, so the key's value never reaches
            ' the log.
            oLog.logVerbose(maskedXml(oxIn), sPrefix, 300)
        Catch ex As Exception
            ' Text that failed to parse can't go through maskedXml, so a regex masks it instead;
            ' Singleline lets a key span lines, and the lazy .*? masks each occurrence separately.
            oLog.logVerbose(Regex.Replace(xmlDataIn, "<webServiceKey>.*?</webServiceKey>", "<webServiceKey>*****</webServiceKey>", RegexOptions.Singleline), sPrefix, 300)
            msgStatus = statusPrefix + getExc(ex) + statusSuffix
            oLog.logVerbose(msgStatus, sPrefix, 300)
            context.Response.Write(msgStatus)
            Exit Sub
        End Try

        Try
            ' A request with no webServiceKey element throws NullReferenceException here, which
            ' the catch below reports as a failed check.
            If Not oSecure.checkToken("webServiceKey", oxIn.SelectSingleNode("//webServiceKey").InnerText) Then
                msgStatus = statusPrefix & "Failed security token check" & statusSuffix
                oLog.logVerbose(msgStatus, sPrefix, 300)
                context.Response.Write(msgStatus)
                Exit Sub
            End If
        Catch ex As Exception
            msgStatus = statusPrefix & "Failed security token check - " & getExc(ex) + statusSuffix
            oLog.logVerbose(msgStatus, sPrefix, 300)
            context.Response.Write(msgStatus)
            Exit Sub
        End Try

        Try
            '------- Success, send it...
            oxOut = SendAll(oxIn)
            oLog.logVerbose(XDocument.Parse(oxOut.OuterXml).ToString(), sPrefix, 300)
            context.Response.Write(oxOut.OuterXml)
        Catch ex As Exception
            msgStatus = statusPrefix & "Failed in sending SMS - " & getExc(ex) + statusSuffix
            oLog.logVerbose(msgStatus, sPrefix, 300)
            context.Response.Write(msgStatus)
        End Try

    End Sub

    Private Function maskedXml(oDoc As xml.XmlDocument) As String
        ' A deep clone is masked so oxIn keeps the real key for the token check that follows.
        Dim oCopy As xml.XmlDocument = CType(oDoc.CloneNode(True), xml.XmlDocument)
        For Each oNode As xml.XmlNode In oCopy.SelectNodes("//webServiceKey")
            oNode.InnerText = "*****"
        Next
        Return XDocument.Parse(oCopy.OuterXml).ToString()
    End Function

    Private Function SendAll(oxIn As xml.XmlDocument) As xml.XmlDocument
        Dim stRegion As String
        Dim stKey As String
        Dim stPass As String
        Dim stSMSConfigName As String
        Dim stopOnErrorCount As Integer = 100
        Dim errorCount As Integer = 0
        Dim oxOut As New xml.XmlDocument
        Dim oxTemp As xml.XmlDocument
        Dim sns As Amazon.SimpleNotificationService.AmazonSimpleNotificationServiceClient
        Dim msgList As xml.XmlNodeList
        Dim attrList As xml.XmlNodeList

        stKey = ""
        stPass = ""
        stRegion = ""

        '--- Initialize the outgoing xml returned string...
        oxOut.LoadXml("<smsStatus></smsStatus>")

        '----- Setup basic Amazon AWS SNS environment . . .
        stSMSConfigName = oxIn.SelectSingleNode("//SMSParamName").InnerText

        Dim oSecure As dbSecure
        Dim oConfig As New dbConfig
        ' The config name is quoted with xpathLiteral, so a name holding quotes still forms a
        ' valid XPath predicate.
        oConfig.selectPath = "//keySpec[@name=" & xpathLiteral(stSMSConfigName) & "]"
        stKey = oConfig.GetValue("SNSKey", False)
        stPass = oConfig.GetValue("SNSPass", False)
        stRegion = oConfig.GetValue("SNSRegion", False)

        '----- Setup the Amazon Session
        sns = New Amazon.SimpleNotificationService.AmazonSimpleNotificationServiceClient(stKey, stPass, Amazon.RegionEndpoint.GetBySystemName(stRegion))

        '----- Get to the stop on error default . . .
        Try
            ' The element's text is converted implicitly to Integer; a missing element or text
            ' such as "abc" falls to the catch and leaves 100.
            stopOnErrorCount = oxIn.SelectSingleNode("//stopOnErrorCount").InnerText
        Catch ex As Exception
            stopOnErrorCount = 100
        End Try

        '----- Loop each message and send for each phone number associated with the message
        For Each oMsg As xml.XmlNode In oxIn.SelectNodes("//message")
            '----- Get all the basic information...
            Dim stMsgID As String = oMsg.Attributes.GetNamedItem("msgid").InnerText
            Dim stMessage As String = oMsg.SelectSingleNode("messageBody").InnerText
            Dim stSubject As String = oMsg.SelectSingleNode("subject").InnerText
            Dim oPhoneList As xml.XmlNodeList = oMsg.SelectNodes("phones/phone")
            ' --- Load message attributes
            Dim oAttribList As xml.XmlNodeList
            oAttribList = oMsg.SelectNodes("msgAttributes/msgAttribute")
            ' --- Create the local attributes dictionary
            Dim publishAttributes As New Dictionary(Of String, MessageAttributeValue)()
            For Each oAttrib As xml.XmlNode In oAttribList
                Dim attribValue As New MessageAttributeValue()
                attribValue.DataType = oAttrib.Attributes.GetNamedItem("attrType").Value
                attribValue.StringValue = oAttrib.InnerText
                ' Dictionary.Add throws on a repeated attrName, which aborts the whole send rather
                ' than one phone.
                publishAttributes.Add(oAttrib.Attributes.GetNamedItem("attrName").Value, attribValue)
            Next

            For Each oPhone As xml.XmlNode In oPhoneList
                Dim stPhone As String = oPhone.InnerText

                '----- Send to one phone number
                Dim sPhoneStatus As String
                Dim oxStatusPhone As xml.XmlDocument
                oxStatusPhone = New xml.XmlDocument

                ' Each phone gets its own document, so the "//" lookups below and in SendOnePhone
                ' reach only this phone's elements.
                oxStatusPhone.LoadXml("<phoneStatus><phone></phone><msgid></msgid><httpStatus></httpStatus><RequestId></RequestId><MessageID></MessageID><msgError><![CDATA[]]></msgError></phoneStatus>")
                oxStatusPhone.SelectSingleNode("//phone").InnerText = stPhone
                oxStatusPhone.SelectSingleNode("//msgid").InnerText = stMsgID

                Try
                    SendOnePhone(sns, stPhone, stMessage, stSubject, publishAttributes, oxStatusPhone)
                Catch ex As Exception
                    sPhoneStatus = "Phone Error - " & getExc(ex)
                    oxStatusPhone.SelectSingleNode("//phone").InnerText = stPhone
                    ' FirstChild is the CDATA section, so the error text stays inside CDATA.
                    oxStatusPhone.SelectSingleNode("//msgError").FirstChild.InnerText = sPhoneStatus
                    errorCount += 1
                Finally
                    '---- Copy the results for a single phone number to the main returning xml document and check for early return
                    Dim myXmlNode As xml.XmlNode
                    ' The node must be imported because a node from another document can't be
                    ' appended directly; doing it in Finally records successes and failures alike.
                    myXmlNode = oxOut.ImportNode(oxStatusPhone.DocumentElement, True)
                    oxOut.DocumentElement.AppendChild(myXmlNode)
                End Try

                ' The count runs across all messages. With stopOnErrorCount 2, the second failed
                ' phone returns at once, and later phones are neither tried nor listed. With 0,
                ' the result returns after the first phone even if it succeeded.
                If errorCount >= stopOnErrorCount Then
                    Return oxOut
                End If
            Next
        Next
        Return oxOut
    End Function

    Private Sub SendOnePhone(ByRef sns As Amazon.SimpleNotificationService.AmazonSimpleNotificationServiceClient, _
                             aPhone As String, _
                             aMessage As String, _
                             aSubject As String, _
                             aMsgAttributes As Dictionary(Of String, MessageAttributeValue), _
                             oxOut As xml.XmlDocument)

        ' Unless live mode is on, these fixed strings are what the phone status reports.
        Dim sStatus As String = "TestStatus"
        Dim stRequestId As String = "TestREQID"
        Dim stMessageID As String = "TestMGSID"

        If sLiveMode = "yes" Then
            Dim response = sns.Publish(New PublishRequest() With _
            {
              .PhoneNumber = aPhone,
              .Message = aMessage,
              .Subject = aSubject,
              .MessageAttributes = aMsgAttributes
            })
            ' HttpStatusCode.ToString gives the enum name, e.g. "OK", rather than the number.
            sStatus = response.HttpStatusCode.ToString()
            stRequestId = response.ResponseMetadata.RequestId
            stMessageID = response.MessageId
        End If

        oxOut.SelectSingleNode("//httpStatus").InnerText = sStatus
        oxOut.SelectSingleNode("//RequestId").InnerText = stRequestId
        oxOut.SelectSingleNode("//MessageID").InnerText = stMessageID

    End Sub

    ''' <summary>
    ''' XPath 1.0 string literals have no escapes, so the quote kind absent from the value is
    ''' chosen. If both appear, the value is split with concat, e.g. a'b"c becomes
    ''' concat('a',"'",'b"c').
    ''' </summary>
    Private Function xpathLiteral(ByVal sValue As String) As String
        If Not sValue.Contains("'") Then Return "'" & sValue & "'"
        If Not sValue.Contains("""") Then Return """" & sValue & """"
        Return "concat('" & sValue.Replace("'", "',""'"",'") & "')"
    End Function

    ''' <summary>
    ''' Gives the outer message followed by "..." and the inner message, e.g. "Outer...Inner"; only
    ''' one level of inner exception is read.
    ''' </summary>
    Private Function getExc(exc As Exception) As String
        Dim msgString As String = ""

        If Not IsNothing(exc.InnerException) Then
            msgString = "..." & exc.InnerException.Message
        End If
        msgString = exc.Message & msgString
        Return msgString
    End Function


    ''' <summary>
    ''' False makes ASP.NET use a fresh instance per request, so sLiveMode never carries over
    ''' between requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
