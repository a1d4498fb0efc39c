Imports System.IO
Imports System.Net
Imports Xunit

<Collection("site")>
Public Class SiteTests
    Private ReadOnly site As SiteFixture

    Public Sub New(ByVal fixture As SiteFixture)
        site = fixture
    End Sub

    <Fact>
    Public Sub InitThroughEitherHostTypeGivesThePageAndTheBrowserCookie()
        For Each entry In {({"onsys", "DEMO"}), ({"onware", "DBINET.DEMO"})}
            Dim browser As New Browser(site, entry(0))
            Assert.StartsWith("<!DOCTYPE html>", browser.FirstPage)
            Assert.Contains("<script>dbScreen({account:""" & entry(1) & """,user:"""",screen:""INIT""});</script>", browser.FirstPage)
            Assert.True(browser.Cookies.GetCookies(site.BaseUri)("IDBrowser").Value.Length > 64)
        Next
    End Sub

    <Fact>
    Public Sub EventRoundTripsWithTheBrowserCookieAndReloadsWithout()
        Dim browser As New Browser(site, "onsys")
        Dim script = browser.Send({{"city", "Bath"}})
        Assert.Contains("event:""btnSave"",type:""click"",fields:{""city"":""Bath""}", script)
        Assert.Contains("sessionStorage.setItem('tabStore'", script)
        Assert.Contains("reloadUrl(100)", browser.Send({{"city", "Bath"}}, cookies:=New CookieContainer))
    End Sub

    <Fact>
    Public Sub LongReplyIsFetchedInBlocks()
        Dim big As New String("z"c, 20000)
        Assert.Contains("""city"":""" & big & """}", New Browser(site, "onware").Send({{"city", big}}))
    End Sub

    <Fact>
    Public Sub WebServiceAndJsonPostsReachTheDatabase()
        Assert.Equal("<ws account=""DEMO""><pdfconsole><state>started</state></pdfconsole></ws>",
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
