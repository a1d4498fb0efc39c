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
            If IsNothing(hit) OrElse oCon.appKey = hit.connectionID Then CloseConnection(oCon.appKey, oCon.loginHostType)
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
        security.SetAttribute("loginDisplay", oHit.loginDisplay)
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
        ' After a sign-in, dbloginreturn.aspx leaves the user's e-mail in the keyStore under dbssoqs.
        Dim sSignInKey As String = context.Request.QueryString("dbssoqs")
        If Len(sSignInKey) > 0 Then
            oHit.loginDisplay = oSess.GetKey(sSignInKey)
            oSess.DeleteKey(sSignInKey)
        End If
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
        If sData.StartsWith("<screenData") AndAlso Not IsNothing(oHit) Then
            Dim sAfter As String = CarryOutDirectives(sData)
            If Not sAfter Is sData Then
                ProcessAndSendToBrowser(sAfter)
                Exit Sub
            End If
        End If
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

    ''' <summary>
    ''' Carries out the directives of a database reply, each with the member or class that reads it.
    ''' The results of those that have one go back to the database together (SendQuickToBA), and
    ''' its reply is then the one for the browser; else the reply stays as it is.
    ''' </summary>
    Private Function CarryOutDirectives(ByVal sData As String) As String
        Dim reply As New XmlDocument
        Try
            reply.LoadXml(sData)
        Catch ex As XmlException
            Return sData
        End Try
        Dim results As New XmlDocument
        results.LoadXml("<results/>")
        ChangeScreenRoot(reply, True)
        For Each node As XmlNode In reply.DocumentElement.ChildNodes
            Dim doc As New XmlDocument
            doc.AppendChild(doc.ImportNode(node, True))
            Select Case node.Name
                Case "baAction" : ChangeBaAction(doc)
                Case "setSessionVariable" : setSessionVariable(doc)
                Case "setSessionVariableTemporary" : setSessionVariableTemporary(doc)
                Case "nextSession" : nextSession(doc)
                Case "changeSessionID" : ChangeSessionID(doc)
                Case "changeW3account" : ChangeAccount(doc)
                Case "baCookie" : WriteDBCookie(doc)
                Case "ckEditor" : oSess.SetKey(node.SelectSingleNode("htmlKey").InnerText, node.OuterXml)
                Case "rtfEditor" : oSess.SetKey(node.SelectSingleNode("rtfKey").InnerText, node.OuterXml)
                Case "recycle"
                    Dim oRecycle As New dbRecycle
                    oRecycle.RecylePool()
                Case "restartConnection" : connectionRestart(node.InnerText)
                Case "restartConnections"
                    If Not oApp("cons") Is Nothing Then
                        For Each sKey As String In CType(oApp("cons"), Collection).Cast(Of dbConnection)().Select(Function(c) c.appKey).ToList()
                            connectionRestart(sKey)
                        Next
                    End If
                Case "pdf"
                    Dim oPDF As New dbPDF
                    oPDF.ConvertToPDF(Child(node, "htmlFileUrl", ""), Child(node, "pdfFileUrl", ""), Child(node, "insetX", "0"), Child(node, "insetY", "0"),
                                      Child(node, "magnifyX", "1"), Child(node, "magnifyY", "1"), Child(node, "anchorX", "0"), Child(node, "anchorY", "0"),
                                      Child(node, "rotateAngle", "0"), Child(node, "rotateAnchorX", "0"), Child(node, "rotateAnchorY", "0"), Child(node, "pageRotateAngle", "0"))
                Case "getSessionVariable" : AddResult(results, node, getSessionVariable(node.Attributes("varName").Value))
                Case "getSessionVariableTemporary" : AddResult(results, node, getSessionVariableTemporary(node.Attributes("varKey").Value, node.Attributes("varName").Value))
                Case "baReadCookie" : AddResult(results, node, ReadDBCookie(doc))
                Case "getQRImage"
                    Dim oQR As New dbQR
                    AddResult(results, node, oQR.getCode(Child(node, "qrHeader", ""), Child(node, "qrFooter", ""), Child(node, "qrCode", "")))
                Case "validateQRImage"
                    Dim oQR As New dbQR
                    AddResult(results, node, oQR.ValidateCode(Child(node, "qrPin", ""), Child(node, "qrCode", "")))
                Case "csvTOxlsx"
                    Dim oXLS As New dbToXLS
                    SetFields(oXLS, node)
                    oXLS.csvPath = context.Server.MapPath(oXLS.csvPath)
                    oXLS.excelPath = context.Server.MapPath(oXLS.excelPath)
                    AddResult(results, node, oXLS.convertCSVtoXLS())
                Case "ewaypci"
                    Dim oEway As New ewayPCI
                    AddResult(results, node, oEway.GetEWAY(doc.OuterXml))
                Case "googlePrint"
                    Dim oPrint As New googlePrint
                    AddResult(results, node, oPrint.CloudPrint(node.OuterXml))
                Case "remoteService"
                    Dim oService As New dbRemoteService
                    SetFields(oService, node)
                    For Each header As XmlNode In node.SelectNodes("header")
                        oService.wsAddHeader(header.Attributes("name").Value, header.InnerText)
                    Next
                    AddResult(results, node, oService.CallWebService())
                Case "rest"
                    AddResult(results, node, oRest.GetRest(node.OuterXml))
            End Select
        Next
        If Not IsNothing(reply.SelectSingleNode("/screenData/changeQCODE")) Then ChangeQcode(reply)
        If results.DocumentElement.HasChildNodes Then Return SendQuickToBA(results)
        Return sData
    End Function

    Private Function Child(ByVal node As XmlNode, ByVal name As String, ByVal defaultValue As String) As String
        Dim found As XmlNode = node.SelectSingleNode(name)
        Return If(IsNothing(found), defaultValue, found.InnerText)
    End Function

    ''' <summary>Sets the public fields of a helper from the directive's children of the same names.</summary>
    Private Sub SetFields(ByVal target As Object, ByVal node As XmlNode)
        For Each element As XmlNode In node.ChildNodes
            Dim field As Reflection.FieldInfo = target.GetType().GetField(element.Name)
            If Not IsNothing(field) Then field.SetValue(target, CTypeDynamic(element.InnerText, If(field.FieldType Is GetType(Object), GetType(String), field.FieldType)))
        Next
    End Sub

    ''' <summary>A directive's result, under the directive's name and attributes: as XML where it is XML, else as text.</summary>
    Private Sub AddResult(ByVal results As XmlDocument, ByVal directive As XmlNode, ByVal value As String)
        Dim result As XmlElement = results.DocumentElement.AppendChild(results.CreateElement(directive.Name))
        For Each attribute As XmlAttribute In directive.Attributes
            result.SetAttribute(attribute.Name, attribute.Value)
        Next
        Try
            Dim fragment As XmlDocumentFragment = results.CreateDocumentFragment()
            fragment.InnerXml = value
            If Not IsNothing(fragment.FirstChild) AndAlso fragment.FirstChild.NodeType = XmlNodeType.Element Then
                result.AppendChild(fragment)
                Exit Sub
            End If
        Catch ex As XmlException
        End Try
        result.AppendChild(results.CreateCDataSection(value))
    End Sub

End Class
