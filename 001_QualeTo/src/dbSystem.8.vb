Imports System.Xml
Imports System.Web
Imports System.Text.RegularExpressions

Partial Public Class dbSystem

    ''' <summary>
    ''' The kinds of failure in reaching the database; GetBADataExec reads them from a dbExcp's
    ''' Data("statusCode") to decide whether to retry, report a crash or give up.
    ''' </summary>
    Public Enum DATACOMPErrors
        UNIRPC_COLDERROR
        CONNECTION_TIMEOUT
        CONNECTION_OTHER
        RESPONSE_TIMEOUT
        RESPONSE_OTHER
        CONNECT_USER
        BASIC_INTERR
    End Enum

    Private oXSSValidator As New CustomRequestValidation

    Private Sub dbExceptionThrow(ByVal statusCode As DATACOMPErrors, ByVal sMessage As String)
        Dim oExcp As New dbExcp(sMessage)
        oExcp.Data("statusCode") = statusCode
        Throw oExcp
    End Sub

    ''' <summary>
    ''' Sends one request to the hit's database and returns its reply. Only the ONSYS and ONWARE
    ''' host types have a data component.
    ''' </summary>
    Private Function TryDBData(ByVal sXmlData As String, ByVal selectedKey As String, ByVal isBlock As Boolean) As String
        If Not isBlock Then lastInput = sXmlData
        Select Case oHit.loginHostType
            Case "ONSYS"
                Return GetONSYSData(sXmlData, selectedKey)
            Case "ONWARE"
                Return GetOnwareData(sXmlData, selectedKey)
        End Select
        dbExceptionThrow(DATACOMPErrors.CONNECTION_OTHER, "No data component for host type '" & oHit.loginHostType & "'.")
        Return ""
    End Function

    Private Function GetHitNumber() As Integer
        Return CInt(oHit.IDHit)
    End Function

    ''' <summary>
    ''' The hit's number for PageError: -1 when the browser keeps no session cookie, 0 when there is
    ''' no hit yet (a failing INIT), else GetHitNumber.
    ''' </summary>
    Private Function GetHitNumberNoError() As Integer
        Try
            If hitPhase <> "INIT" AndAlso context.Request.Cookies("IDBrowser") Is Nothing Then Return -1
            If IsNothing(oHit) OrElse Len(oHit.IDHit) = 0 Then Return 0
            Return GetHitNumber()
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Function DecrementIDHit() As Long
        oHit.IDHit = CLng(oHit.IDHit) - 1
        Return CLng(oHit.IDHit)
    End Function

    ''' <summary>
    ''' After a nextSession directive the dbnextkey cookie names a keyStore entry
    ''' "IDWindow||account": a hit of that window takes the account up, once.
    ''' </summary>
    Private Sub alignNextSession()
        Dim oCookie As New DBCookie("")
        oCookie.baCookieName = "dbnextkey"
        Dim sSessionID As String = oCookie.ReadCookie("dbnextkey")
        If Len(sSessionID) = 0 Then Exit Sub
        Dim v As String() = Split(oSess.GetKey(sSessionID), "||")
        If UBound(v) = 1 AndAlso v(0) = oHit.IDWindow Then
            oHit.loginAccount = v(1)
            oSess.DeleteKey(sSessionID)
            oCookie.DeleteCookie()
        End If
    End Sub

    ''' <summary>Adds a free channel for a database to Application("cons") and returns its key.</summary>
    Private Function InitChannel(ByVal dsType As String, ByVal host As String) As String
        Dim oCon As New dbConnection
        oCon.appKey = GetGUID()
        oCon.loginHostType = dsType
        oCon.loginHost = host
        oCon.free = True
        oApp("cons").Add(oCon, oCon.appKey)
        Return oCon.appKey
    End Function

    ''' <summary>
    ''' Closes the connections kept in Application("cons"): all of them when the pool is about to be
    ''' built again (no hit given), else the one the hit used.
    ''' </summary>
    Private Sub AttemptClose(ByVal hit As dbHIT)
        If oApp("cons") Is Nothing Then Exit Sub
        For Each oCon As dbConnection In oApp("cons")
            If IsNothing(hit) OrElse oCon.appKey = hit.connectionID Then
                Select Case oCon.loginHostType
                    Case "ONSYS"
                        CloseONSYSConnection(oCon.appKey)
                    Case "ONWARE"
                        CloseOnwareConnection(oCon.appKey)
                    Case "D3"
                        CloseD3Connection(oCon.appKey)
                    Case "UNIVERSE", "UNIDATA"
                        CloseUniObjects(oCon.appKey)
                    Case "JBASE"
                        CloseJBASEConnection(oCon.appKey)
                End Select
            End If
        Next
    End Sub

    ''' <summary>Blanks passwords (elements and attributes named *pass*, and the hit's own) in text bound for logs.</summary>
    Private Function RemovePass(ByVal intext As Object) As String
        Dim s As String = CStr(intext)
        If Len(s) = 0 Then Return ""
        s = Regex.Replace(s, "(<(\w*pass\w*)\b[^>]*>).*?(</\2>)", "$1*****$3", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        s = Regex.Replace(s, "(\b\w*pass\w*\s*=\s*[""'])[^""']*", "$1*****", RegexOptions.IgnoreCase)
        If Not IsNothing(oHit) AndAlso Len(oHit.loginPassword) > 0 Then s = Replace(s, oHit.loginPassword, "*****")
        Return s
    End Function

    ''' <summary>
    ''' The request document for the database: screenData with the hit's security counters, its
    ''' baAction and a fresh req number. Each request counts as the next hit of the window.
    ''' </summary>
    Private Function prepareSecurityNode() As XmlDocument
        Dim doc As New XmlDocument
        oHit.IDHit = CLng(Val(oHit.IDHit)) + 1
        oHit.DBreq = objRandom.Next(1, 1000000000)
        doc.LoadXml("<screenData><security/><baAction/><req/></screenData>")
        Dim security As XmlElement = doc.SelectSingleNode("/screenData/security")
        security.SetAttribute("DBHitKey", oHit.DBHitKey)
        security.SetAttribute("hitTime", oHit.hitTime)
        security.SetAttribute("IDHit", oHit.IDHit)
        security.SetAttribute("IDBCnt", oHit.IDBCnt)
        security.SetAttribute("IDConnect", oHit.connectionID)
        security.SetAttribute("baAction", oHit.baAction)
        security.SetAttribute("screenRoot", oHit.screenRoot)
        doc.SelectSingleNode("/screenData/baAction").AppendChild(doc.CreateTextNode(oHit.baAction))
        doc.SelectSingleNode("/screenData/req").InnerText = oHit.DBreq
        Return doc
    End Function

    ''' <summary>The login and browser data of a new hit, from the entry point of its qcode.</summary>
    Private Sub LoadHitFromEntryPoint()
        oHit.qcode = qcode
        oHit.loginHost = config("loginHost")
        oHit.loginHostType = config("loginHostType")
        oHit.loginAccount = config("loginAccount")
        Dim vLogin As Object = oConfig.getLoginAndPass(oHit.loginHost, oHit.loginHostType, oHit.loginAccount, qcode)
        oHit.loginUser = vLogin(0)
        oHit.loginPassword = vLogin(1)
        oHit.loginPublicUser = config("loginPublicUser", False, "")
        oHit.allowDomainNamesInLoginNames = config("allowDomainNamesInLoginNames", False, "")
        oHit.convertLoginNamesToLowercase = config("convertLoginNamesToLowercase", False, "")
        oHit.userIP = GetIPAddress()
        oHit.userExtIP = GetExtIPAddress()
        oHit.qstring = GetQString()
        oHit.webserver = GetComputerName()
        oHit.logon = GetLogon()
    End Sub

    ''' <summary>
    ''' INIT: a new session and window for the browser, whose IDBrowser cookie is written here, and
    ''' the entry point's first screen from the database.
    ''' </summary>
    Private Function GetNewSession() As String
        LoadHitFromEntryPoint()
        oHit.timeFormat = GetTimeFormat()
        oHit.shortDateFormat = GetShortDateFormat()
        oHit.browserInfo = GetBrowserInfo()
        oHit.IDSession = GetGUID()
        oHit.IDWindow = GetGUID()
        oHit.IDHit = "1"
        oHit.IDBCnt = CInt(Val(oHit.IDBCnt)) + 1
        oHit.baAction = "GETSESSION"
        SetIDBrowser()
        Return GetBAData(prepareSecurityNode())
    End Function

    ''' <summary>A web service call: the posted dbWebService document goes to the database under the entry point's login.</summary>
    Private Function GetWebService(ByVal oXmlRequest As XmlDocument) As String
        LoadHitFromEntryPoint()
        oHit.baAction = "WEBSERVICE"
        Dim oXmlScreen As XmlDocument = prepareSecurityNode()
        oXmlScreen.DocumentElement.AppendChild(oXmlScreen.ImportNode(oXmlRequest.DocumentElement, True))
        Return GetBAData(oXmlScreen)
    End Function

    ''' <summary>
    ''' Writes a reply to the browser: a web service gets it as it is; an AJAX hit gets the script of
    ''' its ajax node; INIT gets a page that runs that script. Both carry the hit's state
    ''' (galbezaState), which the browser posts back with its next hit.
    ''' </summary>
    Private Sub ProcessAndSendToBrowser(ByVal sData As String)
        lastDataToBrowser = sData
        context.Response.Clear()
        If hitPhase = "WEBSERVICE" Then
            context.Response.ContentType = "text/xml"
            context.Response.Write(sData)
            Exit Sub
        End If
        Dim sScript As String = ""
        For Each m As Match In Regex.Matches(sData, "<ajax><!\[CDATA\[(.*?)\]\]></ajax>", RegexOptions.Singleline)
            sScript &= m.Groups(1).Value
        Next
        If Not IsNothing(oHit) AndAlso Len(oHit.IDWindow) > 0 Then
            Dim sKey As String = GetGUID()
            sScript = "var galbezaState='" & oEnc.AES_Encrypt(sKey & "_^_" & oEnc.AES_Encrypt(oHit.ToString, sKey), GetCompHash()) & "';" & sScript
        End If
        If hitPhase = "INIT" And context.Request.HttpMethod <> "POST" Then
            context.Response.ContentType = "text/html"
            context.Response.Write("<!DOCTYPE html><html><head><meta charset=""utf-8""><title></title></head><body><script>" & sScript & "</script></body></html>")
        Else
            context.Response.ContentType = "text/javascript"
            context.Response.Write(sScript)
        End If
    End Sub

End Class
