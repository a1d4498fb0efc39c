Imports System.Xml
Imports CyvaLia
Imports System.Web


Partial Public Class dbSystem

    '#DB 1229

    Private Sub SimulateError(inHitNumber)
        ' Test-only hooks driven by the "dbtest" and "hitnum" query-string values deliberately
        ' corrupt or replay the incoming XML request on one chosen hit, capture saved HTML or RTF
        ' payloads to files, or return a canned web-service reply. Session keys carry the previous
        ' hit's req, IDHit, IDBCnt and whole XML forward, so one hit must store them before a
        ' later hit can replay them. The remaining helpers close connection sessions while
        ' swallowing failures, pick a per-host port from connection-limit configuration, build a
        ' keyed token from a GUID, resolve relative URLs and lock or unlock a late-bound
        ' application object.
        If inHitNumber = GetHitNumber() Then
            ' Thrown only on the hit whose number equals the requested one, so earlier and later
            ' hits run normally.
            Throw New System.ApplicationException("SIMULATED ERROR")
        End If
    End Sub

    Private Function toBaSimulator(ByRef oXmlData As XmlDocument) As String

        Dim iItem As String = ""
        ' A missing "dbtest" value converts to 0, which disables every simulation and returns an
        ' empty string; a non-numeric value throws.
        Dim tstCond As Integer = context.Request.QueryString("dbtest")

        If tstCond = 0 Then Return ""
        Dim iHitNumber As Integer = context.Request.QueryString("hitnum")

        Dim strMyReqVal As String = ""
        Dim strIDHitVal As String = ""
        Dim strIDBCntVal As String = ""
        Dim strLastXMLVal As String = ""
        '
        ' ---------------------------------------------------------------
        ' get values from previous hit
        ' ---------------------------------------------------------------
        '
        If tstCond < 7 Then
            ' These reads must come before the SetKey calls below, because the same keys are then
            ' overwritten with this hit's values for use on the next hit.
            strMyReqVal = oSess.GetKey("myReq")
            strIDHitVal = oSess.GetKey("myIDHit")
            strIDBCntVal = oSess.GetKey("myIDBCnt")
            strLastXMLVal = oSess.GetKey("myLastXML")

            If oXmlData.SelectSingleNode("//req") IsNot Nothing Then
                oSess.SetKey("myReq", oXmlData.SelectSingleNode("//req").InnerText)
            End If

            ' This assumes a security node exists in the document; only the attribute itself may
            ' be absent.
            If Not oXmlData.SelectSingleNode("//security").Attributes.GetNamedItem("IDHit") Is Nothing Then

                oSess.SetKey("myIDHit", oXmlData.SelectSingleNode("//security").Attributes.GetNamedItem("IDHit").Value)

            End If

            If Not oXmlData.SelectSingleNode("//security").Attributes.GetNamedItem("IDBCnt") Is Nothing Then

                oSess.SetKey("myIDBCnt", oXmlData.SelectSingleNode("//security").Attributes.GetNamedItem("IDBCnt").Value)

            End If

            oSess.SetKey("myLastXML", oXmlData.OuterXml)
        End If

        ' 
        ' ----------------------------------------------------------------------
        '   SIMULATE PARTIAL COMPLETION
        '  tstCond 1 = Req changed
        '  tstCond 2 = invalid hid
        '  tstCond 4 = invalid hid and req changed
        '  tstCond 5 = invalid idbcn value
        '  tstCond 6 = hit unexpected hit number
        ' ---------------------------------------------------------------------------
        '
        If tstCond = 1 Then
            If iHitNumber = GetHitNumber() Then
                oXmlData.LoadXml(strLastXMLVal)
                If Not IsNothing(oXmlData.SelectSingleNode("//req")) Then
                    ' String plus Double is numeric addition, so a stored req of "10" becomes
                    ' 10.07665 and no longer matches what the server expects.
                    oXmlData.SelectSingleNode("//req").InnerText = strMyReqVal + 0.07665
                End If
            End If
        ElseIf tstCond = 2 Then
            If iHitNumber = GetHitNumber() Then
                ' Reuses the previous hit's IDHit on the current request so the hit id appears
                ' stale.
                oXmlData.SelectSingleNode("//security").Attributes.GetNamedItem("IDHit").Value = CInt(strIDHitVal)
            End If
        ElseIf tstCond = 4 Then
            If iHitNumber = GetHitNumber() Then
                oXmlData.SelectSingleNode("//security").Attributes.GetNamedItem("IDHit").Value = CInt(strIDHitVal)
                oXmlData.SelectSingleNode("//req").InnerText = strMyReqVal
            End If

        ElseIf tstCond = 5 Then
            If iHitNumber = GetHitNumber() Then
                ' Lowers the previous block count by one, so a stored "5" is sent as 4.
                oXmlData.SelectSingleNode("//security").Attributes.GetNamedItem("IDBCnt").Value = CInt(strIDBCntVal) - 1
            End If
        ElseIf tstCond = 6 Then
            If iHitNumber = GetHitNumber() Then
                ' Replaces the whole request with the previous hit's XML, so the same hit appears
                ' to arrive twice.
                oXmlData.LoadXml(strLastXMLVal)
            End If

        Else
            If tstCond = 7 Then
                ' Runs one hit before the target, unlike the conditions above that act on the
                ' target hit itself.
                If iHitNumber = GetHitNumber() - 1 Then
                    ' find out if html was sent back 
                    If InStr(oXmlData.OuterXml, "htmlCOMPLETE") > 0 Then
                        Dim strEvent As String = oXmlData.SelectSingleNode("//eventType").InnerText
                        Dim bits() As String = Split(strEvent, ";")
                        ' eventType must contain at least one semicolon; the second field decides
                        ' whether the payload is saved.
                        Dim htmlStatus = bits(1)
                        ' The payload is the text between the first ";<![CDATA[" marker and the
                        ' next "]]"; a request without that marker throws here.
                        Dim strInfo As String = Split(oXmlData.OuterXml, ";<![CDATA[")(1)
                        strInfo = (Split(strInfo, "]]"))(0)

                        If (htmlStatus = "SAVE") And Len(strInfo) > 0 Then
                            ' write it to a file under uploads 
                            Dim sFile = context.Server.MapPath("~/uploads/htmldata.txt")
                            If System.IO.File.Exists(sFile) Then
                                ' The existing file is deleted first, so each save keeps only the
                                ' latest payload.
                                System.IO.File.Delete(sFile)
                            End If
                            Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(sFile)
                            sw.Write(strInfo)
                            sw.Close()
                        End If
                    End If
                End If
            ElseIf tstCond = 71 Then
                If iHitNumber = GetHitNumber() - 1 Then
                    ' find out if rtf was sent back 
                    If InStr(oXmlData.OuterXml, "rtfComplete") > 0 Then
                        Dim strEvent As String = oXmlData.SelectSingleNode("//eventType").InnerText
                        Dim bits() As String = Split(strEvent, ";")
                        Dim htmlStatus = bits(1)
                        Dim strInfo As String = Split(oXmlData.OuterXml, ";<![CDATA[")(1)
                        strInfo = (Split(strInfo, "]]"))(0)

                        If (htmlStatus = "SAVE") And Len(strInfo) > 0 Then
                            ' write it to a file under uploads 
                            Dim sFile = context.Server.MapPath("~/uploads/rtfdata.txt")
                            If System.IO.File.Exists(sFile) Then
                                System.IO.File.Delete(sFile)
                            End If
                            Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(sFile)
                            sw.Write(strInfo)
                            sw.Close()
                        End If
                    End If
                End If

            ElseIf tstCond = 8 Then
                ' Only this condition returns non-empty text; every other path returns "".
                iItem = "<webServiceReturn><![CDATA[<myData>abc</myData>]]></webServiceReturn>"
            End If
        End If
        '
        ' ------------------------------------------------------
        ' return the item
        ' ------------------------------------------------------
        '
        Return iItem

    End Function


    Private Sub CloseOnwareConnection(selectedKey As String)
        ' Any error, including a missing "cons" entry for the key, jumps to L0 and is discarded.
        On Error GoTo L0
        If IsNothing(oApp("cons")(selectedKey).objConnect) Then
            Exit Sub
        End If
        oApp("cons")(selectedKey).objConnect.CloseSession()
        ' Clearing the shared entry lets the early exit above skip it on a later call.
        oApp("cons")(selectedKey).objConnect = Nothing
        Exit Sub
L0:
        Err.Clear()

    End Sub

    Private Sub CloseONWARE(ByRef onwSess As onSession)

        Try
            ' Failures while closing are ignored so the reference is still cleared below.
            onwSess.CloseSession()
        Catch ex As Exception
            'NOP
        End Try

        Try
            ' onwSess is ByRef, so this clears the caller's variable as well.
            onwSess = Nothing
        Catch ex As Exception
            'NOP
        End Try

    End Sub

    Private Function GetConPort(iDefaultPort As Integer) As Integer

        Dim iPort = iDefaultPort

        Try
            If Not oConLimit Is Nothing Then
                Dim oSection = oConLimit.GetSection()

                ' Matches on both the login host and host type; when no spec matches, the node is
                ' Nothing, the next line throws, and the catch keeps the default port.
                Dim connectionSpecNode = oSection.SelectSingleNode("connectionSpec[@host='" + oHit.loginHost + "' and @type='" + oHit.loginHostType + "']")

                Dim connectionPortNode = connectionSpecNode.Attributes.GetNamedItem("port")

                ' The attribute text is converted implicitly to Integer; a non-numeric port throws
                ' before assignment, so the default stays.
                If Not IsNothing(connectionPortNode) Then
                    ' determine and set port
                    iPort = connectionPortNode.Value()
                End If
            End If
        Catch ex As Exception
            'NOP
        End Try

        Return iPort
    End Function

    Private Function GetKeyedValue(Dbcon As Integer, DbConPlatform As Integer) As String
        'Get first 8 characters from GUID
        Dim midGuid As String = GetGUID()
        ' The first eight characters of the GUID must be hex digits, or Convert.ToInt32 throws.
        Dim xGUID As String = midGuid.Substring(0, 4)
        Dim xGUIDB As String = midGuid.Substring(4, 4)

        'This is not cryptographically secure, but it's intended as casual obfuscation not high security
        Dim numA As Long = Convert.ToInt32(xGUID, 16)
        Dim numB As Long = Convert.ToInt32(xGUIDB, 16)

        Dim numC As Long = numA * (numB + 17)
        Dim numD As Long = numA * (Dbcon + 347)
        Dim numE As Long = numB * (DbConPlatform + 177)

        Dim hexC As String = Hex(numC)
        Dim hexD As String = Hex(numD)
        Dim hexE As String = Hex(numE)

        Dim lena, lend, lene As Integer

        lena = hexC.Length
        lend = hexD.Length
        lene = hexE.Length

        ' Each hex product is preceded by its length. For example, with GUID prefix "000a0001",
        ' Dbcon 3 and DbConPlatform 0, numA is 10 and numB is 1. Then numC is 180 (B4), numD is
        ' 3500 (DAC) and numE is 177 (B1), giving "000a00012b43dac2b1".
        Return LCase(xGUID & xGUIDB & lena & hexC & lend & hexD & lene & hexE)
    End Function

    Public Function convertRelativeToAbsolute(relPath As String) As String
        Dim absUri As System.Uri
        ' The relative path is resolved against the current request's URL, so it must run inside a
        ' web request; an absolute relPath is returned unchanged.
        absUri = New System.Uri(Web.HttpContext.Current.Request.Url, relPath)

        Return absUri.AbsoluteUri.ToString()
    End Function

    '#DB 1229
    Private Sub dbLock(oInApp As Object)
        ' Late-bound call; each dbLock needs a matching dbUnlock on the same object.
        oInApp.Lock()
    End Sub

    '#DB 1229
    Private Sub dbUnlock(oInApp As Object)
        oInApp.Unlock()
    End Sub

End Class
