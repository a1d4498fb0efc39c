Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Xml
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.HttpUtility
Imports System.Net.NetworkInformation

Partial Public Class dbSystem

    Private Function SendQuickToBA(xmldom As XmlDocument) As String

        ' Builds a new request document that starts from the security node, then copies the
        ' caller's top-level nodes into it before sending it to the backend.
        Dim daXMLRequest As System.Xml.XmlDocument = prepareSecurityNode()

        ' Any galbezaState element is removed from the shared oXmlRequest document, not from
        ' daXMLRequest, so stale state is dropped before the send.
        If Not IsNothing(oXmlRequest.SelectSingleNode("//galbezaState")) Then
            oXmlRequest.DocumentElement.RemoveChild(oXmlRequest.SelectSingleNode("//galbezaState"))
        End If

        Dim oNodeList As XmlNodeList = xmldom.DocumentElement.ChildNodes

        Dim oNewNode As XmlNode
        Dim oNode As XmlNode

        ' ImportNode with True deep-copies each child, with its descendants, into daXMLRequest,
        ' because nodes from one XmlDocument cannot be appended to another.
        For Each oNode In oNodeList
            oNewNode = daXMLRequest.ImportNode(oNode, True)
            daXMLRequest.DocumentElement.AppendChild(oNewNode)
        Next

        Dim oDummyNode As XmlElement
        ' A req element holding the next value from Rnd is appended, so each request carries
        ' changing content.
        oDummyNode = daXMLRequest.CreateElement("req")
        oDummyNode.InnerText = Rnd(779)
        daXMLRequest.DocumentElement.AppendChild(oDummyNode)

        Dim sTemp As String
        sTemp = GetBAData(daXMLRequest)

        ' The backend reply is returned to the caller, and the browser still gets a minimal answer
        ' below: an empty ws element for web service hits, or a no-op script otherwise.
        SendQuickToBA = sTemp

        If hitPhase = "WEBSERVICE" Then
            ProcessAndSendToBrowser("<ws></ws>")
        Else
            'dummy output to kill the spinning wheel!
            ProcessAndSendToBrowser("<ajax><![CDATA[doNothing();   ]]></ajax>")
        End If

    End Function

    Private Sub handleTokenCookieExc(s As String)
        ' Logs the cookie problem and then issues a fresh token cookie; any exception raised while
        ' doing so is swallowed, so this handler never throws back into its caller.
        Try
            Dim sErrMsg As String = "Error occurred while reading/writing dbtoken cookie for authenticated access" & vbCrLf & s
            logErr(sErrMsg, "handleTokenCookieExc", "C:\QualeTo\QualeTo\dbSystem.vb", 2493, "")
            WriteTokenCookie()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Issues the dbtoken cookie, HttpOnly and living 1200 minutes, whose value is the encrypted
    ''' expiry moment.
    ''' </summary>
    Private Sub WriteTokenCookie()
            Dim dbCookie As New DBCookie("")
            dbCookie.baCookieName = "dbtoken"
            dbCookie.baCookieHttpOnly = "TRUE"
            dbCookie.baCookieExpiresDays = "0"
            dbCookie.baCookieExpiresHours = "0"
            dbCookie.baCookieExpiresMinutes = "1200"

            ' The expiry is computed from server local time with the same 1200 minutes used for
            ' the cookie lifetime above.
            Dim d As DateTime = Now.AddMinutes(1200)

            Dim sTime As String = d.ToString("yyyy-MM-dd HH:mm:ss")

            ' The substrings pick year, month, day, hour and minute out of the fixed "yyyy-MM-dd
            ' HH:mm:ss" layout, so the offsets depend on that format string.
            Dim sHH As String = sTime.Substring(0, 4)
            Dim sMM As String = sTime.Substring(5, 2)
            Dim sSS As String = sTime.Substring(8, 2)
            Dim sDay As String = sTime.Substring(11, 2)
            Dim iMIN As String = sTime.Substring(14, 2)

            ' The plain token is the digits in yyyyMMddHHmm order followed by "-1200", and it is
            ' AES-encrypted with the tokenCookieKey setting before it is stored.
            Dim sExpiryTime As String = sHH & sMM & sSS & sDay & iMIN & "-1200"
            Dim sExpiryTimeCookie As String = oEnc.AES_Encrypt(sExpiryTime, (New dbConfig).Setup("tokenCookieKey"))
            dbCookie.baCookieValue = sExpiryTimeCookie
            dbCookie.WriteCookie()
    End Sub

    ''' <summary>
    ''' Cookie name, value and lifetime all come from the XML via BuildFromXML.
    ''' </summary>
    Private Sub WriteDBCookie(xmldom As XmlDocument)
        Dim dbCookie As New DBCookie("")
        dbCookie.BuildFromXML(xmldom)
        dbCookie.WriteCookie()
    End Sub

    ''' <summary>
    ''' Only the cookie name and settings come from the XML; the returned value is whatever the
    ''' browser sent for that cookie.
    ''' </summary>
    Private Function ReadDBCookie(xmldom As XmlDocument) As String
        Dim dbCookie As New DBCookie("")
        dbCookie.BuildFromXML(xmldom)
        Dim sCookieValue As String = dbCookie.ReadCookie("")
        Return sCookieValue
    End Function

    ''' <summary>
    ''' Stores one value twice: in a script-readable cookie named by varName, kept for 3 hours, and
    ''' in the session under varKey; getSessionVariableTemporary later reads it and removes both
    ''' copies.
    ''' </summary>
    Private Sub setSessionVariableTemporary(xmldom As XmlDocument)
        Dim s_VarName As String = xmldom.SelectSingleNode("//setSessionVariableTemporary").Attributes.GetNamedItem("varName").InnerText
        Dim s_VarKey As String = xmldom.SelectSingleNode("//setSessionVariableTemporary").Attributes.GetNamedItem("varKey").InnerText
        Dim s_VarContents As String = xmldom.SelectSingleNode("//setSessionVariableTemporary").InnerText

        Dim dbCookie As New DBCookie("")
        dbCookie.baCookieName = s_VarName
        dbCookie.baCookieValue = s_VarContents
        dbCookie.baCookieHttpOnly = "False"
        dbCookie.baCookieExpiresDays = "0"
        dbCookie.baCookieExpiresHours = "3"
        dbCookie.WriteCookie()

        oSess.SetKey(s_VarKey, s_VarContents)
    End Sub

    ''' <summary>
    ''' One-shot read: the session value is returned but the session key and the matching cookie are
    ''' deleted first, so a second call with the same names finds nothing in the session.
    ''' </summary>
    Private Function getSessionVariableTemporary(varKey As String, varName As String)
        Dim sSessionValue As Object
        sSessionValue = oSess.GetKey(varKey)
        oSess.DeleteKey(varKey)
        Dim dbCookie As New DBCookie("")
        dbCookie.baCookieName = varName
        dbCookie.DeleteCookie()
        getSessionVariableTemporary = sSessionValue
    End Function

    Private Function getSessionVariable(varName As String)
        Dim sSessionValue As Object
        sSessionValue = oSess.GetKey(varName)
        getSessionVariable = sSessionValue
    End Function

    Private Sub setSessionVariable(xmldom As XmlDocument)
        Dim s_VarName As String = xmldom.SelectSingleNode("//setSessionVariable").Attributes.GetNamedItem("varName").InnerText
        ' The element text is URI-unescaped before storing, so "a%20b" is saved as "a b".
        Dim s_VarContents As String = Uri.UnescapeDataString(xmldom.SelectSingleNode("//setSessionVariable").InnerText)
        oSess.SetKey(s_VarName, s_VarContents)
    End Sub

    ''' <summary>
    ''' Prepares a hand-over to another account: a new random key maps in the session to
    ''' "IDWindow||account", and that key travels to the browser in the dbnextkey cookie for one
    ''' hour.
    ''' </summary>
    Private Sub nextSession(xmldom As XmlDocument)
        oHit.loginAccount = xmldom.SelectSingleNode("//nextSession").Attributes.GetNamedItem("nextAccount").InnerText

        Dim sSessionID As String
        Dim tempcookie As New DBCookie("")

        tempcookie.baCookieName = "dbnextkey"
        ' Any earlier dbnextkey cookie is deleted so only the newly generated key is left.
        sSessionID = tempcookie.ReadCookie("dbnextkey")
        If Len(sSessionID) > 0 Then tempcookie.DeleteCookie()

        sSessionID = GetGUID()

        Dim sNextAccount As String = xmldom.SelectSingleNode("//nextSession").Attributes.GetNamedItem("nextAccount").InnerText

        Dim overwriteKey As String
        ' For example, window id W1 and account acct2 give the session value "W1||acct2" under the
        ' new GUID key.
        overwriteKey = oHit.IDWindow & "||" & sNextAccount
        oSess.SetKey(sSessionID, overwriteKey)

        With tempcookie
            .baCookieExpiresDays = 0
            .baCookieExpiresHours = 1
            .baCookieExpiresMinutes = 0
            .baCookieHttpOnly = "True"
            .baCookieValue = sSessionID
            .WriteCookie()
        End With

        ' Re-reads the browser identity from the IDBrowser cookie into oHit after the switch.
        GetIDBrowser()

    End Sub

    Private Sub ChangeScreenRoot(xmldom As XmlDocument, bInSecNode As Boolean)
        ' need to allow change of screenRoot, but keep in mind
        ' the precedence of the screenRoot in the security node 
        ' and the screenRoot in the backend record

        If bInSecNode Then
            'Look at security node first
            If xmldom.SelectSingleNode("//security[@screenRoot]") IsNot Nothing Then
                ' Security-node-first order: the backend ScreenRoot field is consulted only if
                ' this leaves oHit.screenRoot empty.
                oHit.screenRoot = xmldom.SelectSingleNode("//security").Attributes.GetNamedItem("screenRoot").Value
            End If
            'Look in backend record
            If Len(oHit.screenRoot) < 1 Then
                If xmldom.SelectSingleNode("//field[@name='ScreenRoot']") IsNot Nothing Then
                    oHit.screenRoot = xmldom.SelectSingleNode("//field[@name='ScreenRoot']").Attributes.GetNamedItem("value").Value
                End If
            End If

        Else
            'Look in backend record
            If xmldom.SelectSingleNode("//field[@name='ScreenRoot']") IsNot Nothing Then
                ' Backend-first order: the backend field wins, and the security node is used only
                ' when oHit.screenRoot is still empty afterwards.
                oHit.screenRoot = xmldom.SelectSingleNode("//field[@name='ScreenRoot']").Attributes.GetNamedItem("value").Value
            End If
            If Len(oHit.screenRoot) < 1 Then
                'Look at security node next
                If xmldom.SelectSingleNode("//security[@screenRoot]") IsNot Nothing Then
                    oHit.screenRoot = xmldom.SelectSingleNode("//security").Attributes.GetNamedItem("screenRoot").Value
                End If
            End If
        End If

    End Sub

    Private Sub ChangeBaAction(xmldom As XmlDocument)
        ' The baAction element must exist; an empty value leaves the current action unchanged.
        If Len(xmldom.SelectSingleNode("//baAction").InnerText) > 0 Then
            oHit.baAction = xmldom.SelectSingleNode("//baAction").InnerText
        End If
    End Sub

    Private Sub ChangeSessionID(xmldom As XmlDocument)
        Dim sIDWindow As String = xmldom.SelectSingleNode("//changeSessionID").InnerText
        oHit.IDWindow = sIDWindow
    End Sub

    Private Sub ChangeQcode(xmldom As XmlDocument)
        ' Rebuilds the current URL with its ac query value set to the requested code, then sends
        ' the browser there and ends the request.
        Dim objUri As New System.Uri(GetCurrentURL())
        Dim sQCODE As String = xmldom.SelectSingleNode("//changeQCODE").InnerText

        Dim sLeft As String = LCase(objUri.GetLeftPart(UriPartial.Path))
        Dim myQueryString As String = context.Request.QueryString.ToString
        Dim bfound As Boolean = False

        For Each skey As String In context.Request.QueryString
            If skey = "ac" Then
                Dim sValue As String = context.Request.QueryString(skey)
                ' The old pair is swapped by plain text replacement over the whole query string,
                ' so "x=1&ac=OLD" becomes "x=1&ac=NEW".
                myQueryString = Replace(myQueryString, "ac=" & sValue, "ac=" & sQCODE)
                bfound = True
                Exit For
            End If
        Next

        ' When there is no ac key it is appended, giving "x=1&ac=NEW", or just "ac=NEW" when the
        ' query string is empty.
        If Not bfound Then
            If Len(myQueryString) > 0 Then
                myQueryString = myQueryString & "&ac=" & sQCODE
            Else
                myQueryString = "ac=" & sQCODE
            End If
        End If

        myQueryString = "?" & myQueryString

        Dim sNewUrl As String = objUri.GetLeftPart(UriPartial.Path) & myQueryString

        ' An AJAX call cannot follow an HTTP redirect, so a script line that sets
        ' document.location is written instead.
        If hitPhase = "AJAXCALL" Then
            context.Response.Write("document.location.href='" & objUri.GetLeftPart(UriPartial.Path) & myQueryString & "';   ")
        Else
            'redirect browser
            context.Response.Redirect(sNewUrl)
        End If

        ' Ends the response so nothing else is written after the navigation instruction.
        context.Response.End()

    End Sub

    Private Sub ChangeAccount(xmldom As XmlDocument)
        'changeW3account

        Dim s As String = xmldom.SelectSingleNode("//changeW3account").InnerText
        ' Input is "host|hostType|account"; it needs at least two pipes, or v(1) or v(2) raises an
        ' index error.
        Dim v As String() = Split(s, "|")

        ' Empty parts keep the current value, so "srv||acct" changes host and account but keeps
        ' hostType.
        If Len(v(0)) > 0 Then oHit.loginHost = v(0)
        If Len(v(1)) > 0 Then oHit.loginHostType = v(1)
        If Len(v(2)) > 0 Then oHit.loginAccount = v(2)

        ' Credentials are looked up for the resulting host, type and account, and they stay
        ' unchanged when the lookup returns Nothing.
        Dim vTemp As Object = oConfig.getLoginAndPass(oHit.loginHost, oHit.loginHostType, oHit.loginAccount, "notavalidgalbezaqcode")

        If Not IsNothing(vTemp) Then
            oHit.loginUser = vTemp(0)
            oHit.loginPassword = vTemp(1)
        End If

    End Sub

    Private Function GetLogon() As Object
        Dim sLogon As String = ""
        Dim v As String()

        ' LOGON_USER is empty for anonymous requests, and then the configured loginPublicUser is
        ' used, with oHit.loginUser passed as the third argument.
        sLogon = context.Request.ServerVariables("LOGON_USER")

        If Len(sLogon) < 1 Then sLogon = config("loginPublicUser", False, oHit.loginUser)

        If Not config("allowDomainNamesInLoginNames", False, "") = "true" Then
            ' Unless domain names are allowed, only the text after the last backslash is kept:
            ' "DOM\jdoe" gives "jdoe", and a name with no backslash is kept whole.
            v = Split(sLogon, "\")
            sLogon = v(UBound(v))
        End If

        If config("convertLoginNamesToLowercase", False, "") = "true" Then sLogon = LCase(sLogon)

        GetLogon = sLogon

    End Function

    Private Function GetAppLogon() As Object
        Dim sLogon As String = ""
        ' The catch returns "" when oHit or its loginDisplay cannot be read, for instance when
        ' oHit is Nothing.
        Try
            sLogon = oHit.loginDisplay
        Catch ex As Exception
            sLogon = ""
        End Try
        GetAppLogon = sLogon
    End Function

    Private Sub GetIDBrowser()

        ' Errors are suppressed so that a missing IDBrowser cookie, whose Value access fails, does
        ' not stop the method.
        On Error Resume Next

        oHit.IDBrowser = ""

        Dim sCookieText As String = context.Request.Cookies("IDBrowser").Value

        ' A cookie shorter than 40 characters counts as missing: a new identity is made and the
        ' count restarts at 0.
        If Len(sCookieText) < 40 Then
            Err.Clear()
            oHit.IDBCnt = "0"
            oHit.IDBrowser = DigestIPAddress("")
        Else
            ' The cookie layout is a 64-character browser id followed by the count, encrypted with
            ' that id as the key, matching what SetIDBrowser writes.
            oHit.IDBCnt = DecryptIDBCnt(Mid(sCookieText, 65), Left(sCookieText, 64))
            oHit.IDBrowser = Left(sCookieText, 64)
        End If

        On Error GoTo 0

        ' Uses the same fresh-identity fallback as the short-cookie branch.
        If Err.Number <> 0 Then
            Err.Clear()
            oHit.IDBCnt = "0"
            oHit.IDBrowser = DigestIPAddress("")
        End If
    End Sub


    Private Function GetIDBrowserAndIDBCntForAjax() As Array

        ' The default result is Split(",-1", ","), which is {"", "-1"}, returned when the cookie
        ' is absent, too short or fails to decrypt.
        GetIDBrowserAndIDBCntForAjax = Split(",-1", ",")

        Try
            If context.Request.Cookies("IDBrowser") Is Nothing Then Exit Function
            Dim sCookieText As String = context.Request.Cookies("IDBrowser").Value
            If Len(sCookieText) < 40 Then Exit Function

            Dim sCnt As String = DecryptIDBCnt(Mid(sCookieText, 65), Left(sCookieText, 64))
            Dim sBrowser As String = Left(sCookieText, 64)

            ' Returns a two-element array: the 64-character browser id and the decrypted count.
            GetIDBrowserAndIDBCntForAjax = Split(sBrowser & "," & sCnt, ",")

        Catch ex As Exception

        End Try


    End Function

    Private Function DigestIPAddress(Optional myGUID As String = "") As String
        Dim sSalt As String = "<IDBROWSER_SALT>"

        ' The result is the 32 hex characters of a dash-free GUID followed by the MD5 hash of the
        ' salt, so it is random on each call with no argument.
        If myGUID = "" Then myGUID = GetGUID()
        DigestIPAddress = myGUID & oEnc.GetMd5Hash(sSalt)
    End Function

    Private Function GetCompHash() As Object

        Dim sSalt As String = "<COMPUTER_HASH_SALT>"

        ' Returns the salt string itself, with no hashing applied.
        GetCompHash = sSalt

    End Function

    Friend Function GetComputerName()
        ' The machine name is cached in oApp under sComputer, so the environment is read only
        ' while that entry is empty.
        Dim s As String = oApp("sComputer")
        If Len(s) < 1 Then
            s = System.Environment.MachineName
            oApp("sComputer") = s
        End If
        Return s
    End Function

    Friend Function GetMAC() As String
        Dim s As String = oApp("mac")

        If Len(s) < 1 Then
            ' Takes the address of the first interface whose status is Up; when none is up, "" is
            ' returned and nothing is cached, so the next call scans again.
            Dim networks() As System.Net.NetworkInformation.NetworkInterface = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            Dim network As System.Net.NetworkInformation.NetworkInterface
            Dim i As Integer

            For i = 0 To networks.Length - 1
                network = networks(i)

                If (network.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up) Then
                    s = Replace(network.GetPhysicalAddress.ToString, ":", "")
                    oApp("mac") = s
                    Exit For
                End If
            Next
        End If

        Return s

    End Function

    Friend Function convertToBase64(s As String) As String

        ' Encodes as UTF-8 before Base64, so "abc" becomes "YWJj".
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(s)
        convertToBase64 = System.Convert.ToBase64String(bytes)

    End Function

    Private Sub SetIDBrowser()
        ' Web service hits get no IDBrowser cookie.
        If hitPhase = "WEBSERVICE" Then Exit Sub

        Dim cookie As New DBCookie("")
        ' Any IDBrowser cookie already queued on this response is removed before the new one is
        ' added.
        context.Response.Cookies.Remove("IDBrowser")

        With cookie
            .baCookieName = "IDBrowser"
            ' The value is the browser id followed by the encrypted count, keyed with that id,
            ' which GetIDBrowser splits again at character 64; the cookie lasts 8 days.
            .baCookieValue = oHit.IDBrowser & EncryptIDBCnt(oHit.IDBCnt, oHit.IDBrowser)
            .baCookieHttpOnly = True
            .baCookieExpiresDays = 8
            .WriteCookie()
        End With
    End Sub

    Private Function DecryptIDBCnt(sCountEnc As String, sKey As String) As String
        Dim sCount As String = oEnc.AES_Decrypt(sCountEnc, sKey)
        Dim vArray As String() = Split(sCount, "_")
        ' The middle field of the decrypted "xxxxxx_N_yyyyyy" text is divided by 598, so 1794
        ' gives back 3.
        DecryptIDBCnt = CDbl(vArray(1)) / 598
    End Function

    Private Function EncryptIDBCnt(sCountPlain As String, sKey As String)
        ' Random six-character GUID fragments wrap the count multiplied by 598, so a count of 3 is
        ' stored as "abc123_1794_def456" before encryption and the ciphertext differs on each
        ' call.
        Dim sCount As String = Left(GetGUID(), 6) & "_" & CInt(sCountPlain) * 598 & "_" & Right(GetGUID(), 6)
        EncryptIDBCnt = oEnc.AES_Encrypt(sCount, sKey)
    End Function

    Private Sub Killcookie(cookieName As String)
        Dim expiredCookie As New HttpCookie(cookieName)
        ' An expiry 2400 minutes in the past makes the browser drop the cookie.
        expiredCookie.Expires = Date.Now.AddMinutes(-2400)
        expiredCookie.HttpOnly = True
        expiredCookie.Value = ""
        context.Response.Cookies.Add(expiredCookie)
    End Sub

    Public Function GetGUID()
        ' A GUID with its dashes removed gives 32 hex characters.
        GetGUID = Replace(Guid.NewGuid.ToString(), "-", "")
    End Function

    Private Function GetBrowserInfo() As String
        Dim sMobileInfo As String = ""
        If context.Request.Browser.IsMobileDevice Then
            sMobileInfo = "|Mobile|" & context.Request.Browser.MobileDeviceManufacturer & "|" & context.Request.Browser.MobileDeviceModel
        End If
        ' Format is "browser|version|platform", with "|Mobile|maker|model" appended for mobile
        ' devices.
        GetBrowserInfo = context.Request.Browser.Browser & "|" & context.Request.Browser.Version & "|" & context.Request.Browser.Platform & sMobileInfo
    End Function

    Private Function GetShortDateFormat() As String
        Try
            Dim oCulture As System.Globalization.CultureInfo
            ' Uses the first Accept-Language entry; a missing header or an unknown culture raises
            ' an error and falls back to "dd-MM-yyyy".
            oCulture = System.Globalization.CultureInfo.CreateSpecificCulture(context.Request.UserLanguages(0))
            GetShortDateFormat = oCulture.DateTimeFormat.ShortDatePattern
        Catch ex As Exception
            GetShortDateFormat = "dd-MM-yyyy"
        End Try
    End Function

    Private Function GetTimeFormat() As String
        Try
            Dim oCulture As System.Globalization.CultureInfo
            ' Same culture lookup as GetShortDateFormat, falling back to "hh:nn:ss" on any error.
            oCulture = System.Globalization.CultureInfo.CreateSpecificCulture(context.Request.UserLanguages(0))
            GetTimeFormat = oCulture.DateTimeFormat.LongTimePattern
        Catch ex As Exception
            GetTimeFormat = "hh:nn:ss"
        End Try
    End Function

    Sub sss(intext)
        'implements a debug stream
        Dim oFile As StreamWriter
        Dim sFile As String
        Dim sFileBasename As String
        Dim sPath As String

        ' One debug file per computer and qcode under ~/debug, with the computer name passed
        ' through getNormalisedText with 12.
        sFileBasename = getNormalisedText(GetComputerName(), 12) & "_" & qcode & "_debug.txt"
        sFile = context.Server.MapPath("~/debug/" & sFileBasename)
        sPath = context.Server.MapPath("~/debug")
        ' Passwords are stripped by RemovePass before anything is written.
        intext = RemovePass(intext)

        Try
            ' Logging is off when debugUser is not configured; an empty value or "any" logs for
            ' everyone; otherwise only a matching app display name or Windows logon is logged.
            If config("debugUser", False, "~notfound") <> "~notfound" Then
                If Len(config("debugUser", False, "")) > 0 Then                    'ie only debug this guy
                    If config("debugUser", False, "") <> "any" Then
                        If GetAppLogon() <> config("debugUser", False, "") Then
                            If GetLogon() <> config("debugUser", False, "") Then Exit Sub
                        End If
                    End If
                End If
            Else
                Exit Sub
            End If

            If Not System.IO.File.Exists(sFile) Then
                oFile = System.IO.File.CreateText(sFile)
            Else
                Dim fi As New FileInfo(sFile)
                Dim siz = fi.Length

                ' Once the file is over 750000 bytes, further entries are dropped rather than
                ' rotated.
                If siz > 750000 Then Exit Sub
                oFile = System.IO.File.AppendText(sFile)
            End If

            Dim sNow As String = Now
            Dim sMeta As String = ""

            Dim sURL As String = GetFullURL()

            If Not IsNothing(oHit) Then
                Try
                    ' Each entry is prefixed with a CDATA meta block holding user, IP, URL and
                    ' time; a failure while building it puts the exception text there instead.
                    sMeta = "<dbMeta>" & "<![CDATA[loginDisplay:" & oHit.loginDisplay & "" _
                            & " logon:" & oHit.logon & "" _
                            & " IP:" & oHit.userIP & "" _
                            & " url:" & sURL & "" _
                            & " time:" & Now() & vbCrLf & "]]></dbMeta>"
                Catch ex As Exception
                    sMeta = ex.ToString
                End Try

            End If

            ' The file is closed after each entry, and any I/O error is swallowed by the outer
            ' catch.
            oFile.WriteLine(sMeta & vbCrLf & intext & vbCrLf & vbCrLf)
            oFile.Close()

        Catch outerex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same user filter as sss, but it writes to an _EVENTLOG.txt file capped at 50000 bytes.
    ''' </summary>
    Sub sss1(intext)
        'implements an eventlog stream
        Dim oFile As StreamWriter
        Dim sFile As String
        Dim sFileBasename As String
        Dim sPath As String

        sFileBasename = getNormalisedText(GetComputerName(), 12) & "_" & qcode & "_EVENTLOG.txt"
        sFile = context.Server.MapPath("~/debug/" & sFileBasename)
        sPath = context.Server.MapPath("~/debug")
        intext = RemovePass(intext)

        Try
            If config("debugUser", False, "~notfound") <> "~notfound" Then
                If Len(config("debugUser", False, "")) > 0 Then                    'ie only debug this guy
                    If config("debugUser", False, "") <> "any" Then
                        If GetAppLogon() <> config("debugUser", False, "") Then
                            If GetLogon() <> config("debugUser", False, "") Then Exit Sub
                        End If
                    End If
                End If
            Else
                Exit Sub
            End If

            If Not System.IO.File.Exists(sFile) Then
                oFile = System.IO.File.CreateText(sFile)
            Else
                Dim fi As New FileInfo(sFile)
                Dim siz = fi.Length

                If siz > 50000 Then Exit Sub
                oFile = System.IO.File.AppendText(sFile)
            End If

            Dim sNow As String = Now
            Dim sMeta As String = ""

            Dim sURL As String = GetFullURL()

            If Not IsNothing(oHit) Then
                Try
                    sMeta = "<dbMeta>" & "<![CDATA[loginDisplay:" & oHit.loginDisplay & "" _
                            & " logon:" & oHit.logon & "" _
                            & " IP:" & oHit.userIP & "" _
                            & " url:" & sURL & "" _
                            & " time:" & Now() & vbCrLf & "]]></dbMeta>"
                Catch ex As Exception
                    sMeta = ex.ToString
                End Try

            End If

            ' Each event line is just the text plus the current time.
            oFile.WriteLine(intext & "...." & Now & vbCrLf)
            oFile.Close()

        Catch outerex As Exception
        End Try
    End Sub

End Class
