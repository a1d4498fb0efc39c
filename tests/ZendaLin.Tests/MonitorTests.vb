Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' ZendaLin's form run as the program runs it, with config.xml, applicationHost.xml and iplist.txt
''' beside it. Its listener has the fixed port 8649, which the site calls: so these tests hold the site.
''' </summary>
<Collection("site")>
Public Class MonitorTests
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' Folder the form runs from, so config.xml, applicationHost.xml, iplist.txt and
    ''' dbIPFilterlogs.txt are all read and written here; each test rewrites the first three before
    ''' starting the form.
    ''' </summary>
    Private ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory
    Private Const Blocked As String = "/configuration/system.webServer/security/ipSecurity/add[@ipAddress='192.168.199.250']"

    Public Sub New(ByVal fixture As SiteFixture)
        site = fixture
    End Sub

    ''' <summary>
    ''' HIT_PERIOD_SECONDS sets how often the form checks sites: 3600 keeps checks out of a test,
    ''' while 1 makes them run every second. The sites argument is spliced into config.xml and the
    ''' pools argument into applicationPools.
    ''' </summary>
    Private Sub WriteSettings(ByVal seconds As Integer, ByVal sites As String, ByVal pools As String)
        File.WriteAllText(Path.Combine(bin, "config.xml"), "<config><HIT_PERIOD_SECONDS>" & seconds & "</HIT_PERIOD_SECONDS><smtpHost>127.0.0.1</smtpHost>" &
                          "<adminEmail>admin@shop.example</adminEmail>" & sites & "</config>")
        File.WriteAllText(Path.Combine(bin, "applicationHost.xml"), "<configuration><applicationPools>" & pools & "</applicationPools></configuration>")
        ' iplist.txt starts as a single line break, so the first blocked entry lands on line index
        ' 1, and RemoveAll is expected to restore exactly this content.
        File.WriteAllText(Path.Combine(bin, "iplist.txt"), vbCrLf)
    End Sub

    ''' <summary>
    ''' Loads applicationHost.xml fresh from disk on every call, so assertions see what the form has
    ''' saved rather than a cached copy.
    ''' </summary>
    Private Function Host() As Xml.XmlDocument
        Dim doc As New Xml.XmlDocument
        doc.Load(Path.Combine(bin, "applicationHost.xml"))
        Return doc
    End Function

    Private Shared Function Ask(ByVal ip As String, ByVal url As String) As String
        ' The ip goes in the query as given, but the url is sent as Base64 of its UTF-8 bytes.
        Return New WebClient().DownloadString("http://localhost:8649/?ip=" & ip & "&url=" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(url)))
    End Function

    <Fact>
    Public Sub AListenerThatCouldNotStartIsReportedAndStopsQuietly()
        WriteSettings(3600, "", "")
        Dim log = Path.Combine(bin, "dbIPFilterlogs.txt")
        File.Delete(log)
        ' Holding port 8649 before the form starts makes its listener fail at startup.
        Dim holder As New Sockets.TcpListener(IPAddress.Loopback, 8649)
        holder.Start()
        Using driver As New FormDriver(Function() New ZendaLin.Form1)
            Dim deadline = Now.AddSeconds(30)
            ' Polls the log every 200 ms for up to 30 seconds; the asserts still run after a
            ' timeout.
            Do Until (File.Exists(log) AndAlso File.ReadAllText(log).Contains("Listener Could not start")) OrElse Now > deadline
                Threading.Thread.Sleep(200)
            Loop
            ' The port is released before Button1 is clicked. The caption must still read Start
            ' afterwards, showing that the failed listener was left stopped.
            holder.Stop()
            driver.Click("Button1")
            Assert.Equal("Start", driver.Read(Function(f) f.Controls.Find("Button1", True)(0).Text))
        End Using
    End Sub

    <Fact>
    Public Sub ListenerAnswersAndRemoveAllClearsTheList()
        WriteSettings(3600, "", "")
        Using driver As New FormDriver(Function() New ZendaLin.Form1)
            ' The local address stands for a known offender; private ones are not blacklisted, unless a .php was asked for.
            Assert.Equal("Blocked", Ask("127.0.0.1", "/calmezo.aspx"))
            Assert.Equal("Already blocked", Ask("127.0.0.1", "/calmezo.aspx"))
            Assert.Equal("Not blacklisted", Ask("10.1.2.3", "/calmezo.aspx"))
            Assert.Equal("Blocked", Ask("10.1.2.4", "/wp-login.php"))
            Assert.Equal("Invalid IP address", Ask("bogus", "/calmezo.aspx"))
            Assert.Equal("False", CType(Host().SelectSingleNode(Blocked), Xml.XmlElement).GetAttribute("allowed"))
            Assert.StartsWith("192.168.199.250" & vbTab, File.ReadAllLines(Path.Combine(bin, "iplist.txt"))(1))

            Assert.Equal({"All blocked IP addresses will be removed from the IIS blacklist.  Do you want to continue?"}, driver.Click("Button2", DialogResult.No))
            Assert.Equal(2, Host().SelectNodes("//ipSecurity/add").Count)
            driver.Click("Button2", DialogResult.Yes)
            Assert.Equal(0, Host().SelectNodes("//ipSecurity/add").Count)
            Assert.Equal(vbCrLf, File.ReadAllText(Path.Combine(bin, "iplist.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub EachPeriodRecyclesThePoolOfASiteThatFailsAndKeepsThePasswordUsable()
        ' This stands in for the monitored sites on a free port. Only /good can succeed; /bad and
        ' every other path always answer "Service Unavailable".
        Dim sites As New HttpListener
        Dim port = SiteFixture.FreePort()
        sites.Prefixes.Add("http://127.0.0.1:" & port & "/")
        sites.Start()
        Dim signedIn = 0
        Dim serve As New Threading.Thread(Sub()
                                              Try
                                                  Do
                                                      Dim context = sites.GetContext()
                                                      Dim answer = "Service Unavailable"
                                                      If context.Request.Url.AbsolutePath = "/good" Then
                                                          ' Without the expected Basic credentials the server
                                                          ' replies 401 with a challenge, so a request
                                                          ' succeeds only if the form sends the stored login
                                                          ' and password.
                                                          If context.Request.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("monitor:s3cret")) Then
                                                              answer = "GalbeZa data component connection established"
                                                              ' Interlocked is used because this counter is
                                                              ' written on the server thread and read by the test
                                                              ' thread.
                                                              Threading.Interlocked.Increment(signedIn)
                                                          Else
                                                              context.Response.StatusCode = 401
                                                              context.Response.AddHeader("WWW-Authenticate", "Basic realm=""site""")
                                                          End If
                                                      End If
                                                      Dim data = Text.Encoding.UTF8.GetBytes(answer)
                                                      context.Response.OutputStream.Write(data, 0, data.Length)
                                                      context.Response.Close()
                                                  Loop
                                              Catch ex As HttpListenerException
                                              Catch ex As ObjectDisposedException
                                              End Try
                                          End Sub) With {.IsBackground = True}
        serve.Start()
        ' Both pools start out Stopped. Only /good has a login and password.
        WriteSettings(1, "<site><url>http://127.0.0.1:" & port & "/good</url><appPool>GoodPool</appPool><login>monitor</login><pass>s3cret</pass></site>" &
                      "<site><url>http://127.0.0.1:" & port & "/bad</url><appPool>BadPool</appPool></site>",
                      "<add name=""GoodPool"" state=""Stopped"" /><add name=""BadPool"" state=""Stopped"" />")
        Using driver As New FormDriver(Function() New ZendaLin.Form1)
            Dim deadline = Now.AddSeconds(30)
            ' Three successful sign-ins mean at least three periods ran, and that the password
            ' still worked after the form rewrote config.xml.
            Do While signedIn < 3 AndAlso Now < deadline
                Threading.Thread.Sleep(200)
            Loop
            Assert.True(signedIn >= 3)
            Dim failures = driver.Read(Function(f) String.Join(vbLf, CType(f.Controls.Find("ListBox2", True)(0), ListBox).Items.Cast(Of Object)))
            ' The entry for the failed site is the URL, three spaces, three dots, three spaces and
            ' then the result.
            Assert.Contains("http://127.0.0.1:" & port & "/bad   ...   RESTARTED OK", failures)
            Assert.DoesNotContain("/good", failures)
        End Using
        ' Closing the listener makes GetContext throw, which the catch blocks absorb, so the
        ' server thread ends.
        sites.Close()
        Dim config As New Xml.XmlDocument
        config.Load(Path.Combine(bin, "config.xml"))
        ' After the run, the stored pass value must differ from the plain text the test wrote.
        Assert.NotEqual("s3cret", config.SelectSingleNode("//pass").InnerText)
        ' Only the pool of the failing site is switched to Started; the healthy site's pool is
        ' left as it was.
        Assert.Equal("Started", CType(Host().SelectSingleNode("//add[@name='BadPool']"), Xml.XmlElement).GetAttribute("state"))
        Assert.Equal("Stopped", CType(Host().SelectSingleNode("//add[@name='GoodPool']"), Xml.XmlElement).GetAttribute("state"))
    End Sub

    <Fact>
    Public Sub TheTenthErrorHitIn20SecondsHasTheSiteBlockTheAddress()
        WriteSettings(3600, "", "")
        Using driver As New FormDriver(Function() New ZendaLin.Form1)
            For i = 1 To 9
                ' The shared site reports each error to the listener on 8649. Nine errors within
                ' 20 seconds must not block the address.
                site.Fetch("errors.aspx")
            Next
            Assert.Null(Host().SelectSingleNode(Blocked))
            site.Fetch("errors.aspx")
            Assert.NotNull(Host().SelectSingleNode(Blocked))
            ' The block is logged with the requested path.
            Assert.Contains("The offending URL was:/errors.aspx", File.ReadAllText(Path.Combine(bin, "dbIPFilterlogs.txt")))
        End Using
    End Sub
End Class
