' Sends a prepared request to a back-end subroutine through one of two client libraries and
' returns the subroutine's reply string, alongside helpers that close several kinds of connection.
' Both fetch functions follow one path: PrepareData on the XML, read the subroutine name from
' oConfig, obtain a session, pass the request as argument 0 and read argument 1 back. When
' poolingType is "db" the session is kept in the shared oApp("cons") slot named by selectedKey and
' reused across requests; otherwise it is opened and closed within the call. On any failure the
' session or slot is closed before dbExceptionThrow is called, so the failed session is not kept.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Xml.XPath
Imports System.Drawing.Imaging
Imports IBMU2.UODOTNET 'hosting Unidata instalation requires client install too

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Imports rocketsoftware.MVSP

Imports System.Data.SqlClient
'Add Namespace for ON Connectivity 2.52
Imports CaldeVel

Partial Public Class dbSystem

    ' Adding Onware as DataCom
    Private Function GetOnwareData(ByVal sXmlData As String, ByVal selectedKey As String) As String

        ' Starts as a new, unopened session; in pooled mode it is replaced by whatever session the
        ' slot holds.
        Dim oOnware As CyvaLia.onSession
        Dim basub As CyvaLia.onSession.Subroutine
        Dim onwareServer As String
        Dim onwareAccount As String
        Dim onwareUsername As String
        Dim onwarePassword As String
        Dim onwareDataidIn As String
        Dim onwareDataidOut As String
        Dim onwareData As String
        Dim bVBsubroutine As String
        Dim sBASubName As String
        Dim nResponseLength As Integer
        Dim ccc As String
        Dim tmpLogicCode As String
        Dim errNo As String
        Dim errMsg As String
        Dim OnwareConPort As Integer
        Dim vbErrMsg As String
        Dim errOnlyMsg As String
        Dim statusRespOnly As String

        ccc = PrepareData(sXmlData)
        statusRespOnly = ""

        onwareDataidIn = ""
        onwareDataidOut = ""
        errNo = ""
        errMsg = ""
        vbErrMsg = ""

        oOnware = New CyvaLia.onSession
        Dim nRet As Integer = 0
        ' Return Value
        bVBsubroutine = ""
        errMsg = ""
        onwareServer = ""
        onwareAccount = ""
        onwareUsername = ""
        onwarePassword = ""
        onwareData = ""

        bVBsubroutine = oConfig.Config(qcode, "BASUBROUTINE", "BAWEBEXECNET")
        OnwareConPort = GetConPort(8888)

        If poolingType = "db" Then

            ' Close a slot whose channelStatus exceeds 2 before the stored session is checked
            ' below.
            If oApp("cons")(selectedKey).channelStatus > 2 Then

                CloseOnwareConnection(selectedKey)

            End If

            If IsNothing(oApp("cons")(selectedKey).objConnect) Then

                ' The slot records the host and account it was opened for when it first receives a
                ' session.
                oApp("cons")(selectedKey).loginHost = oHit.loginHost
                oApp("cons")(selectedKey).loginAccount = oHit.loginAccount

                oOnware.username = oHit.loginUser
                oOnware.password = oHit.loginPassword

                Try
                    oOnware.OpenSession(oHit.loginHost, oHit.loginAccount, OnwareConPort)
                Catch ex As Exception
                    errNo = oOnware.getReturnCode()
                    errMsg = oOnware.getReturnErrmsg()
                    CloseONWARE(oOnware)
                    dbExceptionThrow(DATACOMPErrors.CONNECT_USER, "ONWARE:" & errNo & ":" & errMsg & "..." & ex.Message)
                End Try

                'Set the Onware Session Object
                oApp("cons")(selectedKey).objConnect = oOnware

            End If

            ' From here on the slot's session is used, whether it was just stored or left by an
            ' earlier request.
            oOnware = CType(oApp("cons")(selectedKey).objConnect, CyvaLia.onSession)

            ' A stored session can have gone inactive between requests; it is reopened in place
            ' with the current hit's credentials and written back to the slot.
            If Not oOnware.isActive() Then

                oOnware.username = oHit.loginUser
                oOnware.password = oHit.loginPassword

                Try

                    oOnware.OpenSession(oHit.loginHost, oHit.loginAccount, OnwareConPort)

                Catch ex As Exception

                    errNo = oOnware.getReturnCode()
                    errMsg = oOnware.getReturnErrmsg()
                    CloseONWARE(oOnware)
                    dbExceptionThrow(DATACOMPErrors.CONNECT_USER, "ONWARE:" & errNo & ":" & errMsg & "..." & ex.Message)

                End Try

                oApp("cons")(selectedKey).objConnect = oOnware

            End If

        Else

            ' Without pooling, every request opens its own session, which is closed before the
            ' function returns.
            Try

                oOnware.username = oHit.loginUser
                oOnware.password = oHit.loginPassword
                oOnware.OpenSession(oHit.loginHost, oHit.loginAccount, OnwareConPort)

            Catch ex As Exception

                errNo = oOnware.getReturnCode()
                errMsg = oOnware.getReturnErrmsg()
                CloseONWARE(oOnware)
                dbExceptionThrow(DATACOMPErrors.CONNECT_USER, "ONWARE:" & errNo & ":" & errMsg & "..." & ex.Message)

            End Try

        End If

        Try

            'Onware Subroutine - with no ID extension
            '-------------------------------------------------------------------
            basub = New CyvaLia.onSession.Subroutine(bVBsubroutine, 2, oOnware)
            ' Argument 0 carries the prepared request; argument 1 starts empty and is read back as
            ' the reply.
            basub.SetArg(0, ccc)
            basub.SetArg(1, statusRespOnly)
            nRet = basub.Call()
            ' The reply is taken only when Call returns 0 and the session reports no error
            ' message; otherwise onwareData stays empty and the check below treats the request as
            ' failed.
            If nRet = 0 And oOnware.getReturnErrmsg() = "" Then
                onwareData = basub.GetArg(1)
            End If
            '-------------------------------------------------------------------

        Catch e As Exception
            ' The exception is kept as text instead of propagating, so the session can be closed
            ' before the error is reported.
            vbErrMsg = e.ToString
        End Try


        ' Any of three signs counts as failure. For example, nRet = 0 with no exception but an
        ' empty reply still closes the session and reports BASIC_INTERR.
        If Len(vbErrMsg) > 0 Or nRet <> 0 Or onwareData = "" Then
            errNo = oOnware.getReturnCode()
            errMsg = oOnware.getReturnErrmsg()

            If poolingType = "db" Then
                CloseOnwareConnection(selectedKey)
            Else
                CloseONWARE(oOnware)
            End If

            dbExceptionThrow(DATACOMPErrors.BASIC_INTERR, "ONWARE:" & errNo & ":" & errMsg & "..." & vbErrMsg)
        End If


        If poolingType <> "db" Then
            ' Pooled sessions are left open in their slot for the next request.
            oOnware.CloseSession()
        End If

        Return onwareData

    End Function

    ' Adding ONSYS as DataCom
    Private Function GetONSYSData(ByVal sXmlData As String, ByVal selectedKey As String) As String

        Dim oONSYS As CaldeVel.connDatabase
        Dim openSucceed As Boolean
        Dim connectedResult As Boolean
        Dim onsysServer As String
        Dim onsysAccount As String
        Dim onsysUsername As String
        Dim onsysPassword As String
        Dim onsysDataidIn As String
        Dim onsysDataidOut As String
        Dim onsysData As String
        Dim bVBsubroutine As String
        Dim sBASubName As String
        Dim nResponseLength As Integer
        Dim ccc As String
        Dim tmpLogicCode As String
        Dim errNo As Integer
        Dim errMsg As String
        Dim vbErrMsg As String
        Dim args(1) As String
        Dim ret() As Object
        Dim errOnlyMsg As String
        Dim OnsysConPort As Integer
        Dim retVal As Integer

        ccc = PrepareData(sXmlData)

        onsysDataidIn = ""
        onsysDataidOut = ""
        errNo = 0
        errMsg = ""
        errOnlyMsg = ""
        vbErrMsg = ""
        ' Starts as Nothing, so if the constructor throws, the close call in the handler receives
        ' Nothing.
        oONSYS = Nothing
        Dim nRet As Integer = 0
        ' Return Value
        bVBsubroutine = ""
        errMsg = ""
        onsysServer = ""
        onsysAccount = ""
        onsysUsername = ""
        onsysPassword = ""
        onsysData = ""
        retVal = 0

        bVBsubroutine = oConfig.Config(qcode, "BASUBROUTINE", "BAWEBEXECNET")
        OnsysConPort = GetConPort(3471)

        ' Unlike the Onware path, a stored connection is not tested here; its state is checked
        ' after the timeout is set.
        If poolingType = "db" Then

            If oApp("cons")(selectedKey).channelStatus > 2 Then

                CloseONSYSConnection(selectedKey)

            End If

            If IsNothing(oApp("cons")(selectedKey).objConnect) Then

                oApp("cons")(selectedKey).loginHost = oHit.loginHost
                oApp("cons")(selectedKey).loginAccount = oHit.loginAccount

                Try

                    oONSYS = New CaldeVel.connDatabase()
                    retVal = oONSYS.open(oHit.loginHost, OnsysConPort, oHit.loginAccount, oHit.loginUser, oHit.loginPassword)

                Catch ex As Exception

                    ' If construction fails, oONSYS may still be Nothing; CloseONSYS swallows the
                    ' resulting error.
                    CloseONSYS(oONSYS)
                    dbExceptionThrow(DATACOMPErrors.CONNECTION_OTHER, ex.Message)

                End Try

                'Set the ONSYS connection object
                oApp("cons")(selectedKey).objConnect = oONSYS

            End If

            ' When the slot already held a connection, open is not called and retVal keeps its
            ' initial 0.
            oONSYS = CType(oApp("cons")(selectedKey).objConnect, CaldeVel.connDatabase)

        Else

            Try

                oONSYS = New CaldeVel.connDatabase()
                retVal = oONSYS.open(oHit.loginHost, OnsysConPort, oHit.loginAccount, oHit.loginUser, oHit.loginPassword)

            Catch ex As Exception

                CloseONSYS(oONSYS)
                dbExceptionThrow(DATACOMPErrors.CONNECTION_OTHER, ex.Message)

            End Try

        End If

        ' The timeout is applied on every request, to both pooled and freshly opened connections.
        oONSYS.ConnectionTimeout = CONNECTION_TIMEOUT

        connectedResult = oONSYS.isConnected()

        ' Success needs both checks. For a reused pooled connection retVal is still 0, so
        ' isConnected alone decides.
        If retVal = 0 And connectedResult = True Then

        Else

            ' A dead pooled connection leaves its slot, so a later request opens a new one.
            If poolingType = "db" Then
                CloseONSYSConnection(selectedKey)
            Else
                CloseONSYS(oONSYS)
            End If
            dbExceptionThrow(DATACOMPErrors.CONNECTION_OTHER, "ONSYS Connection Error: isConnected=" & connectedResult & " .... CaldeVel.connDatabase.open() return value:" & retVal)

        End If

        ' The second element is an empty output slot that the subroutine fills with its reply.
        args(0) = ccc
        args(1) = ""

        Try

            ret = oONSYS.call(bVBsubroutine, args)
            ' The reply comes from element 1 of the returned array. A missing element or a Nothing
            ' value raises an exception, which the handler below reports as RESPONSE_OTHER.
            onsysData = ret(1).ToString

        Catch ex As Exception

            If poolingType = "db" Then
                CloseONSYSConnection(selectedKey)
            Else
                CloseONSYS(oONSYS)
            End If

            dbExceptionThrow(DATACOMPErrors.RESPONSE_OTHER, ex.Message)

        End Try


        ' Only non-pooled connections are closed here; pooled ones stay in their slot.
        If poolingType <> "db" Then
            CloseONSYS(oONSYS)
        End If

        Return onsysData

    End Function

    ''' <summary>
    ''' Closes and disposes the slot's session, then empties the slot so the next pooled request
    ''' opens a new one; an empty slot is left untouched.
    ''' </summary>
    Private Sub CloseUniObjects(ByVal selectedKey As String)

        ' Any error jumps to ErrSection, which clears it and returns, so the remaining steps,
        ' including emptying the slot, are skipped after a failure.
        On Error GoTo ErrSection

        If IsNothing(oApp("cons")(selectedKey).objConnect) Then
            Exit Sub
        End If

        UniObjects.CloseSession(CType(oApp("cons")(selectedKey).objConnect, UniSession))
        oApp("cons")(selectedKey).objConnect.Dispose()
        oApp("cons")(selectedKey).objConnect = Nothing

        Exit Sub

ErrSection:

        Err.Clear()

    End Sub

    ''' <summary>
    ''' Each step has its own Try so one failure does not stop the rest, and ByRef lets the final
    ''' step set the caller's variable to Nothing.
    ''' </summary>
    Private Sub CloseU2(ByRef U2Session As UniSession)
        Try
            UniObjects.CloseSession(U2Session)
        Catch e As Exception
        End Try

        Try
            U2Session.Dispose()
        Catch e As Exception
        End Try

        Try
            U2Session = Nothing
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Ends the slot's connection and empties the slot; nothing happens if the slot is already
    ''' empty.
    ''' </summary>
    Private Sub CloseD3Connection(ByVal selectedKey As String)

        ' An error in either step skips the rest and is cleared without being reported.
        On Error GoTo ErrSection
        If IsNothing(oApp("cons")(selectedKey).objConnect) Then
            Exit Sub
        End If
        'bz 730 remove objConnect.Close to prevent incomplete SQL exception
        oApp("cons")(selectedKey).objConnect.CloseConnection()
        oApp("cons")(selectedKey).objConnect = Nothing
        Exit Sub
ErrSection:
        Err.Clear()

    End Sub

    ''' <summary>
    ''' ByRef lets the caller's variable be cleared after the connection is closed, with errors from
    ''' either step ignored.
    ''' </summary>
    Private Sub CloseD3(ByRef D3Con As Pick)

        Try
            D3Con.CloseConnection()
        Catch e As Exception
        End Try
        Try
            D3Con = Nothing
        Catch e As Exception
        End Try


    End Sub

    Private Sub CloseQMConnection(ByVal selectedKey As String)

        On Error GoTo ErrSection

        Exit Sub
ErrSection:
        Err.Clear()

    End Sub

    Private Sub CloseQM(ByRef jCon As jBASE.jrcs.JConnection)

    End Sub

    ''' <summary>
    ''' Closes, disposes and clears the slot's connection in that order, stopping silently at the
    ''' first error.
    ''' </summary>
    Private Sub CloseJBASEConnection(ByVal selectedKey As String)

        On Error GoTo ErrSection

        If IsNothing(oApp("cons")(selectedKey).objConnect) Then
            Exit Sub
        End If

        oApp("cons")(selectedKey).objConnect.Close()
        oApp("cons")(selectedKey).objConnect.Dispose()
        oApp("cons")(selectedKey).objConnect = Nothing

        Exit Sub
ErrSection:
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Runs close, dispose and clearing independently, so an error in one does not prevent the
    ''' others.
    ''' </summary>
    Private Sub CloseJBASE(ByRef jCon As jBASE.jrcs.JConnection)
        Try
            jCon.Close()
        Catch e As Exception
        End Try

        Try
            jCon.Dispose()
        Catch e As Exception
        End Try

        Try
            jCon = Nothing
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Slot counterpart of CloseONSYS: closes the stored connection and empties the slot so the
    ''' next pooled request opens a new one.
    ''' </summary>
    Private Sub CloseONSYSConnection(ByVal selectedKey As String)

        ' On an error the slot keeps its reference, because the clearing step is skipped.
        On Error GoTo ErrSection

        If IsNothing(oApp("cons")(selectedKey).objConnect) Then
            Exit Sub
        End If

        oApp("cons")(selectedKey).objConnect.close()
        oApp("cons")(selectedKey).objConnect = Nothing

        Exit Sub
ErrSection:
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Used on non-pooled connections and after failed opens, where onsysCon may not be open or may
    ''' be Nothing.
    ''' </summary>
    Private Sub CloseONSYS(ByRef onsysCon As CaldeVel.connDatabase)
        Try
            ' An error from close, such as one raised when onsysCon is Nothing, is swallowed so
            ' the caller's variable is still cleared.
            onsysCon.close()
        Catch e As Exception
        End Try

        Try
            onsysCon = Nothing
        Catch e As Exception
        End Try
    End Sub

End Class
