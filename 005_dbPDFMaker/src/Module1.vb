' Converts one HTML file to PDF per run and then records the outcome. Main receives a single
' argument of %|@-separated job fields, which DoOnePDF parses into module fields and hands to a
' dbHtmlToPdf converter, with page size and orientation taken from letters in the HTML file name.
' Main then waits until bCompleted is set or 3000 seconds have passed, and DoOneDone writes a
' SUCCESS or FAILED line, mails a failure notice, and, unless standalone, moves the HTML file into
' the uploads folder. TestPoint builds a trace throughout that goes to a per-run log named by a
' GUID.
Imports System.IO
Imports System.Xml

Module Module1

    Dim oLogs As New dbLogs
    Private iLastPart As Long
    Private lastModified As DateTime
    Private elapsedSeconds As Long = 0
    ''' <summary>
    ''' Flag polled by Main's wait loop; within this module it is set only on failure paths.
    ''' </summary>
    Public bCompleted As Boolean = False
    ''' <summary>
    ''' Short failure message; a non-empty value is what sends DoOneDone down the FAILED path.
    ''' DoOnePDF also picks it up when its own conversion raised nothing.
    ''' </summary>
    Public sFailed As String = ""
    Public sFailedShort As String = ""
    ''' <summary>
    ''' Compared exactly with "no": only that value enables the status update and the move to
    ''' uploads, so any other text, including "No", counts as standalone.
    ''' </summary>
    Public standAlone As String = "no"

    Public bLock As New Object()

    Private HTMLFilePath As String = ""
    Private outputPDFPath As String = ""

    Private baseUrl As String = ""
    Private basePath As String = ""
    Private vHTMLFilePath = ""
    Private htmlFileName As String = ""
    Private pdfFileName As String = ""

    Private bVerbose As Boolean = False
    ''' <summary>
    ''' Shared status log that gets one SUCCESS or FAILED line per run, unlike myLogFile, the
    ''' per-run trace file set in Main.
    ''' </summary>
    Private sLogFile As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs\pdflogs.txt")
    Private myLogFile As String = ""

    ''' <summary>
    ''' Run start time; Main's 3000-second limit and elapsedSeconds are measured from it.
    ''' </summary>
    Private dStart = DateTime.Now
    ''' <summary>
    ''' Whole trace of the run, appended by every TestPoint call whether or not that call writes to
    ''' a file.
    ''' </summary>
    Private sTestPoint As String = ""

    ''' <summary>
    ''' Echoes the text to the console in verbose mode, appends it to sTestPoint, writes it to the
    ''' per-run log when bWrite or verbose is set, and with bWriteAll also dumps the whole
    ''' accumulated trace between markers.
    ''' </summary>
    Private Sub TestPoint(ByVal intext As String, Optional ByVal bWrite As Boolean = False, Optional ByVal bWriteAll As Boolean = False)

        If bVerbose Then
            Console.WriteLine(intext)
        End If
        sTestPoint &= vbCrLf & intext
        If bWrite Or bVerbose Then oLogs.LogToFile(intext, myLogFile)
        If bWriteAll Then
            oLogs.LogToFile("==================TRACE START=======================", myLogFile)
            oLogs.LogToFile(sTestPoint, myLogFile)
            oLogs.LogToFile("==================TRACE END=======================", myLogFile)
        End If

    End Sub

    ''' <summary>The job's fields as the trace keeps them: the login and password (fields 5 and 6) are masked.</summary>
    Private Function safeArgs(ByVal sArgs As String) As String
        Dim ax As String() = Split(sArgs, "%|@")
        ' Math.Min keeps the loop inside the array: with fewer than six fields it runs zero times,
        ' and with exactly six only field 5 is masked.
        For i As Integer = 5 To Math.Min(6, UBound(ax))
            If Len(ax(i)) > 0 Then ax(i) = "***"
        Next
        Return Join(ax, "%|@")
    End Function

    Sub Main(args As String())

        Dim logDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs")
        If Not System.IO.Directory.Exists(logDir) Then System.IO.Directory.CreateDirectory(logDir)
        ' Per-run trace file named by a hyphen-free GUID; it must be set before the first
        ' TestPoint that writes to a file.
        myLogFile = Path.Combine(logDir, GetGUID & ".txt")
        ' The arguments are joined before masking so the login and password carried inside args(0)
        ' never reach the trace.
        TestPoint("TP1: ARGS:" & safeArgs(Join(args, "***")), , )

        ' Any second argument, whatever its value, turns on verbose mode: console echo, every
        ' trace line written to the log, and a key press awaited at the end.
        If UBound(args) > 0 Then bVerbose = True

        TestPoint("TP2")

        Try
            TestPoint("TP3")
            ' Only the first argument carries the job; an empty args array throws here, and the
            ' catch marks completion so the wait ends at once.
            DoOnePDF(args(0))
        Catch ex As Exception
            bCompleted = True
            TestPoint("TP4:" & ex.Message, True, )
        End Try

        Dim m As Long = 0

        TestPoint("TP5")
        ' Busy-waits until bCompleted is True or 3000 seconds have passed since dStart; m is
        ' recomputed from the clock on each pass.
        Do While bCompleted = False And m < 3000
            m = DateDiff(DateInterval.Second, dStart, Now)
        Loop
        TestPoint("TP6")
        DoOneDone()
        TestPoint("TP7")

        If bVerbose Then
            Console.WriteLine("Press a key to close..")
            Console.ReadKey()
        End If
    End Sub


    Private Sub DoOnePDF(ByVal myargs As String)
        Dim sError As String = ""
        Dim sErrorShort As String = ""
        Dim pdfOutputPDF As String = ""

        Try
            myargs = Replace(myargs, "~|~", " ") 'REVERSE THE PROTECTION OF SPACES
            TestPoint("TP101:" & safeArgs(myargs))
            Dim pdfMaker As New dbHtmlToPdf

            Dim sLogin As String = ""
            Dim sPass As String = ""
            Dim compressLevel As Integer = 0

            ' Field order: HTML path, base URL, base path, output PDF path, standalone flag,
            ' login, password, optional compression level. Fewer than seven fields makes one of
            ' the indexing lines throw, and the outer catch records a failure.
            Dim ax As String() = Split(myargs, "%|@")

            HTMLFilePath = ax(0)
            baseUrl = ax(1)
            basePath = ax(2)
            outputPDFPath = ax(3)
            standAlone = ax(4)
            sLogin = ax(5)
            sPass = ax(6)

            Try
                ' Field 7 is optional: if it is absent or not numeric the assignment throws and
                ' the level stays 0.
                compressLevel = ax(7)
            Catch ex1 As Exception

            End Try

            ' Kept for DoOneDone, which reports how many seconds old the HTML file was when the
            ' run ended.
            lastModified = File.GetLastWriteTime(HTMLFilePath)
            ' Both slash kinds become backslashes so the last segment is the bare file name, e.g.
            ' "C:/jobs\doc_fpx.html" gives "doc_fpx.html".
            vHTMLFilePath = Split(Replace(HTMLFilePath, "/", "\"), "\")
            TestPoint("TP101.1")
            iLastPart = UBound(vHTMLFilePath)
            htmlFileName = vHTMLFilePath(iLastPart)
            ' Case-insensitive replacement, so "Doc_fpx.HTML" becomes "Doc_fpx.pdf"; this name
            ' feeds the status update and log lines, while the converter writes to outputPDFPath
            ' from field 3.
            pdfFileName = Replace(htmlFileName, ".html", ".pdf", 1, -1, vbTextCompare)
            TestPoint("TP102")
            pdfMaker.HTMLfilePath = HTMLFilePath

            pdfMaker.pdfBaseURL = baseUrl
            pdfMaker.basePath = basePath
            pdfMaker.outputPDFPath = outputPDFPath

            'PDF Margins
            pdfMaker.pdfMarginBottom = 0
            pdfMaker.pdfMarginLeft = 0
            pdfMaker.pdfMarginRight = 0
            pdfMaker.pdfMarginTop = 0

            'PDF Page
            pdfMaker.pdfPageOrientation = getPageOrient(htmlFileName)
            pdfMaker.pdfPageSize = getPageSize(htmlFileName)
            pdfMaker.HIQImageCompressionLevel = compressLevel
            TestPoint("TP104")

            'In case authentication is required:
            pdfMaker.setLogin(sLogin)
            pdfMaker.setPass(sPass)

            pdfMaker.convertToPdf()

            TestPoint("TP105")

        Catch ex As Exception
            TestPoint("TP106:" & ex.Message & "..." & HTMLFilePath & "..." & outputPDFPath, True, )
            sErrorShort = ex.Message
            sError = ex.ToString
            ' This is the value DoOneDone checks to choose the FAILED path.
            sFailed = sErrorShort

        End Try
        TestPoint("TP107")

        ' With no exception here, fall back to any failure already recorded in the public sFailed
        ' fields.
        If sError = "" Then
            sErrorShort = sFailedShort
            sError = sFailed
        End If

        TestPoint("TP108")

        If sError <> "" Then

            TestPoint("TP109")
            Dim pdfoutputname As String = ""
            Try
                Dim finfo As FileInfo
                finfo = New FileInfo(pdfOutputPDF)
                pdfoutputname = finfo.Name
            Catch ex As Exception
                TestPoint("TP110:pdfOutputPDF:" & pdfOutputPDF & " ...EXCEPTION:" & ex.ToString, True, )
            End Try

            ' Any failure, caught here or already recorded, ends Main's wait immediately.
            bCompleted = True

        End If

    End Sub

    Private Sub DoOneDone()

        TestPoint("TP201")

        Dim bSuccess As Boolean = True
        Dim sStatus As String = ""
        ' Age of the HTML file at report time, from the write time read in DoOnePDF.
        Dim fileAgeSeconds As Long = DateDiff(DateInterval.Second, lastModified, Now)

        Try
            TestPoint("TP202")
            elapsedSeconds = DateDiff(DateInterval.Second, dStart, Now)
            TestPoint("TP203")

            If Len(sFailed) > 0 Then
                sStatus = "FAILED:" & pdfFileName & "..." & "[" & fileAgeSeconds & " sec.]..." & "[" & Now & "]"
                TestPoint("TP204:" & sStatus & vbCrLf & sFailed, True, True)
                If standAlone = "no" Then

                    'update status file
                    Dim stDoc As New dbHtmlToPdf
                    stDoc.outputPDFPath = Path.Combine(basePath, "uploads", pdfFileName)
                    stDoc.sendUpdate("FAILED")
                    TestPoint("pdfMaker.statusFile :" & stDoc.statusFile)
                End If
                notify(sStatus)
                ' Skips the SUCCESS trace only, so a failed job still reaches the move to uploads
                ' and the status log line.
                GoTo TP207

            Else
                sStatus = "SUCCESS:" & pdfFileName & "..." & "[" & fileAgeSeconds & " sec.]..." & "[" & Now & "]"
            End If

            TestPoint("TP205")

        Catch ex As Exception
            bSuccess = False
            TestPoint("TP2051:" & ex.ToString, True, )
        End Try

TP207:
        bSuccess = True

        If standAlone = "no" Then
            Try
                TestPoint("TP206")
                oLogs.RobustMoveFile(HTMLFilePath, System.IO.Path.Combine(basePath, "uploads", htmlFileName))

            Catch ex As Exception
                bSuccess = False
                TestPoint("TP207:" & ex.Message, True, )

            End Try
        End If

        ' Every run appends its status line to the shared log, after the move.
        oLogs.LogToFile(sStatus, sLogFile)

    End Sub

    ''' <summary>
    ''' Mails the given text to the admin address using SMTP settings from dbpdf.config beside the
    ''' executable; every error is swallowed, so a failed notice never interrupts DoOneDone.
    ''' </summary>
    Public Sub notify(ByVal intext)
        Try

            Dim ngF As New genericMail()
            Dim xDoc As New XmlDocument()
            ' With no resolver, DTDs and external entities in the config are not fetched.
            xDoc.XmlResolver = Nothing
            Dim xFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbpdf.config")
            xDoc.Load(xFile)
            ' adminEmail and smtpHost are required: a missing node throws NullReferenceException,
            ' the empty catch swallows it, and no mail is sent.
            ngF.eFrom = xDoc.SelectSingleNode("//adminEmail").InnerText
            ngF.eSmtpHost = xDoc.SelectSingleNode("//smtpHost").InnerText

            Dim smtpPort As String = "25"
            If Not IsNothing(xDoc.SelectSingleNode("//smtpPort")) Then smtpPort = xDoc.SelectSingleNode("//smtpPort").InnerText
            ' A missing or empty port falls back to 25; non-numeric text makes CInt throw and the
            ' mail is skipped.
            If Len(smtpPort) = 0 Then smtpPort = "25"
            ngF.eSmtpPort = CInt(smtpPort)

            Dim smtpEnableSsl As String = "false"
            If Not IsNothing(xDoc.SelectSingleNode("//smtpEnableSsl")) Then smtpEnableSsl = xDoc.SelectSingleNode("//smtpEnableSsl").InnerText
            If Len(smtpEnableSsl) = 0 Then smtpEnableSsl = "false"
            ' CBool accepts "true" or "false" in any case, or a number, where nonzero means True.
            ngF.eEnableSsl = CBool(smtpEnableSsl)

            Dim smtpLogin As String = ""
            If Not IsNothing(xDoc.SelectSingleNode("//smtpLogin")) Then smtpLogin = xDoc.SelectSingleNode("//smtpLogin").InnerText
            ngF.eSmtpLogin = smtpLogin

            Dim smtpPassword As String = ""
            If Not IsNothing(xDoc.SelectSingleNode("//smtpPassword")) Then smtpPassword = xDoc.SelectSingleNode("//smtpPassword").InnerText
            ngF.eSmtpPassword = smtpPassword

            ' The same admin address serves as sender and recipient.
            ngF.eTo = xDoc.SelectSingleNode("//adminEmail").InnerText
            ngF.eSubject = "PDF Generation Error on " & System.Environment.MachineName
            ngF.eMessage = intext

            ngF.SendMail()

        Catch ex As Exception

        End Try

    End Sub

    Private Function getPageOrient(ByVal fname As String) As String

        Try

            Dim vName As String() = Split(fname, ".")
            Dim realName As String = vName(0)
            ' Second-to-last character of the name before the first dot: for "doc_fpx.html",
            ' realName is "doc_fpx" (7 chars) and Mid(…, 6, 1) is "p", so portrait. A
            ' one-character name gives start 0, which throws and yields landscape.
            Dim orientLetter As String = Mid(realName, Len(realName) - 1, 1)

            If LCase(orientLetter) = "p" Then
                getPageOrient = "portrait"
            Else
                getPageOrient = "landscape"
            End If

        Catch ex As Exception
            getPageOrient = "landscape"
        End Try

    End Function

    Private Function getPageSize(ByVal fname As String) As String

        Try

            Dim x As Integer
            Dim vName As String() = Split(fname, ".")
            Dim realName As String = vName(0)
            ' Third-to-last character: for "doc_fpx", Mid(…, 5, 1) is "f", which the table maps to
            ' A4. Names shorter than three characters give a start of zero or less, throw, and
            ' fall back to A4.
            Dim sizeLetter As String = Mid(realName, Len(realName) - 2, 1)
            ' Thirty letter/size rows, a to z then 0 to 3; the first column is matched against the
            ' letter and the second is returned.
            Dim vSize(,) As String = New String(29, 1) {}
            vSize(0, 0) = "a"
            vSize(0, 1) = "A0"
            vSize(1, 0) = "b"
            vSize(1, 1) = "A1"
            vSize(2, 0) = "c"
            vSize(2, 1) = "A10"
            vSize(3, 0) = "d"
            vSize(3, 1) = "A2"
            vSize(4, 0) = "e"
            vSize(4, 1) = "A3"
            vSize(5, 0) = "f"
            vSize(5, 1) = "A4"
            vSize(6, 0) = "g"
            vSize(6, 1) = "A5"
            vSize(7, 0) = "h"
            vSize(7, 1) = "A6"
            vSize(8, 0) = "i"
            vSize(8, 1) = "A7"
            vSize(9, 0) = "j"
            vSize(9, 1) = "A8"
            vSize(10, 0) = "k"
            vSize(10, 1) = "A9"
            vSize(11, 0) = "l"
            vSize(11, 1) = "ArchA"
            vSize(12, 0) = "m"
            vSize(12, 1) = "ArchB"
            vSize(13, 0) = "n"
            vSize(13, 1) = "ArchC"
            vSize(14, 0) = "o"
            vSize(14, 1) = "ArchD"
            vSize(15, 0) = "p"
            vSize(15, 1) = "ArchE"
            vSize(16, 0) = "q"
            vSize(16, 1) = "B0"
            vSize(17, 0) = "r"
            vSize(17, 1) = "B1"
            vSize(18, 0) = "s"
            vSize(18, 1) = "B2"
            vSize(19, 0) = "t"
            vSize(19, 1) = "B3"
            vSize(20, 0) = "u"
            vSize(20, 1) = "B4"
            vSize(21, 0) = "v"
            vSize(21, 1) = "B5"
            vSize(22, 0) = "w"
            vSize(22, 1) = "Flsa"
            vSize(23, 0) = "x"
            vSize(23, 1) = "HalfLetter"
            vSize(24, 0) = "y"
            vSize(24, 1) = "Ledger"
            vSize(25, 0) = "z"
            vSize(25, 1) = "Legal"
            vSize(26, 0) = "0"
            vSize(26, 1) = "Letter"
            vSize(27, 0) = "1"
            vSize(27, 1) = "Letter11x17"
            vSize(28, 0) = "2"
            vSize(28, 1) = "Note"
            vSize(29, 0) = "3"
            vSize(29, 1) = "Custom"

            ' Linear search; a character not in the table, such as "4" or punctuation, leaves the
            ' loop and defaults to A4.
            For x = 0 To vSize.GetLength(0) - 1

                If vSize(x, 0) = LCase(sizeLetter) Then
                    getPageSize = vSize(x, 1)
                    Exit Function
                End If

            Next

            getPageSize = "A4"

        Catch ex As Exception
            getPageSize = "A4"
        End Try

    End Function

    ''' <summary>
    ''' Returns a new GUID as 32 hex digits without hyphens, used as the per-run log name.
    ''' </summary>
    Function GetGUID()
        GetGUID = Replace(Guid.NewGuid().ToString(), "-", "")
    End Function

End Module
