''' <summary>
''' Keeps a set of configured web sites under watch and runs a small local HTTP listener that blocks
''' reported IP addresses in the IIS ipSecurity list. A UI timer counts down the hit period, then
''' TestSites fetches each site URL and recycles the site's application pool when the expected text
''' is missing. A background thread serves requests on localhost:8649 and passes each reported
''' address through validation, an AbuseIPDB check and IIS configuration changes, keeping dates in
''' iplist.txt so old entries can be pruned. Both threads share lastEmailTime to throttle email and
''' threadMessage to send text to the UI. startstop must run in pairs, because stopping joins the
''' thread that starting created.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Cap on the entries each ListBox keeps; ClearBox trims past this count.
    ''' </summary>
    Dim ITEMS_PER_LIST = 20
    ''' <summary>
    ''' Defaults to 60 but is replaced from the HIT_PERIOD_SECONDS node of config.xml at load and
    ''' again on every test round.
    ''' </summary>
    Dim HIT_PERIOD_SECONDS = 60
    ''' <summary>
    ''' Counts timer ticks since the last test round; Timer1_Tick resets it to 0 when it reaches
    ''' HIT_PERIOD_SECONDS.
    ''' </summary>
    Dim cnt As Integer = 0
    ''' <summary>
    ''' Shared throttle for notifyRestart and NotifyIPblocked, set two days back at load so the
    ''' first notification always sends its email.
    ''' </summary>
    Dim lastEmailTime As Date
    Dim ListenerThread As System.Threading.Thread
    ''' <summary>
    ''' Full path of config.xml beside the executable, set in InitFrm and read again by TestSites
    ''' and notify.
    ''' </summary>
    Dim myconfig
    ''' <summary>
    ''' Written by the listener thread and read and cleared by Timer1_Tick, which shows it at the
    ''' top of ListBox2 on the next tick.
    ''' </summary>
    Dim threadMessage As String = ""

    ''' <summary>
    ''' Does the AES encryption and decryption of the pass values kept in config.xml.
    ''' </summary>
    Dim oEnc As New encdec

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' The button caption is the only record of whether monitoring runs; stopping here joins
        ' the listener thread, which as a foreground thread would otherwise keep the process alive
        ' after the form closes.
        If Button1.Text = "Stop" Then startstop()

    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A missing or malformed config.xml, or a missing HIT_PERIOD_SECONDS node, throws here;
        ' the handler reports it and End terminates the application.
        Try
            InitFrm()
        Catch exc As Exception
            MsgBox("An error occured in parsing the config file:" & exc.Message & vbCrLf & _
                   "Exiting Now!")

            End
        End Try

    End Sub

    Private Sub InitFrm()

        Me.Text = "GalbeZa Site Monitor " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        ' Two days back is enough to pass the two-hour throttle, so the first failure notice is
        ' emailed.
        lastEmailTime = DateAdd(DateInterval.Day, -2, Now())
        myconfig = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory(), "config.xml")

        Dim sXml As String
        Dim oXml As New System.Xml.XmlDocument

        oXml.Load(myconfig)
        ' Plain-text passwords are encrypted and the file is rewritten on every start, so
        ' config.xml never keeps a readable pass after the form loads.
        sXml = encrypPass(oXml)
        oXml.LoadXml(sXml)
        oXml.Save(myconfig)

        HIT_PERIOD_SECONDS = CInt(oXml.SelectSingleNode("//HIT_PERIOD_SECONDS").InnerText)
        ' Monitoring starts at once, because the button still reads its initial caption, which is
        ' not "Stop".
        startstop()
    End Sub

    ''' <summary>
    ''' Treats a pass value as already encrypted when AES_Decrypt succeeds, and as plain text to
    ''' encrypt when it throws; returns the whole document as XML text for the caller to reload.
    ''' </summary>
    Private Function encrypPass(oXml As System.Xml.XmlDocument) As String

        Dim xmlNodeList As System.Xml.XmlNodeList = oXml.SelectNodes("//pass")
        Dim input As String
        For Each xmlNode As System.Xml.XmlNode In xmlNodeList
            input = xmlNode.InnerText
            Try
                oEnc.AES_Decrypt(input, "YOUR_ENCRYPTION_KEY")
            Catch ex As Exception
                xmlNode.InnerText = oEnc.AES_Encrypt(input, "YOUR_ENCRYPTION_KEY")
            End Try
        Next
        Return oXml.OuterXml

    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        startstop()
    End Sub

    ''' <summary>
    ''' Toggles between running and stopped using Button1.Text as the state: stopping disables the
    ''' timer, asks the listener to quit and waits for its thread; starting enables the timer and
    ''' launches a new listener thread.
    ''' </summary>
    Private Sub startstop()

        Dim bRes As Boolean = False

        If Button1.Text = "Stop" Then
            Timer1.Enabled = False
            Button1.Text = "Start"
            PictureBox1.BackColor = Color.Red
            ' A listener that could not start has nobody to answer the stop request.
            Try : StopListener() : Catch ex As Exception : End Try
            ' Join blocks the UI until MyBackgroundThread returns, which it does after answering
            ' the "stop" request or after failing to start.
            ListenerThread.Join()
            bRes = ListenerThread.IsAlive
            LogToFile("STOPPED...", "dbIPFilterlogs")
        Else
            Timer1.Enabled = True
            Button1.Text = "Stop"
            PictureBox1.BackColor = Color.Green
            ListenerThread = New System.Threading.Thread(AddressOf MyBackgroundThread)
            ListenerThread.Start()
            bRes = ListenerThread.IsAlive
            LogToFile("STARTED...", "dbIPFilterlogs")
        End If

    End Sub

    ''' <summary>
    ''' Sends the ip=stop request that MyBackgroundThread answers with "OK" before closing the
    ''' listener; throws if nothing listens on the port.
    ''' </summary>
    Private Sub StopListener()
        Dim myResponse As String
        Dim myClient = New System.Net.WebClient()

        myResponse = myClient.DownloadString("http://localhost:8649?ip=stop")

    End Sub

    ''' <summary>
    ''' On each tick shows any listener message, blinks the status box and counts down; when the
    ''' count reaches HIT_PERIOD_SECONDS it runs one test round.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        If threadMessage <> "" Then
            ListBox2.Items.Insert(0, threadMessage & Now())
            threadMessage = ""
        End If
        If PictureBox1.BackColor = Color.Green Then
            PictureBox1.BackColor = Color.Black
        Else
            PictureBox1.BackColor = Color.Green
        End If
        cnt = cnt + 1
        Label1.Text = HIT_PERIOD_SECONDS - cnt
        If cnt >= HIT_PERIOD_SECONDS Then
            cnt = 0
            ' The timer is disabled before DoEvents so a queued tick cannot start a second round
            ' while TestSites is still running.
            Timer1.Enabled = False
            Label1.Text = "Testing...."
            Try
                PictureBox1.BackColor = Color.Orange
                My.Application.DoEvents()
                ' Any exception from TestSites, such as a site without an appPool node, ends the
                ' round for the remaining sites and is swallowed here.
                TestSites()
            Catch ex As Exception

            End Try
            PictureBox1.BackColor = Color.Green
            Label1.Text = "..."
            Timer1.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Reloads config.xml on every round so edited sites, passwords and period apply without a
    ''' restart; a failing site gets its pool recycled and a throttled notice, a passing one is
    ''' listed in ListBox1.
    ''' </summary>
    Private Sub TestSites()
        Dim sExpectedResult, sResult, sLastXml As String
        Dim sAppPool As String
        Dim oList As System.Xml.XmlNodeList
        Dim oNode As System.Xml.XmlNode
        Dim sLogin, sPass, inNode As String


        Dim oXml As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        oXml.Load(myconfig)
        sLastXml = oXml.OuterXml

        oXml.LoadXml(encrypPass(oXml))
        ' The file is only rewritten when a new plain-text password was encrypted.
        If oXml.OuterXml <> sLastXml Then oXml.Save(myconfig)

        HIT_PERIOD_SECONDS = CInt(oXml.SelectSingleNode("//HIT_PERIOD_SECONDS").InnerText)
        oList = oXml.SelectNodes("//site")
        For Each oNode In oList
            inNode = oNode.SelectSingleNode("url").InnerText

            sExpectedResult = "GalbeZa data component connection established"
            ' URLs containing remotetest.asp, in any case, are judged by a different success
            ' phrase than the default.
            If InStr(LCase(inNode), "remotetest.asp") > 0 Then sExpectedResult = "True-Test successful.  The test program was able to communicate with the specified data host."

            sLogin = ""
            sPass = ""

            sAppPool = oNode.SelectSingleNode("appPool").InnerText
            ' login is optional; when present a pass node is also read, and a non-empty pass is
            ' decrypted before use.
            If Not IsNothing(oNode.SelectSingleNode("login")) Then
                sLogin = oNode.SelectSingleNode("login").InnerText
                sPass = oNode.SelectSingleNode("pass").InnerText
                If Len(sPass) > 0 Then sPass = oEnc.AES_Decrypt(sPass, "YOUR_ENCRYPTION_KEY")
            End If

            sResult = TestASite(sLogin, sPass, inNode, sExpectedResult)

            ' A non-empty result means the expected text was missing; it holds up to 200
            ' characters of the response or the error message.
            If Len(sResult) > 0 Then
                Dim sBefore As String = " was successful. "
                Try
                    RecycleApplicationPool(sAppPool)
                    ListBox2.Items.Insert(0, inNode & "   ...   RESTARTED OK   ...   " & Now())
                    LogToFile(inNode & "   ...   RESTARTED OK   ...   ", "dbIPFilterlogs")
                Catch exc As Exception
                    ListBox2.Items.Insert(0, inNode & "   ...   RESTART FAILED   ...   " & Now())
                    LogToFile(inNode & "   ...   RESTART FAILED   ...   ", "dbIPFilterlogs")
                    ' Changes the wording of the notice from a successful restart to a failed one.
                    sBefore = " failed as well. "
                End Try
                Try
                    notifyRestart(inNode, sBefore)
                Catch exc As Exception

                End Try
            Else
                ListBox1.Items.Insert(0, inNode & "   ...   " & Now())
            End If
        Next

        ClearBox(ListBox1)
        ClearBox(ListBox2)

    End Sub

    ''' <summary>
    ''' Returns an empty string when the body contains sExpectedResult; otherwise returns at most
    ''' the first 200 characters of the body, or of the exception message when the download fails.
    ''' </summary>
    Private Function TestASite(ByVal sLogin As String, sPass As String, sUrl As String, sExpectedResult As String) As String
        Dim myResponse As String
        Dim myClient = New System.Net.WebClient()

        ' Credentials are only attached when a login was configured.
        If sLogin <> "" Then myClient.Credentials = New System.Net.NetworkCredential(sLogin, sPass)

        myResponse = ""
        Try
            myResponse = myClient.DownloadString(sUrl)
        Catch exc As Exception
            myResponse = exc.Message
        End Try

        If InStr(myResponse, sExpectedResult) > 0 Then Return ""
        Return Microsoft.VisualBasic.Left(myResponse, 200)

    End Function

    ''' <summary>
    ''' Recycles a pool on the local IIS: a started or starting pool is stopped and then started, a
    ''' stopped or stopping pool is only started.
    ''' </summary>
    Public Shared Sub RecycleApplicationPool(ByVal appPoolName As String)
        Dim mSiteName As String = "localhost"
        If Not String.IsNullOrEmpty(mSiteName) AndAlso Not String.IsNullOrEmpty(appPoolName) Then
            Try
                Dim appPool As Microsoft.Web.Administration.ApplicationPool
                Dim manager As Microsoft.Web.Administration.ServerManager = Microsoft.Web.Administration.ServerManager.OpenRemote(mSiteName)

                appPool = manager.ApplicationPools(appPoolName)

                If appPool IsNot Nothing Then
                    Dim canRecycle As Boolean = (appPool.State = Microsoft.Web.Administration.ObjectState.Started Or appPool.State = Microsoft.Web.Administration.ObjectState.Starting)
                    Dim canStart As Boolean = (appPool.State = Microsoft.Web.Administration.ObjectState.Stopped Or appPool.State = Microsoft.Web.Administration.ObjectState.Stopping)

                    ''If the application pool can be stopped, wait for it to stop before issuing
                    ''the start command.  Without this process, it is possible to start an 
                    ''application pool that is not stopped.
                    If canRecycle Then
                        ' Polls once a second until a starting pool leaves that state, so Stop is
                        ' not issued mid-start.
                        While appPool.State = Microsoft.Web.Administration.ObjectState.Starting
                            Threading.Thread.Sleep(1000)
                        End While

                        If appPool.State <> Microsoft.Web.Administration.ObjectState.Stopped Then
                            appPool.Stop()
                        End If
                        ' After a stop the pool must be started again, whatever its first state
                        ' was.
                        canStart = True
                    End If

                    ''Wait for the application pool to spin up
                    If canStart Then
                        ' Start is only issued after the pool has left the Stopping state.
                        While appPool.State = Microsoft.Web.Administration.ObjectState.Stopping
                            Threading.Thread.Sleep(1000)
                        End While

                        appPool.Start()
                    End If
                Else
                    ' Thrown inside the Try, so the caller always receives the wrapping "Unable to
                    ' restart" exception.
                    Throw New Exception(String.Format("An Application Pool does not exist with the name {0}.{1}", mSiteName, appPoolName))
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("Unable to restart the application pools for {0}.{1}", mSiteName, appPoolName), ex.InnerException)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Deletes from the end down to index ITEMS_PER_LIST; with 23 items i runs 22, 21, 20 and
    ''' leaves 20, while 20 or fewer items leave the loop empty.
    ''' </summary>
    Private Sub ClearBox(inBox As ListBox)
        Dim cnt As Integer
        cnt = inBox.Items.Count
        For i = cnt - 1 To ITEMS_PER_LIST Step -1
            inBox.Items.RemoveAt(i)
        Next

    End Sub

    ''' <summary>
    ''' Always logs the failure, but only emails it when the shared throttle allows.
    ''' </summary>
    Private Sub notifyRestart(sUrl As String, recycleResult As String)
        Dim s As String
        s = sUrl & " failed on " & Environment.MachineName & " at " & Now() &
            " .  Restart " & recycleResult & ".  No more email notifications will be sent in the next hour."
        LogToFile(s, "dbIPFilterlogs")
        ' Skips the email while DateDiff reports fewer than two hours since the last one sent by
        ' either notifier.
        If DateDiff(DateInterval.Hour, lastEmailTime, Now()) < 2 Then Exit Sub

        lastEmailTime = Now()
        notify("AppPool Recycle notification ", s)

    End Sub

    ''' <summary>
    ''' Serves one request at a time on localhost:8649 until it receives ip=stop or the listener
    ''' fails; each request carries ip and a Base64 url, and its response body is the block result
    ''' text.
    ''' </summary>
    Sub MyBackgroundThread()
        Dim offendingIP As String = ""
        Dim returnUrl As String = ""
        Dim blockResult As String
        Dim prefixes() As String = New String() {"http://localhost:8649/"}
        Dim listener As New System.Net.HttpListener()

        For Each s As String In prefixes
            listener.Prefixes.Add(s)
        Next

        Try
            listener.Start()

            Do
                Dim response As System.Net.HttpListenerResponse = Nothing
                Try
                    Dim context As System.Net.HttpListenerContext = listener.GetContext()

                    offendingIP = context.Request.QueryString("ip")
                    ' A missing or invalid url parameter decodes to an empty string.
                    returnUrl = convertFromBase64(context.Request.QueryString("url"))
                    ' Loopback callers are mapped to a fixed address that IsBlackListed always
                    ' reports as listed, so local requests exercise the full block path.
                    If offendingIP = "127.0.0.1" Or offendingIP = "::1" Then offendingIP = "192.168.199.250"

                    blockResult = ""
                    If offendingIP <> "stop" Then
                        ' Values of one character or none are not processed and get an empty
                        ' response body.
                        If Len(offendingIP) > 1 Then
                            Try
                                blockResult = blockIP(offendingIP, returnUrl)
                            Catch ex As Exception
                                blockResult = "Error in blocking." & ex.Message
                            End Try
                            Try
                                ' Notification errors are swallowed so the caller still receives
                                ' the block result.
                                NotifyIPblocked(offendingIP, blockResult, returnUrl)
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        ' The stop request is answered before the listener closes, so the
                        ' WebClient call in StopListener completes.
                        blockResult = "OK"
                    End If
                    response = context.Response
                    Dim currentResponseBody As String = blockResult
                    Dim buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(currentResponseBody)
                    response.ContentLength64 = buffer.Length

                    Dim outputStream As System.IO.Stream = response.OutputStream()
                    outputStream.Write(buffer, 0, buffer.Length)

                    If offendingIP = "stop" Then
                        listener.Close()
                        ' Exit Sub still runs both Finally blocks, so the response is closed and
                        ' the listener closed again.
                        Exit Sub
                    End If
                Catch exc As System.Net.HttpListenerException
                Finally
                    ' Closing the response sends it and frees the connection even when writing
                    ' failed.
                    If response IsNot Nothing Then response.Close()
                End Try
            Loop

        Catch exc As System.Net.HttpListenerException
            ' Reached when Start fails, for example when the port is taken or the URL prefix is
            ' not permitted; the thread then ends, and startstop's Join returns at once.
            ListenerProblemNotification(exc.ToString())
        Catch exc As System.Net.Sockets.SocketException
            ' Mono reports a port already in use this way.
            ListenerProblemNotification(exc.ToString())

        Finally
            listener.Close()
        End Try

    End Sub

    ''IN/OUT: btoa(UrlString.trim());
    Private Function convertFromBase64(s64String) As String
        Dim s As String
        Try
            Dim data As Byte() = Convert.FromBase64String(s64String)
            s = System.Text.Encoding.UTF8.GetString(data)
        Catch ex As Exception
            s = ""
        End Try
        Return s

    End Function

    ''' <summary>
    ''' Unlike the other notifiers this one is not throttled by lastEmailTime, and it passes its
    ''' message to the UI through threadMessage.
    ''' </summary>
    Private Sub ListenerProblemNotification(sExc)
        Try
            Dim s As String = "Listener Could not start on " & Environment.MachineName & " at " & Now() & ">  The error was: " & sExc
            LogToFile(s, "dbIPFilterlogs")
            notify("Listener Could not start", s)
            threadMessage = "Listener Could not start.  " & Now()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns one of the result strings that NotifyIPblocked matches on; it only writes to IIS
    ''' when the address is valid, passes the blacklist test and is not already listed.
    ''' </summary>
    Private Function blockIP(ByVal inIP As String, lastOffendingUrl As String) As String
        If Not IsIpValid(inIP) Then Return "Invalid IP address"

        ' URLs ending in .php, in any case, skip the AbuseIPDB check and are blocked outright;
        ' "/a/index.PHP" ends in ".php" after lowercasing, while an empty URL does not.
        If Microsoft.VisualBasic.Right(lastOffendingUrl.ToLower(), 4) <> ".php" Then
            If Not IsBlackListed(inIP) Then Return "Not blacklisted"

        End If

        Dim serverManager = New Microsoft.Web.Administration.ServerManager()

        Dim config1 As Microsoft.Web.Administration.Configuration = serverManager.GetApplicationHostConfiguration()
        Dim section As Microsoft.Web.Administration.ConfigurationSection = config1.GetSection("system.webServer/security/ipSecurity", "")

        Dim collection As Microsoft.Web.Administration.ConfigurationElementCollection = section.GetCollection()

        Dim ipList = getIPList()
        Dim delList As New List(Of String)
        ' Pruning only starts above 100 entries; an entry is removed only when iplist.txt records
        ' its block date and that date is more than 15 days old.
        If collection.Count > 100 Then

            For Each element As Microsoft.Web.Administration.ConfigurationElement In collection
                If isIPBlockOLD(element.Item("ipAddress"), ipList) Then
                    delList.Add(element("ipAddress"))
                End If
            Next

        End If
        If delList.Count > 0 Then
            For Each s In delList
                Dim newElement As Microsoft.Web.Administration.ConfigurationElement = collection.CreateElement("remove")
                newElement("ipAddress") = s
                collection.Add(newElement)
            Next

            serverManager.CommitChanges()
            ' Drops the pruned addresses from iplist.txt so the file keeps matching the IIS list.
            removeLines(delList, ipList)
        End If

        ''start again
        serverManager = New Microsoft.Web.Administration.ServerManager()
        config1 = serverManager.GetApplicationHostConfiguration()
        section = config1.GetSection("system.webServer/security/ipSecurity", "")
        collection = section.GetCollection()

        ' Past 200 entries nothing more is added; NotifyIPblocked recognises this message by its
        ' opening words.
        If collection.Count > 200 Then
            Return "IP Blocking has been paused due to more than 200 blocked IP addresses. "
        End If

        Dim bFound As Boolean = False
        Dim cnt As Long = 0
        Dim blockResult As String
        For Each element As Microsoft.Web.Administration.ConfigurationElement In collection
            cnt = cnt + 1
            If element.Item("ipAddress") = inIP Then
                blockResult = "Already blocked"
                GoTo testExit
            End If
        Next

        ' Adds a deny entry for the address; the change only takes effect once CommitChanges
        ' writes applicationHost.config.
        Dim newElement2 As Microsoft.Web.Administration.ConfigurationElement = collection.CreateElement("add")
        newElement2("ipAddress") = inIP
        newElement2("allowed") = False
        collection.Add(newElement2)
        serverManager.CommitChanges()
        Return "Blocked"
testExit:
        Return blockResult

    End Function

    ''' <summary>
    ''' After a Yes, copies iplist.txt to a timestamped backup, removes every ipSecurity entry from
    ''' IIS and resets iplist.txt to a single blank line.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        Dim res = System.Windows.Forms.MessageBox.Show("All blocked IP addresses will be removed from the IIS blacklist.  Do you want to continue?", "", MessageBoxButtons.YesNo)

        If res = DialogResult.No Then Exit Sub
        Dim sOFile As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory(), "iplist.txt")
        Dim sNewFile As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory(), "iplist_" & Format(Now(), "yyyyMMddHHmmss") & ".txt")
        System.IO.File.Copy(sOFile, sNewFile)

        Dim ipList = getIPList()
        Dim delList As New List(Of String)
        Dim serverManager = New Microsoft.Web.Administration.ServerManager()

        Dim config1 As Microsoft.Web.Administration.Configuration = serverManager.GetApplicationHostConfiguration()
        Dim section As Microsoft.Web.Administration.ConfigurationSection = config1.GetSection("system.webServer/security/ipSecurity", "")
        Dim collection As Microsoft.Web.Administration.ConfigurationElementCollection = section.GetCollection()

        ' Addresses are gathered first and removed in a second pass, so the collection being read
        ' is not changed while it is indexed.
        For i = 0 To collection.Count - 1
            delList.Add(collection(i).GetAttributeValue("ipAddress"))
        Next
        If delList.Count > 0 Then
            For Each s In delList
                Dim newElement As Microsoft.Web.Administration.ConfigurationElement = collection.CreateElement("remove")
                newElement("ipAddress") = s
                collection.Add(newElement)
            Next
            serverManager.CommitChanges()
        End If

        ''starts the iplist.txt file again
        System.IO.File.WriteAllText(sOFile, vbCrLf)

    End Sub

    ''' <summary>
    ''' Iterates over a copy so lines can be removed from origList during the loop; a line matches
    ''' when its text before the first tab equals a removed address. The caller's list is changed
    ''' and then written back over iplist.txt.
    ''' </summary>
    Private Sub removeLines(removedLines As List(Of String), origList As List(Of String))

        Dim newFile As New List(Of String)(origList)
        Dim sFile As String
        Dim sList() As String
        Dim lineWithoutIP As String
        For Each inLine In newFile
            ' Lines of four characters or fewer, such as blank lines, are kept as they are.
            If Len(inLine) > 4 Then

                sList = Split(inLine, vbTab)
                lineWithoutIP = sList(0)

                For Each sLineRemoved In removedLines
                    If lineWithoutIP = sLineRemoved Then origList.Remove(inLine)
                Next
            End If

        Next

        sFile = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory(), "iplist.txt")
        System.IO.File.WriteAllLines(sFile, origList)

    End Sub
    ''' <summary>
    ''' Returns the lines of iplist.txt, or an empty list when the file does not exist.
    ''' </summary>
    Private Function getIPList() As List(Of String)

        Dim oFile As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory(), "iplist.txt")
        Dim iplist As New List(Of String)
        If System.IO.File.Exists(oFile) Then
            iplist = System.IO.File.ReadAllLines(oFile).ToList

        End If
        Return iplist

    End Function

    ''' <summary>
    ''' Reads lines of the form address, tab, date as written by NotifyIPblocked; the first line for
    ''' inIP decides, so a block from 20 days ago returns True and one from 10 days ago returns
    ''' False.
    ''' </summary>
    Private Function isIPBlockOLD(ByVal inIP As String, ipList As List(Of String)) As Boolean
        Dim ipLine As String

        For Each ipLine In ipList
            If Len(ipLine) > 4 Then   ''removes bank lines
                Dim ip As String
                Dim theDate As Date
                Dim sList() As String = Split(ipLine, vbTab)
                ip = sList(0)
                ' The text is converted to a Date using the current culture, the same culture used
                ' when Now() was written to the file.
                theDate = sList(1)

                If ip = inIP Then
                    Return DateDiff(DateInterval.Day, theDate, Now()) > 15
                End If
            End If
        Next

        ' Addresses absent from the file are never treated as old, so pruning never removes them.
        Return False
    End Function

    ''' <summary>
    ''' Accepts only text that IPAddress.TryParse reads as an IPv4 or IPv6 address.
    ''' </summary>
    Private Function IsIpValid(inip As String) As Boolean
        Dim ipAddress As System.Net.IPAddress = Nothing
        If Not System.Net.IPAddress.TryParse(inip, ipAddress) Then
            Return False
        End If
        Select Case ipAddress.AddressFamily
            Case System.Net.Sockets.AddressFamily.InterNetwork ' we have IPv4
                Return True
            Case System.Net.Sockets.AddressFamily.InterNetworkV6 ' we have IPv6
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Local and private-looking addresses are never listed, except the fixed address used for
    ''' loopback tests; other addresses are listed when AbuseIPDB reports a confidence score above
    ''' 3.
    ''' </summary>
    Private Function IsBlackListed(inIP As String) As Boolean
        If inIP = "192.168.199.250" Then Return True

        If inIP = "127.0.0.1" Or inIP = "::1" Then Return False

        ' Matches on the text prefix only, so any address starting with "192.", "172." or "10." is
        ' left unchecked.
        If Microsoft.VisualBasic.Left(inIP, 4) = "192." Or Microsoft.VisualBasic.Left(inIP, 4) = "172." Or Microsoft.VisualBasic.Left(inIP, 3) = "10." Then Return False

        Dim res
        Dim sJson As String
        Try
            Dim wClient = New System.Net.WebClient()
            wClient.Headers.Add("Key", "YOUR_ABUSEIPDB_API_KEY")
            wClient.Headers.Add("accept", "application/json")
            sJson = wClient.DownloadString("https://api.abuseipdb.com/api/v2/check/?ipAddress=" & inIP)
            res = Newtonsoft.Json.JsonConvert.DeserializeObject(sJson)
            ' A score of 4 returns True and a score of 3 returns False; any network or parsing
            ' error also returns False.
            If (res("data")("abuseConfidenceScore").Value > 3) Then Return True
        Catch ex As Exception
            Return False
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Builds a message from the block result, logs it and emails it under the same two-hour
    ''' throttle as notifyRestart.
    ''' </summary>
    Private Sub NotifyIPblocked(inIP As String, blockResult As String, lastOffendingUrl As String)
        Dim suffix As String = " on " & Environment.MachineName & " at " & Now() & ".  The offending URL was:" & lastOffendingUrl & ".   No more email notifications will be sent in the next hour."
        Dim bSendOut As Boolean = False
        Dim s As String = ""
        If blockResult = "Blocked" Then
            s = "The IP address " & inIP & " has been blocked" & suffix
            threadMessage = inIP & " has been blocked. "
            Dim sIP As String = inIP & vbTab & Now()
            ' Writes the address and time with no timestamp header or separator, giving the
            ' tab-separated line format that getIPList, isIPBlockOLD and removeLines read.
            LogToFile(sIP, "iplist", True)

        ElseIf blockResult = "Not blacklisted" Then
            s = "The IP address " & inIP & " is not blacklisted.  Queried via https://api.abuseipdb.com/api/v2 " & suffix
        ElseIf blockResult = "Already blocked" Then
            s = "The IP address " & inIP & " is already blocked" & suffix

        ElseIf InStr(blockResult, "IP Blocking has been paused") = 1 Then
            s = "More than 200 IP addresses have been blocked.  No more IP addresses will be blocked until some of the blocked IP addresses are removed using the IIS manager."
        Else
            s = "An error occured in blocking the IP address " & inIP & ":" & blockResult & ".." & suffix
        End If

        LogToFile(s, "dbIPFilterlogs")
        If DateDiff(DateInterval.Hour, lastEmailTime, Now()) < 2 Then Exit Sub

        lastEmailTime = Now()
        notify("IP Block notification ", s)

    End Sub


    ''' <summary>
    ''' Appends the text to a .txt file beside the executable, framed by a timestamp and a separator
    ''' line unless bNoformat is True; all errors are swallowed.
    ''' </summary>
    Public Sub LogToFile(intext As String, inFileNameWithoutExtension As String, Optional bNoformat As Boolean = False)

        Dim pathfile As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory(), inFileNameWithoutExtension & ".txt")
        Dim pathfileold As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory(), inFileNameWithoutExtension & "OLD.txt")
        Try

            Dim w As System.IO.StreamWriter

            Dim fi As System.IO.FileInfo
            If Not System.IO.File.Exists(pathfile) Then

                w = System.IO.File.CreateText(pathfile)

            Else
                fi = New System.IO.FileInfo(pathfile)
                Dim length = fi.Length
                ' Beyond 100000 bytes the file becomes the OLD copy, replacing any previous one,
                ' and a new file is started, so at most two generations are kept.
                If length > 100000 Then
                    If System.IO.File.Exists(pathfileold) Then System.IO.File.Delete(pathfileold)
                    System.IO.File.Move(pathfile, pathfileold)
                    w = System.IO.File.CreateText(pathfile)
                Else
                    w = System.IO.File.AppendText(pathfile)
                End If
            End If
            Dim s As String = Now()

            If Not bNoformat Then w.WriteLine(s)
            w.WriteLine(intext)
            If Not bNoformat Then w.WriteLine("============================================================================")

            ' Close the stream:
            w.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when DateTime.Parse accepts the value's string form, and False only on a
    ''' FormatException.
    ''' </summary>
    Private Function isDBDate(inddate) As Boolean
        Dim s = inddate.ToString()
        Dim mydate As DateTime
        Try
            mydate = (DateTime.Parse(s))
            Return True
        Catch ex As FormatException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the SMTP host and admin address from config.xml on every call and sends the mail from
    ''' and to that same address, with the machine name appended to the subject; any failure is
    ''' swallowed.
    ''' </summary>
    Sub notify(ByVal subject, ByVal intext)

        Try
            Dim oXml As New System.Xml.XmlDocument
            oXml.Load(myconfig)

            Dim oMail = New genericMail
            oMail.eSmtpHost = oXml.SelectSingleNode("//smtpHost").InnerText
            oMail.eFrom = oXml.SelectSingleNode("//adminEmail").InnerText
            oMail.eTo = oXml.SelectSingleNode("//adminEmail").InnerText

            oMail.eSubject = subject & Environment.MachineName
            oMail.eMessage = CStr(intext)
            oMail.SendMail()
        Catch exc As Exception

        End Try

    End Sub

End Class
