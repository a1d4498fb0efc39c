Public Class dbConnection
    Public appKey As String
    Public objConnect
    Public channelStatus As Integer

    Public loginHostType As String

    Public loginHost As String

    Public loginAccount As String

    Public free As Boolean
    Public loginUser As String
    Public loginPassword As String
    Public U2Param As String


    Public hitEntry As Date
    Public hitExit As Date
    Public lastHitDuration As Integer
    Public avgHitDuration As Double
    Public totalHitDuration As Long
    Public hitCount As Integer
    Public restartNext As Boolean

    Private Const DB_CONNECTION_TIMEOUT_OFFSET As Integer = 3

    Public Function IsAvailable(ByVal oHit As dbHIT, ByVal connectionTimeoutSeconds As Integer) As Integer

        'USED for hit register state persistence.

        'Given a channel determine:

        '1. Is channel open with connection i.e. connection validated before with right credentials and host - use it  
        '2. Is channel open with NO connection i.e. previously unused connection got reserved but put on idle no connection - use it

        '3. Was channel open with connection but now idle, New log in required
        '4. Is channel free but connection timed out e.g. no activity for x time -> close connection and reconnect with new creds.
        '5. Is channel busy - connection In Use       


        'State 1: Cnnection open and hitch. NO need for reconnect - use it
        If loginHostType = oHit.loginHostType And loginHost = oHit.loginHost And _
                loginAccount = oHit.loginAccount And free = True And objConnect IsNot Nothing Then
            Return 1
        End If

        'State 2: Connection open but not yet hitched. NO need for reconnection - use it
        If loginHostType = oHit.loginHostType And loginHost = oHit.loginHost And _
                       IsNothing(loginAccount) And free = True Then
            Return 2
        End If

        'State 3: Connection open and validated, but Not same user - reconnect and hitched.
        If loginHostType = oHit.loginHostType And loginHost = oHit.loginHost And free = True Then
            Return 3
        End If

        'State 4: Connection idle but timed out. Reconnect and hitched
        If loginHostType = oHit.loginHostType And loginHost = oHit.loginHost And howLongHasItBeenSec() > connectionTimeoutSeconds + DB_CONNECTION_TIMEOUT_OFFSET Then
            Return 4
        End If

        Return 5
    End Function


    Public Sub GetChannel(ByVal oHit As dbHIT, ByVal iStatus As Integer)
        hitCount += 1
        hitEntry = Now()
        loginAccount = oHit.loginAccount
        loginUser = oHit.loginUser
        loginPassword = oHit.loginPassword

        free = False
        channelStatus = iStatus

    End Sub


    Public Sub ReleaseChannel()
        hitExit = Now()
        lastHitDuration = CInt(hitExit.Subtract(hitEntry).TotalMilliseconds)
        totalHitDuration += lastHitDuration
        avgHitDuration = totalHitDuration / hitCount
        free = True
    End Sub

    Public Function howLongHasItBeenSec() As Long
        Dim nowDate As Date = hitEntry
        If hitExit >= hitEntry Then
            Return 0
        End If

        Return DateDiff(DateInterval.Second, hitEntry, Now())
    End Function


    Public Function GetStatusRow() As String
        Dim separator As String = "</td><td>"
        Dim bgcolour As String = "#fff"
        If Not free Then bgcolour = "#fee"
        Dim rowArr As String() = {appKey, statusText(), loginHostType, loginHost, loginAccount, loginUser, free, Fix(lastHitDuration), Fix(avgHitDuration), hitCount}

        Return "<tr style='background-color:" & bgcolour & "'><td>" & String.Join(separator, rowArr) & "</td></tr>"

    End Function

    Public Function statusText() As String
        statusText = "OK"
        Select Case channelStatus
            Case 1
                statusText = "OK"
            Case 2
                statusText = "OK"
            Case 3
                statusText = "OK"
            Case 4
                statusText = "FAILED"
            Case 5
                statusText = "FAILED"
        End Select
    End Function
End Class
