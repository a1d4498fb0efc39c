Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The site's other pages and handlers, used as a browser or a caller uses them.</summary>
<Collection("site")>
Public Class PagesTests
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' Latin-1 maps each character from 0 to 255 onto a single byte, so the response body string
    ''' can be turned back into the image's bytes, provided Fetch read the body the same way.
    ''' </summary>
    Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")

    Public Sub New(ByVal fixture As SiteFixture)
        site = fixture
    End Sub

    ''' <summary>
    ''' Builds a urlencoded body from pairs taken as name, value, name, value; only the values are
    ''' escaped, so Form("a", "x y") gives "a=x%20y", and an odd count throws on pairs(i + 1).
    ''' </summary>
    Private Shared Function Form(ByVal ParamArray pairs As String()) As Byte()
        Dim fields As New List(Of String)
        For i = 0 To pairs.Length - 1 Step 2
            fields.Add(pairs(i) & "=" & Uri.EscapeDataString(pairs(i + 1)))
        Next
        Return Text.Encoding.UTF8.GetBytes(String.Join("&", fields))
    End Function

    ''' <summary>The hidden fields of an ASP.NET form, to post it back.</summary>
    Private Shared Function HiddenFields(ByVal page As String) As List(Of String)
        ' Matches hidden inputs only when the attributes come in the order type, name, id, value,
        ' and html-decodes each value so it posts back as the page held it.
        Dim pairs As New List(Of String)
        For Each m As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            ' A flat name, value list that can be passed straight to Form together with extra
            ' fields.
            pairs.Add(m.Groups(1).Value)
            pairs.Add(WebUtility.HtmlDecode(m.Groups(2).Value))
        Next
        Return pairs
    End Function

    Private Shared Function Upload(ByVal fileName As String, ByVal content As String, ByRef contentType As String) As Byte()
        ' The random boundary keeps the content from being mistaken for a boundary line;
        ' contentType is returned ByRef because the header must carry the same boundary as the
        ' body.
        Dim boundary = "----dbtest" & Guid.NewGuid().ToString("N")
        contentType = "multipart/form-data; boundary=" & boundary
        Return Text.Encoding.UTF8.GetBytes("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""file1""; filename=""" & fileName & """" & vbCrLf &
                                           "Content-Type: application/octet-stream" & vbCrLf & vbCrLf & content & vbCrLf & "--" & boundary & "--" & vbCrLf)
    End Function

    <Fact>
    Public Sub CaptchaDrawsTheKeyAndRefusesAWrongOne()
        ' The key is drawn into a 220 by 50 GIF, served with the content type "image/GIF" exactly
        ' as compared.
        Dim image = site.Fetch("captcha.ashx?key=7XPM")
        Assert.Equal("image/GIF", image.Item2("Content-Type"))
        ' Loading the bytes into a Bitmap proves the body is a readable image and not just a
        ' header.
        Using bitmap As New Drawing.Bitmap(New MemoryStream(Latin1.GetBytes(image.Item3)))
            Assert.Equal(220, bitmap.Width)
            Assert.Equal(50, bitmap.Height)
        End Using
        ' ab%23 arrives as "ab#", and a key containing # must not be drawn.
        Assert.NotEqual("image/GIF", site.Fetch("captcha.ashx?key=ab%23").Item2("Content-Type"))
    End Sub

    <Fact>
    Public Sub ProtectedFileNeedsAFreshTokenOrThePdfConsoleHeader()
        Dim name = "t" & Guid.NewGuid().ToString("N") & ".pdf"
        File.WriteAllText(site.SitePath("uploads", name), "%PDF-1.4 protected")
        Try
            Dim expired As New CookieContainer
            ' A dbtoken cookie made the way the test expects the site to make it, but stamped 30
            ' minutes in the past.
            expired.Add(site.BaseUri, New Cookie("dbtoken", New encdec().AES_Encrypt(Now.AddMinutes(-30).ToString("yyyyMMddHHmm") & "-1200", "<TOKEN_COOKIE_KEY>")))
            ' Without any token the file must be refused with 401.
            Assert.Equal(401, site.Fetch("uploads/" & name).Item1)
            Assert.Equal(401, site.Fetch("uploads/" & name, cookies:=expired).Item1)
            ' Opening a Browser session gives its cookies a fresh token, which must unlock the
            ' file.
            Assert.Equal("%PDF-1.4 protected", site.Fetch("uploads/" & name, cookies:=New Browser(site, "onsys").Cookies).Item3)
            ' The PDFConsole header with this value must also unlock the file without any token.
            Assert.Equal("%PDF-1.4 protected", site.Fetch("uploads/" & name, headers:=New WebHeaderCollection From {{"PDFConsole", "GalbeZa"}}).Item3)
        Finally
            File.Delete(site.SitePath("uploads", name))
        End Try
    End Sub

    <Fact>
    Public Sub UploadFollowsTheRulesOfThePagesFileControl()
        Dim browser As New Browser(site, "onsys")
        ' An event on page P1 declares control f1: only .txt files, at most 0.01 MB, at most 2
        ' files, stored in uploads.
        browser.Send({{"directive", "<screen><input type=""file"" id=""f1"" allowedext="".txt"" allowedsize=""0.01"" allowedcount=""2"" targetFolder=""uploads""/></screen>"}}, "&dbpage=P1")
        Dim contentType As String = Nothing
        ' Each upload posts to uploadrd.ashx with the browser's cookies, naming the control, the
        ' page and an index.
        Dim ok = site.Fetch("uploadrd.ashx?f=f1&p=P1&i=1", Upload("note.txt", "hello", contentType), contentType, browser.Cookies).Item3
        ' A good upload answers "OK_" plus a four-character prefix and the original name, so
        ' Substring(3) turns "OK_ab12_note.txt" into the stored name "ab12_note.txt".
        Assert.Matches("^OK_\w{4}_note\.txt$", ok)
        Assert.Equal("hello", File.ReadAllText(site.SitePath("uploads", ok.Substring(3))))
        File.Delete(site.SitePath("uploads", ok.Substring(3)))
        Assert.Equal("FAIL_Invalid file type:.exe", site.Fetch("uploadrd.ashx?f=f1&p=P1&i=1", Upload("tool.exe", "MZ", contentType), contentType, browser.Cookies).Item3)
        Assert.Equal("FAIL_Total size of files exceeds the allowed limit of 0.01 MB.",
                     site.Fetch("uploadrd.ashx?f=f1&p=P1&i=1", Upload("big.txt", New String("x"c, 20000), contentType), contentType, browser.Cookies).Item3)
        ' P2 was never declared, so the same control on that page finds no upload session.
        Assert.StartsWith("FAIL_Your upload session has expired.", site.Fetch("uploadrd.ashx?f=f1&p=P2&i=1", Upload("note.txt", "hello", contentType), contentType, browser.Cookies).Item3)

        site.Fetch("uploadTest.aspx", cookies:=browser.Cookies)
        ' The "upload" cookie set by uploadTest.aspx holds "|"-separated fields, and after
        ' URL-decoding, the first field is the key used for the stored name.
        Dim varKey = Uri.UnescapeDataString(browser.Cookies.GetCookies(site.BaseUri)("upload").Value).Split("|"c)(0)
        Dim stored = "ab12_" & varKey & ".txt"
        File.WriteAllText(site.SitePath("uploads", stored), "hello")
        ' The UPLOADCOMPLETE event sends "original|stored", and the reply must carry the key, the
        ' original name, the escaped full path and the escaped relative path, separated by
        ' semicolons.
        Assert.Contains("type:""UPLOADCOMPLETE:" & varKey & "|note.txt;" & Uri.EscapeDataString(site.SitePath("uploads", stored)) & ";uploads%2F" & stored & """",
                        browser.Send(New String(,) {}, eventSource:="UPLOADCOMPLETE", eventType:="note.txt|" & stored))
        File.Delete(site.SitePath("uploads", stored))
        ' The keyStore entry named by the cookie's key is removed here by the test.
        File.Delete(site.SitePath("keyStore", varKey))
    End Sub

    <Fact>
    Public Sub SignInStartsAtTheProviderAndHandsTheUserToTheSite()
        Dim page = site.Fetch("dblogin.aspx").Item3
        Assert.Contains("<a class='mutedLink' href='privacy.html'>Privacy Policy</a>", page)
        ' The footer shows the current year.
        Assert.Contains("@" & Now.Year & " Back end demo", page)
        ' With authclient=google the login page answers 302 and sends the browser to Google's
        ' sign-in page.
        Dim start = site.Fetch("dblogin.aspx?authclient=google")
        Assert.Equal(302, start.Item1)
        Dim location = start.Item2("Location")
        ' The state parameter is "go" plus 32 word characters, and redirect_uri is captured lazily
        ' up to "&client_id".
        Dim state = Regex.Match(location, "^https://accounts\.google\.com/o/oauth2/auth\?scope=email&state=go(\w{32})&redirect_uri=(\S+?)&client_id=YOUR_GOOGLE_CLIENT_ID")
        Assert.True(state.Success)
        Assert.Equal(New Uri(site.BaseUri, "dbloginreturn.aspx").AbsoluteUri, Uri.UnescapeDataString(state.Groups(2).Value))
        ' The state is stored under keyStore/loginstate_<state>, with the state itself as the
        ' content.
        Assert.Equal(state.Groups(1).Value, File.ReadAllText(site.SitePath("keyStore", "loginstate_" & state.Groups(1).Value)))

        Dim handOver = Guid.NewGuid().ToString("N")
        ' A handover file named by the dbssoqs value, holding the user's address; calmezo.aspx
        ' must sign that user in to DEMO and delete the file.
        File.WriteAllText(site.SitePath("keyStore", handOver), "ann@customer.example")
        Assert.Contains("dbScreen({account:""DEMO"",user:""ann@customer.example""", site.Hit("calmezo.aspx?dbssoqs=" & handOver, New CookieContainer))
        Assert.False(File.Exists(site.SitePath("keyStore", handOver)))
    End Sub

    <Fact>
    Public Sub CodeEditorFramesTheEntryPointAndTheDefaultOneWithoutAc()
        Dim page = site.Fetch("codeeditor/codeeditor.aspx?ac=onsys").Item3
        Assert.Contains("<title>Back end demo code editor</title>", page)
        ' With ac=onsys, the frame opens calmezo.aspx for that entry point with editor=yes.
        Assert.Contains("src=""" & site.BaseUri.AbsoluteUri & "calmezo.aspx?ac=onsys&editor=yes""", page)
        Dim frame = Regex.Match(site.Fetch("codeeditor/codeeditor.aspx").Item3, "src=""([^""]+)""").Groups(1).Value
        ' Without ac, the frame URL has no ac, and the site then answers with its default account,
        ' DEMO.
        Assert.Equal(site.BaseUri.AbsoluteUri & "calmezo.aspx?editor=yes", frame)
        Assert.Contains("dbScreen({account:""DEMO""", site.Hit(frame, New CookieContainer))
    End Sub

    <Fact>
    Public Sub CallHttpRelaysToTheFinalUrl()
        ' callhttp.ashx forwards the posted body to the URL in the finalurl header and returns
        ' that URL's answer.
        Dim headers As New WebHeaderCollection From {{"finalurl", New Uri(site.BaseUri, "dbresthandler.ashx").AbsoluteUri}}
        Assert.Equal("Result Data: ping", site.Fetch("callhttp.ashx", Text.Encoding.UTF8.GetBytes("ping"), "text/plain", headers:=headers).Item3)
        ' The handler answers text/plain even when the body holds markup.
        Assert.StartsWith("text/plain", site.Fetch("dbresthandler.ashx", Text.Encoding.UTF8.GetBytes("<b>ping</b>"), "text/plain").Item2("Content-Type"))
        headers.Add("clientcert", "../admin/db.config")
        ' With a clientcert header naming ../admin/db.config, the call answers "Certificate not
        ' found".
        Assert.Equal("Certificate not found", site.Fetch("callhttp.ashx", Text.Encoding.UTF8.GetBytes("ping"), "text/plain", headers:=headers).Item3)
        ' DBRestPage.aspx makes its own test call, and its page html-encodes the result, hence
        ' HtmlDecode.
        Assert.Contains("Result Data: DBRest Testing...", WebUtility.HtmlDecode(site.Fetch("DBRestPage.aspx").Item3))
    End Sub

    <Fact>
    Public Sub SmsRunsInTestModeAfterTheTokenCheck()
        ' The sent webServiceKey matches the one in db.config, so the message runs in test mode:
        ' one phoneStatus per phone, two in all, each with httpStatus TestStatus.
        Dim reply = site.Fetch("dbsms.ashx", Text.Encoding.UTF8.GetBytes("<sms><webServiceKey>YOUR_WEB_SERVICE_KEY</webServiceKey><SMSParamName>SMS</SMSParamName>" &
            "<message msgid=""m1""><messageBody>Hello</messageBody><subject>Hi</subject><phones><phone>+61400000000</phone><phone>+61400000001</phone></phones></message></sms>")).Item3
        Assert.Equal(2, Regex.Matches(reply, "<phoneStatus><phone>\+6140000000\d</phone><msgid>m1</msgid><httpStatus>TestStatus</httpStatus>").Count)
        ' A key that doesn't match the configured one is refused.
        Assert.Contains("Failed security token check", site.Fetch("dbsms.ashx", Text.Encoding.UTF8.GetBytes("<sms><webServiceKey>wrong</webServiceKey></sms>")).Item3)
        Dim configFile = site.SitePath("admin", "db.config")
        Dim config = File.ReadAllText(configFile)
        Try
            ' Even with an empty key in db.config, an empty key in the request must still be
            ' refused.
            File.WriteAllText(configFile, config.Replace("<webServiceKey>YOUR_WEB_SERVICE_KEY</webServiceKey>", "<webServiceKey></webServiceKey>"))
            Assert.Contains("Failed security token check", site.Fetch("dbsms.ashx", Text.Encoding.UTF8.GetBytes("<sms><webServiceKey></webServiceKey></sms>")).Item3)
        Finally
            ' The original db.config is put back whether or not the assertion passed.
            File.WriteAllText(configFile, config)
        End Try
    End Sub

    <Fact>
    Public Sub EmailTestSendsThroughTheConfiguredServer()
        Dim configFile = site.SitePath("admin", "db.config")
        Dim config = File.ReadAllText(configFile)
        Using smtp As New SmtpListener
            Try
                ' The smtpPort in db.config is pointed at the listener, so the site's mail is
                ' captured.
                File.WriteAllText(configFile, config.Replace("<smtpPort>25</smtpPort>", "<smtpPort>" & smtp.Port & "</smtpPort>"))
                Assert.Contains("value=""admin@localhost""", site.Fetch("emailTest.aspx").Item3)
                ' A plain urlencoded post of the form fields, with empty sender, CC and BCC, which
                ' must send the test mail.
                site.Fetch("emailTest.aspx", Form("tfrom", "shop@customer.example", "msgsender", "", "tto", "ann@customer.example", "CC", "", "BCC", ""), "application/x-www-form-urlencoded")
                Dim message = smtp.NextMessage()
                Assert.Contains("Subject: Test Subject", message)
                Assert.Contains("To: ann@customer.example", message)
            Finally
                File.WriteAllText(configFile, config)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ConfigIsEncryptedAndTheSiteKeepsWorking()
        Dim admin = site.SitePath("admin")
        Dim config = File.ReadAllText(Path.Combine(admin, "db.config"))
        Try
            Dim page = site.Fetch("enc.aspx").Item3
            Assert.Contains("admin/db.config file will be encrypted", page)
            ' Posting the page's hidden fields plus cxButton=Encrypt runs the Encrypt button as a
            ' postback.
            site.Fetch("enc.aspx", Form(HiddenFields(page).Concat({"cxButton", "Encrypt"}).ToArray()), "application/x-www-form-urlencoded")
            Assert.False(File.Exists(Path.Combine(admin, "db.config")))
            ' db.config must be gone, and dbEnc.config must not contain the config in plain text.
            Assert.DoesNotContain("<entryPoint", File.ReadAllText(Path.Combine(admin, "dbEnc.config")))
            ' The site still opens onsys, so it must be reading the encrypted file.
            Assert.Contains("dbScreen({account:""DEMO""", site.Hit("calmezo.aspx?ac=onsys", New CookieContainer))
            ' Each postback uses the hidden fields of a freshly fetched page.
            page = site.Fetch("enc.aspx").Item3
            site.Fetch("enc.aspx", Form(HiddenFields(page).Concat({"cxButton", "Decrypt"}).ToArray()), "application/x-www-form-urlencoded")
            ' Decrypt must restore db.config exactly as it was.
            Assert.Equal(config, File.ReadAllText(Path.Combine(admin, "db.config")))
        Finally
            File.WriteAllText(Path.Combine(admin, "db.config"), config)
            ' Restores db.config and deletes every other file in admin, including dbEnc.config.
            For Each leftOver In Directory.GetFiles(admin).Where(Function(f) Path.GetFileName(f) <> "db.config")
                File.Delete(leftOver)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub IsReadyAnswersSetupAndProgress()
        Assert.StartsWith("<setup><adminEmail>admin@localhost</adminEmail>", site.Fetch("isready.ashx?getsetup=true").Item3)
        Assert.Equal("1", site.Fetch("isready.ashx?getpdfsize=true").Item3)
        Dim name = "t" & Guid.NewGuid().ToString("N")
        ' With neither a pdf nor a progress file, the answer is "1/100/1000".
        Assert.Equal("1/100/1000", site.Fetch("isready.ashx?p=uploads/" & name & ".pdf").Item3)
        File.WriteAllText(site.SitePath("uplprogress", name & ".progress"), "3/6/250")
        ' A progress file's content is returned as it stands.
        Assert.Equal("3/6/250", site.Fetch("isready.ashx?p=uploads/" & name & ".pdf").Item3)
        File.WriteAllText(site.SitePath("uploads", name & ".pdf"), "%PDF")
        ' Once the pdf exists, the answer is OK and the progress file is deleted.
        Assert.Equal("OK", site.Fetch("isready.ashx?p=uploads/" & name & ".pdf").Item3)
        Assert.False(File.Exists(site.SitePath("uplprogress", name & ".progress")))
        File.Delete(site.SitePath("uploads", name & ".pdf"))
        File.WriteAllText(site.SitePath("keyStore", name), "kept")
        ' A path outside uploads answers OK for an existing file, and that file is kept.
        Assert.Equal("OK", site.Fetch("isready.ashx?p=keyStore/" & name).Item3)
        Assert.True(File.Exists(site.SitePath("keyStore", name)))
        File.Delete(site.SitePath("keyStore", name))
    End Sub

    Private Function Command(ByVal xml As String) As String
        ' rdmaker.ashx takes XML commands posted as the request body and returns the body text.
        Return site.Fetch("rdv2/rdmaker.ashx", Text.Encoding.UTF8.GetBytes(xml)).Item3
    End Function

    <Fact>
    Public Sub RdMakerListsOpensLocksAndIgnoresUnknownCommands()
        ' The files command lists the site folder as a ul, which here holds only index.html.
        Assert.Equal("<ul class='lifiles'><li class='lifile'>index.html</li></ul>", Command("<rd><dbcmd>files</dbcmd><site>/</site></rd>"))
        Dim key = Guid.NewGuid().ToString("N")
        ' Opening with a key and force=true locks index.html to that key, so an open with another
        ' key gets the lock error.
        Assert.Contains("<h1>Home</h1>", Command("<rd><dbcmd>open</dbcmd><site>/</site><dbfileName>/index.html</dbfileName><key>" & key & "</key><force>true</force></rd>"))
        Assert.Equal("ERROR:File is locked;index.html", Command("<rd><dbcmd>open</dbcmd><site>/</site><dbfileName>/index.html</dbfileName><key>other</key></rd>"))
        ' A GET naming the file and passing the lock holder's key as mykey answers OK.
        Assert.Equal("OK", site.Fetch("rdv2/rdmaker.ashx?dbfileName=index.html&rootName=index.html&site=%2F&mykey=" & key).Item3)
        Assert.Equal("light", Command("<rd><dbcmd>getthemes</dbcmd><site>/</site></rd>"))
        ' An unknown command answers with an empty body.
        Assert.Equal("", Command("<rd><dbcmd>frobnicate</dbcmd></rd>"))
        ' Nothing outside the sites folder is opened, written or deleted.
        Assert.Equal("File not found", Command("<rd><dbcmd>open</dbcmd><site>/</site><dbfileName>/../../admin/db.config</dbfileName><key>" & key & "</key></rd>"))
        Dim outside = "t" & Guid.NewGuid().ToString("N") & ".html"
        ' A save path that climbs out of the sites folder is refused with "File not found", and no
        ' file is written.
        Assert.Equal("File not found", Command("<rd><dbcmd>save</dbcmd><site>/</site><dbfileName>../../uploads/" & outside & "</dbfileName><dbhtml>x</dbhtml><key>" & key & "</key></rd>"))
        Assert.False(File.Exists(site.SitePath("uploads", outside)))
        ' A page saved over one without a guid is written as it was sent.
        File.WriteAllText(site.SitePath("rdv2", "sites", outside), "<p class=""a"">old</p>")
        ' The class attribute and the markup arrive unchanged in the saved file.
        Assert.Equal("OK", Command("<rd><dbcmd>save</dbcmd><site>/</site><dbfileName>" & outside & "</dbfileName><dbhtml><![CDATA[<p class=""b"">new</p>]]></dbhtml><key>" & key & "</key></rd>"))
        Assert.Equal("<p class=""b"">new</p>", File.ReadAllText(site.SitePath("rdv2", "sites", outside)))
        File.Delete(site.SitePath("rdv2", "sites", outside))
        ' Only names ending in .html may be saved; page.aspx is refused and not written.
        Assert.Equal("Only .html pages are saved", Command("<rd><dbcmd>save</dbcmd><site>/</site><dbfileName>page.aspx</dbfileName><dbhtml>x</dbhtml><key>" & key & "</key></rd>"))
        Assert.False(File.Exists(site.SitePath("rdv2", "sites", "page.aspx")))
        File.WriteAllText(site.SitePath("uploads", outside), "kept")
        ' delfile with a path climbing into uploads must leave that file in place.
        site.Fetch("rdv2/rdmaker.ashx?delfile=../uploads/" & outside)
        Assert.True(File.Exists(site.SitePath("uploads", outside)))
        File.Delete(site.SitePath("uploads", outside))
    End Sub

    <Fact>
    Public Sub RdMakerPublishesAndDeletesFilesThroughTheDatabase()
        ' publish answers with a template CDATA holding the page that rdmaker publishes.
        Assert.Contains("<template><![CDATA[<!-- The page that rdmaker publishes", Command("<req><dbcmd>publish</dbcmd><designFolder>/home/</designFolder><designFile>index</designFile>" &
                                                                                          "<dbWebService><rd><metaLinks><![CDATA[x]]></metaLinks></rd></dbWebService></req>"))
        Dim name = "t" & Guid.NewGuid().ToString("N") & ".html"
        File.WriteAllText(site.SitePath("rdv2", "sites", name), "<p>old</p>")
        ' deletefiles lists the file at the top level, and ws supplies the content of the
        ' dbWebService reply.
        Dim Delete = Function(ws As String) Command("<req><dbcmd>deletefiles</dbcmd><site>/</site><dbfilesToDelete>" & name & "</dbfilesToDelete><dbWebService><rd>" & ws & "</rd></dbWebService></req>")
        ' Without dbfilesToDelete in the dbWebService part, nothing is deleted.
        Assert.Contains("No files have been deleted from the web server.", Delete("<site>/</site>"))
        Assert.True(File.Exists(site.SitePath("rdv2", "sites", name)))
        Assert.Equal("<p class='smallf'>Specified files have been deleted.</p>", Delete("<dbfilesToDelete>" & name & "</dbfilesToDelete>"))
        Assert.False(File.Exists(site.SitePath("rdv2", "sites", name)))
        ' A deleted page is first copied to rdv2/backup.
        Assert.Equal("<p>old</p>", File.ReadAllText(site.SitePath("rdv2", "backup", name)))
        File.Delete(site.SitePath("rdv2", "backup", name))
        File.WriteAllText(site.SitePath("uploads", name), "kept")
        ' A name climbing out of the sites folder is reported as not found, and the file stays.
        Assert.Contains("../../uploads/" & name & " ...File not found", Command("<req><dbcmd>deletefiles</dbcmd><site>/</site><dbfilesToDelete>../../uploads/" & name & "</dbfilesToDelete><dbWebService><rd><dbfilesToDelete>x</dbfilesToDelete></rd></dbWebService></req>"))
        Assert.True(File.Exists(site.SitePath("uploads", name)))
        File.Delete(site.SitePath("uploads", name))
    End Sub

    <Fact>
    Public Sub SmallPagesAndHandlersAnswer()
        Assert.Contains("font-family: Georgia", site.Fetch("getckcss.ashx?dbCssCode=default").Item3)
        ' An unknown css code falls back to the Arial default.
        Assert.Contains("font-family: Arial", site.Fetch("getckcss.ashx?dbCssCode=nosuch").Item3)
        Assert.Contains("<h3>IP List</h3>", WebUtility.HtmlDecode(site.Fetch("status.aspx").Item3))
        Assert.StartsWith("TIME IS:", site.Fetch("fileservices.aspx").Item3)
        ' Posting testdata to fileservices.aspx gets a "RETURNED:" reply instead of the time.
        Assert.StartsWith("RETURNED:  CCC", site.Fetch("fileservices.aspx", Form("testdata", "1"), "application/x-www-form-urlencoded").Item3)
        Assert.Equal(200, site.Fetch("functions.aspx").Item1)
        ' The encrypt action replaces the element's text with a cipher text.
        Dim encrypted = site.Fetch("dbnetservices.ashx", Text.Encoding.UTF8.GetBytes("<x><netservice netaction=""encrypt"">card 4444</netservice></x>")).Item3
        ' The first ">...<" run with text in it is the netservice element's content.
        Dim cipher = Regex.Match(encrypted, ">([^<]+)<").Groups(1).Value
        Assert.NotEqual("card 4444", cipher)
        ' The decrypt action must give back the original text, with the rest of the XML unchanged.
        Assert.Equal("<x><netservice netaction=""decrypt"">card 4444</netservice></x>",
                     site.Fetch("dbnetservices.ashx", Text.Encoding.UTF8.GetBytes("<x><netservice netaction=""decrypt"">" & cipher & "</netservice></x>")).Item3)
    End Sub

    <Fact>
    Public Sub RtfEditorLoadsItsKeyAndSavesTheEditedText()
        Dim key = Guid.NewGuid().ToString("N")
        ' The key's XML is stored in keyStore, with the rtf content URL-escaped inside CDATA.
        File.WriteAllText(site.SitePath("keyStore", key), "<rtfEditor><rtfKey>" & key & "</rtfKey><rtfReadOnly>false</rtfReadOnly><printButton>true</printButton>" &
                          "<rtfContent><![CDATA[" & Uri.EscapeDataString("{\rtf1 Dear customer}") & "]]></rtfContent></rtfEditor>")
        Dim page = site.Fetch("zalnelix/rtfEditor.aspx?rtfKey=" & key).Item3
        ' The page shows the decoded rtf in its textarea and deletes the keyStore entry once read.
        Assert.Contains("<textarea id=""TextControl1"" name=""TextControl1"">{\rtf1 Dear customer}</textarea>", page)
        Assert.False(File.Exists(site.SitePath("keyStore", key)))
        ' A Save postback with the edited text must answer with a getrtf call, where the backslash
        ' is doubled as script escaping.
        Dim saved = site.Fetch("zalnelix/rtfEditor.aspx?rtfKey=" & key, Form(HiddenFields(page).Concat({"TextControl1", "{\rtf1 Edited}", "Button1", "Save"}).ToArray()), "application/x-www-form-urlencoded").Item3
        Assert.Contains("getrtf('{\\rtf1 Edited}')", saved)
        ' Without an rtfKey, the page shows its default test document.
        Assert.Contains("<textarea id=""TextControl1"" name=""TextControl1"">{\rtf1 Test document}", site.Fetch("zalnelix/rtfEditor.aspx").Item3)
    End Sub
End Class
