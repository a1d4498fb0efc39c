Imports System.IO
Imports System.Web.HttpContext
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.Util
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.CodeDom.Compiler
Imports System.Security.Permissions
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging


Partial Public Class dbSystem

    ''' <summary>
    ''' oSess is created with the page object, so each dbSystem instance carries its own session
    ''' helper for the hit it serves.
    ''' </summary>
    Private oSess As dbSession = New dbSession
    Private oConfig As New dbConfig
    ''' <summary>
    ''' oSetup is a second config reader that points at the setup section. PageLoad sets its path,
    ''' and PageError sets it again before falling back to the setup value for detailed errors.
    ''' </summary>
    Private oSetup As New dbConfig
    ''' <summary>
    ''' oConLimit reads the connectionSpecs section. If that read throws it is set to Nothing, so
    ''' any code that uses it must allow for Nothing.
    ''' </summary>
    Private oConLimit As New dbConfig

    Private oEnc As New encdec
    ''' <summary>
    ''' oXmlRequest holds the parsed request body. PageLoad fills it only when the body is
    ''' non-empty, then passes it to HandleAjaxCall or GetWebService.
    ''' </summary>
    Private oXmlRequest As New XmlDocument
    Private endTag As String = String.Empty
    Private oHit As dbHIT
    Private oRest As New DBRest
    Dim poolingType As String = "none"

    Dim context As HttpContext = HttpContext.Current
    Dim qcode As String
    Dim SID As String
    ''' <summary>
    ''' PageLoad sets this to INIT, then may change it to AJAXCALL or WEBSERVICE. PageError treats
    ''' the value XSSCHECK like a request-validation failure when it picks the message to show.
    ''' </summary>
    Private hitPhase As String  'INIT / FILEUPLOAD /AJAXCALL / WEBSERVICE
    Dim lastInput As String
    Dim lastOutput As String
    Dim lastAction As String
    Dim RDUploadParser As String = ""
    Dim oUploadParser As New dbHtmlParser

    ''' <summary>
    ''' This keeps only the most recent incoming payload. The browserDebug dump in HandleAjaxCall
    ''' reads it.
    ''' </summary>
    Private lastDataFromBrowser As String
    Private lastDataToBrowser As String
    ''' <summary>
    ''' The clock ticks are reduced modulo Integer.MaxValue so that the seed fits the Integer
    ''' parameter of Random.
    ''' </summary>
    Private objRandom As New Random(CType(DateTime.Now.Ticks Mod Integer.MaxValue, Integer))


    Private Const IDBROWSER_TIMEOUT_MINUTES As Integer = 11550
    ''' <summary>
    ''' The value is in seconds and comes from requestTimeoutSeconds. It defaults to 20 when the
    ''' setting is missing or not numeric, and it is never allowed below 1.
    ''' </summary>
    Dim CONNECTION_TIMEOUT As Integer
    Dim PAGE_TIMEOUT As Integer 'general sessions timeout
    Const BAD_CRASH_TIME_SEC As Integer = 3
    ''' <summary>
    ''' The application state is captured when the object is built. PageLoad reads the shared
    ''' DBHitKey from it.
    ''' </summary>
    Dim oApp = System.Web.HttpContext.Current.Application


    ''' <summary>
    ''' PageError reports an exception in several steps. It writes the intrusion log, logs the error
    ''' to get a reference ID, and builds a message whose detail depends on configuration. The hit
    ''' number then decides whether the reply is a script fragment, a direct write or a redirect to
    ''' errors.aspx. The response always ends at the bottom of the method.
    ''' </summary>
    Public Sub PageError(Optional ByVal oExcp As Exception = Nothing)
        Dim errToReport As Exception
        Dim sErrDisp As String
        Dim sErrID As String
        Dim encMode As Integer
        Dim sMsg As String
        Dim sEncMsg As String
        Dim hitNo As Integer
        Dim sFullError As String
        Dim sServerError As String

        ' When no exception is passed in, the innermost exception behind the server's last error
        ' is used. This depends on the call happening while the server holds a last error.
        If IsNothing(oExcp) Then
            errToReport = context.Server.GetLastError().GetBaseException()
        Else
            errToReport = oExcp
        End If

        'write to intrusion log first:
        Try

            'save to the intrusion log database
            Dim oIntrusionDetector As New dbIntrusionDetector()
            ' The intrusion log is written before anything else. Any failure here is swallowed so
            ' that the error can still be reported to the browser.
            oIntrusionDetector.logIntrusion()

        Catch ex As Exception

        End Try

        ' logErr returns the reference ID shown to the user. An empty ID is replaced with a fixed
        ' code so the message always carries one.
        sErrID = logErr(errToReport.ToString, "PageError", "C:\QualeTo\QualeTo\dbSystem.vb", 108, "")

        If Len(sErrID) = 0 Then
            sErrID = "00001"
        End If

        Dim detail As String = "false"
        Try
            ' The flag comes from the entry-point config. If reading it throws, the default
            ' "false" stays in place. Only an empty result falls through to the setup section,
            ' which has its own default of "false".
            detail = LCase(config("enableDetailedErrorMessages", False, ""))
        Catch ex As Exception

        End Try
        If Len(detail) < 1 Then
            oSetup.selectPath = "//setup"
            detail = LCase(setup("enableDetailedErrorMessages", False, "false"))

        End If


        sMsg = "An error occurred: [" & sErrID & "]"

        ' The exception text is HTML-encoded before it can be placed into markup or script.
        sFullError = context.Server.HtmlEncode(errToReport.Message.ToString())
        sServerError = sFullError
        sErrDisp = ""
        sEncMsg = ""

        ' When detailed errors are off, the exception text is hidden. The exception is
        ' request-validation failures, which are recognised by their message text or the XSSCHECK
        ' phase. For example, "A potentially dangerous Request.Form value..." becomes the generic
        ' unsafe-input notice.
        If Not detail = "true" Then
            If InStr(sServerError, "A potentially unsafe") > 0 Or InStr(sServerError, "A potentially dangerous") > 0 Or hitPhase = "XSSCHECK" Then
                sFullError = "A potentially unsafe value detected in your input"
            Else
                sFullError = ""
            End If
        End If

        ' Mode 4 is used for ordinary POSTs and selects the showDBAlert reply later on. Editor
        ' requests, unsafe-input errors and GETs get mode 2000 instead, which is passed as the
        ' first field of the showDialog argument.
        If context.Request.HttpMethod = "POST" And Not (context.Request.QueryString("editor") = "yes" Or (InStr(sServerError, "A potentially unsafe") > 0 Or InStr(sServerError, "A potentially dangerous") > 0 Or hitPhase = "XSSCHECK")) Then
            encMode = 4
            sFullError &= "<br />"
        Else
            encMode = 2000
        End If
        sErrDisp = sMsg & "<br />" & sFullError
        sErrDisp = Replace(sErrDisp, vbCrLf, "<br />")
        ' The message is URI-escaped so it can sit inside a single-quoted JavaScript string
        ' argument without breaking the script.
        sEncMsg = Uri.EscapeDataString(sErrDisp)
        ' The hit number picks the reply shape. Values above 3 get an in-page script, exactly 3
        ' gets an error page, -1 means sessions are disabled, and every other value is treated as
        ' a failure during initialisation.
        hitNo = GetHitNumberNoError()
        ' Past the third hit the page is already running. Editor requests get setWebReturn with
        ' the ID and text, mode 4 gets showDBAlert, and everything else gets showDialog with the
        ' argument "2000;Error;<escaped message>".
        If hitNo > 3 Then
            If context.Request.QueryString("editor") = "yes" Then
                ProcessAndSendToBrowser("<ajax><![CDATA[setWebReturn(' CODE : " & sErrID & ":  " & sFullError & "');   ]]></ajax>")
            ElseIf encMode = 4 Then
                ProcessAndSendToBrowser("<ajax><![CDATA[showDBAlert('" & sEncMsg & "');   ]]></ajax>")
            Else
                ProcessAndSendToBrowser("<ajax><![CDATA[showDialog('" & encMode & ";" & "Error;" & sEncMsg & "');   ]]></ajax>")
            End If
        ElseIf hitNo = 3 Then

            ' On the third hit, a POST shows the alert only for the busy-connections message and
            ' otherwise gets error page 400. A GET is redirected with the ID, code 400 and the
            ' base64 form of the current URL.
            If context.Request.HttpMethod = "POST" Then
                If errToReport.Message = "All connections are busy." Then
                    ProcessAndSendToBrowser("<ajax><![CDATA[showDBAlert('" & sEncMsg & "');   ]]></ajax>")
                Else
                    ProcessAndSendToBrowser("<ajax><![CDATA[showErrorPage(" & 400 & ", '" & sErrID & "');   ]]></ajax>")
                End If
            Else
                context.Response.Redirect("errors.aspx?dbqsfval=" & sErrID & "&dbqseval=400&dbqsuval=" & convertToBase64(GetFullURL()))

            End If


        ElseIf hitNo = -1 Then
            'When sessions are disabled 
            If context.Request.HttpMethod = "POST" Then
                ' showErrorPage(E, X) E = error code, X = payload
                Dim oAuth As New DBCookie("")
                ' With sessions disabled, all cookies are cleared and the script is written
                ' straight to the response without going through ProcessAndSendToBrowser.
                oAuth.DeleteAllCookies()
                context.Response.Write("showErrorPage(500, '" & sErrID & "');   ")
            Else
                context.Response.Redirect("errors.aspx?dbqsfval=" & sErrID & "&dbqseval=301&dbqsuval=" & convertToBase64(GetFullURL()))

            End If

        Else 'if during INIT i.e. serious error such as database not found
            ' Remaining hit numbers, such as 0 to 2, are reported with code 300 for a POST or by a
            ' redirect with code 302 for a GET.
            If context.Request.HttpMethod = "POST" Then
                ProcessAndSendToBrowser("<ajax><![CDATA[showErrorPage(" & 300 & ", '" & sErrID & "');   ]]></ajax>")
            Else
                context.Response.Redirect("errors.aspx?dbqsfval=" & sErrID & "&dbqseval=" & 302 & "&dbqsuval=" & convertToBase64(GetFullURL()))
            End If


        End If
        ' Response.End finishes the request. In ASP.NET this raises a ThreadAbortException, so
        ' control does not return normally to the caller.
        context.Response.End()
    End Sub

    ''' <summary>
    '''  The entry point to processing all incoming browser traffic
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PageLoad()
        Dim sRet As String
        Dim validRequest As Boolean = True
        ' Each query-string value goes through request validation before any other work, and the
        ' first failure throws. The message begins "A potentially unsafe", which is what PageError
        ' matches to show its generic notice.
        For Each key In context.Request.QueryString
            If Not IsNothing(key) Then
                validRequest = oXSSValidator.InvokeIsValidRequestString(context, context.Request.QueryString(key.ToString), RequestValidationSource.QueryString, Nothing, 0)
                If Not validRequest Then
                    Throw New ApplicationException("A potentially unsafe value was detected in url: " & context.Server.UrlDecode(context.Request.RawUrl))
                End If
            End If
        Next

        ' Cookie values get the same validation. The exception message includes the cookie name
        ' and its value.
        For Each k In context.Request.Cookies
            validRequest = oXSSValidator.InvokeIsValidRequestString(context, context.Request.Cookies.Item(k).Value.ToString, RequestValidationSource.Cookies, Nothing, 0)
            If Not validRequest Then
                Throw New ApplicationException("A potentially unsafe value was detected in cookies: " & k & "=" & context.Request.Cookies.Item(k).Value.ToString)
            End If
        Next

        ' The per-hit diagnostics are cleared here. From this point lastAction is updated before
        ' each major step, so an error can report where processing stopped.
        lastInput = ""
        lastOutput = ""
        lastAction = ""
        lastDataFromBrowser = ""
        lastDataToBrowser = ""
        lastAction = " in initialising"
        hitPhase = "INIT"

        Dim sBoot As String

        'read and cache setup and config files
        Dim oconf As dbConfig = New dbConfig()
        ' The config files are cached before any section is read through the readers below.
        oconf.CacheConfig()

        oSetup.selectPath = "//setup"
        oSetup.GetSection()

        Try
            oConLimit.selectPath = "//connectionSpecs"
            oConLimit.GetSection()

        Catch ex As Exception
            oConLimit = Nothing
        End Try

        ' qcode comes from the "ac" query value. A missing value has length 0 and becomes an empty
        ' string. The value is lower-cased, then rejected if it is longer than 12 characters or
        ' contains anything other than letters, digits, underscore, dot or hyphen. For example,
        ' "Main-1" passes as "main-1", while "a'b" throws.
        qcode = context.Request.QueryString("ac")
        If Len(qcode) = 0 Then
            qcode = ""
        End If
        qcode = LCase(qcode)
        If Len(qcode) > 12 Then
            Throw New System.ApplicationException("Invalid qcode-1")
        End If
        If Not qcode = "" Then
            Dim asciiPattern As Regex = New Regex("^[a-zA-Z0-9_.-]*$")
            If Not asciiPattern.IsMatch(qcode) Then
                Throw New System.ApplicationException("Invalid qcode-2")
            End If
        End If

        sBoot = ""

        'important: here check for presence of a valid ac i.e. qcode in the URL. 
        'validate strongly typed qcode and if not a permitted code, redirect to an error page

        Try
            ' qcode is placed directly into this XPath, so the earlier pattern check keeps quotes
            ' out of it. translate lower-cases the qcode attribute, which makes the match
            ' case-insensitive. A missing loginHost comes back as "~notfound", meaning no
            ' entryPoint matched.
            oConfig.selectPath = "//entryPoint[translate(@qcode, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz') = '" & qcode & "']"
            sBoot = config("loginHost", True, "")
        Catch ex As Exception
            Throw New System.ApplicationException("Invalid qcode") 'E03 - bad config, a config error, abort.	
        End Try

        If sBoot = "~notfound" Then
            Throw New System.ApplicationException("Invalid qcode") 'E03 - bad config, a config error, abort.	
        End If

        'note, the config that produced a valid qcode is now loaded. moving on.
        If config("loginHost", True, "") = "~notfound" Then
            Throw New System.ApplicationException("Invalid qcode")
        End If

        ' The crypto mode must be set before any AES call in this hit, including the state
        ' decryption and the tab-ID encryption.
        oEnc.cryptoMode = config("cryptoMode", True, "")

        ' A request with health=yes skips the transport-security handling below.
        Dim abort As String = context.Request.QueryString("health")
        If Not abort = "yes" Then

            'Strong TLS
            Dim sMaxAge As String
            Dim requestType As String
            Dim forwardedProto As String
            ' A missing HSTS_max_age becomes 0, which turns off both the header and the redirect.
            ' A value that is not numeric makes CInt throw.
            sMaxAge = config("HSTS_max_age", True, "")
            If sMaxAge = "~notfound" Then
                sMaxAge = "0"
            End If
            Dim maxAgeInt As Integer = CInt(sMaxAge)
            requestType = context.Request.Url.Scheme
            forwardedProto = context.Request.Headers("x-forwarded-proto")

            ' The header is added when the request is https, either directly or as reported by a
            ' proxy in x-forwarded-proto. With a max age of 31536000 it reads "max-age=31536000;
            ' includeSubDomains". A plain http request with a positive max age gets a 301 to the
            ' same host and path over https.
            If maxAgeInt > 0 And (requestType = "https" Or forwardedProto = "https") Then
                context.Response.AddHeader("Strict-Transport-Security", "max-age=" & maxAgeInt & "; includeSubDomains")
            ElseIf maxAgeInt > 0 And requestType = "http" Then
                context.Response.Status = "301 Moved Permanently"
                context.Response.AddHeader("Location", "https://" & context.Request.Url.Host & context.Request.Url.PathAndQuery)
            End If
        End If

        Try
            CONNECTION_TIMEOUT = CType(config("requestTimeoutSeconds", False, ""), Integer)
        Catch ex As Exception
            CONNECTION_TIMEOUT = 20
        End Try
        If CONNECTION_TIMEOUT < 1 Then
            CONNECTION_TIMEOUT = 1
        End If

        ' The page timeout is six seconds above the connection timeout. For example, the default
        ' of 20 gives a ScriptTimeout of 26.
        PAGE_TIMEOUT = CONNECTION_TIMEOUT + 6
        context.Server.ScriptTimeout = PAGE_TIMEOUT

        ' A new hit record is made for each request. It is filled with the application ID, the
        ' machine name, the shared hit key, the version and the lower-cased URL.
        oHit = New dbHIT

        ' The assembly version is the default. A dbver.txt file in the application folder
        ' overrides it with its trimmed contents.
        Dim sver As String = Assembly.GetExecutingAssembly().GetName().Version.ToString()

        If System.IO.File.Exists(context.Server.MapPath("dbver.txt")) Then
            sver = Trim(System.IO.File.ReadAllText(context.Server.MapPath("dbver.txt")))
        End If

        oHit.IDApp = getAppID()
        oHit.pooler = System.Environment.MachineName

        ' The hit key is shared through application state and is left empty when it has not been
        ' set.
        If Not oApp("DBHitKey") Is Nothing Then
            oHit.DBHitKey = oApp("DBHitKey")
        Else
            oHit.DBHitKey = ""
        End If


        oHit.dbVersion = sver
        oHit.hitURL = LCase(GetCurrentURL())

        lastAction = " in getting machine id."

        sRet = ""

        lastAction = " in reading request stream."

        ' Mono has already read the body of a request to a mapped handler path such as webservice.ashx.
        context.Request.InputStream.Position = 0
        ' This read needs the stream position to have been reset to 0 just before, so that a body
        ' already consumed by the host is read again from the start.
        Dim objReader As New System.IO.StreamReader(context.Request.InputStream)
        Dim sData As String = objReader.ReadToEnd()
        ' A JSON body is wrapped in a dbWebService element, with its content type as an attribute
        ' and the body in CDATA. This lets it load as XML like every other request.
        If InStr(context.Request.Headers("Content-type"), "application/json") > 0 Then
            sData = "<dbWebService dbContentType=""" & context.Request.Headers("Content-type") & """><![CDATA[" & sData & "]]></dbWebService>"
        End If

        ' An empty body marks the first page load. Otherwise the body is parsed with XmlResolver
        ' set to Nothing, so no external resources are fetched while loading.
        If Len(sData) = 0 Then
            hitPhase = "INIT"

        Else
            lastDataFromBrowser = sData

            lastAction = " in loading xml data from request. The length of data was:" & Len(sData)
            oXmlRequest.XmlResolver = Nothing
            oXmlRequest.LoadXml(sData)

            ' InStr returns a 1-based position, so "> 1" needs the text at position 2 or later. A
            ' wrapped JSON body starting "<dbWebService" gives 2 and passes. Both the marker in
            ' the body and webservice.ashx in the URL are required.
            If InStr(sData, "dbWebService") > 1 And InStr(oHit.hitURL, "webservice.ashx") > 1 Then
                hitPhase = "WEBSERVICE"
            Else
                hitPhase = "AJAXCALL"
            End If
        End If


        Select Case hitPhase

            Case "INIT"
                ' The first load identifies the browser, records the URL and starts a new session.
                ' It then clears the intrusion counters for the caller's IP, and any failure in
                ' that last step is ignored.
                GetIDBrowser()

                RecordDataFromBrowser("GETSESSION: " & GetCurrentURL())

                lastAction = " in getting new session."

                sRet = GetNewSession()

                'on clean boot, reset counters, 
                Try
                    Dim oIntrusionDetector As New dbIntrusionDetector()
                    oIntrusionDetector.removeIP()
                Catch ex As Exception

                End Try

            Case "AJAXCALL"

                lastAction = " in recording browser data."
                RecordDataFromBrowser(oXmlRequest.OuterXml)

                lastAction = " in handling ajax call."
                ' The parsed document is handed over with its encrypted state still inside.
                ' HandleAjaxCall decrypts the state and removes it.
                sRet = HandleAjaxCall(oXmlRequest)


            Case "WEBSERVICE"
                'a different entry, hit type is determined simply by recognising the receiving webservice name at runtime:
                RecordDataFromBrowser(oXmlRequest.OuterXml)

                sRet = GetWebService(oXmlRequest)

        End Select


        lastAction = " in processing for browser."
        ' Every phase ends here with whatever string its handler returned.
        ProcessAndSendToBrowser(sRet)

    End Sub

    ''' <summary>
    ''' <strong>Context: shared</strong>
    ''' <para>This function identifies and returns an ID for the running application instance. the ID is shared among 
    ''' all instances and instead of a ID this ID is more like an SessionID for the application as a whole entity. </para>
    ''' </summary>
    ''' <returns></returns>
    Private Function getAppID() As String
        ' The ID is created once per application state and then reused by all later hits.
        If Len(context.Application("IDApp")) > 0 Then
            Return context.Application("IDApp")
        End If
        ' Application state is locked only while the new GUID is stored.
        dbLock(context.Application)
        context.Application("IDApp") = GetGUID()
        dbUnlock(context.Application)
        Return context.Application("IDApp")

    End Function

    ''' <summary>
    ''' <strong>Context: current hit</strong>
    ''' <para>Passed data is record for historic review. </para>
    ''' </summary>
    ''' <param name="sData"></param>
    ''' <remarks></remarks>
    Private Sub RecordDataFromBrowser(ByVal sData)

        ' Only the latest value is kept, and each call overwrites the last one.
        lastDataFromBrowser = sData

    End Sub

    Private Function encIDTab(ByVal inIdWindow As String) As String
        ' The key comes from GetCompHash. decIDTab uses the same key, so a stored tab value only
        ' decrypts while GetCompHash returns the same key.
        Dim tmpkey As String = GetCompHash()
        Return oEnc.AES_Encrypt(inIdWindow, tmpkey)

    End Function

    Private Function decIDTab(ByVal inIdWindow As String) As String
        Dim tmpkey As String = GetCompHash()
        Return oEnc.AES_Decrypt(inIdWindow, tmpkey)

    End Function

    ''' <summary>
    ''' <strong>Context: current hit</strong>
    ''' <para>None ajax web hits are not processed through this call. </para>
    ''' </summary>
    ''' <param name="oXmlRequest"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HandleAjaxCall(ByVal oXmlRequest As XmlDocument) As String
        'here we attempt to identify the browser instance and direct the submit acordingly.
        Dim oDBCookie As New DBCookie("")
        Dim sDOC As String
        Dim sEnc As String
        Dim stateParts() As String
        Dim sCKey As String
        Dim sString As String
        Dim sEncDOC As String
        Dim sIDBrowserAndIDBCnt As Array
        Dim sIDBrowser As String
        Dim ErrMsg As String

        Dim outNode As XmlNode
        Dim importedNode As XmlNode
        Dim oEventNode As XmlNodeList
        Dim oCurrentEventNode As XmlNode
        Dim oXmlScreen As XmlDocument

        sString = ""

        ' The encrypted state is required. An absent node makes the InnerText access throw, and an
        ' empty one raises E0.
        If oXmlRequest.SelectSingleNode("//galbezaState").InnerText = "" Then
            Throw New System.ApplicationException("An unexpected error occurred [E0]")
        Else
            sEnc = oXmlRequest.SelectSingleNode("//galbezaState").InnerText
        End If

        Dim doc As New XmlDocument


        ' The state is decrypted in two layers. The outer layer uses the GetCompHash key and
        ' yields "innerKey_^_innerCipher", for example "K_^_C". The inner cipher C is then
        ' decrypted with K to give the hit state XML.
        sCKey = GetCompHash()
        sDOC = oEnc.AES_Decrypt(sEnc, sCKey)
        stateParts = Split(sDOC, "_^_")
        sCKey = stateParts(0)
        sEncDOC = stateParts(1)
        sDOC = oEnc.AES_Decrypt(sEncDOC, sCKey)

        doc.LoadXml(sDOC)

        ' Index 0 of the returned array is the browser ID and index 1 is the browser counter.
        sIDBrowserAndIDBCnt = GetIDBrowserAndIDBCntForAjax()

        ' The hit is restored from the decrypted state. Its counter is then replaced with the
        ' value taken from the current request.
        oHit.FromXML(doc)
        oHit.IDBCnt = sIDBrowserAndIDBCnt(1)

        'if the hit comes after a timeout and the browser is loading for the first time (content was disabled) 
        'then resume the session
        alignNextSession()

        sIDBrowser = sIDBrowserAndIDBCnt(0)

        ' When the request carries a ScreenRoot field, the screen root is changed before the
        ' checks below.
        If Not IsNothing(oXmlRequest.SelectSingleNode("//field[@name='ScreenRoot']")) Then
            ChangeScreenRoot(oXmlRequest, False)

        End If
        Try
            ' With browserDebug set, the raw incoming payload is logged. Any error from the
            ' setting or the logging is ignored.
            If LCase(setup("browserDebug", False, "")) = "true" Then
                sss("<FROMBROWSER>" & lastDataFromBrowser & "</FROMBROWSER>")
            End If
        Catch ex As Exception

        End Try

        ' The checks run in order, and the first failure picks the reload code: 100 for a missing
        ' browser ID, 103 for a failed digest check, 101 for a state mismatch and 102 for a qcode
        ' mismatch. Cookies are deleted for every code except 101.
        If sIDBrowser = "" Then

            ErrMsg = logErr("ERROR:100 - Cookie Missing. User deleted or tampered with cookies or XSS in cookie. (" & sIDBrowser & ")", "HandleAjaxCall", "C:\QualeTo\QualeTo\dbSystem.vb", 600, "")
            oDBCookie.DeleteAllCookies()
            sString = "<screenData><ajax><![CDATA[reloadUrl(100);   ]]></ajax></screenData>"

        ElseIf Not DigestIPAddress(Left(sIDBrowser, 32)) = sIDBrowser Then

            ' This check passes only when DigestIPAddress, given the first 32 characters of the
            ' browser ID, reproduces the whole ID.
            ErrMsg = logErr("ERROR:103 - Invalid IP address. IP Address Anomaly", "HandleAjaxCall", "C:\QualeTo\QualeTo\dbSystem.vb", 617, "")
            oDBCookie.DeleteAllCookies()
            sString = "<screenData><ajax><![CDATA[reloadUrl(103);   ]]></ajax></screenData>"

        ElseIf Not oHit.IDBrowser = sIDBrowser Then

            ErrMsg = logErr("ERROR:101 - Cookie is not in GalbeZa state (" & oHit.IDBrowser & "-" & sIDBrowser & ")", "HandleAjaxCall", "C:\QualeTo\QualeTo\dbSystem.vb", 627, "")
            sString = "<screenData><ajax><![CDATA[reloadUrl(101);   ]]></ajax></screenData>"

        ElseIf Not qcode = oHit.qcode Then

            ErrMsg = logErr("ERROR:102 - qcode mismatch (" & qcode & "-" & oHit.qcode & ")", "HandleAjaxCall", "C:\QualeTo\QualeTo\dbSystem.vb", 636, "")
            oDBCookie.DeleteAllCookies()
            sString = "<screenData><ajax><![CDATA[reloadUrl(102);   ]]></ajax></screenData>"

        Else
            ' The action is set before the screen document is built, so prepareSecurityNode
            ' carries it through.
            oHit.baAction = "GETW3"

            ' The shield runs only when enabled. CBool throws on text it cannot read as a Boolean.
            ' The thrown message starts with "A potentially unsafe", so PageError shows the
            ' generic notice.
            If CBool(config("enableXSSshield", False, "False")) Then
                Dim badtext As String = ""
                Dim checkOK As Boolean = IscheckXSSok(oXmlRequest, badtext)
                If Not checkOK Then
                    Throw New ApplicationException("A potentially unsafe value was detected. Please delete the text " & badtext & " from your input and try again.")
                End If
            End If

            If Not IsNothing(oXmlRequest.SelectSingleNode("//tabStore")) Then
                If Not IsNothing(oXmlRequest.SelectSingleNode("//eventType[text()='onload']")) Then

                    If oXmlRequest.SelectSingleNode("//tabStore").InnerText = "" Or oXmlRequest.SelectSingleNode("//tabStore").InnerText = "null" Then
                        'creates a new tab window:
                        oHit.IDWindowOld = ""
                    Else
                        ' Only an onload event with a stored value restores the old window ID. An
                        ' empty value, the text "null" or any other event type leaves it empty,
                        ' which creates a new tab window.
                        oHit.IDWindowOld = decIDTab(oXmlRequest.SelectSingleNode("//tabStore").InnerText)
                    End If
                Else

                    oHit.IDWindowOld = ""
                End If

                'and remove the node from the incoming document at this point
                oXmlRequest.SelectSingleNode("//tabStore").ParentNode.RemoveChild(oXmlRequest.SelectSingleNode("//tabStore"))
            End If

            ' need to do this here so that the new sIDBrowser is already give to the new BA document:
            ' recycled to here for various purposes: allows preserving the state (baAction - "PUTW3") and passing requests from the state:
            oXmlScreen = prepareSecurityNode()


            ' The encrypted state node is removed before any request content is copied into the
            ' screen document.
            oXmlRequest.DocumentElement.RemoveChild(oXmlRequest.SelectSingleNode("//galbezaState"))

            oEventNode = Nothing

            If Not IsNothing(oXmlRequest.SelectSingleNode("//CODEEDITOR")) Then

                ' An account change returns at once. When the account really changed, backslashes
                ' are doubled so the message survives inside the single-quoted script string;
                ' otherwise a no-op script is returned.
                If Not IsNothing(oXmlRequest.SelectSingleNode("//changeAccount")) Then
                    If Not oHit.loginAccount = oXmlRequest.SelectSingleNode("//changeAccount").InnerText Then
                        oHit.loginAccount = oXmlRequest.SelectSingleNode("//changeAccount").InnerText
                        sString = "<screenData><message> Account:" & Replace(oHit.loginAccount, "\", "\\") & "</message><error></error></screenData>"
                        sString = "<screenData><ajax><![CDATA[setWebReturn('" & sString & "');   ]]></ajax></screenData>"
                        Return sString
                    Else
                        sString = "<screenData><ajax><![CDATA[doNothing();   ]]></ajax></screenData>"
                        Return sString
                    End If
                End If

                'When the code editor is used unload the last screen and edit the current active screen

                oEventNode = oXmlScreen.ImportNode(oXmlRequest.SelectSingleNode("//CODEEDITOR"), True).ChildNodes

                oXmlRequest.DocumentElement.RemoveChild(oXmlRequest.SelectSingleNode("//CODEEDITOR"))

                ' In editor mode, baAction is removed both as an element and as the security
                ' node's attribute before the editor's children and the req node are appended.
                oXmlScreen.DocumentElement.RemoveChild(oXmlScreen.SelectSingleNode("/screenData/baAction"))

                Dim securityNode As XmlNode = oXmlScreen.SelectSingleNode("//security")

                Dim securityAttribute As XmlAttribute = securityNode.Attributes("baAction")

                securityNode.Attributes.Remove(securityAttribute)

                ' Foreach loop to get every node on the desired level on the target DOM
                For Each LoopElement As XmlNode In oEventNode

                    ' Then we import them onto the DOM
                    oCurrentEventNode = oXmlScreen.ImportNode(LoopElement, True)
                    ' Then we append it's children to the Base node
                    oXmlScreen.DocumentElement.AppendChild(oCurrentEventNode)

                Next

                outNode = oXmlScreen.ImportNode(oXmlRequest.SelectSingleNode("//req"), True)
                oXmlScreen.DocumentElement.AppendChild(outNode)
            Else

                ' For non-editor requests, only the AJAX node is copied into the screen document.
                importedNode = oXmlScreen.ImportNode(oXmlRequest.SelectSingleNode("//AJAX"), True)
                oXmlScreen.DocumentElement.AppendChild(importedNode)

            End If

            ' A real captcha key, meaning not empty and not "null", is shuffled. If the shuffle
            ' fails the key is left unchanged.
            If Not IsNothing(oXmlScreen.SelectSingleNode("//captchaKey")) Then
                If Not oXmlScreen.SelectSingleNode("//captchaKey").InnerText = "" And Not oXmlScreen.SelectSingleNode("//captchaKey").InnerText = "null" Then
                    Try
                        oXmlScreen.SelectSingleNode("//captchaKey").InnerText = oEnc.simpleShuffle(oXmlScreen.SelectSingleNode("//captchaKey").InnerText)

                    Catch ex As Exception

                    End Try

                End If

            End If

            ' GetBAData turns the assembled screen document into the string that goes back to the
            ' browser.
            sString = GetBAData(oXmlScreen)

            ' On the third hit, every closing "]]></ajax>" gets a statement that saves the
            ' encrypted window ID in sessionStorage under tabStore. For example, "x();]]></ajax>"
            ' becomes "x();sessionStorage.setItem('tabStore','<enc>');]]></ajax>". This stored
            ' value is what comes back as tabStore on a later onload.
            If GetHitNumber() = 3 Then

                sString = Replace(sString, "]]></ajax>", "sessionStorage.setItem('tabStore','" & encIDTab(oHit.IDWindow) & "');]]></ajax>")
            End If


        End If

        ' The same string is returned whether it is a reload instruction from a failed check or
        ' the screen data.
        Return sString

    End Function

End Class
