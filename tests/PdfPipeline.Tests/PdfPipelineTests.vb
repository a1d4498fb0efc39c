Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>005 run as 007 runs it for the site, and 007 itself working the site's queue.</summary>
<Collection("site")>
Public Class PdfPipelineTests
    ''' <summary>
    ''' The shared fixture from the "site" collection; xUnit runs the classes of one collection one
    ''' after another, so these tests don't run alongside the other site tests.
    ''' </summary>
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' The test output folder, where the executables are and where their config and log files are
    ''' written.
    ''' </summary>
    Private ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New(ByVal fixture As SiteFixture)
        site = fixture
    End Sub

    ''' <summary>
    ''' Overwrites dbpdf.config beside the executables for each test that calls it: the site fields
    ''' point at the running site fixture, smtpPort lets a test catch the admin mail, and
    ''' maxConversions fills MAX_PDF_CONVERSIONS.
    ''' </summary>
    Private Sub WriteConfig(ByVal smtpPort As Integer, ByVal maxConversions As Integer)
        File.WriteAllText(Path.Combine(bin, "dbpdf.config"), "<dbpdf><adminEmail>admin@shop.example</adminEmail><smtpHost>127.0.0.1</smtpHost><smtpPort>" & smtpPort & "</smtpPort>" &
            "<calmezo><baseUrl>" & site.BaseUri.AbsoluteUri & "</baseUrl><basePath>" & site.SitePath() & "</basePath><login></login><pass></pass>" &
            "<MAX_PDF_CONVERSIONS>" & maxConversions & "</MAX_PDF_CONVERSIONS></calmezo></dbpdf>")
    End Sub

    Private Function RunConverter(ByVal fields As String()) As Process
        ' The fields are joined with "%|@", and every space becomes "~|~", so a path such as
        ' "/tmp/pdfsite ab" travels as one argument "/tmp/pdfsite~|~ab" and the converter gets
        ' back the original fields.
        Dim converter = Process.Start(New ProcessStartInfo(Path.Combine(bin, "dbPdfMaker.exe"), Join(fields, "%|@").Replace(" ", "~|~")) With {.UseShellExecute = False})
        ' Waits up to two minutes and fails the test if the converter is still running.
        Assert.True(converter.WaitForExit(120000))
        Return converter
    End Function

    ''' <summary>The converters running now, found by their command lines (under Mono they run as mono).</summary>
    Private Shared Function RunningConverters() As Integer
        ' Counts the /proc entries whose command line mentions dbPdfMaker.exe, which also finds
        ' converters started by the console under Mono; this depends on Linux's /proc.
        Return Directory.GetDirectories("/proc").Count(Function(d)
                                                            Try
                                                                Return File.ReadAllText(Path.Combine(d, "cmdline")).Contains("dbPdfMaker.exe")
                                                            Catch ex As Exception
                                                                Return False
                                                            End Try
                                                        End Function)
    End Function

    ''' <summary>
    ''' Site mode with a private base folder holding the uploads, uplprogress and process folders
    ''' the converter works in.
    ''' </summary>
    <Fact>
    Public Sub SiteModeWritesThePdfAndProgressAndMovesTheSourceIntoUploads()
        ' The space in the folder name exercises the "~|~" space encoding in RunConverter.
        Dim basePath = Path.Combine(Path.GetTempPath(), "pdfsite " & Guid.NewGuid().ToString("N"))
        For Each folder In {"uploads", "uplprogress", "process"}
            Directory.CreateDirectory(Path.Combine(basePath, folder))
        Next
        Dim html = Path.Combine(basePath, "process", "orderfpx.html")
        File.WriteAllText(html, "<html><body><h1>Order 77</h1></body></html>")
        ' Eight fields, with the source html first, the base folder third and the target pdf
        ' fourth; the converter must write OK to uplprogress/orderfpx.progress and move the html
        ' from process into uploads.
        RunConverter({html, "", basePath, Path.Combine(basePath, "uploads", "orderfpx.pdf"), "no", "", "", "0"})
        Assert.Equal("OK", File.ReadAllText(Path.Combine(basePath, "uplprogress", "orderfpx.progress")))
        Assert.True(File.Exists(Path.Combine(basePath, "uploads", "orderfpx.html")))
        Assert.False(File.Exists(html))
        ' PdfPig reads the text of page 1, proving the html was rendered rather than just that a
        ' file appeared.
        Using pdf = UglyToad.PdfPig.PdfDocument.Open(Path.Combine(basePath, "uploads", "orderfpx.pdf"))
            Assert.Contains("Order 77", pdf.GetPage(1).Text)
        End Using
        Directory.Delete(basePath, True)
    End Sub

    <Fact>
    Public Sub BadArgumentsFailAndMailTheAdmin()
        Using smtp As New SmtpListener
            WriteConfig(smtp.Port, 3)
            ' A single field is too few arguments, so the converter must fail, send the admin a
            ' mail through the listener and log the failure.
            RunConverter({"only-one-field"})
            Dim message = smtp.NextMessage()
            Assert.Contains("Subject: PDF Generation Error on " & Environment.MachineName, message)
            Assert.Contains("FAILED:", message)
            ' The failure must also be the last line of logs/pdflogs.txt under the output folder.
            Assert.StartsWith("FAILED:", File.ReadAllLines(Path.Combine(bin, "logs", "pdflogs.txt")).Last())
        End Using
    End Sub

    <Fact>
    Public Sub ConsoleStartsWithoutItsSiteAndCountsEachLogLineOnce()
        Dim basePath = Path.Combine(Path.GetTempPath(), "pdfsite " & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(basePath, "uploadsin"))
        ' The baseUrl points at a free port where nothing listens, and no mail settings are given,
        ' so the console form has to start without reaching its site.
        File.WriteAllText(Path.Combine(bin, "dbpdf.config"), "<dbpdf><calmezo><baseUrl>http://127.0.0.1:" & SiteFixture.FreePort() & "/</baseUrl><basePath>" & basePath &
                          "</basePath><login></login><pass></pass></calmezo></dbpdf>")
        Using driver As New FormDriver(Function() New PDFConsole.makePDF)
            ' Controls are read through FormDriver.Read, and the Pause caption on Button2 shows
            ' the console started in its running state.
            Assert.Equal("Pause", driver.Read(Function(f) f.Controls.Find("Button2", True)(0).Text))
            Assert.NotEqual("", driver.Read(Function(f) f.Controls.Find("Label1", True)(0).Text))
            ' 101 failures in the log: the list keeps 100, and each is counted once however often the log is read.
            File.WriteAllText(Path.Combine(bin, "logs", "pdflogs.txt"), String.Join(vbLf, Enumerable.Range(1, 102).Select(Function(i) "FAILED:f" & i & ".html")))
            ' updateList is called 16 times in a row, so the log is reread again and again; if
            ' lines were counted again on each read, Label6 would climb past 100 instead of
            ' showing 100.
            Assert.Equal("100", driver.Read(Function(f)
                                                 For i = 1 To 16
                                                     CType(f, PDFConsole.makePDF).updateList()
                                                 Next
                                                 Return f.Controls.Find("Label6", True)(0).Text
                                             End Function))
        End Using
        Directory.Delete(basePath, True)
    End Sub

    <Fact>
    Public Sub ConsoleConvertsTheSitesQueueOneAtATime()
        ' SMTP port 1 and MAX_PDF_CONVERSIONS of 1, so the console may run only one converter at a
        ' time.
        WriteConfig(1, 1)
        ' Names such as "q1a2b3c4dfpx", with eight random hex characters between q and fpx, so
        ' each run queues files the site hasn't seen before.
        Dim names = Enumerable.Range(1, 3).Select(Function(i) "q" & Guid.NewGuid().ToString("N").Substring(0, 8) & "fpx").ToList()
        For Each name In names
            ' The html goes into the site's uploadsin folder, the queue the console works through.
            File.WriteAllText(site.SitePath("uploadsin", name & ".html"), "<html><body><p>Queued " & name & "</p></body></html>")
        Next
        ' The console is a forms program, so it runs under Mono inside xvfb-run's virtual display,
        ' and -a picks a free display number.
        Dim console = Process.Start(New ProcessStartInfo("xvfb-run", "-a mono " & Path.Combine(bin, "PDFConsole.exe")) With {.UseShellExecute = False, .WorkingDirectory = bin})
        Dim mostAtOnce = 0
        Dim ready As New HashSet(Of String)
        Try
            Dim deadline = Now.AddSeconds(120)
            ' Polls every 100 ms for up to 120 s, sampling the number of running converters on
            ' each pass and asking isready.ashx about each pdf not yet done.
            Do While ready.Count < names.Count AndAlso Now < deadline
                mostAtOnce = Math.Max(mostAtOnce, RunningConverters())
                ' ToList copies the pending names, so ready can be added to while they are walked.
                For Each name In names.Where(Function(n) Not ready.Contains(n)).ToList()
                    If site.Fetch("isready.ashx?p=uploads/" & name & ".pdf").Item3 = "OK" Then ready.Add(name)
                Next
                Threading.Thread.Sleep(100)
            Loop
        Finally
            ' Process.Start returned xvfb-run, so the console itself is found through /proc and
            ' killed there.
            For Each d In Directory.GetDirectories("/proc")
                Try
                    ' The program itself, not xvfb-run, which then stops its display.
                    Dim cmdline = File.ReadAllText(Path.Combine(d, "cmdline"))
                    If cmdline.Contains("PDFConsole.exe") AndAlso Not cmdline.Contains("xvfb-run") Then Process.GetProcessById(CInt(Path.GetFileName(d))).Kill()
                Catch ex As Exception
                End Try
            Next
            console.WaitForExit(10000)
        End Try
        Assert.Equal(names.Count, ready.Count)
        ' A peak of exactly one converter shows the queue was converted one file at a time.
        Assert.Equal(1, mostAtOnce)
        For Each name In names
            Using pdf = UglyToad.PdfPig.PdfDocument.Open(site.SitePath("uploads", name & ".pdf"))
                Assert.Contains("Queued " & name, pdf.GetPage(1).Text)
            End Using
            ' The converter moves each queued html into uploads beside its pdf, so both are
            ' removed.
            File.Delete(site.SitePath("uploads", name & ".pdf"))
            File.Delete(site.SitePath("uploads", name & ".html"))
        Next
    End Sub
End Class
