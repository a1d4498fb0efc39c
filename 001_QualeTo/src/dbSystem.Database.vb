Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports System.Web.HttpUtility
Imports CyvaLia
Imports CyvaLia.Reports
Imports CyvaLia.RetsData
Imports CyvaLia.Test
Imports System.IO
Imports CyvaLia.Listing
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Web
Imports System.Web.Caching
Imports System.Web.SessionState
Imports System.Xml
Imports Google.Authenticator
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading

Partial Public Class dbSystem

      Private Function GetBADataExec(ByVal oXmlData As XmlDocument) As String
            Dim oNode As XmlNode
            Dim oAttrib As XmlAttribute
            Dim iCount As Integer
            Dim oException As New Exception
            Dim oSourceNode As XmlNode
            Dim errorFound As Boolean
            Dim sDBResp As String = ""

            Dim theConnection As dbConnection, theChan As dbConnection = Nothing
            Dim cResponse As Long, iResponseTimeLimt As Integer
            Dim oDateTime As DateTime
            Dim timeString As String
            Dim iChanStatus As Integer = 0
            Dim stopWatch As Stopwatch
            Dim selectedKey As String = ""
            Dim sKey As String = ""
            Dim iChanHook As Integer
            Dim oPoolDef As XmlNode
            Dim oPoolGroup As XmlNode
            Dim oPoolNameNode As XmlNode
            Dim oPoolName As String

            oSourceNode = oXmlData.SelectSingleNode("//eventSource")
            If Not IsNothing(oSourceNode) Then
                  sDBResp = HitTerminator(oXmlData)
                  If Len(sDBResp) > 0 Then
                        lastOutput = sDBResp
                        Return sDBResp
                  End If
            End If

            Dim DBResponseHeader As String
            DBResponseHeader = context.Request.Headers("DB-Response")
            If Len(DBResponseHeader) < 1 Then DBResponseHeader = 0
            DBResponseHeader = CLng(DBResponseHeader)

      If Not oConLimit Is Nothing Then
            'This feature limits the number of connections of a certain type to a certain database.  A pool is created, using a "queue" method, so that the next available
            'connection is assigned.  Any connections exceeding the number will either queue till another connection appears or throw an error
            'Connection priority defines which is checked first before adding the connection to the pool.
            'Currently there are two types of pooling, fixed number of connections, or connections are stacked.
            'fixed number of connections would include UDSSUL, JBASE, but also could be applied to where only so many UNIDATA connections are allowed
            'stacked would apply to processes where it queues a new connection for everyhit and then leaves the connection open but on standby to be 
            'used in the next pool request
            poolingType = "none"
            oPoolDef = oConLimit.GetSection()
            oPoolGroup = oPoolDef.SelectSingleNode("connectionSpec[@host='" & oHit.loginHost & "' and @type='" & oHit.loginHostType & "']")
            If Not IsNothing(oPoolGroup) Then
                  oPoolNameNode = oPoolGroup.Attributes.GetNamedItem("pooling")
                  If Not IsNothing(oPoolNameNode) Then
                        poolingType = oPoolNameNode.Value
                  End If
            End If

      End If
      If oHit.DBHitKey = "" Then oHit.DBHitKey = GetGUID()
            'This might be taken out later but for the time being, a new connectionID must be created on this new process
            'This would assume that only one connection per transaction would be allowed, meaning that no sub-pages that could execute
            'a getDBData could be instantialed. (which I do not beleive should be the case anyway)
            'currently the createKey call will create a cons with a new connectionID, plus set the connectionID in the oHit object
            'it would be a design improvement not to re-create the connection easch time a hit takes place.  A hit and connection should be two separate concerns
            'connection stays the same unless a re-set core has been determined to have been called between two consecutive hits
      If poolingType = "db" Then
            HttpContext.Current.Trace.Warn("LOCK START - GETTING CHANNEL")
            dbLock(oApp)
            Try
            Dim oConfig As New dbConfig
            oConfig.CacheConfig()
            If Not oApp("started") Then
                  AttemptClose(Nothing)
                  CreateGlobals()
                  InitChannels()
                  oApp("DBHitKey") = GetKeyedValue(oApp("max"), oApp("max_" & oHit.loginHostType & "_" & oHit.loginHost))
                  oXmlData.SelectSingleNode("//security").Attributes.GetNamedItem("DBHitKey").Value = oApp("DBHitKey")
                  oHit.DBHitKey = oApp("DBHitKey")
                  oApp("licErrorNumber") = -1
                  oApp("started") = True
            End If
            If CInt(DBResponseHeader) > 0 Then
                  oApp("dbResponse").Dequeue()
                  oApp("dbResponse").Enqueue(DBResponseHeader)
            End If
            Dim iStatus As Integer
            Dim iThisStatus As Integer
            iStatus = 0
            iResponseTimeLimt = 10
            selectedKey = oHit.loginHostType & "_^_" & oHit.loginHost
            'lock cache
            For Each oTheConnection As dbConnection In oApp("cons")
                  iThisStatus = oTheConnection.IsAvailable(oHit, CONNECTION_TIMEOUT)
                  If iResponseTimeLimt > iThisStatus Then
                        iResponseTimeLimt = iThisStatus
                        If iThisStatus < 5 Then
                              sKey = oTheConnection.appKey
                        End If
                  End If
                  If iThisStatus = 1 Then Exit For
            Next

            If sKey = "" Then
                  If oApp("busyCount").ContainsKey(selectedKey) = False Then
                        dbUnlock(oApp)
                        Throw New System.ApplicationException("Entry point '" & Replace(selectedKey, "_^_", ",") & "' is missing in connectionSpecs.")
                  End If

                  dbUnlock(oApp)
                  Throw New System.ApplicationException("All connections are busy.")
            Else
                  If iResponseTimeLimt = 4 Then
                        sKey = connectionRestart(sKey)
                        iResponseTimeLimt = 2
                  End If
                  If sKey = "" Then
                        dbUnlock(oApp)
                        Throw New System.ApplicationException("All connections are busy.")
                  Else
                        oDateTime = Now()

                        oHit.hitTime = oDateTime.Hour & ":" & oDateTime.Minute & ":" & oDateTime.Second
                        oAttrib = oXmlData.SelectSingleNode("//security").Attributes.GetNamedItem("hitTime")
                        oAttrib.Value = oHit.hitTime
                        If oApp("cons")(sKey).restartNext Then
                              sKey = connectionRestart(sKey)
                              oXmlData.SelectSingleNode("//screenData/security").Attributes("IDConnect").Value = sKey
                        End If
                        oApp("cons")(sKey).GetChannel(oHit, iResponseTimeLimt)
                        oHit.connectionID = sKey
                        dbUnlock(oApp)
                        HttpContext.Current.Trace.Warn("LOCK END: GOT A CHANNEL" & sKey)
                  End If
            End If
            Catch ex As Exception
                  ' Whatever fails while the lock is held releases it, so later requests are not blocked.
                  dbUnlock(oApp)
                  Throw
            End Try
      Else
            AttemptClose(oHit)
      End If

            sDBResp = ""
            stopWatch = Stopwatch.StartNew
            stopWatch.Reset()
            stopWatch.Start()
            cResponse = 0

            If poolingType = "db" Then
                  If Not KeyExists(oApp("cons"), sKey) Then
                        Throw New ApplicationException("DB Pooler has not been built.  This may occur if config parameters have been updated")
                  End If
            End If

            iChanHook = 0
            oException = New Exception
            Dim bFlagPending As Boolean = False
            Try
                  If InStr(oXmlData.OuterXml, "<dbaisUnload>user</dbaisUnload>") > 0 Then
                        bFlagPending = True
                        dbLock(oApp)
                  End If
                  sDBResp = TryDBData(oXmlData.OuterXml, sKey, False)
                  If bFlagPending Then
                        dbUnlock(oApp)
                  End If
            Catch ex As Exception
                  oException = ex
                  If bFlagPending Then
                        dbUnlock(oApp)
                  End If
                  If oException.Message = "All connections are busy." Then
                        Throw oException
                  End If
                  If TypeOf oException Is dbExcp Then
                        Select Case CType(oException.Data("statusCode"), DATACOMPErrors)
                              Case DATACOMPErrors.UNIRPC_COLDERROR
                              iChanHook = 2
                              Case DATACOMPErrors.CONNECTION_TIMEOUT
                              iChanHook = 4
                              Case DATACOMPErrors.CONNECTION_OTHER
                              iChanHook = 1
                              Case DATACOMPErrors.RESPONSE_TIMEOUT
                              iChanHook = 3
                              Case DATACOMPErrors.RESPONSE_OTHER
                              iChanHook = 3
                              Case Else
                        End Select
                  End If
                  'connectionStatus 4 is referred to as 'BAD'
                  'if poolingType = PERMA, we do nothing if there is a TIMEOUT or PROCESSERROR, because we would never know which connection would
                  'require a closing and re-opening.  we then set the channelStatus to a 1 (BAD) in order to discard the line.
                  'after we dispose of it (when IDSP connection returns), we return a new live connection
                  If poolingType = "db" Then
                        oApp("cons")(sKey).channelStatus = 4
                  End If

                  If Not IsNothing(oXmlData.SelectSingleNode("//req")) Then
                        oXmlData.SelectSingleNode("//req").InnerText = CDbl(oXmlData.SelectSingleNode("//req").InnerText) + 1.1234
                  End If

                  If iChanHook = 1 Then
                        Throw oException
                  ElseIf iChanHook = 3 Then
                        logErr(oException.ToString, "GetBADataExec")
                  End If


            End Try
            If iChanHook = 2 Then
                  cResponse = stopWatch.Elapsed.Seconds
                  If cResponse < 3 Then
                        Try
                              Dim IDHit As Long = DecrementIDHit()
                              oXmlData.SelectSingleNode("//security").Attributes.GetNamedItem("IDHit").Value = IDHit
                              sDBResp = TryDBData(oXmlData.OuterXml, sKey, False)
                              iChanHook = 0
                        Catch ex As Exception
                        End Try
                  End If
            End If

            Try
                  If iChanHook = 2 Or iChanHook = 4 Then
                        logErr("Reporting CRASH.TIMEOUT:" & vbCrLf & oException.ToString, "GetBADataExec")
                        oXmlData.SelectSingleNode("//baAction").FirstChild.InnerText = "CRASH.TIMEOUT"
                        sDBResp = TryDBData(oXmlData.OuterXml, sKey, False)
                  ElseIf iChanHook = 3 Then
                        oXmlData.SelectSingleNode("//baAction").FirstChild.InnerText = "CRASH"
                        sDBResp = TryDBData(oXmlData.OuterXml, sKey, False)
                  ElseIf iChanHook = 0 Then
                        sDBResp = GetBlocks(sDBResp, sKey)
                  End If
                  HttpContext.Current.Trace.Warn("RECEIVED DB DATA")
                  lastOutput = sDBResp
            Catch ex As Exception
                  If poolingType = "db" Then
                        If sKey <> "" Then
                              oApp("cons")(sKey).channelStatus = 4
                        End If
                  End If
                  Throw ex

            End Try

            If poolingType = "db" Then
                  Try
                        oApp("cons")(sKey).ReleaseChannel()
                        HttpContext.Current.Trace.Warn("RELEASED CHANNEL")
                  Catch ex As Exception
                        logErr("Warning: error in releasing a channel.  This may occur if config parameters have been updated:" & vbCrLf & ex.ToString)
                  End Try
            End If
            If hitPhase = "INIT" And InStr(sDBResp, "reloadUrl") > 0 Then
                  'if there is a reload case it is due to a programming error.
                  'dbSystem tests that command during basic dbScreen or basic dbPage transaction
                  'however, if dbaisLoad Event or dbaisMerge Event has a reload URL, it steps outside the file (dbScreen or dbPage) boundary
                  'errs and reloads to itself
                  'therefore any transaction with a reloadURL during the 'INIT' phase we throw an error
                  sDBResp = ""
                  Throw New System.ApplicationException("Invalid reload Url call during page load")
            ElseIf Len(sDBResp) < 1 Then
                  Throw New ApplicationException("Database returned [null]")
            End If
            Return sDBResp
      End Function


      Public Function connectionRestart(ByVal selectedKey As String) As String
            Dim poolType
            Dim poolIP
            poolType = oApp("cons")(selectedKey).loginHostType
            poolIP = oApp("cons")(selectedKey).loginHost
            CloseConnection(selectedKey, poolType)
            oApp("cons").Remove(selectedKey)
            selectedKey = InitChannel(poolType, poolIP)
            Return selectedKey
      End Function

      ''' <summary>Closes the connection of a channel of Application("cons"), by its database type.</summary>
      Private Sub CloseConnection(ByVal selectedKey As String, ByVal poolType As String)
            Select Case poolType
                  Case "UNIVERSE"
                        CloseUniObjects(selectedKey)
                  Case "UNIDATA"
                        CloseUniObjects(selectedKey)
                  Case "D3"
                        CloseD3Connection(selectedKey)
                  Case "ONSYS"
                        CloseONSYSConnection(selectedKey)
                  Case "ONWARE"
                        CloseOnwareConnection(selectedKey)
                  Case "JBASE"
                        CloseJBASEConnection(selectedKey)
                  Case "QM"
                        CloseQMConnection(selectedKey)
            End Select
      End Sub


      Private Function GetBAData(ByVal oXmlData As XmlDocument) As String
            Dim bSuccess As Boolean
            Dim iAttempts As Integer
            Dim oErrLog As New dbLogs
            Dim sReqLog As String
            Dim sReturn As String = ""

            bSuccess = False
            iAttempts = 0
            toBaSimulator(oXmlData)
            Do While bSuccess = False And iAttempts < 10

                  iAttempts = iAttempts + 1
                  Try
                        sReturn = GetBADataExec(oXmlData)
                        bSuccess = True
                  Catch ex As Exception
                        bSuccess = False
                        If ex.Message = "All connections are busy." Then
                              System.Threading.Thread.Sleep(300 + CLng(Rnd(111) * 200))
                        Else
                              Throw
                        End If
                  End Try
            Loop
            If bSuccess = True Then
                  sReturn = BASimulator(sReturn, oXmlData)
                  Try
                        WriteTokenCookie()
                  Catch ex As Exception
                        handleTokenCookieExc(ex.ToString)
                  End Try

                  If InStr(sReturn, "allowedext", CompareMethod.Text) > 0 Then
                        Dim sTestParam As String = ""
                        Dim oParser As New dbHtmlParser
                        Dim sPage As String
                        sPage = context.Request.QueryString("dbpage")
                        oParser.GenerateXML(sPage, sReturn)
                  End If
            Else
                  Throw New ApplicationException("All connections are busy.")
            End If
            Return sReturn

      End Function
      Private Function KeyExists(ByVal oColl As Collection, ByVal sKey As String) As Boolean
            On Error Resume Next
            If Not oColl(sKey) Is Nothing Then
                  If Err.Number <> 0 Then
                        Return False 'sKey does not exist and adding would not throw a 'duplicate key' error
                  End If
                  Return True 'sKey exists and adding will throw a 'duplicate key' error
            Else
                  Return False 'sKey does not exist and adding will not throw an error
            End If
      End Function


      Private Function GetQString()
            Dim sData
            sData = Uri.EscapeDataString(context.Request.QueryString.ToString)
            Return sData
      End Function

      Private Function GetCurrentURL() As String
            Dim sHTTP_SERVER As String
            Dim sPROTOCOL As String
            Dim sSERVER_PORT As String
            Dim sURL As String
            Dim sSERVER_PORT_SECURE As String
            Dim sFullURL As String

            sPROTOCOL = LCase(context.Request.ServerVariables("HTTP_X_FORWARDED_PROTO"))

            If Len(sPROTOCOL) = 0 Then
                  If LCase(context.Request.ServerVariables("HTTPS")) = "on" Then
                        sPROTOCOL = "https"
                  Else
                        sPROTOCOL = "http"
                  End If
            End If

            sHTTP_SERVER = LCase(HttpContext.Current.Request.Url.Host)

            sSERVER_PORT = context.Request.ServerVariables("HTTP_X_FORWARDED_PORT")
            If Len(sSERVER_PORT) = 0 Then
                  sSERVER_PORT = context.Request.ServerVariables("SERVER_PORT")
            End If
            sSERVER_PORT_SECURE = ""


            If sPROTOCOL = "http" And sSERVER_PORT <> "80" Then
                  sSERVER_PORT_SECURE = ":" + sSERVER_PORT
            ElseIf sPROTOCOL = "https" And sSERVER_PORT <> "443" Then
                  sSERVER_PORT_SECURE = ":" + sSERVER_PORT
            Else
                  sSERVER_PORT_SECURE = ""
            End If
            sURL = context.Request.ServerVariables("URL")
            sFullURL = sPROTOCOL & "://" & sHTTP_SERVER & sSERVER_PORT_SECURE & sURL
            Return sFullURL
      End Function
      Private Function GetFullURL()
            Dim sQString
            Dim sData
            sQString = context.Request.QueryString.ToString
            If Len(sQString) > 0 Then
                  sQString = "?" + sQString
            End If
            Return GetCurrentURL() & sQString
      End Function

      Public Function GetIPAddress() As String

            'bugfix: when going from an http page to an https page, the forwarding field was the
            'http internal address.  In the original reroute this was a public address.  However
            'in trying to allow for multiple secure sites on a load balancer using different IP's,
            'that is now a private address in a range not supposedly used by external clients.
            'it is possible that this condition might occur on other working pages.  In order not
            'to lose the known IP address, we will try to collect it from the source servery
            'variable as a last resort.
            'note that other systems using this method will still not work, probably causing problems
            'with security.   At the least, the actual public IP address should still appear in the
            'REMOTE_ADDR constant, so if this does not work another approach will have to be take.

            Dim sHostIPList As String
            Dim sHostIPs() As String
            Dim sHostIP As String
            Dim sHostERR As String
            Dim sProxy As String


            sHostIPList = context.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
            If String.IsNullOrEmpty(sHostIPList) Then Return context.Request.ServerVariables("REMOTE_ADDR")
            sHostIPs = sHostIPList.Split(New Char() {","c})
            sHostIP = sHostIPs(0)
            sProxy = GetExtIPAddress()
            For Each sHostERR In sHostIPs
                  If sHostERR <> sProxy Then
                        sHostIP = sHostERR
                  End If
            Next
            Return sHostIP
      End Function
      Public Function GetExtIPAddress() As String
            Return context.Request.ServerVariables("REMOTE_ADDR")
      End Function
Private Sub CreateGlobals()
      oApp("cons") = New Collection
      oApp("busyCount") = New Dictionary(Of String, Long)
      oApp("dbResponse") = New Queue(Of Long)
      For i As Integer = 0 To 19
            oApp("dbResponse").Enqueue(0)
      Next
End Sub
End Class
