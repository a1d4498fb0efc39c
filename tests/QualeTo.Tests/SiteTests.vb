Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>
''' Joining the "site" collection gives this class the collection's single SiteFixture, and its
''' tests run one after another with the other classes in that collection.
''' </summary>
<Collection("site")>
Public Class SiteTests
    Private ReadOnly site As SiteFixture

    Public Sub New(ByVal fixture As SiteFixture)
        site = fixture
    End Sub

    <Fact>
    Public Sub InitThroughEitherHostTypeGivesThePageAndTheBrowserCookie()
        ' Each pair holds the value sent as ac and the account name that the first page's script
        ' must carry: onsys gives DEMO, and onware gives DBINET.DEMO.
        For Each entry In {({"onsys", "DEMO"}), ({"onware", "DBINET.DEMO"})}
            Dim browser As New Browser(site, entry(0))
            Assert.StartsWith("<!DOCTYPE html>", browser.FirstPage)
            Assert.Contains("<script>dbScreen({account:""" & entry(1) & """,user:"""",screen:""INIT""});</script>", browser.FirstPage)
            ' GetCookies(BaseUri) reads only the cookies that the site set for its own address;
            ' the IDBrowser value must be longer than 64 characters.
            Assert.True(browser.Cookies.GetCookies(site.BaseUri)("IDBrowser").Value.Length > 64)
        Next
    End Sub

    <Fact>
    Public Sub EventRoundTripsWithTheBrowserCookieAndReloadsWithout()
        Dim browser As New Browser(site, "onsys")
        ' The first post reuses the browser's own cookies and the galbezaState that Keep took from
        ' the first page.
        Dim script = browser.Send({{"city", "Bath"}})
        Assert.Contains("event:""btnSave"",type:""click"",fields:{""city"":""Bath""}", script)
        Assert.Contains("sessionStorage.setItem('tabStore'", script)
        ' A new, empty CookieContainer has no IDBrowser cookie, so the same event is answered with
        ' reloadUrl(100) instead of the event script.
        Assert.Contains("reloadUrl(100)", browser.Send({{"city", "Bath"}}, cookies:=New CookieContainer))
    End Sub

    <Fact>
    Public Sub StateKeepsRequestTextAndCookiesExpireWhereTheyWereWritten()
        ' A forwarded protocol that holds a CDATA end comes back in the hit state as it was.
        Dim cookies As New CookieContainer
        ' The same headers go with the first GET and with every post, so the state that the site
        ' writes is built from this protocol value.
        Dim headers As New WebHeaderCollection From {{"X-Forwarded-Proto", "http]]>x"}}
        ' Item3 is the reply body, and the group captures the state text between the single
        ' quotes.
        Dim state = Text.RegularExpressions.Regex.Match(site.Fetch("calmezo.aspx?ac=onsys", cookies:=cookies, headers:=headers).Item3, "var galbezaState='([^']*)';").Groups(1).Value
        ' Send builds the same XML as Browser.Send, with the captured state put in unescaped; each
        ' call chooses its own cookie jar.
        Dim Send = Function(jar As CookieContainer) site.Fetch("calmezo.aspx?ac=onsys", Text.Encoding.UTF8.GetBytes("<request><galbezaState>" & state & "</galbezaState><AJAX><eventSource>btnSave</eventSource>" &
                                                                                      "<eventType>click</eventType><field name=""city"" value=""Bath""/></AJAX></request>"), cookies:=jar, headers:=headers)
        ' The event only goes through because the state posted back is accepted as the site handed
        ' it out.
        Assert.Contains("fields:{""city"":""Bath""}", Send(cookies).Item3)
        ' Without the browser cookie, each cookie is expired for the domain that db.config gives cookies.
        Dim configFile = Path.Combine(site.Root, "001_QualeTo", "src", "admin", "db.config")
        Dim config = File.ReadAllText(configFile)
        Try
            ' Adding cookieDomain inside setup takes effect for the next post, which the
            ' assertions below depend on.
            File.WriteAllText(configFile, config.Replace("</setup>", "<cookieDomain>127.0.0.1</cookieDomain></setup>"))
            Dim other As New CookieContainer
            ' The container holds a cookie that the site never set, and no IDBrowser cookie.
            other.Add(site.BaseUri, New Cookie("flavour", "mint"))
            Dim reply = Send(other)
            Assert.Contains("reloadUrl(100)", reply.Item3)
            ' The header is lowercased so that the attribute's case does not matter; flavour must
            ' be emptied and scoped to domain 127.0.0.1.
            Assert.Matches("flavour=;.*domain=127\.0\.0\.1", reply.Item2("Set-Cookie").ToLower())
        Finally
            ' The original db.config is written back even when an assertion fails, so later tests
            ' in the collection see it unchanged.
            File.WriteAllText(configFile, config)
        End Try
    End Sub

    <Fact>
    Public Sub LongReplyIsFetchedInBlocks()
        ' The 20000-character value must come back whole inside the reply's fields, however the
        ' reply is split on its way back.
        Dim big As New String("z"c, 20000)
        Assert.Contains("""city"":""" & big & """}", New Browser(site, "onware").Send({{"city", big}}))
    End Sub

    <Fact>
    Public Sub WebServiceAndJsonPostsReachTheDatabase()
        ' An XML post to the web service comes back wrapped in a ws element that names the entry
        ' point's account.
        Assert.Equal("<ws account=""DEMO""><pdfconsole><state>started</state></pdfconsole></ws>",
                     site.Hit("webservice.ashx?ac=onsys", Nothing, "<dbWebService><pdfconsole><state>started</state></pdfconsole></dbWebService>"))
        ' With contentType set to application/json, the body comes back unchanged inside CDATA.
        Assert.Equal("<ws account=""DBINET.DEMO""><![CDATA[{""a"":1}]]></ws>", site.Hit("webservice.ashx?ac=onware", Nothing, "{""a"":1}", "application/json"))
    End Sub

    <Fact>
    Public Sub UnknownEntryPointAndStoppedDatabaseGiveTheErrorPageAndALog()
        Dim debugDir = Path.Combine(site.Root, "001_QualeTo", "src", "debug")
        ' The fresh container means no browser cookie is sent with the unknown entry point.
        Dim page = site.Hit("calmezo.aspx?ac=nosuch", New CookieContainer)
        Assert.Contains("An error occured.", page)
        ' The error number is the run of word characters that ends at the next '<'.
        Dim number = Text.RegularExpressions.Regex.Match(page, "Please report this number to your system administrator:(\w+)<")
        Assert.True(number.Success)
        ' Exactly one file in the debug folder must end in _ followed by the number and .txt.
        Assert.Single(Directory.GetFiles(debugDir, "*_" & number.Groups(1).Value & ".txt"))
        ' The page links back to the absolute address that was requested.
        Assert.Contains("<a href='" & New Uri(site.BaseUri, "calmezo.aspx?ac=nosuch").AbsoluteUri & "'>here</a>", page)

        ' A database on a port where nothing listens.
        Dim configFile = Path.Combine(site.Root, "001_QualeTo", "src", "admin", "db.config")
        Dim config = File.ReadAllText(configFile)
        Try
            ' The added connectionSpec points at port 1 of localhost, and the new "stopped" entry
            ' point logs in through host type ONSYS.
            File.WriteAllText(configFile, config.Replace("</connectionSpecs>", "<connectionSpec type=""ONSYS"" host=""localhost"" port=""1"" /></connectionSpecs>").
                Replace("</dbconfig>", "<entryPoint qcode=""stopped""><loginHost>localhost</loginHost><loginHostType>ONSYS</loginHostType><loginAccount>DEMO</loginAccount>" &
                        "<loginUser>demo</loginUser><loginPassword>demo</loginPassword><loginPublicUser>ann/x</loginPublicUser></entryPoint></dbconfig>"))
            ' The files are counted before the hit, so any new log file raises the count.
            Dim logs = Directory.GetFiles(debugDir).Length
            Assert.Contains("An error occured.", site.Hit("calmezo.aspx?ac=stopped", New CookieContainer))
            Assert.True(Directory.GetFiles(debugDir).Length > logs)
        Finally
            File.WriteAllText(configFile, config)
        End Try
    End Sub

    <Fact>
    Public Sub PooledChannelsOfFailedHitsAreTakenBackAfterTheTimeout()
        ' The stand-in sends a JSON post back; "x|y" gives a reply of 39 characters, which the back end
        ' takes for a block handle ("name|count") and fails to read, so that hit leaves its channel busy.
        Dim Post = Function(json As String) site.Hit("webservice.ashx?ac=onsys", Nothing, json, "application/json")
        Dim answer = "<ws account=""DEMO""><![CDATA[{""a"":1}]]></ws>"
        ' The loop runs twice; each round first checks that a good post still gets through, then
        ' makes one failing hit.
        For Each channel In {1, 2}
            Assert.Equal(answer, Post("{""a"":1}"))
            ' The failing hit answers with a script that begins showErrorPage(500.
            Assert.StartsWith("showErrorPage(500", Post("x|y"))
        Next
        ' The clock starts after both failures, and the loop retries a good post once a second
        ' until the expected answer returns.
        Dim failed = Now
        Do While Post("{""a"":1}") <> answer
            ' The busy channels must be taken back within 60 seconds, or the test fails with this
            ' message.
            Assert.True(Now < failed.AddSeconds(60), "The pooled channels are still busy.")
            Threading.Thread.Sleep(1000)
        Loop
    End Sub
End Class
