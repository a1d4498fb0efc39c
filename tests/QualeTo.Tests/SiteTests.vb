Imports System.IO
Imports System.Net
Imports Xunit

Public Class SiteTests
    Implements IClassFixture(Of SiteFixture)

    Private ReadOnly site As SiteFixture

    Public Sub New(ByVal fixture As SiteFixture)
        site = fixture
    End Sub

    <Fact>
    Public Sub InitThroughEitherHostTypeGivesThePageAndTheBrowserCookie()
        For Each entry In {({"onsys", "DEMO"}), ({"onware", "DBINET.DEMO"})}
            Dim cookies As New CookieContainer
            Dim page = site.Hit("calmezo.aspx?ac=" & entry(0), cookies)
            Assert.StartsWith("<!DOCTYPE html>", page)
            Assert.Contains("';dbScreen({account:""" & entry(1) & """,screen:""INIT""});</script>", page)
            Assert.True(cookies.GetCookies(site.BaseUri)("IDBrowser").Value.Length > 64)
        Next
    End Sub

    <Fact>
    Public Sub EventRoundTripsWithTheBrowserCookieAndReloadsWithout()
        Dim cookies As New CookieContainer
        Dim state = SiteFixture.State(site.Hit("calmezo.aspx?ac=onsys", cookies))
        Dim script = site.Hit("calmezo.aspx?ac=onsys", cookies, SiteFixture.EventXml(state, "Bath"))
        Assert.Contains("dbReply({account:""DEMO"",event:""btnSave"",type:""click"",fields:{""city"":""Bath""}});", script)
        Assert.Contains("sessionStorage.setItem('tabStore'", script)
        Assert.Contains("reloadUrl(100)", site.Hit("calmezo.aspx?ac=onsys", New CookieContainer, SiteFixture.EventXml(state, "Bath")))
    End Sub

    <Fact>
    Public Sub LongReplyIsFetchedInBlocks()
        Dim cookies As New CookieContainer
        Dim state = SiteFixture.State(site.Hit("calmezo.aspx?ac=onware", cookies))
        Dim big As New String("z"c, 20000)
        Assert.Contains("""city"":""" & big & """}", site.Hit("calmezo.aspx?ac=onware", cookies, SiteFixture.EventXml(state, big)))
    End Sub

    <Fact>
    Public Sub WebServiceAndJsonPostsReachTheDatabase()
        Assert.Equal("<ws account=""DEMO""><![CDATA[<pdfconsole><state>started</state></pdfconsole>]]></ws>",
                     site.Hit("webservice.ashx?ac=onsys", Nothing, "<dbWebService><pdfconsole><state>started</state></pdfconsole></dbWebService>"))
        Assert.Equal("<ws account=""DBINET.DEMO""><![CDATA[{""a"":1}]]></ws>", site.Hit("webservice.ashx?ac=onware", Nothing, "{""a"":1}", "application/json"))
    End Sub

    <Fact>
    Public Sub UnknownEntryPointAndStoppedDatabaseGiveTheErrorPageAndALog()
        Dim debugDir = Path.Combine(site.Root, "001_QualeTo", "src", "debug")
        Dim logs = Directory.GetFiles(debugDir).Length
        Assert.Contains("An error occured.", site.Hit("calmezo.aspx?ac=nosuch", New CookieContainer))
        Assert.True(Directory.GetFiles(debugDir).Length > logs)

        ' A database on a port where nothing listens.
        Dim configFile = Path.Combine(site.Root, "001_QualeTo", "src", "admin", "db.config")
        Dim config = File.ReadAllText(configFile)
        Try
            File.WriteAllText(configFile, config.Replace("</connectionSpecs>", "<connectionSpec type=""ONSYS"" host=""localhost"" port=""1"" /></connectionSpecs>").
                Replace("</dbconfig>", "<entryPoint qcode=""stopped""><loginHost>localhost</loginHost><loginHostType>ONSYS</loginHostType><loginAccount>DEMO</loginAccount>" &
                        "<loginUser>demo</loginUser><loginPassword>demo</loginPassword></entryPoint></dbconfig>"))
            logs = Directory.GetFiles(debugDir).Length
            Assert.Contains("An error occured.", site.Hit("calmezo.aspx?ac=stopped", New CookieContainer))
            Assert.True(Directory.GetFiles(debugDir).Length > logs)
        Finally
            File.WriteAllText(configFile, config)
        End Try
    End Sub
End Class
