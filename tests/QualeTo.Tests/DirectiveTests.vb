Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The directives of the database's replies, asked of the stand-in application or of ?dbtest.</summary>
<Collection("site")>
Public Class DirectiveTests
    ''' <summary>
    ''' The shared site fixture; it is the same instance for every class in the "site" collection.
    ''' </summary>
    Private ReadOnly site As SiteFixture

    Public Sub New(ByVal fixture As SiteFixture)
        site = fixture
    End Sub

    <Fact>
    Public Sub SessionVariableIsSetAndReadBack()
        Dim browser As New Browser(site, "onsys")
        browser.Directive("<setSessionVariable varName=""colour"">blue</setSessionVariable>")
        ' The reply is script text, in which quotes appear as \" and the > that ends the CDATA
        ' section appears as \x3e.
        Assert.Contains("<getSessionVariable varName=\""colour\""><![CDATA[blue]]\x3e</getSessionVariable>", browser.Directive("<getSessionVariable varName=""colour""/>"))
    End Sub

    <Fact>
    Public Sub CookieIsWrittenAndReadBackToTheDatabase()
        Dim browser As New Browser(site, "onsys")
        browser.Directive("<baCookie><baCookieName>flavour</baCookieName><baCookieValue>mint</baCookieValue></baCookie>")
        ' The directive must set the cookie in the browser's container for the site's base URI
        ' before the read-back directive returns it.
        Assert.Equal("mint", browser.Cookies.GetCookies(site.BaseUri)("flavour").Value)
        Assert.Contains("<baReadCookie><![CDATA[mint]]\x3e</baReadCookie>", browser.Directive("<baReadCookie><baCookieName>flavour</baCookieName></baReadCookie>"))
    End Sub

    <Fact>
    Public Sub NextSessionMovesTheWindowToTheNextAccount()
        Dim browser As New Browser(site, "onware")
        ' The nextAccount directive must leave a dbnextkey cookie, and the next plain event, sent
        ' with that cookie, is then answered as account DEMO.
        browser.Directive("<nextSession nextAccount=""DEMO""></nextSession>")
        Assert.NotNull(browser.Cookies.GetCookies(site.BaseUri)("dbnextkey"))
        Assert.Contains("dbReply({account:""DEMO""", browser.Send({{"city", "Leeds"}}))
    End Sub

    <Fact>
    Public Sub QrImageIsWrittenAndPinsAreChecked()
        Dim browser As New Browser(site, "onsys")
        ' The reply has the form OK|||<word>|||<url ending in /images/qr/<name>.png>, and group 2
        ' is the image's file name under the site's images/qr folder.
        Dim setup = Regex.Match(browser.Directive("<getQRImage><qrHeader>Acme</qrHeader><qrFooter>bob</qrFooter><qrCode>mysecretcode</qrCode></getQRImage>"),
                                "OK\|\|\|(\w+)\|\|\|\S*/images/qr/(\w+\.png)")
        Assert.True(setup.Success)
        Assert.True(File.Exists(site.SitePath("images", "qr", setup.Groups(2).Value)))
        ' OtpNet computes the current time-based pin from the UTF-8 bytes of the same code the
        ' directive was given.
        Dim pin = New OtpNet.Totp(Text.Encoding.UTF8.GetBytes("mysecretcode")).ComputeTotp()
        Assert.Contains("<validateQRImage><![CDATA[True]]", browser.Directive("<validateQRImage><qrPin>" & pin & "</qrPin><qrCode>mysecretcode</qrCode></validateQRImage>"))
        ' A pin that differs from the current one must fail; 111111 is used only when the true pin
        ' happens to be 000000, so wrong never equals pin.
        Dim wrong = If(pin = "000000", "111111", "000000")
        Assert.Contains("<validateQRImage><![CDATA[False]]", browser.Directive("<validateQRImage><qrPin>" & wrong & "</qrPin><qrCode>mysecretcode</qrCode></validateQRImage>"))
    End Sub

    <Fact>
    Public Sub CsvBecomesAnXlsxThatEPPlusReads()
        Dim name = "t" & Guid.NewGuid().ToString("N")
        ' A header row and two data rows, each ending in LF.
        File.WriteAllText(site.SitePath("uploads", name & ".csv"), "part,qty" & vbLf & "bolt,12" & vbLf & "nut,30" & vbLf)
        Try
            ' A comma field delimiter, textDelimiterASCI 0 for no text qualifier, rowDelimiterASCI
            ' 10 for LF, and a worksheet named Stock.
            Assert.Contains("<csvTOxlsx><![CDATA[OK]]", New Browser(site, "onsys").Directive(
                "<csvTOxlsx><csvPath>uploads/" & name & ".csv</csvPath><excelPath>uploads/" & name & ".xlsx</excelPath><formatDelimiter>,</formatDelimiter>" &
                "<wks>Stock</wks><textDelimiterASCI>0</textDelimiterASCI><rowDelimiterASCI>10</rowDelimiterASCI></csvTOxlsx>"))
            Using package As New OfficeOpenXml.ExcelPackage(New FileInfo(site.SitePath("uploads", name & ".xlsx")))
                Dim sheet = package.Workbook.Worksheets("Stock")
                Assert.Equal("bolt", sheet.Cells(2, 1).Text)
                ' Cell (3, 2) is nut's quantity, and it must hold the number 30 rather than the
                ' text "30".
                Assert.Equal(30.0, CDbl(sheet.Cells(3, 2).Value))
            End Using
            ' Quoted fields, and a blank line at the end.
            File.WriteAllText(site.SitePath("uploads", name & ".csv"), """part"",""qty""" & vbLf & """bolt, long"",""12""" & vbLf & vbLf)
            ' With textDelimiterASCI 34, the double quote, "bolt, long" stays one cell despite its
            ' comma, and the trailing empty line adds no failure.
            Assert.Contains("<csvTOxlsx><![CDATA[OK]]", New Browser(site, "onsys").Directive(
                "<csvTOxlsx><csvPath>uploads/" & name & ".csv</csvPath><excelPath>uploads/" & name & ".xlsx</excelPath><formatDelimiter>,</formatDelimiter>" &
                "<wks>Stock</wks><textDelimiterASCI>34</textDelimiterASCI><rowDelimiterASCI>10</rowDelimiterASCI></csvTOxlsx>"))
            Using package As New OfficeOpenXml.ExcelPackage(New FileInfo(site.SitePath("uploads", name & ".xlsx")))
                Assert.Equal("bolt, long", package.Workbook.Worksheets("Stock").Cells(2, 1).Text)
            End Using
        Finally
            File.Delete(site.SitePath("uploads", name & ".csv"))
            File.Delete(site.SitePath("uploads", name & ".xlsx"))
        End Try
    End Sub

    <Fact>
    Public Sub PaymentIsDeclinedWithTheErrorText()
        ' The sandbox endpoint with a made-up key and password, so the payment must come back
        ' declined.
        Dim script = New Browser(site, "onsys").Directive("<ewaypci><rapidEndpoint>Sandbox</rapidEndpoint><password>p</password><apiKey>k</apiKey><ewayTotalAmount>100.00</ewayTotalAmount>" &
            "<ewayCardNumber>4444333322221111</ewayCardNumber><ewayCVN>123</ewayCVN><ewayCardExpiryMonth>03</ewayCardExpiryMonth><ewayCardExpiryYear>2030</ewayCardExpiryYear>" &
            "<ewayCardHoldersName>T Test</ewayCardHoldersName><ewayCustomerInvoiceDescription>Supplies</ewayCustomerInvoiceDescription><ewayCustomerInvoiceRef>R1</ewayCustomerInvoiceRef>" &
            "<ewayCustomerFirstName>T</ewayCustomerFirstName><ewayCustomerLastName>Test</ewayCustomerLastName><ewayCustomerEmail>t@customer.example</ewayCustomerEmail>" &
            "<ewayCustomerAddress>1 Main St</ewayCustomerAddress><ewayCustomerPostcode>2073</ewayCustomerPostcode></ewaypci>")
        Assert.Contains("<ewayTrxnStatus>False</ewayTrxnStatus>", script)
        ' The 100.00 total is reported as 10000 in ewayReturnAmount, and the decline carries the
        ' error text.
        Assert.Contains("<ewayReturnAmount>10000</ewayReturnAmount><ewayTrxnError>Unable to get the image.</ewayTrxnError>", script)
    End Sub

    <Fact>
    Public Sub PrintBlockReachesTheRelay()
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint for the
        ' directive.
        Dim relay As New TcpListener(IPAddress.Loopback, 0)
        relay.Start()
        ' The relay accepts one connection, reads until 10001 bytes have arrived or the sender
        ' closes, and then answers.
        Dim received = Threading.Tasks.Task.Run(Function()
                                                    Using client = relay.AcceptTcpClient(), stream = client.GetStream()
                                                        Dim total = 0
                                                        Dim buffer(65535) As Byte
                                                        ' Stopping at 10001 bytes means the relay answers
                                                        ' without waiting for the site to close its side.
                                                        Do While total < 10001
                                                            Dim n = stream.Read(buffer, 0, buffer.Length)
                                                            If n = 0 Then Exit Do
                                                            total += n
                                                        Loop
                                                        ' The answer comes in two packets.
                                                        stream.Write(Text.Encoding.ASCII.GetBytes("PRINTED "), 0, 8)
                                                        ' The pause splits "PRINTED " from the byte count,
                                                        ' so the site must keep reading after the first
                                                        ' packet to return "PRINTED 10001".
                                                        Threading.Thread.Sleep(300)
                                                        Dim answer = Text.Encoding.ASCII.GetBytes(CStr(total))
                                                        stream.Write(answer, 0, answer.Length)
                                                        Return total
                                                    End Using
                                                End Function)
        Dim script = New Browser(site, "onsys").Directive("<googlePrint><d><serverIP>127.0.0.1</serverIP><serverPort>" & CType(relay.LocalEndpoint, IPEndPoint).Port &
                                                          "</serverPort><docTitle>Invoice</docTitle></d></googlePrint>")
        ' Stopping the listener leaves the accepted connection open, and Result waits for the
        ' relay task to finish.
        relay.Stop()
        Assert.Equal(10001, received.Result)
        Assert.Contains("<googlePrint><![CDATA[PRINTED 10001]]", script)
    End Sub

    <Fact>
    Public Sub RestCallReachesTheSitesOwnHandler()
        ' targeturl is the site's own dbresthandler.ashx; the body goes out base64-encoded, and
        ' the reply holds the status and the handler's answer, "Result Data: " plus the sent text,
        ' again in base64.
        Dim script = New Browser(site, "onsys").Directive("<rest txid=""txid-0000000000000001""><targeturl>" & New Uri(site.BaseUri, "dbresthandler.ashx").AbsoluteUri &
            "</targeturl><targetmethod>POST</targetmethod><data>" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("hello rest")) & "</data></rest>")
        Assert.Contains("<status>200</status><response>" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Result Data: hello rest")) & "</response>", script)
    End Sub

    <Fact>
    Public Sub RestartConnectionClosesThePooledConnection()
        Dim browser As New Browser(site, "onsys")
        ' The number after "session:" in the reply identifies the database connection the event
        ' used.
        Dim before = Regex.Match(browser.Send({{"city", "York"}}), "session:(\d+)").Groups(1).Value
        ' The first event is hit 3, so this one is hit 4: ?dbtest=1162 adds <restartConnection> to its reply.
        browser.Send({{"city", "York"}}, "&dbtest=1162&hitnum=4")
        Dim after = Regex.Match(browser.Send({{"city", "York"}}), "session:(\d+)").Groups(1).Value
        ' A different number on the next event shows the pooled connection was closed and a new
        ' one opened.
        Assert.NotEqual(before, after)
    End Sub

    <Fact>
    Public Sub PdfDirectiveIsRefusedAtTheLicenceCall()
        Dim debugDir = site.SitePath("debug")
        ' The debug files that exist beforehand are recorded, so only logs written during this
        ' test are searched.
        Dim logs = Directory.GetFiles(debugDir).ToList()
        Dim browser As New Browser(site, "onsys")
        ' A plain event first, so a session exists before the directive is sent.
        browser.Send({{"city", "Hull"}})
        Assert.Contains("showDBAlert(", browser.Directive("<pdf><htmlFileUrl>uploads/a.html</htmlFileUrl><pdfFileUrl>uploads/a.pdf</pdfFileUrl></pdf>"))
        ' Among the new debug files, one must record the licence error behind the alert.
        Assert.Contains(Directory.GetFiles(debugDir).Except(logs), Function(f) File.ReadAllText(f).Contains("ABCpdf: the licence key is not valid."))
    End Sub

    <Fact>
    Public Sub CkEditorKeyIsReadByTheEditorPage()
        Dim key = Guid.NewGuid().ToString("N")
        ' Call New is VB's way to invoke a method on a new object as a statement.
        Call New Browser(site, "onsys").Directive("<ckEditor><htmlKey>" & key & "</htmlKey><htmlReadOnly>true</htmlReadOnly><printButton>false</printButton>" &
                                             "<htmlContent><![CDATA[<p>Dear customer</p>]]></htmlContent></ckEditor>")
        Dim page = site.Hit("htmlEditor.aspx?ckKey=" & key, New CookieContainer)
        Assert.Contains("var htmlContent = ""\u003cp\u003eDear customer\u003c/p\u003e"", printButton = ""false"", htmlReadOnly = ""true"";", page)
        ' The keyStore entry is gone once the editor page has read it, so a key opens the content
        ' only once.
        Assert.False(File.Exists(site.SitePath("keyStore", key)))
    End Sub
End Class
