' Throttles clients by IP using a dictionary kept in application state, shared by all requests
' under ipListLock. Each logIntrusion call counts a hit for the caller's IP within a window that
' starts at its first hit; .css, .png, .gif and .jpg paths are not counted. More than
' maxErrorCount hits inside measurePeriodSeconds mark the IP blocked and report it to a local
' service. removeIP sweeps out entries idle for more than 300 seconds.
Imports System.Web


Public Class dbIntrusionDetector
    Private measurePeriodSeconds As Integer = 20   '''Time in seconds that if passed, resets to 0
    ''' <summary>
    ''' A hit count above this value, that is the tenth hit, blocks the IP.
    ''' </summary>
    Private maxErrorCount = 9
    Private myOriginalUrl As String = ""
    ''' <summary>Taken by every request that reads or changes the shared ipList.</summary>
    Private Shared ReadOnly ipListLock As New Object
    ''' <summary>
    ''' Returns the path of the current request without its query string.
    ''' </summary>
    Public Function getUrl()
        Return getUrlNoQString(HttpContext.Current.Request.RawUrl)
    End Function

    Public Sub removeIP()
        Dim lastCleanUpTime As Long
        Dim hc As HttpApplicationState = HttpContext.Current.Application
        ' The first call only stamps the time, so no sweep runs until 300 seconds after that.
        If IsNothing(hc("lastIPCleanUpTime")) Then hc("lastIPCleanUpTime") = Now()
        lastCleanUpTime = DateDiff(DateInterval.Second, hc("lastIPCleanUpTime"), Now())
        If lastCleanUpTime < 300 Then
            '''' Not time to clean...
        Else
            Dim ipList = DirectCast(hc("ipList"), Dictionary(Of String, dbIPBlock))
            If ipList Is Nothing Then Exit Sub
            ' Keys are gathered first and removed afterward, because removing from a Dictionary
            ' while enumerating its Keys throws.
            Dim ipsToRemove As New List(Of String)
            Dim lastHitTime As Long
            Dim s As String
            SyncLock ipListLock
                For Each s In ipList.Keys
                    lastHitTime = DateDiff(DateInterval.Second, ipList(s).lastHitTime, Now())
                    ' Blocked entries are swept too once idle; an IP that keeps calling within 300
                    ' seconds keeps its entry, because logIntrusion refreshes lastHitTime even
                    ' when the IP is blocked.
                    If lastHitTime > 300 Then ipsToRemove.Add(s)
                Next
                Dim tr As String
                For Each tr In ipsToRemove
                    ipList.Remove(tr)
                Next
            End SyncLock
        End If
    End Sub
    Public Sub logIntrusion()
        Try
            Dim dbSystem As New dbSystem()
            Dim logs As New dbLogs()
            Dim page As HttpApplicationState
            myOriginalUrl = getUrlNoQString(HttpContext.Current.Request.RawUrl)
            Dim sRight As String = Right(LCase(myOriginalUrl), 4)
            ' The test looks only at the last four characters, so .jpeg or .svg requests are still
            ' counted.
            If sRight = ".css" Or sRight = ".png" Or sRight = ".gif" Or sRight = ".jpg" Then Exit Sub
            Dim ip As String = dbSystem.GetIPAddress()
            page = HttpContext.Current.Application
            SyncLock ipListLock
                ' Creating the dictionary inside the lock keeps two simultaneous first requests
                ' from each installing their own.
                If HttpContext.Current.Application("ipList") Is Nothing Then page("ipList") = New Dictionary(Of String, dbIPBlock)()
                If page("ipList").ContainsKey(ip) Then
                    Dim ipblock As dbIPBlock = page("ipList")(ip)
                    ipblock.lastHitTime = Now()
                    If Not ipblock.blocked Then
                        ipblock.hitCount = ipblock.hitCount + 1
                        ' DateDiff in seconds counts whole second boundaries crossed since the
                        ' first hit.
                        Dim measureTime As Long = DateDiff( DateInterval.Second, ipblock.firstHitTime, Now())
                        ' Example: an IP's first hit creates the entry with count 1; its tenth
                        ' call within 19 seconds makes the count 10, which is above 9, so it is
                        ' blocked and reported once, since later calls skip this branch.
                        If measureTime < measurePeriodSeconds And ipblock.hitCount > maxErrorCount Then
                            ipblock.blocked = True
                            '''''Start blocking
                            zendaLinBlocker(ip, myOriginalUrl)
                        Else
                            ' Once the window has passed, the entry is dropped without counting
                            ' this hit, and the IP's next call starts a new window at count 1.
                            If measureTime >= measurePeriodSeconds Then
                                page("ipList").Remove(ip)
                            End If
                        End If
                    Else
                        '''''Block this IP .....
                    End If
                Else
                    '''''New Entry
                    Dim ipb As New dbIPBlock
                    ipb.firstHitTime = Now()
                    ipb.lastHitTime = Now()
                    ipb.blocked = False
                    ipb.hitCount = 1
                    page("ipList").Add(ip, ipb)
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
    Private Sub zendaLinBlocker(inIP As String, lastoffendingUrl As String)
        Try
            Dim http2 = New WebClient2()
            http2.dbTimeoutMsec = 3000
            ' Sends the IP and the base64 of the URL's last 1000 characters to a local listener
            ' with a 3-second timeout; the reply is not used and any failure is swallowed, so the
            ' block in ipList stands either way.
            Dim reply As String = http2.DownloadString("http://localhost:8649?ip=" + inIP + "&url=" + convertToBase64(Right(lastoffendingUrl, 1000)))
        Catch ex As Exception
        End Try
    End Sub
    Friend Function convertToBase64(s As String) As String
        ' UTF-8 keeps any character in the path intact before base64 encoding.
        Dim data = Text.Encoding.UTF8.GetBytes(s)
        Dim _64 As String = System.Convert.ToBase64String(data)
        Return _64
    End Function

    Private Function getUrlNoQString(inUrl)
        Try
            ' Returns everything before the first "?"; a URL without one comes back whole.
            Dim rc As String() = Split(inUrl, "?")
            Return rc(0)
        Catch ex As Exception
            Return "unknown"
        End Try
    End Function

End Class

Public Class dbIPBlock

    ''' <summary>
    ''' Counts calls in the current window and grows only while blocked is False.
    ''' </summary>
    Public hitCount As Long
    Public firstHitTime As DateTime
    ''' <summary>
    ''' Refreshed on every call for an existing entry, blocked or not; removeIP uses it for the
    ''' 300-second idle check.
    ''' </summary>
    Public lastHitTime As DateTime
    ''' <summary>
    ''' Once set, it stays set until removeIP drops the entry.
    ''' </summary>
    Public blocked As Boolean

End Class
