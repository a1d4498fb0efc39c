' Runs a Windows Forms console that polls configured sites for HTML pages and converts them to PDF
' by launching dbPdfMaker.exe as separate processes. Both startup and the Start/Pause button
' report state to each site's webservice.ashx. Timer1 drives ScanAll, which refreshes per-site
' settings from the server through setPDFLimits. ScanAll then moves eligible files into a process
' folder and starts converters up to a concurrency cap. Timer2 drives updateList, which reads the
' converters' shared pdflogs.txt to update counters and the recent-activity list. Settings live in
' dbpdf.config, which is reloaded into oConfig on each pass and rewritten when server values or
' password encryption change it.
Imports System.IO
Imports System.Reflection
Public Class makePDF
    ''' <summary>
    ''' Shared by UpdateDB, setPDFLimits and ScanAll, each of which reloads it from dbpdf.config
    ''' before use, so edits made outside the program are picked up on the next call.
    ''' </summary>
    Dim oConfig As New Xml.XmlDocument
    ''' <summary>
    ''' Running totals taken from pdflogs.txt by updateList; they are never reset while the program
    ''' runs.
    ''' </summary>
    Dim successCount As Long = 0
    Dim failureCount As Long = 0
    Dim queueCount As Long = 0
    ''' <summary>
    ''' Sum of the seconds parsed from SUCCESS lines, divided by successCount to show the average
    ''' conversion time.
    ''' </summary>
    Dim totTimeTaken As Long = 0
    ''' <summary>
    ''' Counts Timer2 ticks so the log is only read on every eighth tick while the indicator blinks
    ''' on each one.
    ''' </summary>
    Dim ledState As Integer = 0
    Dim baseUrl As String = ""
    Dim basePath As String = ""
    Dim processFolder As String = ""
    Dim login As String = ""
    Dim pass As String = ""
    Dim oLog As New dbLogs
    ''' <summary>
    ''' Set during load; Timer1_Tick appends scan exceptions here.
    ''' </summary>
    Dim sErrorFile As String
    ''' <summary>
    ''' Last exception text written to the error file, so a failure that repeats on every tick is
    ''' logged once until a different one occurs.
    ''' </summary>
    Dim lastErr As String = ""
    Dim exePath As String = ""
    ''' <summary>
    ''' Cap on concurrently running converter processes; read from the config in UpdateDB, limited
    ''' to 100, and reset to 3 if the value does not parse.
    ''' </summary>
    Dim MAX_PDF_CONVERSIONS As Integer = 3
    ''' <summary>
    ''' Call counter that throttles setPDFLimits to one server query per 61 calls.
    ''' </summary>
    Dim pdfLimitCheckCount As Long = 0
    ''' <summary>
    ''' OuterXml of the config as last saved, compared by setPDFLimits to avoid rewriting an
    ''' unchanged file.
    ''' </summary>
    Dim lastConfig As String = ""
    Dim isRunning As Boolean = False
    Dim run = 0

    Private Sub makePDF_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Tells each site the console has stopped; any network or config error is ignored so
        ' closing is never blocked.
        Try
            UpdateDB("stopped")
        Catch ex As Exception

        End Try


    End Sub
    Sub monLog(ByVal sText)
        Try
            ' Writes to logs\pdfMonitorLog.txt with the current time appended; exceptions are
            ' swallowed so logging never interrupts the caller.
            Dim sLogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs\pdfMonitorLog.txt")
            sText = sText & " " & Now()
            oLog.LogToFile(sText, sLogFile)
        Catch ex As Exception

        End Try


    End Sub
    Sub UpdateDB(ByVal sMode)
        ' Posts the given state to every site in the config, and refreshes MAX_PDF_CONVERSIONS as
        ' a side effect. Exceptions from loading the config or posting propagate to the caller.
        monLog(sMode)

        Dim sBaseUrl, sPostData As String
        Dim sStateString As String, sServerString As String
        Dim sAppPath As String, serverDoc As String
        Dim nodeList As Xml.XmlNodeList
        Dim sListenerPath As String = ""

        sPostData = ""
        sStateString = ""
        sServerString = ""
        sAppPath = ""
        sBaseUrl = ""
        sStateString = "<state>" & sMode & "</state>"
        sServerString = "<server>" + System.Net.Dns.GetHostName() + "</server>"
        sAppPath = "<appPath>" + Application.StartupPath + "</appPath>"
        serverDoc = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbpdf.config")
        oConfig.Load(serverDoc)
        nodeList = oConfig.SelectNodes("//calmezo")

        For Each n As Xml.XmlNode In nodeList
            Dim sNodeString = n.OuterXml

            ' When MAX_PDF_CONVERSIONS appears in several calmezo nodes, the value in the last one
            ' wins.
            If Not IsNothing(n.SelectSingleNode("MAX_PDF_CONVERSIONS")) Then
                Try
                    MAX_PDF_CONVERSIONS = CInt(n.SelectSingleNode("MAX_PDF_CONVERSIONS").InnerText)
                    ' For example, a configured 250 becomes 100, while "abc" fails CInt and falls
                    ' back to 3.
                    MAX_PDF_CONVERSIONS = Math.Min(100, MAX_PDF_CONVERSIONS)
                Catch ex As Exception
                    MAX_PDF_CONVERSIONS = 3
                End Try
            End If

            ' A node without baseUrl throws here and ends the loop for every later site.
            sBaseUrl = n.SelectSingleNode("baseUrl").InnerText
            sListenerPath = Path.Combine(sBaseUrl, "webservice.ashx")
            sPostData = "<dbWebService dbwcinternal='true'><pdfconsole>"
            ' The whole calmezo element, as stored in the config, is embedded in the posted XML.
            sPostData = sPostData + sStateString + sServerString + sAppPath + sNodeString
            sPostData = sPostData + "</pdfconsole></dbWebService>"

            If sListenerPath <> "" Then
                Using webClient As New System.Net.WebClient()
                    webClient.Headers(System.Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                    ' The response is read but not used.
                    Dim sResponseFromServer As String = webClient.UploadString(sListenerPath, sPostData)
                End Using
            End If

        Next
    End Sub
    Private Sub makePDF_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim pdfCount As Integer = 0
        ' Counts running instances by process name; the debugger host process is excluded, and
        ' this instance counts as one.
        For Each p In Process.GetProcesses
            If LCase(p.ProcessName) <> "pdfconsole.vshost" And InStr(LCase(p.ProcessName), "pdfconsole") > 0 Then
                pdfCount += 1
            End If
        Next
        ' A second instance stops immediately. The End statement terminates without raising
        ' FormClosing, so no "stopped" state is posted.
        If pdfCount > 1 Then
            monLog("ENDED")
            End
        End If
        Label1.Text = ""
        Label4.Text = Now()
        ListBox1.Items.Clear()
        Timer1.Enabled = False
        Timer2.Enabled = False

        OvalShape2.Visible = True
        OvalShape3.Visible = False
        ' The first call always queries the servers, because pdfLimitCheckCount starts at 0.
        Call setPDFLimits()
        exePath = AppDomain.CurrentDomain.BaseDirectory

        Try
            Dim v As Version = Assembly.GetExecutingAssembly().GetName().Version
            Dim sVersionString As String = v.Major & "." & v.Minor & "." & v.Revision

            Me.Text = "GalbeZa PDF Console " & sVersionString

            ' Seconds since midnight, with fractional part, made unique to the second so each
            ' start gets distinct backup names, for example "_err_3600.25".
            Dim curTime As Double = (Date.Now - Date.Today).TotalSeconds
            Dim sLogFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs")

            If Not Directory.Exists(sLogFolder) Then
                Directory.CreateDirectory(sLogFolder)
            End If

            Dim sPDFLogfolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "process")
            If Not Directory.Exists(sPDFLogfolder) Then
                Directory.CreateDirectory(sPDFLogfolder)
            End If

            Dim sDateString = Date.Now.ToString("yyyyMMdd")
            Dim sBkupFileName As String = sLogFolder & "\" & sDateString & "_" & curTime & ".txt"
            Dim sBkupErrorFile As String = sLogFolder & "\" & sDateString & "_err_" & curTime & ".txt"
            Dim sLogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs\pdflogs.txt")

            ' Rotates the previous run's activity log and error log to the dated backups, so
            ' counts and the list start empty.
            If File.Exists(sLogFile) Then
                RobustMoveFile(sLogFile, sBkupFileName)
            End If

            sErrorFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs\errors.txt")

            If File.Exists(sErrorFile) Then
                RobustMoveFile(sErrorFile, sBkupErrorFile)
            End If

        Catch ex As Exception
            Label1.Text = ex.Message
        End Try

        ' Runs the Start/Pause toggle using the button's current caption, so the queue starts or
        ' pauses without user input.
        Call Button2.PerformClick()

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        ' The caption doubles as the running state. "Start" means paused, and clicking it enables
        ' both timers.
        If Button2.Text = "Start" Then
            Button2.Text = "Pause"
            ' An unreachable site is shown and does not stop the queue from starting.
            Try : UpdateDB("started") : Catch ex As Exception : Label1.Text = ex.Message : End Try
            OvalShape2.Visible = False
            OvalShape3.Visible = True
            Timer1.Enabled = True
            Timer2.Enabled = True
        Else
            Button2.Text = "Start"
            Try : UpdateDB("paused") : Catch ex As Exception : Label1.Text = ex.Message : End Try
            OvalShape2.Visible = True
            OvalShape3.Visible = False
            Timer1.Enabled = False
            Timer2.Enabled = False
        End If

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Disabled while scanning and re-enabled afterwards, so the next scan starts a full
        ' interval after this one ends, even when the scan threw.
        Timer1.Enabled = False


        Try
            ScanAll()
        Catch ex As Exception
            ' An exception from ScanAll, including a rethrown folder error, lands here and is
            ' shown with a timestamp.
            If lastErr <> ex.ToString Then
                lastErr = ex.ToString
                oLog.LogToFile(lastErr, sErrorFile)
            End If

            Label1.Text = ex.Message & "..." & Now()
        End Try
        Timer1.Enabled = True

    End Sub

    Private Sub setPDFLimits()
        Try
            ' The counter runs 1 to 61 and wraps. The query runs only when it equals 1, on calls
            ' 1, 62, 123 and so on.
            If pdfLimitCheckCount > 60 Then pdfLimitCheckCount = 0
            pdfLimitCheckCount += 1
            ' Exit Try skips to after the Try block, so skipped calls change nothing.
            If pdfLimitCheckCount <> 1 Then Exit Try

            Dim serverDoc As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbpdf.config")
            oConfig.Load(serverDoc)
            Dim nodeList = oConfig.SelectNodes("//calmezo")
            ' Forces TLS 1.2 for all later web requests in the process, including UpdateDB's
            ' posts.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            Using webClient As New System.Net.WebClient()
                For Each n As Xml.XmlNode In nodeList
                    Dim pdfProcessSize As String = "-1"
                    Dim HIQImageCompressionLevel As String = "0"
                    Dim listenerPath As String
                    Dim sResponseFromServer As String

                    baseUrl = n.SelectSingleNode("baseUrl").InnerText
                    listenerPath = Path.Combine(baseUrl, "isready.ashx?getsetup=true")
                    ' The WebClient is shared across sites. If a node lacks login or pass, the
                    ' previous site's credentials stay attached for this request.
                    Try
                        login = n.SelectSingleNode("login").InnerText
                        pass = getPass(n)
                        Dim creds = New System.Net.NetworkCredential(login, pass)
                        webClient.Credentials = creds
                    Catch ex As Exception

                    End Try

                    sResponseFromServer = ""
                    ' A download error is not caught locally; it aborts the whole loop and is
                    ' shown on Label1, so the config is not saved on that call.
                    sResponseFromServer = webClient.DownloadString(listenerPath)

                    If sResponseFromServer <> "" Then
                        Dim x As New Xml.XmlDocument
                        ' A reply that is not XML leaves x empty; each lookup below then throws,
                        ' and the defaults of "-1" and "0" are kept.
                        Try
                            x.LoadXml(sResponseFromServer)
                        Catch ex As Exception

                        End Try
                        Try
                            pdfProcessSize = x.SelectSingleNode("//pdfProcessSize").InnerText
                        Catch ex As Exception

                        End Try
                        Try
                            HIQImageCompressionLevel = x.SelectSingleNode("//HIQImageCompressionLevel").InnerText
                        Catch ex As Exception

                        End Try
                    End If

                    ' Writes the server values into this calmezo node, creating the element if
                    ' absent, so ScanAll can read them from the saved config.
                    Dim pdfProcessSize_node As Xml.XmlNode = n.SelectSingleNode("pdfProcessSize")
                    If IsNothing(pdfProcessSize_node) Then
                        pdfProcessSize_node = oConfig.CreateNode(Xml.XmlNodeType.Element, "pdfProcessSize", "")
                        n.AppendChild(pdfProcessSize_node)
                    End If
                    pdfProcessSize_node.InnerText = pdfProcessSize

                    Dim HIQImageCompressionLevel_node As Xml.XmlNode = n.SelectSingleNode("HIQImageCompressionLevel")
                    If IsNothing(HIQImageCompressionLevel_node) Then
                        HIQImageCompressionLevel_node = oConfig.CreateNode(Xml.XmlNodeType.Element, "HIQImageCompressionLevel", "")
                        n.AppendChild(HIQImageCompressionLevel_node)
                    End If
                    HIQImageCompressionLevel_node.InnerText = HIQImageCompressionLevel

                Next
            End Using
            ' Saves only when the text differs from the last save, so unchanged server values do
            ' not rewrite the file every 61 calls.
            If oConfig.OuterXml <> lastConfig Then
                oConfig.Save(serverDoc)
                lastConfig = oConfig.OuterXml
            End If

            ' Runs after the save so that any newly added plain password is encrypted in the file
            ' on the same pass.
            setEncryption()

        Catch ex As Exception
            Label1.Text = ex.Message & "..." & Now()
        End Try
    End Sub
    Private Function getPass(inNode As Xml.XmlNode)
        Dim p As String = inNode.SelectSingleNode("pass").InnerText
        Dim encd As New encdec
        Dim sPass As String = ""
        Try
            ' Decrypts with the machine name as key. If that throws, the stored text is returned
            ' unchanged, so a plain password still works.
            sPass = encd.AES_Decrypt(p, System.Environment.MachineName)
        Catch ex As Exception
            sPass = p
        End Try
        Return sPass

    End Function
    Private Sub ScanAll()
        ' Throttled, so most ticks reuse the values stored by an earlier call.
        Call setPDFLimits()

        Dim listenerPath As String
        Dim clientPayload As String
        Dim serverPayload As String
        Dim pdfCommandName As String
        Dim parameters As String
        Label1.Text = ""
        Dim inputFolder As String
        Dim outputFolder As String
        Dim pdfFilePath As String, sPayload As String
        Dim serverPath As String
        Dim serverDoc As String
        Dim calmezo_nodes As Xml.XmlNodeList
        Dim folder_nodes As Xml.XmlNodeList
        Dim mask As String
        Dim allFine As Boolean
        Dim sPath As String
        Dim protectPDF As Boolean
        Dim processSize As Integer
        Dim HIQImageCompressionLevel As Integer

        sPath = ""
        serverDoc = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbpdf.config")
        oConfig.Load(serverDoc)
        calmezo_nodes = oConfig.SelectNodes("//calmezo")
        queueCount = 0
        allFine = True

        For Each calmezo As Xml.XmlNode In calmezo_nodes
            'get the max. process size from the server
            processSize = -1
            ' A missing or non-numeric pdfProcessSize gives -1, which blocks this site's files
            ' from being picked below.
            Try
                processSize = CLng(calmezo.SelectSingleNode("pdfProcessSize").InnerText)
            Catch ex As Exception
                processSize = -1
            End Try

            'get the PDF compression level
            HIQImageCompressionLevel = 0
            Try
                HIQImageCompressionLevel = CLng(calmezo.SelectSingleNode("HIQImageCompressionLevel").InnerText)
            Catch ex As Exception
                HIQImageCompressionLevel = 0
            End Try



            ' Reads pass as stored, without getPass, so the converter receives the config text
            ' exactly as it is in the file.
            Try
                login = calmezo.SelectSingleNode("login").InnerText
                pass = calmezo.SelectSingleNode("pass").InnerText
            Catch ex As Exception

            End Try

            baseUrl = calmezo.SelectSingleNode("baseUrl").InnerText
            basePath = calmezo.SelectSingleNode("basePath").InnerText

            sPath = Path.Combine(basePath, "uploadsin")
            processFolder = Path.Combine(exePath, "process")
            Dim isOk = True
            ' Missing folders only skip this site; later sites are still scanned, and Label1 shows
            ' the last problem found.
            If Not Directory.Exists(sPath) Then
                Label1.Text = "Input folder missing:" & sPath & "..." & Now()
                isOk = False
            End If

            If Not Directory.Exists(processFolder) Then
                Label1.Text = "Process folder missing:" & processFolder & "..." & Now()
                isOk = False
            End If


            ' allFine accumulates folder checks but is not read afterwards.
            allFine = allFine And isOk
            If isOk Then
                Dim aFiles = System.IO.Directory.GetFiles(sPath, "*.html")
                For Each sf In aFiles
                    Dim fInfo As New FileInfo(sf)
                    ' queueCount counts every file that passes the mask, whether or not it is
                    ' started on this tick.
                    If isMaskOKToPick(fInfo, calmezo) Then
                        queueCount += 1
                        ' Counts converters already running, so the cap covers processes started
                        ' on earlier ticks.
                        Dim pList = Process.GetProcesses().Where(AddressOf IsPdfMaker).ToArray()
                        ' For example, with processSize 2048 and a cap of 3, a 1500-byte file
                        ' waits, and a 4000-byte file waits while three converters run. A
                        ' processSize of 0 accepts any size.
                        If pList.Length < MAX_PDF_CONVERSIONS And FileLen(sf) >= processSize And processSize > -1 Then
                            Dim dest = Path.Combine(processFolder, fInfo.Name)
                            ' The file is moved before the converter starts, so the next tick
                            ' cannot pick it up again. A failed move leaves it for a later tick.
                            If RobustMoveFile(sf, dest) Then
                                Dim pdfProcess As New Process
                                Dim sVerbose As String = ""
                                If CheckBox1.Checked Then
                                    pdfProcess.StartInfo.CreateNoWindow = False
                                    pdfProcess.StartInfo.UseShellExecute = True
                                    sVerbose = " verbose"
                                Else
                                    pdfProcess.StartInfo.CreateNoWindow = True
                                    pdfProcess.StartInfo.UseShellExecute = False
                                    sVerbose = ""
                                End If

                                pdfCommandName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbPdfMaker.exe")

                                parameters = ""

                                Dim outputPath = Path.Combine(basePath, "uploads", Replace(fInfo.Name, ".html", ".pdf", 1, -1, CompareMethod.Text))
                                ' Eight fields joined by "%|@": staged file, baseUrl, basePath,
                                ' output PDF, "no", login, pass and compression level.
                                parameters = parameters & dest & "%|@"
                                parameters = parameters & baseUrl & "%|@"
                                parameters = parameters & basePath & "%|@"
                                parameters = parameters & outputPath & "%|@"
                                parameters = parameters & "no" & "%|@"
                                parameters = parameters & login & "%|@"
                                parameters = parameters & pass & "%|@"
                                parameters = parameters & HIQImageCompressionLevel

                                ' Spaces become "~|~" so the whole list is one command-line
                                ' argument. " verbose" is appended after the replacement, so it
                                ' stays a separate argument.
                                pdfProcess.StartInfo.Arguments = Replace("" & parameters & "", " ", "~|~") & sVerbose
                                pdfProcess.StartInfo.FileName = pdfCommandName
                                pdfProcess.Start()

                            Else
                                Dim sMsg As String
                                sMsg = "Could not move file " & fInfo.Name & vbCrLf &
                                    "We'll try again." & Now()

                                Label1.Text = sMsg
                            End If
                        End If
                    End If
                Next
            End If
        Next

        ''NOW, get folders and PDF HTML files!
        folder_nodes = oConfig.SelectNodes("//folder")
        ' Plain folder jobs are not filtered by mask, size or the concurrency cap. Every HTML file
        ' found is started at once.
        For Each f As Xml.XmlNode In folder_nodes
            Try
                Dim sInput As String = f.SelectSingleNode("input").InnerText
                Dim sOutput As String = f.SelectSingleNode("output").InnerText
                ' The check ignores case. A match stops the whole scan, so any later folder
                ' entries are not processed on this tick.
                If LCase(sInput) = LCase(sOutput) Then
                    Label1.Text = "ERROR: Output and input folders must be different: " + sInput
                    Return
                End If
                Dim aFiles = System.IO.Directory.GetFiles(sInput, "*.html")
                For Each sf In aFiles
                    Dim fInfo As New FileInfo(sf)
                    Dim srcFile As String = Path.Combine(sInput, fInfo.Name)
                    Dim destFile As String = Path.Combine(sOutput, fInfo.Name)
                    Dim outputPdf = Path.Combine(sOutput, Replace(fInfo.Name, ".html", ".pdf", 1, -1, CompareMethod.Text))

                    ' Moving an HTML file into the output folder deletes any same-named file
                    ' already there first.
                    If RobustMoveFile(srcFile, destFile) Then
                        Dim pdfProcess As New Process
                        Dim sVerbose As String = ""
                        If CheckBox1.Checked Then
                            pdfProcess.StartInfo.CreateNoWindow = False
                            pdfProcess.StartInfo.UseShellExecute = True
                            sVerbose = " verbose"
                        Else
                            pdfProcess.StartInfo.CreateNoWindow = True
                            pdfProcess.StartInfo.UseShellExecute = False
                            sVerbose = ""
                        End If

                        Dim pdfMakerCmd As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbPdfMaker.exe")

                        Dim pdfParams As String = ""
                        ' Same field layout as site jobs, with empty baseUrl and basePath, "yes"
                        ' in the fifth field, and no compression level field.
                        pdfParams = pdfParams & destFile & "%|@"
                        pdfParams = pdfParams & "%|@"
                        pdfParams = pdfParams & "%|@"
                        pdfParams = pdfParams & outputPdf & "%|@"
                        pdfParams = pdfParams & "yes%|@"
                        pdfParams = pdfParams & login & "%|@"
                        pdfParams = pdfParams & pass

                        pdfProcess.StartInfo.Arguments = Replace("" + pdfParams + "", " ", "~|~") & sVerbose
                        pdfProcess.StartInfo.FileName = pdfMakerCmd
                        pdfProcess.Start()
                    End If
                Next

            Catch ex As Exception
                ' Rethrown to Timer1_Tick, which logs it; remaining folder entries are skipped on
                ' this tick.
                Throw ex
            End Try
        Next

    End Sub

    ''' <summary>A converter run: by its name, or under Mono, where it runs as mono, by its command line.</summary>
    Private Function IsPdfMaker(ByVal p As Process) As Boolean
        Try
            ' OrElse returns True on a name match without reading /proc. On systems without /proc,
            ' or if the process has exited, the read throws and the result is False.
            Return LCase(p.ProcessName) = "dbpdfmaker" OrElse LCase(File.ReadAllText("/proc/" & p.Id & "/cmdline")).Contains("dbpdfmaker.exe")
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits work between consoles by the last character of the file name before the first dot.
    ''' pickMask gives an inclusive range such as "0-15", and missing or bad masks use 0-31.
    ''' </summary>
    Function isMaskOKToPick(ByVal finf As FileInfo, ByVal calmezo As Xml.XmlNode) As Boolean
        Try
            Dim OKrangeString As String
            Dim OKRange As Object

            Try
                OKrangeString = calmezo.SelectSingleNode("pickMask").InnerText
                OKRange = Split(OKrangeString, "-")
            Catch ex As Exception
                OKRange = Split("0-31", "-")
            End Try

            ' For "job17.html", the character "7" has code 55, and 55 Mod 32 is bucket 23.
            Dim iLastChar As Integer = Asc(Strings.Right(Split(finf.Name, ".")(0), 1))
            Dim bucket As Integer = iLastChar Mod 32
            ' Both range ends are shifted up by one. The default 0-31 therefore admits buckets 1
            ' to 32, and bucket 23 from the example passes.
            If bucket >= CInt(OKRange(0) + 1) And bucket <= CInt(OKRange(1) + 1) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Retries up to 10 times, one second apart, so a log held open by a converter can still be
    ''' read. On failure sReturn holds the last exception message, not file text.
    ''' </summary>
    Function RobustReadFile(ByVal sPath As String, ByRef sReturn As String) As Boolean
        If File.Exists(sPath) = False Then
            Return False
        End If
        Dim isDone As Boolean = False
        Dim iMax As Integer = 10
        Dim sMsg As String = ""
        Do While isDone = False And iMax > 0
            iMax -= 1
            Try
                sReturn = My.Computer.FileSystem.ReadAllText(sPath)
                isDone = True
            Catch ex As Exception
                sReturn = ex.Message
                System.Threading.Thread.Sleep(1000)
            End Try
        Loop
        RobustReadFile = isDone
    End Function
    Private Function RobustMoveFile(ByVal srcFile As String, ByVal destFile As String) As Boolean
        ' Any existing destination is deleted first, because File.Move does not overwrite. If it
        ' cannot be deleted, the source is left untouched.
        If Not RobustDeleteFile(destFile) Then
            Return False
        End If
        Try
            File.Move(srcFile, destFile)
        Catch ex As Exception
        End Try
        ' Success is judged by the destination existing, not by whether Move threw.
        Return File.Exists(destFile)
    End Function
    ''' <summary>
    ''' Returns True when the file is already absent, and False when it still exists after the
    ''' delete attempt.
    ''' </summary>
    Private Function RobustDeleteFile(ByVal srcFile As String) As Boolean
        If Not File.Exists(srcFile) Then
            Return True
        End If
        Try
            System.IO.File.Delete(srcFile)
        Catch ex As Exception
        End Try
        Return Not File.Exists(srcFile)
    End Function
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        updateList()
    End Sub
    Sub updateList()
        Dim sLogFile As String
        Dim s As String = ""
        Dim lastIndex As Long = -1
        Dim lastContent = ""
        Dim lastTop As String = ""

        ' With the existing ticks, the log is processed on every eighth tick; the blinking runs on
        ' each one.
        ledState += 1

        OvalShape3.Visible = Not OvalShape3.Visible

        'don't do anything until ledState=7
        If ledState < 8 Then
            Exit Sub
        End If

        ' isRunning is set here but not read anywhere in this class.
        isRunning = True
        ledState = 0
        Dim perfwatch = New Stopwatch()
        perfwatch.Start()

        sLogFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs\pdflogs.txt")

        If RobustReadFile(sLogFile, s) Then
            ListBox1.BeginUpdate()
            Dim i As Integer

            ' Normalises CRLF to LF so that logs with either line ending split the same way.
            Dim aLines As String() = Split(Replace(s, vbCrLf, vbLf), vbLf)
            Dim uboundA = UBound(aLines)
            Dim iTempt As Integer
            Dim lngTemp As Long

            iTempt = ListBox1.Items.Count
            lastIndex = ListBox1.TopIndex

            If ListBox1.SelectedIndex > -1 Then
                lastContent = CStr(ListBox1.Items(ListBox1.SelectedIndex))
            Else
                lastContent = ""
            End If

            If ListBox1.Items.Count > 0 Then
                lastTop = CStr(ListBox1.Items(ListBox1.TopIndex))
            Else
                lastTop = ""
            End If

            ' Only the last 100 lines of the log are examined, as many as the list keeps, so no line
            ' trimmed from the list is still in the window to be counted again.
            lngTemp = uboundA - 99
            ' Counting runs newest-first over at most the last 100 lines and skips lines already
            ' listed, so each log line is counted once.
            If lngTemp < 0 Then lngTemp = 0
            For i = uboundA To lngTemp Step -1
                If Len(aLines(i)) > 0 Then
                    'check that it's not already in the list. we only want
                    'new updates, which come at the bottom of the file.
                    If Not (ListBox1.Items.Contains(aLines(i))) Then
                        If InStr(aLines(i), "SUCCESS:") > 0 Then
                            ' Takes the number between "...[" and the next space. For "SUCCESS:
                            ' a.pdf...[12 sec]" this adds 12 seconds. A SUCCESS line without that
                            ' pattern throws and ends the Timer2 tick.
                            Dim timeTaken As Long = CLng(Split(Split(aLines(i), "...[")(1), " ")(0))
                            totTimeTaken += timeTaken
                            successCount += 1

                        ElseIf InStr(aLines(i), "STARTED:") > 0 Then
                            'do nothing. we've already counted the started events
                        Else
                            failureCount += 1
                        End If
                    End If
                End If
            Next

            Label5.Text = successCount
            Label6.Text = failureCount
            Label8.Text = queueCount
            If successCount > 0 Then
                ' CLng rounds half to even, so 25 seconds over 2 successes shows "12 sec.".
                Label10.Text = CStr(CLng(totTimeTaken / successCount)) & " sec."
            End If
            ' Walks oldest to newest and inserts each line at index 0, so the newest ends up at
            ' the top.
            For i = lngTemp To uboundA
                If Len(aLines(i)) > 0 Then
                    If Not (ListBox1.Items.Contains(aLines(i))) Then
                        'add the new line string, to the beginning of the listbox
                        'we want to see the most recent things at the top
                        ListBox1.Items.Insert(0, aLines(i))

                    End If
                End If
            Next

            Dim itemCount As Integer = ListBox1.Items.Count
            ' Removes from the bottom until 100 remain; for example, 130 items means 30 removals
            ' of the oldest entries.
            If itemCount > 100 Then
                'trim off the end. we only want to keep the last 100 entries
                For i = 101 To itemCount
                    ListBox1.Items.Remove(ListBox1.Items(ListBox1.Items.Count - 1))
                Next
            End If

            Dim lastItems = ListBox1.Items.Count - iTempt

            lngTemp = ListBox1.Items.Count - 1
            For m = 0 To lngTemp
                ' Restores the selection and scroll position by matching text, because inserts at
                ' the top shift the indexes.
                If ListBox1.Items(m) = lastContent Then
                    ListBox1.SelectedIndex = m
                End If
            Next

            For m = 0 To lngTemp
                If ListBox1.Items(m) = lastTop Then
                    ListBox1.TopIndex = m
                End If
            Next

            ListBox1.EndUpdate()
        End If
    End Sub


    ''' <summary>
    ''' Opens dbpdf.config in the system Notepad. Edits take effect on the next reload, since every
    ''' pass reads the file again.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim configProcess As New Process
        configProcess.StartInfo.UseShellExecute = True
        configProcess.StartInfo.Arguments = """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbpdf.config") & """"
        configProcess.StartInfo.FileName = Path.Combine(Environment.SystemDirectory, "notepad.exe")
        configProcess.Start()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Opens the program's folder through the shell; the quotes keep a path with spaces
        ' together.
        Process.Start("""" + AppDomain.CurrentDomain.BaseDirectory + """")
    End Sub

    Private Sub OvalShape3_Click(sender As Object, e As EventArgs) Handles OvalShape3.Click

    End Sub

    ''' <summary>
    ''' Double-clicking the running indicator shows or hides CheckBox1, which makes converters run
    ''' in visible windows with the verbose flag.
    ''' </summary>
    Private Sub OvalShape3_DoubleClick(sender As Object, e As EventArgs) Handles OvalShape3.DoubleClick
        CheckBox1.Visible = Not CheckBox1.Visible
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Encrypts in place every pass element whose text does not decrypt, using the machine name as
    ''' key. The file is then readable only by getPass on this same machine.
    ''' </summary>
    Function setEncryption() As Boolean
        Dim serverDoc As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbpdf.config")
        Dim success As Boolean = False

        Dim x As New Xml.XmlDocument
        x.Load(serverDoc)
        Dim encd As New encdec
        Dim passNodes = x.SelectNodes("//pass")
        Dim encPass = ""
        Dim isChanged = False
        For Each pnode As Xml.XmlNode In passNodes
            ' A password that happens to decrypt without error is treated as already encrypted and
            ' left as is.
            If (isEncrypted(pnode) = False) Then
                isChanged = True
                encPass = encd.AES_Encrypt(pnode.InnerText, System.Environment.MachineName)
                pnode.InnerText = encPass
                isChanged = True
            End If
        Next
        ' Records the saved text in lastConfig so setPDFLimits does not save the same content
        ' again.
        If isChanged Then
            x.Save(serverDoc)
            lastConfig = x.OuterXml
        End If

        Return isChanged
    End Function
    Function isEncrypted(ByVal oNode As Xml.XmlNode) As Boolean
        Dim f As String = ""
        Dim encdc As New encdec
        Try
            ' Encryption is inferred only from whether decryption throws; the decrypted value is
            ' discarded.
            f = encdc.AES_Decrypt(oNode.InnerText, System.Environment.MachineName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub
End Class
