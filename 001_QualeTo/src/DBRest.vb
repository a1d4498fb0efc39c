Imports System.Xml
Imports System.Web

''' <summary>
''' Turns an XML request description into one outbound HTTP call, wraps the outcome as base64 inside
''' a small XML reply, and writes log files under ~/restLogs. Every method here except setup relies
''' on HttpContext.Current, so the class has to be used inside an ASP.NET request.
''' </summary>
Public Class DBRest
    ''' <summary>
    ''' Shared by setup(); its selectPath is filled in lazily on the first lookup rather than here.
    ''' </summary>
    Dim oSetup As dbConfig = New dbConfig()

    ''' <summary>
    ''' Reads a &lt;rest&gt; document with a txid attribute, targeturl, targetmethod and optional
    ''' proxy, login, password, client certificate, base64 data and header elements, then makes the
    ''' call. Failures inside the Try never reach the caller: they become the response text and
    ''' status. The result is always
    ''' "&lt;rest&gt;&lt;status&gt;…&lt;/status&gt;&lt;response&gt;base64&lt;/response&gt;&lt;/rest&gt;",
    ''' and detailed logs are written afterwards.
    ''' </summary>
    Public Function GetRest(xmlstring As String)

        ' This sets the protocol for every ServicePointManager connection in the process, not just
        ' this request, and it has to run before wctest sends anything.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        Dim timeStamp As String = Date.Now.ToString("d")
        timeStamp = timeStamp.Replace("/", "")

        Dim txid As Object = Nothing
        Dim returnData As String = ""
        Dim returnSuffix As Object = Nothing
        Dim returnXML As String = ""
        Dim errorMessage As String
        ' The status text is rewritten before each parsing step, so a caught exception is reported
        ' with the step that failed, for example "Reading targeturl... Exception: …".
        Dim status As String = "Starting"
        Dim debugFlag As String = "false"
        Dim verboseDebug As String = "false"
        ' these are some datatype declarations
        Dim returnInt As String = ""
        Dim filepath As Object = Nothing
        Dim login As Object = Nothing
        Dim password As Object = Nothing
        Dim proxyurl As String = ""
        Dim proxyport As Integer
        Dim clientcert As Object = Nothing
        Dim certpass As Object = Nothing
        Dim targeturl As Object = Nothing
        Dim headers As New List(Of String)
        Dim data As Object = Nothing
        Dim method As Object = Nothing
        Dim targetXML As XmlDocument
        Dim xNode As XmlNode
        Dim uploadResult As Object

        'WebClient2 adds functionality to the WebClient to return statusCode even when exceptions are thrown.
        Dim wctest As New WebClient2
        ' With UTF-8 set, the string sent by UploadString is encoded as UTF-8, and the string
        ' returned by DownloadString or UploadString is decoded as UTF-8.
        wctest.Encoding = System.Text.Encoding.UTF8

        Try
            'this reads the information from the XML that was passed-in from the XSL.  In the event that a variable
            'like login, password, cert or key are do not apply and are not supplied in the xml, the variable is 
            'declared as nothing. (ie: aspnet_client site may not need username or passwork whereas RPi does).

            status = "Reading input XML"

            targetXML = New XmlDocument()
            ' Malformed XML throws here and is reported with the status "Reading input XML".
            targetXML.LoadXml(xmlstring)

            status = "Reading txid"
            ' The txid is required and must be at least 16 characters. If there is no <rest>
            ' element, SelectSingleNode returns Nothing, and the Attributes access throws; that is
            ' also reported under "Reading txid".
            If Not IsNothing(targetXML.SelectSingleNode("//rest").Attributes.GetNamedItem("txid")) Then
                txid = targetXML.SelectSingleNode("//rest").Attributes.GetNamedItem("txid").InnerText
                If txid.length < 16 Then
                    Throw New ApplicationException("Transaction ID must be longer than 15 characters.")
                End If
            Else
                Throw New ApplicationException("Transaction ID not found.")
            End If

            status = "Reading timeoutsec"
            If Not IsNothing(targetXML.SelectSingleNode("//rest").Attributes.GetNamedItem("timeoutsec")) Then
                ' The attribute is in seconds, so "30" becomes 30000 ms; without it the timeout is
                ' 15000 ms. A non-numeric value fails CLng and ends the call before any request is
                ' made.
                wctest.dbTimeoutMsec = CLng(targetXML.SelectSingleNode("//rest").Attributes.GetNamedItem("timeoutsec").InnerText) * 1000
            Else
                wctest.dbTimeoutMsec = 15000
            End If

            status = "Reading debug"
            If Not IsNothing(targetXML.SelectSingleNode("//rest").Attributes.GetNamedItem("debug")) Then
                ' Lowercased, so "True" and "TRUE" both switch on the debug log written after the
                ' call.
                debugFlag = targetXML.SelectSingleNode("//rest").Attributes.GetNamedItem("debug").InnerText.ToLower
            End If

            status = "Reading targeturl"
            ' The URL text comes from the element's first child node; an empty value aborts with
            ' the step name as the message.
            If targetXML.SelectSingleNode("//targeturl").FirstChild.InnerText.Length > 0 Then
                targeturl = targetXML.SelectSingleNode("//targeturl").FirstChild.InnerText
            Else
                Throw New ApplicationException(status)
            End If

            status = "Reading targetmethod"
            ' The method is later compared case-sensitively with "GET" and "UPLOAD". Any other
            ' value, such as "POST" or "PUT", is sent as the verb to UploadString.
            If targetXML.SelectSingleNode("//targetmethod").InnerText.Length > 0 Then
                method = targetXML.SelectSingleNode("//targetmethod").InnerText
            Else
                Throw New ApplicationException(status)
            End If

            status = "Reading proxyurl"
            If Not IsNothing(targetXML.SelectSingleNode("//proxyurl")) Then
                If Not IsNothing(targetXML.SelectSingleNode("//proxyurl").FirstChild) Then
                    proxyurl = targetXML.SelectSingleNode("//proxyurl").FirstChild.InnerText
                End If
            End If

            status = "Reading proxyport"
            If Not IsNothing(targetXML.SelectSingleNode("//proxyport")) Then
                If Not IsNothing(targetXML.SelectSingleNode("//proxyport").FirstChild) Then
                    ' The text is implicitly converted to Integer, so non-numeric text throws.
                    ' When no port is given, proxyport stays 0.
                    proxyport = targetXML.SelectSingleNode("//proxyport").FirstChild.InnerText
                End If
            End If

            status = "Reading filepath"
            ' A file path is only required for UPLOAD. MapPath resolves it relative to the current
            ' request.
            If method = "UPLOAD" Then
                If targetXML.SelectSingleNode("//filepath").FirstChild.InnerText.Length > 0 Then
                    filepath = HttpContext.Current.Server.MapPath(targetXML.SelectSingleNode("//filepath").FirstChild.InnerText)
                Else
                    Throw New ApplicationException(status)
                End If
            End If

            status = "Reading login"
            If Not IsNothing(targetXML.SelectSingleNode("//login")) Then
                If Not IsNothing(targetXML.SelectSingleNode("//login").FirstChild) Then
                    login = targetXML.SelectSingleNode("//login").FirstChild.InnerText
                End If
            End If

            status = "Reading password"
            If Not IsNothing(targetXML.SelectSingleNode("//password")) Then
                If Not IsNothing(targetXML.SelectSingleNode("//password").FirstChild) Then
                    password = targetXML.SelectSingleNode("//password").FirstChild.InnerText
                End If
            End If

            status = "Checking if a client certificate is required "
            If Not IsNothing(targetXML.SelectSingleNode("//clientcert")) Then
                If Not IsNothing(targetXML.SelectSingleNode("//clientcert").FirstChild) Then
                    clientcert = targetXML.SelectSingleNode("//clientcert").FirstChild.InnerText
                    ' The certificate file name is resolved under a CertificatesDB folder relative
                    ' to the current request. certpass is only read when a <clientcert> element
                    ' exists.
                    clientcert = HttpContext.Current.Server.MapPath("CertificatesDB/" & clientcert)
                End If
                If Not IsNothing(targetXML.SelectSingleNode("//clientcertPass")) Then
                    If Not IsNothing(targetXML.SelectSingleNode("//clientcertPass").FirstChild) Then
                        certpass = targetXML.SelectSingleNode("//clientcertPass").FirstChild.InnerText
                    End If
                End If
            End If

            status = "Reading data"
            If Not IsNothing(targetXML.SelectSingleNode("//data")) Then
                ' The <data> text is base64 and is decoded to a UTF-8 string that becomes the
                ' request body. Empty data gives an empty body, and invalid base64 throws under
                ' "Reading data". Without <data>, returnSuffix stays Nothing.
                data = targetXML.SelectSingleNode("//data").InnerText
                returnSuffix = ""
                If data.Length > 0 Then
                    returnSuffix = convertFromBase64(data)
                End If
            End If
            status = "Reading headers"
            ' Each header's first child text goes to Headers.Add(String), which expects "Name:
            ' value" and throws ArgumentException on other text. An empty <header> has no
            ' FirstChild, so it fails with a NullReferenceException.
            Dim xList As XmlNodeList = targetXML.SelectNodes("//header")

            For Each xNode In xList
                headers.Add(xNode.FirstChild.InnerText)
            Next

            status = "WebClient Proxy include process starting"
            If proxyurl.Length > 0 Then
                ' A proxy is only attached when a URL was given; if no port was given, port 0 is
                ' used.
                wctest.Proxy = New Net.WebProxy(proxyurl, proxyport)
            End If

            status = "WebClient Credentials include process starting"
            ' Credentials are attached only when both values were present in the input.
            If Not IsNothing(login) And Not IsNothing(password) Then
                wctest.Credentials = New System.Net.NetworkCredential(login.ToString, password.ToString)
            End If

            status = "WebClient Header include process starting"
            For Each h As String In headers
                wctest.Headers.Add(h)
            Next

            status = "WebClient Certificate include process starting"
            If Not IsNothing(clientcert) Then
                ' The certificate is loaded from the mapped file using the supplied password.
                Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate = New System.Security.Cryptography.X509Certificates.X509Certificate(clientcert.ToString(), certpass.ToString())
                wctest.ClientCertificates.Add(cert)
            End If

            ' this will attempt a download of the URI specified in the wb.DownloadString call and sets the returnData variable with the payload
            ' of the web site.  In the case of received errors, the returned HTTP statue codes are accepted here and returnData set with the full
            ' error message left by the remote end. 2xx responses are returned without error events.
            status = "WebClient Hit starting with method '" & method & "'"
            If method = "GET" Then
                ' GET returns the body as a string. UPLOAD sends the file with UploadFile's
                ' default verb and decodes the returned bytes as UTF-8. Any other verb sends
                ' returnSuffix as the body.
                returnData = wctest.DownloadString(targeturl)
            ElseIf method = "UPLOAD" Then
                uploadResult = wctest.UploadFile(targeturl, filepath)
                returnData = System.Text.Encoding.UTF8.GetString(uploadResult)
            Else
                returnData = wctest.UploadString(targeturl, method, returnSuffix)
            End If
            ' The integer status code is stored as text through implicit conversion.
            returnInt = wctest.StatusCode

        Catch ex2 As System.Net.WebException
            'system.net.webexception is thrown when the http status indicates an error at the endpoint.  The steam contains our needed information
            'take the error message and flip the stream attached to it into the objStream object
            If Not IsNothing(ex2.Response) Then
                ' When the server answered with an error status, its body is appended after the
                ' exception message, and getStatusCode recovers the HTTP code, for example 404.
                returnData = ex2.Message & ":" & New System.IO.StreamReader(ex2.Response.GetResponseStream()).ReadToEnd()
                returnInt = getStatusCode(ex2.Response, ex2.HResult) 'the named function will try to refine the HTTP code that triggered the exception
            Else
                ' Without a response, for example on a DNS failure or timeout, the status becomes
                ' the HResult. That is a negative number of more than three characters, so the 2xx
                ' test below treats it as a failure.
                returnData = ex2.Message
                If Not IsNothing(ex2.InnerException) Then
                    returnData &= ex2.InnerException.ToString
                End If
                returnInt = ex2.HResult
            End If
            ' The step name is prefixed so the caller can see how far processing got.
            returnData = status & "... Exception: " & returnData
        Catch ex3 As Exception
            ' Validation, XML and IO errors report their HResult as the status, so they are logged
            ' as failures.
            returnInt = ex3.HResult
            returnData = status & "... Exception: " & ex3.ToString
        End Try

        Dim strDateTime As String
        Dim rnd5 As String
        Dim base64Output As String = ""

        ' Now is implicitly converted to a string in the current culture's date and time format.
        strDateTime = Now()
        ' Five random lowercase letters are used so that two logs for the same txid get different
        ' file names.
        rnd5 = PadRightRandom("", 5)

        ' Base64 keeps arbitrary response content, including markup, from breaking the XML
        ' envelope.
        base64Output = convertTobase64(returnData)

        returnXML = "<rest><status>" & returnInt & "</status><response>" & base64Output & "</response></rest>"

        Dim loggedInput As String = xmlstring
        ' A plain string Replace masks every occurrence of the password text anywhere in the
        ' logged input, including inside other fields that happen to contain it.
        If Not IsNothing(password) AndAlso password.ToString().Length > 0 Then loggedInput = loggedInput.Replace(password.ToString(), "********")
        If Not IsNothing(certpass) AndAlso certpass.ToString().Length > 0 Then loggedInput = loggedInput.Replace(certpass.ToString(), "********")

        ' A one-line summary goes to the shared "rest" log. The file-count limit is off here, so
        ' this line is still written when the folder holds more than 1000 files.
        logVerbose(returnInt & ", " & txid & ", " & strDateTime, "rest", 300, False)

        ' Only a three-character code starting with "2" counts as success, for example "200" or
        ' "204"; "301", "0" and negative HResults all produce the detailed error log.
        If Not (returnInt.Length = 3 And Left(returnInt, 1) = "2") Then

            errorMessage = "TXID: " & txid & ControlChars.NewLine
            errorMessage &= "STATUS: " & returnInt & ControlChars.NewLine
            errorMessage &= "TIME: " & strDateTime & ControlChars.NewLine & ControlChars.NewLine

            errorMessage &= "XML INPUT: " & ControlChars.NewLine & loggedInput & ControlChars.NewLine & ControlChars.NewLine
            errorMessage &= "PLAIN INPUT DATA: " & ControlChars.NewLine & returnSuffix & ControlChars.NewLine & ControlChars.NewLine

            errorMessage &= "XML RETURN: " & ControlChars.NewLine & returnXML & ControlChars.NewLine & ControlChars.NewLine
            errorMessage &= "PLAIN RETURN DATA: " & ControlChars.NewLine & returnData & ControlChars.NewLine & ControlChars.NewLine

            ' The txid becomes part of a file name, which is why logVerbose checks that the
            ' resolved path stays inside restLogs.
            logVerbose(errorMessage, txid & "_" & rnd5 & "_RestErr", 300, True)

        End If

        ' If the restDebug lookup throws, the default "false" is used. Either this setting or the
        ' per-request debug attribute writes a full log even when the call succeeded.
        verboseDebug = setup("restDebug", False, "false")
        If debugFlag = "true" Or verboseDebug = "true" Then

            errorMessage = "TXID: " & txid & ControlChars.NewLine
            errorMessage &= "STATUS: " & returnInt & ControlChars.NewLine
            errorMessage &= "TIME: " & strDateTime & ControlChars.NewLine & ControlChars.NewLine

            errorMessage &= "XML INPUT: " & ControlChars.NewLine & loggedInput & ControlChars.NewLine & ControlChars.NewLine
            errorMessage &= "PLAIN INPUT DATA: " & ControlChars.NewLine & returnSuffix & ControlChars.NewLine & ControlChars.NewLine

            errorMessage &= "XML RETURN: " & ControlChars.NewLine & returnXML & ControlChars.NewLine & ControlChars.NewLine
            errorMessage &= "PLAIN RETURN DATA: " & ControlChars.NewLine & returnData & ControlChars.NewLine & ControlChars.NewLine

            logVerbose(errorMessage, txid & "_" & rnd5 & "_RestDebug", 300, True)

        End If

        ' The envelope is returned whether or not the call succeeded; callers have to inspect
        ' <status>.
        Return returnXML


    End Function

    ''' <summary>
    ''' The response is cast to HttpWebResponse to read its status code. A response of any other
    ''' type fails the cast and falls back to systemCode, the exception's HResult.
    ''' </summary>
    Private Function getStatusCode(resp, systemCode)
        Dim statusCodeInt As Integer
        Try
            statusCodeInt = CType(resp, Net.HttpWebResponse).StatusCode
        Catch ex As Exception
            statusCodeInt = systemCode
        End Try
        Return statusCodeInt
    End Function

    ''' <summary>
    ''' Appends intext to ~/restLogs/&lt;machine&gt;_&lt;insuffix&gt;.txt and rotates the file once
    ''' it passes fSizeMaxKB*1000 bytes, keeping two older copies. If anything fails, an alert mail
    ''' is sent instead, throttled per application.
    ''' </summary>
    Public Sub logVerbose(intext As String, insuffix As String, Optional ByVal fSizeMaxKB As Integer = 300, Optional ByVal bFileCountLimit As Boolean = True)
        Dim errorEncountered = False

        ' The machine name is reduced by getNormalisedText to letters, digits, spaces and hyphens,
        ' at most 12 characters.
        Dim dataFolder As String = HttpContext.Current.Server.MapPath("~/restLogs/" & getNormalisedText(System.Environment.MachineName, 12) & "_" & insuffix)
        Dim dataFolderRoot As String = HttpContext.Current.Server.MapPath("~/restLogs")
        Dim errorFilename As String = dataFolder & ".txt"
        Dim errorFilename_OLD As String = dataFolder & "_OLD.txt"
        Dim logFileSize As Long
        Dim logFileCount As Integer
        Dim errorFilename_OLD2 As String

        'Notes:
        'This app does not clean-up too-old log files.  A server crontab will be used to delete
        'the logs more than a few weeks old. If need be because the crontab broke, this app will
        'begin to throw errors if there are too many files in the rest log directory (> 1000 files)

        logFileCount = System.IO.Directory.GetFiles(dataFolderRoot).Length

        'manage the size of the log file.  If it gets bigger than some max kb size, then the logger will
        'create a new file and leave the old one as is.

        errorFilename_OLD2 = dataFolder & "_OLD2.txt"

        Try

            'The log file has to stay inside the rest log directory
            Dim rootFull As String = System.IO.Path.GetFullPath(dataFolderRoot).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            ' Comparing full paths against the root plus a trailing separator rejects a suffix
            ' containing "..\" that resolves outside restLogs, and also rejects a sibling folder
            ' such as restLogsX.
            If Not System.IO.Path.GetFullPath(errorFilename).StartsWith(rootFull, StringComparison.OrdinalIgnoreCase) Then
                Throw New ApplicationException("Log file name is outside the REST log folder (/restLogs).")
            End If

            'To prevent the logger from using all the servers storage space by throwing unending errors without anyone noticing.
            'Unless someone cleans out the directory regularly
            If logFileCount > 1000 And bFileCountLimit = True Then
                ' The count covers every file in the folder, rotated copies included, and is only
                ' enforced when bFileCountLimit is True.
                Throw New ApplicationException("***WARNING*** more than 1000 files in REST log folder (/restLogs).  Logging has stopped.  Remove older files from that folder***")
            End If

            Dim objStreamWriter As System.IO.StreamWriter

            'We need to reset the error log once it gets too big
            If Not System.IO.File.Exists(errorFilename) Then
                objStreamWriter = System.IO.File.CreateText(errorFilename)
            Else
                Dim logFileInfo As System.IO.FileInfo = New System.IO.FileInfo(errorFilename)
                logFileSize = logFileInfo.Length
                ' Example: with fSizeMaxKB 300 the limit is 300000 bytes. At 300001 bytes, _OLD2
                ' is deleted, _OLD becomes _OLD2, the current file becomes _OLD and a new file is
                ' started. The deletes come first because File.Move throws when the destination
                ' already exists.
                If logFileSize > fSizeMaxKB * 1000 Then
                    If System.IO.File.Exists(errorFilename_OLD2) Then
                        System.IO.File.Delete(errorFilename_OLD2)
                    End If
                    If System.IO.File.Exists(errorFilename_OLD) Then
                        System.IO.File.Move(errorFilename_OLD, errorFilename_OLD2)
                    End If
                    System.IO.File.Move(errorFilename, errorFilename_OLD)
                    objStreamWriter = System.IO.File.CreateText(errorFilename)
                Else
                    ' Below the limit, the new line is appended to the existing file.
                    objStreamWriter = System.IO.File.AppendText(errorFilename)
                End If
            End If

            'And now write error information to the text file.
            objStreamWriter.WriteLine(intext)
            ' Closing flushes the line to disk.
            objStreamWriter.Close()

        Catch ex As Exception
            ' Any failure, including the path check, the count limit or an IO error, only sets the
            ' flag, so logging never throws into GetRest.
            errorEncountered = True
        End Try

        If errorEncountered = True Then
            Try

                'send the emergency message to the admin.
                'Most common error here is that the httpcontext for the application does not exist (ex: called from a sub thread).
                'Emails have to be sent from the email object with parameters.
                Dim lastSent = HttpContext.Current.Application("lastSentTime")
                ' Sends at most one mail every 5 minutes per application. When no time is stored
                ' yet, CDate(Nothing) gives the minimum date, so DateDiff is large and the mail is
                ' sent.
                If IsNothing(HttpContext.Current.Application("lastSentTime")) Or (DateDiff(DateInterval.Minute, CDate(lastSent), Now) >= 5) Then
                    ' The time is stored before sending, so a failed send also suppresses further
                    ' attempts for 5 minutes.
                    HttpContext.Current.Application("lastSentTime") = Now
                    Dim cfg As dbConfig = New dbConfig()
                    Dim oMail As DBMail = New DBMail()
                    oMail.eFormat = False
                    oMail.eFrom = cfg.Setup("adminEmail")
                    oMail.eTo = cfg.Setup("adminEmail")
                    oMail.eSubject = "REST - GalbeZa Error Notification from " & GetCurrentURL()
                    oMail.eMessage = "***WARNING*** more than 1000 files in REST log folder (/restLogs).  Detailed error logging has stopped.  Remove older files from that folder to resume logging.***" & vbNewLine & vbNewLine
                    ' This exception, like any other here, is swallowed by the empty Catch, so a
                    ' failed alert never reaches the caller.
                    If Not oMail.SendMail() Then
                        Throw New ApplicationException("Error in sending email")
                    End If
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Function GetCurrentURL() As String
        'note: this function will return scheme, host, port and path.  Much like
        'join(request.servervariables("HTTP_HOST"), request.servervariables("SCRIPT_NAME"))
        'but understands port number and alternative protocols behind the haproxy server
        Dim sProto As String = LCase(HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_PROTO"))
        If Len(sProto) = 0 Then
            If LCase(HttpContext.Current.Request.ServerVariables("HTTPS")) = "on" Then
                sProto = "https"
            Else
                sProto = "http"
            End If
        End If
        Dim sHost As String = LCase(HttpContext.Current.Request.Url.Host)
        Dim sPort As String = HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_PORT")
        If Len(sPort) = 0 Then
            sPort = HttpContext.Current.Request.ServerVariables("SERVER_PORT")
        End If
        Dim sPortAdded As String = ""
        If sProto = "http" And sPort <> "80" Then
            sPortAdded = ":" & sPort
        ElseIf sProto = "https" And sPort <> "443" Then
            sPortAdded = ":" & sPort
        Else
            sPortAdded = ""
        End If
        ' The URL server variable holds the path without the query string.
        Dim sUrl As String = HttpContext.Current.Request.ServerVariables("URL")
        sProto = sProto & "://" & sHost & sPortAdded & sUrl
        Return sProto
    End Function

    ''' <summary>
    ''' Encodes the string's UTF-8 bytes as base64, so "hi" becomes "aGk=".
    ''' </summary>
    Private Function convertTobase64(s As String)
        Dim byt As Byte() = System.Text.Encoding.UTF8.GetBytes(s)
        Dim base64Output As String = Convert.ToBase64String(byt)
        Return base64Output
    End Function

    ''' <summary>
    ''' The inverse of convertTobase64; text that is not valid base64 throws FormatException.
    ''' </summary>
    Private Function convertFromBase64(str As String)
        Dim newByt As Byte() = System.Convert.FromBase64String(str)
        Return System.Text.Encoding.UTF8.GetString(newByt)
    End Function

    ''' <summary>
    ''' Removes everything except ASCII letters, digits, spaces and hyphens, then truncates when
    ''' maxLen is positive, so "WEB_01.local" with maxLen 12 gives "WEB01local". The fallback text
    ''' is returned only if Replace throws, for example on Nothing input.
    ''' </summary>
    Private Function getNormalisedText(inText As String, Optional maxLen As Integer = 0)
        Dim outText As String = "COULDnotDECODE"
        Try
            Dim objAlphaNumericOnly As New System.Text.RegularExpressions.Regex("[^a-zA-Z0-9 -]")
            outText = objAlphaNumericOnly.Replace(inText, "")
        Catch ex As Exception

        End Try
        If maxLen > 0 Then outText = Left(outText, maxLen)
        Return outText
    End Function

    ''' <summary>
    ''' Appends one character per loop until finalLength is reached. Int(25 * Rnd() + 97) yields
    ''' codes 97 to 121, which are "a" to "y". An input already at or beyond finalLength is returned
    ''' unchanged.
    ''' </summary>
    Private Function PadRightRandom(stringToPad As String, finalLength As Integer) As String
        While stringToPad.Length < finalLength
            Dim outString As String = ""
            Dim j = 121
            Dim i = 97
            Randomize()
            outString &= Chr(Int((j - i + 1) * Rnd() + i))
            stringToPad &= outString
        End While
        Return stringToPad
    End Function
    ''' <summary>
    ''' Sets the selector to "//setup" on first use and then looks up sKey. Any exception from the
    ''' lookup returns defaultReturn instead.
    ''' </summary>
    Protected Friend Function setup(sKey As String, Optional bTest As Boolean = False, Optional defaultReturn As String = "") As String
        If Len(oSetup.selectPath) = 0 Then
            oSetup.selectPath = "//setup"
        End If
        Dim ret As String
        Try
            ret = oSetup.GetValue(sKey, bTest)
        Catch ex As Exception
            ret = defaultReturn
        End Try
        Return ret
    End Function
End Class

''' <summary>
''' An HTTP handler that reads the request body as UTF-8 and writes it back as plain text, prefixed
''' with "Result Data: ".
''' </summary>
Public Class dbRestHandler
    Implements IHttpHandler

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "text/plain"
        ' nosniff tells browsers not to reinterpret the echoed body as another content type.
        context.Response.Headers.Add("X-Content-Type-Options", "nosniff")
        Dim sr As New System.IO.StreamReader(context.Request.InputStream, System.Text.Encoding.UTF8)
        Dim bodyText As String = sr.ReadToEnd()
        context.Response.Write("Result Data: " & bodyText)
    End Sub

    ''' <summary>
    ''' Returning False makes ASP.NET create a new handler instance for each request rather than
    ''' reuse this one.
    ''' </summary>
    ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
