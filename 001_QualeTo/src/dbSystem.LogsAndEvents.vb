Imports HiQPdf
Imports System.Xml
Imports System.Xml.Linq
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web
Imports System.Web.Util

Partial Public Class dbSystem






    ''' <summary>
    ''' Appends the text as one line to ~/debug/debug.txt, with passwords masked by RemovePass. When
    ''' the debugUser setting is non-empty, only that logon's requests write. Every failure inside
    ''' the Try, including a missing debug folder, is swallowed.
    ''' </summary>
    Public Sub qqq(intext As Object)
        Dim sPath As String = context.Server.MapPath("~/debug/debug.txt")
        Dim sPathFolder As String = context.Server.MapPath("~/debug")

        intext = RemovePass(intext)
        Try

            ' An empty debugUser setting traces every user; otherwise a logon that differs from it
            ' ends the call before the file is touched.
            If Len(config("debugUser")) > 0 Then
                If GetLogon() <> config("debugUser") Then Exit Sub

            End If

            Dim oStream As StreamWriter
            Dim fSize As Long
            If Not File.Exists(sPath) Then
                oStream = File.CreateText(sPath)
            Else
                Dim fi As System.IO.FileInfo
                fi = New System.IO.FileInfo(sPath)
                fSize = fi.Length()
                ' Once the file passes 750000 bytes, this method writes nothing more and never
                ' rotates or truncates the file, so tracing resumes only after the file is
                ' removed.
                If fSize > 750000 Then Exit Sub
                oStream = File.AppendText(sPath)
            End If


            Dim sTime As String = Now
            Dim sDetail As String = ""

            Dim sURL As String = GetFullURL()

            If Not IsNothing(oHit) Then
                Try
                    sDetail = "loginDisplay:" & oHit.loginDisplay &
                                " logon:" & oHit.logon &
                                " IP:" & oHit.userIP &
                        " url:" & sURL &
                        " browser:" & oHit.IDBrowser & "/" & oHit.IDBCnt &
                        " session:" & oHit.IDSession &
                        " window:" & oHit.IDWindow &
                        " hit:" & GetHitNumber &
                        " time:" & Now
                Catch ex As Exception
                    sDetail = ex.ToString
                End Try

            End If


            oStream.WriteLine(intext)
            ' Closing right after the write releases the file handle so the next request can
            ' append.
            oStream.Close()

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Strips every character except ASCII letters, digits, space and hyphen from the hit's login
    ''' account, so the result can go into a file name. If oHit is missing or the replace throws,
    ''' the marker COULDnotDECODE is returned instead.
    ''' </summary>
    Private Function getNormalisedAccountName()
        Dim sRet = "COULDnotDECODE"
        Try
            Dim sPattern = "[^a-zA-Z0-9 -]"
            Dim reg = New Regex(sPattern)
            sRet = reg.Replace(oHit.loginAccount, "")

        Catch ex As Exception

        End Try
        Return sRet

    End Function


    ''' <summary>
    ''' Applies the same filtering to any text, e.g. "user.one@x" becomes "useronex", then
    ''' optionally cuts the result to maxLen characters. A null input makes Regex.Replace throw, so
    ''' the marker is returned, and the cut applies to it too: maxLen 12 gives COULDnotDECO.
    ''' </summary>
    Private Function getNormalisedText(inText As String, Optional maxLen As Integer = 0)
        Dim sRet = "COULDnotDECODE"
        Try
            Dim sPattern = "[^a-zA-Z0-9 -]"
            Dim reg = New Regex(sPattern)
            sRet = reg.Replace(inText, "")

        Catch ex As Exception

        End Try

        If maxLen > 0 Then sRet = Left(sRet, maxLen)

        Return sRet

    End Function

    ''' <summary>
    ''' This writes to the Log file Returns the Error ID 
    ''' </summary>
    Public Function logErr(intext As String, <System.Runtime.CompilerServices.CallerMemberName> Optional memberName As String = Nothing, <System.Runtime.CompilerServices.CallerFilePath> Optional sourcefilePath As String = Nothing, <System.Runtime.CompilerServices.CallerLineNumber> Optional sourceLineNumber As Integer = 0, Optional clientPrefix As String = "") As String

        Dim debugPath As String = context.Server.MapPath("~/debug")

        ' Any runtime error from here on jumps to fail, which releases the application lock and
        ' returns returnID, so logging itself never raises to the caller.
        On Error GoTo fail

        Dim notLogged As Boolean = context.Application("LogsBlockedOnFileNumberLimit")
        Dim lastLogTime As Date = context.Application("lastLogTime")

        ' The block flag and last log time live in application state shared by all requests. While
        ' the flag is set and that time is under 5 minutes old, the call returns a 6-character
        ' GUID prefix plus _NOTLOGGED without touching disk.
        If notLogged AndAlso Len(lastLogTime) > 0 AndAlso IsDate(lastLogTime) AndAlso DateDiff(DateInterval.Minute, lastLogTime, Now) < 5 Then

            'just quit because we are in a fault state...
            Return Left(GetGUID, 6) & "_NOTLOGGED"

        End If

        Dim extraMessage As String = ""

        ' The flag and the time are changed together under dbLock, so concurrent requests never
        ' see one updated without the other. The fail handler also calls dbUnlock.
        dbLock(context.Application)
        If System.IO.Directory.GetFiles(debugPath).Length > 1000 AndAlso False Then
            extraMessage = "***WARNING*** Too many files in debug folder.  Logging will stop for 5 minutes***" & vbCrLf & vbCrLf
            context.Application("lastLogTime") = Now
            context.Application("LogsBlockedOnFileNumberLimit") = True
        Else
            context.Application("lastLogTime") = Now
            context.Application("LogsBlockedOnFileNumberLimit") = False
        End If
        dbUnlock(context.Application)


        Dim rspUUID As String = Left(GetGUID, 6)  'this will be sent back to the browser in a case of an error

        ' A client-supplied prefix replaces the generated short id, so the id embedded in the file
        ' name is one the client already holds.
        If clientPrefix.Length > 0 Then rspUUID = clientPrefix

        ' A second, independent GUID prefix names the file. On success this errName is what the
        ' function returns; returnID is returned only from the fail handler.
        Dim errName As String = Left(GetGUID, 6) 'this will be the name of the file used for this error
        Dim errID As String = ""
        If Not IsNothing(oHit) Then
            errID = getNormalisedText(oHit.loginDisplay) & "_" & getNormalisedText(oHit.logon) & "_" & getNormalisedText(oHit.loginAccount, 12) & "_" & rspUUID & "_" & errName

        Else
            errID = rspUUID & "_" & errName
        End If

        Dim returnID As String = rspUUID


        ' The machine name, filtered and cut to 12 characters, prefixes the file name. Because
        ' errName is random, the file is normally new and fSize stays 0.
        Dim sPath = context.Server.MapPath("~/debug/" & getNormalisedText(GetComputerName, 12) & "_" & errID & ".txt")

        Dim oStream As StreamWriter
        Dim fSize As Long
        If Not File.Exists(sPath) Then
            oStream = File.CreateText(sPath)
        Else
            Dim fi As System.IO.FileInfo
            fi = New System.IO.FileInfo(sPath)
            fSize = fi.Length()
            oStream = File.AppendText(sPath)
        End If


        Dim sW As String

        sW = extraMessage
        sW += "ERROR DETAILS:===========================================" & vbCrLf
        sW += intext & vbCrLf
        sW += "===========================================" & vbCrLf & vbCrLf

        sW += "INFO:===========================================" & vbCrLf
        sW += "Time:" & Now & vbCrLf
        sW += "Error ID:" & errID & vbCrLf
        sW += "DB Web Component Version:" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() & vbCrLf
        sW += "IP:" & GetIPAddress() & vbCrLf
        sW += "MemberName:" & memberName & vbCrLf
        sW += "SourcefilePath:" & sourcefilePath & vbCrLf
        sW += "SourceLineNumber:" & sourceLineNumber & vbCrLf
        sW += "Stage:" & lastAction & vbCrLf

        sW += "===========================================" & vbCrLf & vbCrLf


        If Not IsNothing(oHit) Then

            sW += "CLIENT STATE:===========================================" & vbCrLf
            sW += oHit.ToString & vbCrLf
            sW += "===========================================" & vbCrLf & vbCrLf

        End If

        sW += "FROM BROWSER: (length=" & Len(lastDataFromBrowser) & ")===========================================" & vbCrLf
        sW += lastDataFromBrowser & vbCrLf
        sW += "===========================================" & vbCrLf & vbCrLf

        sW += "TO DATACOMP: (length=" & Len(lastInput) & ")===========================================" & vbCrLf
        sW += lastInput & vbCrLf
        sW += "===========================================" & vbCrLf & vbCrLf

        sW += "FROM DATACOMP: (length=" & Len(lastOutput) & ")===========================================" & vbCrLf
        sW += lastOutput & vbCrLf
        sW += "===========================================" & vbCrLf & vbCrLf

        sW += "TO BROWSER: (length=" & Len(lastDataToBrowser) & ")===========================================" & vbCrLf
        sW += lastDataToBrowser & vbCrLf
        sW += "===========================================" & vbCrLf & vbCrLf

        ' Masking runs over the whole report, including the raw browser and database traffic
        ' sections, before the report reaches the file or the e-mail below.
        sW = RemovePass(sW)
        ' An existing file of 300000 bytes or more gets no further text, but the stream is still
        ' opened and closed.
        If fSize < 300000 Then oStream.Write(sW)

        oStream.Close()

        ''when a 404 happens from index.ashx... domething very bad is happeing (probably block, dangerous file upload or a uniode character injection attack)

        Dim is404 As Boolean = False
        ' A 404 held as the server's last error suppresses the e-mail. The file has already been
        ' written either way.
        If TypeOf context.Server.GetLastError() Is HttpException Then
            Dim httpError As HttpException = CType(context.Server.GetLastError(), HttpException)
            If httpError.GetHttpCode() = 404 Then

                is404 = True

            End If


        End If

        If Not is404 Then

            'Send the notification    

            Dim notificaiontime As Long
            Dim setup As New dbConfig
            ' notificationHoldMinutes, default 60, limits mail to one per interval for the whole
            ' application. For example, with 60 and a last notice 61 minutes ago a mail goes out;
            ' at 59 minutes it does not.
            notificaiontime = setup.Setup("notificationHoldMinutes", 60)
            Dim lastNotifyTime As Date = context.Application("lastNotifyTime")
            If Len(lastNotifyTime) < 1 Then lastNotifyTime = "1-1-2000"

            If DateDiff(DateInterval.Minute, lastNotifyTime, Now()) > notificaiontime Then

                ' The time is stamped under the lock before sending, so other errors arriving
                ' while this mail is sent fall inside the hold window.
                dbLock(context.Application)
                context.Application("lastNotifyTime") = Now
                dbUnlock(context.Application)

                Dim sURL As String = GetCurrentURL()

                Dim setup2 As New dbConfig
                Dim m As New DBMail
                m.eFormat = False

                ' Sender and recipient are both the adminEmail setting, and the body is the same
                ' masked report written to the file.
                m.eFrom = setup2.Setup("adminEmail", "")
                m.eTo = setup2.Setup("adminEmail", "")

                m.eSubject = "GalbeZa Error Notification from " & sURL
                m.eMessage = sW
                m.SendMail()

            End If

        End If

        Return errName

        Exit Function
fail:
        ' Clears the error and releases the application lock taken above before returning the
        ' short id.
        Err.Clear()
        dbUnlock(context.Application)

        Return returnID

    End Function


    ''' <summary>
    ''' Builds a compact timestamp by joining year, month, day, hour, minute and second with no
    ''' separators. Month through second are padded to two digits, e.g. month 3 becomes 03; the year
    ''' is left as returned.
    ''' </summary>
    Private Function GetTimeStamp()

        Dim zero As Char

        Dim i As Integer
        Dim aParts(5) As String

        aParts(0) = DateAndTime.Year(Now).ToString
        aParts(1) = DateAndTime.Month(Now).ToString
        aParts(2) = DateAndTime.Day(Now).ToString
        aParts(3) = DateAndTime.Hour(Now).ToString
        aParts(4) = DateAndTime.Minute(Now).ToString
        aParts(5) = DateAndTime.Second(Now).ToString

        zero = "0"

        i = 0


        For i = 1 To 5
            If Len(aParts(i)) < 2 Then aParts(i) = "0" & aParts(i)
        Next

        GetTimeStamp = Join(aParts, "")


    End Function

    ''' <summary>
    ''' Left-pads the number's text with zeros to totalLength, e.g. 42 with 5 gives 00042. A longer
    ''' number comes back whole, and a negative length acts as 0.
    ''' </summary>
    Private Function PadZeros(ByVal aNumber As Long, ByVal totalLength As Integer)
        Dim zero As Char = "0"
        Dim sTemp As String = CStr(aNumber)

        Return sTemp.PadLeft(Math.Max(totalLength, 0), zero)

    End Function

    ''' <summary>
    ''' Appends random characters until the string reaches finalLength; input already that long or
    ''' longer comes back unchanged.
    ''' </summary>
    Private Function PadRightRandom(ByVal stringToPad As String, ByVal finalLength As Integer) As String
        While stringToPad.Length < finalLength
            Dim temp As String = ""
            Dim highNumber As Integer = 121
            Dim lowNumber As Integer = 95
            Randomize()
            ' Int(27 * Rnd() + 95) yields character codes 95 through 121 inclusive, and Randomize
            ' reseeds from the system timer on each pass.
            temp += Chr(Int((highNumber - lowNumber + 1) * Rnd() + lowNumber))
            stringToPad += temp

        End While
        Return stringToPad

    End Function


    ''' <summary>
    ''' Passes each field element's value attribute to IsXSSPass and stops at the first rejected
    ''' one. offendingValue is cleared first, so a passing document leaves it empty. Fields without
    ''' a value, or with an empty one, are skipped.
    ''' </summary>
    Private Function IscheckXSSok(ByRef oXmlRequest As System.Xml.XmlDocument, Optional ByRef offendingValue As String = "") As Boolean

        lastAction = " in security checks"

        Dim oList As System.Xml.XmlNodeList

        IscheckXSSok = True

        offendingValue = ""

        oList = oXmlRequest.SelectNodes("//field")

        For Each oElement As System.Xml.XmlNode In oList

            Dim oattrx As XmlAttribute = oElement.Attributes.GetNamedItem("xss")
            Dim oattr As XmlAttribute = oElement.Attributes.GetNamedItem("value")

            If Not oattr Is Nothing Then
                If Len(oattr.InnerText) > 0 Then
                    If Not IsXSSPass(oattr.InnerText, RequestValidationSource.Form) Then
                        IscheckXSSok = False
                        ' Marks the hit phase as XSSCHECK and hands the rejected text back through
                        ' the ByRef offendingValue.
                        hitPhase = "XSSCHECK"
                        offendingValue = oattr.InnerText
                        Exit For
                    End If
                End If

            End If

        Next

    End Function

    Private Function IsXSSPass(fieldValue As String, ByVal oSource As RequestValidationSource) As Boolean
        ' Delegates to the shared CustomRequestValidation instance with the current context,
        ' treating the value as form input.
        Return oXSSValidator.InvokeIsValidRequestString(context, fieldValue, oSource, Nothing, Nothing)
    End Function


    Private Function PrepareData(ByVal sXmlData As String) As String
        ' Returns the XML unchanged.
        PrepareData = sXmlData
        Exit Function
    End Function

    Private Sub InitChannels()

        ' Builds the connection pool from the connection-limit section. Comment nodes are skipped,
        ' and only elements whose pooling attribute is db, in any case, are used. Each such
        ' element needs type and host attributes; a missing pooling attribute counts as none.
        Dim oSec As XmlNode = oConLimit.GetSection

        Dim element As System.Xml.XmlNode

        For Each element In oSec.ChildNodes


            Dim i As Integer
            If element.NodeType <> XmlNodeType.Comment Then

                Dim dsType As String = element.Attributes.GetNamedItem("type").Value
                Dim host As String = element.Attributes.GetNamedItem("host").Value
                Dim poolMode As String = "none"
                If Not IsNothing(element.Attributes.GetNamedItem("pooling")) Then poolMode = element.Attributes.GetNamedItem("pooling").Value

                If LCase(poolMode) = "db" Then

                    Dim maxCon As Integer = element.Attributes.GetNamedItem("max").Value
                    ' Each pooled database gets a busy counter keyed type_^_host reset to 0, and
                    ' its max is added to the global max. Only the database the current hit logs
                    ' into also adds to its own max_type_host total.
                    oApp("busyCount")(dsType & "_^_" & host) = 0
                    oApp("max") += maxCon

                    If oHit.loginHostType = dsType And oHit.loginHost = host Then

                        oApp("max_" & dsType & "_" & host) += maxCon

                    End If

                    ' Example: entries with max 3 and max 2, with the hit using the first, add 5
                    ' to max and 3 to that host's total. They also create five free channels in
                    ' Application("cons") through InitChannel.
                    For i = 1 To maxCon
                        InitChannel(dsType, host)
                    Next

                End If
            End If

        Next


    End Sub
    Private Function GetBlocks(baReturn As String, selectedKey As String) As String


        ' Replies between 21 and 39 characters long are treated as a block header "name|count";
        ' any other reply is returned unchanged as the complete reply.
        If Len(baReturn) > 20 And Len(baReturn) < 40 Then

        Else
            GetBlocks = baReturn

            Exit Function

        End If

        If InStr(1, baReturn, "|") < 0 Then
            GetBlocks = "ERROR: Invalid data block count..Received:#" & baReturn & "#"
            Exit Function
        End If

        Dim sParts() As String
        sParts = Split(baReturn, "|")
        ' Exactly one separator is required: the two parts give tempName and the block count, and
        ' a non-numeric count makes the conversion below throw.
        If UBound(sParts) <> 1 Then
            GetBlocks = "ERROR: Invalid data block count..Received:#" & baReturn & "#"
            Exit Function
        End If

        Dim tempName As String = sParts(0)
        Dim maxBolcks As Integer = sParts(1)

        Dim getBlockReq As String
        Dim baReturnBit As String

        Dim i As Integer
        Dim sReturn()
        ReDim Preserve sReturn(maxBolcks - 1)
        ' Fetches blocks 1 to count in order with GETBLOCK|name|i requests, and isBlock True keeps
        ' TryDBData from overwriting lastInput. Example: "tmpAB12CD34EF56GH78|3" issues three
        ' requests and concatenates their replies.
        For i = 1 To maxBolcks

            getBlockReq = "GETBLOCK|" & tempName & "|" & i
            baReturnBit = TryDBData(getBlockReq, selectedKey, True)
            sReturn(i - 1) = baReturnBit

        Next

        Return Join(sReturn, "")


    End Function


    Private Function GetFileLoopBack(ByVal sXmlData As String) As String

        'used in debugging

        Dim sBuild As New String("C", 1000)

        ' Ignores its input and returns a fixed webServiceReturn envelope holding 1000 C
        ' characters.
        Return "<webServiceReturn><![CDATA[<myData>GALBEZA TESTING:" & sBuild & "</myData>]]></webServiceReturn>"


    End Function


    'Handles Ajax Callbacks for getting account, Host etc

    Private Function HitTerminator(ByVal oXmlData As XmlDocument) As String

        ' Returns empty by default, so dialog responses and unknown event sources produce no reply
        ' here.
        HitTerminator = ""
        Dim ev As String = oXmlData.SelectSingleNode("//eventSource").InnerText

        ' Any eventType containing DIALOGRESPONSE_ leaves at once, before the event source is
        ' examined.
        If Not InStr(oXmlData.SelectSingleNode("//eventType").InnerText, "DIALOGRESPONSE_") <= 0 Then
            Exit Function
        End If

        Dim sOutData As String = ""

        Select Case ev

            Case "getAccount"
                sOutData = "<screenData><message> Account:" & oHit.loginAccount & "</message><error></error><ajax><![CDATA[setWebReturn('<webReturn>" &
            "<currentAccount>" & oHit.loginAccount & "</currentAccount>" &
            "<currentLogin>" & oHit.logon & "</currentLogin>" &
                    "</webReturn>');   ]]></ajax></screenData>"


            Case "getHost"
                sOutData = "<screenData><message> Host:" & oHit.loginHost & "</message><error></error><ajax><![CDATA[setWebReturn('<webReturn>" &
            "<currentHost>" & Replace(oHit.loginHost, "\", "\\") & "</currentHost>" &
            "<currentAccount>" & Replace(oHit.loginAccount, "\", "\\") & "</currentAccount>" &
            "<currentLogin>" & Replace(oHit.logon, "\", "\\") & "</currentLogin>" &
                    "</webReturn>');   ]]></ajax></screenData>"

            Case "getVariable"
                ' For getVariable, the eventType node carries the variable name. The value is
                ' JavaScript-encoded so quotes cannot end the setWebReturn argument.
                Dim vName As String = oXmlData.SelectSingleNode("//eventType").InnerText
                Dim vValue As String = oHit.getVariable(vName)
                sOutData = "<screenData><return></return><error></error><ajax><![CDATA[setWebReturn('" & HttpUtility.JavaScriptStringEncode(vValue) & "');   ]]></ajax></screenData>"


            Case "UPLOADCOMPLETE"
                ' eventType holds two star-separated lists joined by a pipe: ids before it and
                ' file names after it. They are matched by position, so the id list must be at
                ' least as long as the name list.
                Dim sParts As String = oXmlData.SelectSingleNode("//eventType").InnerText

                sss("Upload Parameters:" & sParts)

                Dim pParts() As String
                pParts = Split(sParts, "|")
                Dim sFileIDStored As String

                Dim sPathParts() As String
                sPathParts = Split(pParts(0), "*")
                Dim sPathParts2() As String
                sPathParts2 = Split(pParts(1), "*")

                Dim oCK As New DBCookie("")
                oCK.baCookieName = "upload"
                ' The upload cookie's first pipe part is a keyStore key whose value is
                ' folder|fileName|column. fileName is then used as the destination URL folder and
                ' gets a trailing slash.
                Dim a1 As String = System.Uri.UnescapeDataString(oCK.ReadCookie(""))
                Dim uploadParts() As String = Split(a1, "|")

                sFileIDStored = uploadParts(0)

                Dim a2 As String = System.Uri.UnescapeDataString(oSess.GetKey(sFileIDStored))
                sss("Upload Input Parameters:" & a2)
                Dim uploadInputParts() As String = Split(a2, "|")
                Dim sFolder As String = uploadInputParts(0)
                Dim sFileName As String = uploadInputParts(1)

                If Right(sFileName, 1) <> "/" Then sFileName = sFileName & "/"

                Dim sColumn As String = uploadInputParts(2)
                Dim sRawPath As String

                Dim pathMapped As String
                Dim encPathMapped As String   'path to the file on disk
                Dim encPathUnMapped As String  'path in the DS
                Dim dataToDB As String
                Dim folderMapped As String = context.Server.MapPath(sFileName)
                sRawPath = sFileName + sPathParts2(0)
                pathMapped = context.Server.MapPath(sRawPath)


                encPathMapped = System.Uri.EscapeDataString(pathMapped)
                encPathUnMapped = System.Uri.EscapeDataString(sRawPath)

                ' The database receives UPLOADCOMPLETE:folder, then id;escaped disk path;escaped
                ' URL path for the first file. Each further file adds one more pipe-separated
                ' triple.
                dataToDB = "UPLOADCOMPLETE:" & sFolder & "|" & sPathParts(0) & ";" & encPathMapped & ";" & encPathUnMapped

                Dim decPathMapped As String = System.Web.HttpUtility.HtmlDecode(context.Server.MapPath(sRawPath))
                ' Both the mapped path and its HTML-decoded form must lie under the destination
                ' folder, so encoded sequences or .. parts cannot point outside it. Otherwise an
                ' UnauthorizedAccessException ends the hit.
                If Not IsInsideFolder(folderMapped, pathMapped) OrElse Not IsInsideFolder(folderMapped, decPathMapped) Then
                    Throw New UnauthorizedAccessException("Invalid upload file name: " & sPathParts2(0))
                End If
                ' Touching the write time requires the file to exist; a missing file throws here.
                IO.File.SetLastWriteTime(decPathMapped, Now)

                Dim i As Integer
                For i = 1 To UBound(sPathParts2)

                    sRawPath = sFileName + sPathParts2(i)
                    pathMapped = context.Server.MapPath(sRawPath)
                    encPathMapped = System.Uri.EscapeDataString(pathMapped)
                    encPathUnMapped = System.Uri.EscapeDataString(sRawPath)

                    decPathMapped = System.Web.HttpUtility.HtmlDecode(context.Server.MapPath(sRawPath))
                    If Not IsInsideFolder(folderMapped, pathMapped) OrElse Not IsInsideFolder(folderMapped, decPathMapped) Then
                        Throw New UnauthorizedAccessException("Invalid upload file name: " & sPathParts2(i))
                    End If
                    IO.File.SetLastWriteTime(decPathMapped, Now)

                    dataToDB = dataToDB & "|" & sPathParts(i) & ";" & encPathMapped & ";" & encPathUnMapped


                Next

                ' The result is written back into the caller's document rather than returned. The
                ' upload event then goes on with the rewritten eventType while this function
                ' returns empty.
                oXmlData.SelectSingleNode("//eventType").InnerText = dataToDB
                ' Removing the key and the cookie means the same upload cannot be completed twice.
                oSess.DeleteKey(sFileIDStored)
                oCK.DeleteCookie()


        End Select

        HitTerminator = sOutData

    End Function


    ''' <summary>
    ''' Both paths are made absolute, resolving .. parts, and the base gets a trailing separator so
    ''' a sibling folder such as upload2 does not match upload. The comparison ignores case.
    ''' </summary>
    Private Function IsInsideFolder(folderPath As String, filePath As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(folderPath)
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseFull &= Path.DirectorySeparatorChar
        Dim fileFull As String = Path.GetFullPath(filePath)
        Return fileFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function


    Protected Friend Function config(sKey As String, Optional bTest As Boolean = False, Optional defaultReturn As String = "") As String

        Try
            ' defaultReturn is used only when the lookup throws, not when the lookup yields an
            ' empty value.
            config = oConfig.GetValue(sKey, bTest)
        Catch ex As Exception
            config = defaultReturn
        End Try

    End Function


    Protected Friend Function setup(sKey As String, Optional bTest As Boolean = False, Optional defaultReturn As String = "") As String

        ' Sets the lookup root to //setup only when none is set, so a path set earlier is kept for
        ' this and later calls.
        If Len(oSetup.selectPath) = 0 Then oSetup.selectPath = "//setup"

        Try
            setup = oSetup.GetValue(sKey, bTest)
        Catch ex As Exception
            setup = defaultReturn
        End Try

    End Function


End Class
