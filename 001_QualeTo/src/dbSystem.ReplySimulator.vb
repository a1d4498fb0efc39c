Imports System.Xml
Imports System.IO
Imports System.Web

Partial Public Class dbSystem

    ''' <summary>
    ''' Rewrites the reply string for the current request when the dbtest query value names a
    ''' simulation mode, so client behaviour can be exercised without the backend producing it. Each
    ''' mode is its own If block, tested in order. Most modes add a fragment just before the closing
    ''' screenData tag. Where a script should run, they also splice a call in front of the ";   ]]"
    ''' sequence that ends the script CDATA. Many modes act only when hitnum equals GetHitNumber().
    ''' </summary>
    Private Function BASimulator(inbaReturn As String, tobaxml As XmlDocument) As String
        Dim baReturn, sLL() As String, bap As Integer
        Dim i, bact As Integer
        Dim simulated As Integer
        Dim test As String = ""
        Dim leftPart As String = ""
        Dim rightPart As String = ""
        Dim param As String = ""
        baReturn = inbaReturn
        'do we simulate?
        simulated = Me.context.Request.QueryString("dbtest")
        Dim hitnumber As Integer
        If simulated = 0 Then
            baReturn = inbaReturn
            Return baReturn
        End If
        'return from this hit number
        hitnumber = Me.context.Request.QueryString("hitnum")
        If Len(hitnumber) < 1 Then hitnumber = 0
        'simulate user clicked
        If simulated = 100 Then
            Dim txtf As String = "input"
            hitnumber = GetHitNumber()
            txtf = "input" & hitnumber
            If Not File.Exists(Me.context.Server.MapPath("~/tests/testinput/" & txtf & ".txt")) Then txtf = "input"
            If File.Exists(Me.context.Server.MapPath("~/tests/testinput/" & txtf & ".txt")) Then
                Dim o As New DBFile
                o.filePath = Me.context.Server.MapPath("~/tests/testinput/" & txtf & ".txt")
                o.ReadFromFile()
                test = o.fileContent

                ' Lines are read in pairs split on CRLF: an even-indexed line is the text to find
                ' and the next line is its replacement. A find line that is empty or starts with
                ' // skips the whole pair, so a comment takes up two lines. Every other find line
                ' needs a line after it, because the replacement is read from the next index.
                sLL = Split(test, vbCrLf)
                bact = UBound(sLL)
                For bap = 0 To bact Step 2

                    leftPart = sLL(bap)
                    If bap <= bact And Len(leftPart) > 0 Then
                        If Left(leftPart, 2) <> "//" Then
                            rightPart = sLL(bap + 1)
                            ' A replacement of *** deletes the found text. The literal word vbcrlf
                            ' inside a replacement becomes a line break, so the pair "</a>" and
                            ' "</a>vbcrlf" adds a newline after every </a>.
                            If rightPart = "***" Then rightPart = ""
                            If InStr(inbaReturn, leftPart) > 0 Then i = 0
                            rightPart = Replace(rightPart, "vbcrlf", vbCrLf)
                            ' Pairs are applied in file order to the growing reply, so a later
                            ' pair can match text that an earlier replacement introduced.
                            inbaReturn = Replace(inbaReturn, leftPart, rightPart)
                        End If
                    End If
                Next
            End If
            baReturn = inbaReturn

            Return baReturn
        End If
        ' Mode 1001 inflates the reply by repeating the test file's first line wherever it occurs.
        ' The per-hit file input<hitnum>.txt is chosen only when hitnum equals the current hit;
        ' otherwise input.txt is used.
        If simulated = 1001 Then
            Dim txtf As String = "input"
            If hitnumber = GetHitNumber() Then txtf = "input" & hitnumber
            Dim r As Integer = Me.context.Request.QueryString("repeat")
            Dim line1(), str As String
            Dim bz As Integer = 0
            Dim b As System.Text.StringBuilder
            ' An absent or zero repeat value is treated as 1.
            If r = 0 Then r = 1
            If File.Exists(Me.context.Server.MapPath("~/tests/testinput/" & txtf & ".txt")) Then
                Dim o As New DBFile
                o.filePath = Me.context.Server.MapPath("~/tests/testinput/" & txtf & ".txt")
                o.ReadFromFile()
                test = o.fileContent
                line1 = Split(test, vbCrLf)
                str = line1(0)
                b = New System.Text.StringBuilder()
                If InStr(inbaReturn, str) > 0 Then
                    ' The loop runs from 0 to r inclusive, so each occurrence becomes r+1 copies:
                    ' repeat=2 turns "ab" into "ababab", and the default gives two copies.
                    For bz = 0 To r
                        b.Append(str)
                    Next
                End If
                inbaReturn = Replace(inbaReturn, str, b.ToString)
            End If
            baReturn = inbaReturn
            Return baReturn
        End If

        ' Mode 7 fires on every hit strictly after hitnum and adds an HTML editor block that is
        ' then opened. The content comes from uploads/htmldata.txt when that file exists,
        ' otherwise from the built-in page.
        If simulated = 7 Then
            If hitnumber < GetHitNumber() Then
                Dim fname, htm As String
                Dim fh As String
                htm = "<!DOCTYPE html><head><style>body{font-family:Calibri;font-size:18px;}</style></head><html><body><p>SOME TEXT FROM MORGAN</p></body></html>"

                fname = Me.context.Server.MapPath("~/uploads/htmldata.txt")
                If File.Exists(fname) Then
                    htm = File.ReadAllText(fname)
                End If

                ' One fresh GUID keys both the injected editor block and the openHTMLEditor call
                ' spliced into the script, which ties the two together on the client.
                fh = CStr(GetGUID())
                ' The content is placed inside a CDATA section, so file text containing "]]>"
                ' would end the section early and leave the reply as invalid XML.
                test = "<ckEditor><htmlKey>" & fh & "</htmlKey><htmlReadOnly>false</htmlReadOnly><printButton>true</printButton><htmlContent><![CDATA[" & htm & "]]></htmlContent></ckEditor>"
                ' If the reply lacks </screenData> or ";   ]]", Replace finds nothing and that
                ' step silently has no effect.
                inbaReturn = Replace(inbaReturn, "</screenData>", test & "</screenData>")
                leftPart = ";   ]]"
                rightPart = ";   openHTMLEditor('" & fh & ";true;my title;MAX');   ]]"
                baReturn = Replace(inbaReturn, leftPart, rightPart)
                Return baReturn
            End If
        End If

        ' Mode 71 mirrors mode 7 for a rich-text editor. It fires only on the exact hit and takes
        ' its content from uploads/rtfdata.txt, otherwise from the built-in string as it stands.
        If simulated = 71 Then
            If hitnumber = GetHitNumber() Then
                Dim fname, rtf As String
                Dim fh As String
                rtf = "%7B%5Crtf1%5Cansi%5Cansicpg1252%5Cdeff0%5Cdeflang3081%7B%5Cfonttbl%7B%5Cf0%5Cfnil%5Cfcharset0%20Calibri%3B%7D%7D%FD%7B%5C%2A%5Cgenerator%20Msftedit%205%2E41%2E21%2E2510%3B%7D%5Cviewkind4%5Cuc1%5Cpard%5Csa200%5Csl276%5Cslmult1%5Clang9%5Cf0%5Cfs22%20Simple%20text%20line%201%5Cpar%FDSimple%20text%20line2%5Cpar%FD%7D"

                fname = Me.context.Server.MapPath("~/uploads/rtfdata.txt")
                If File.Exists(fname) Then
                    rtf = File.ReadAllText(fname)
                End If

                fh = CStr(GetGUID())
                test = "<rtfEditor><rtfKey>" & fh & "</rtfKey><rtfReadOnly>false</rtfReadOnly><printButton>true</printButton><rtfContent><![CDATA[" & rtf & "]]></rtfContent></rtfEditor>"
                inbaReturn = Replace(inbaReturn, "</screenData>", test & "</screenData>")
                leftPart = ";   ]]"
                rightPart = ";   openrtfEditor('" & fh & ";true;my title;MAX');   ]]"
                baReturn = Replace(inbaReturn, leftPart, rightPart)
                Return baReturn
            End If
        End If

        ' Modes 101 and 112 throw on the chosen hit so the caller's error handling can be tested.
        ' On any other hit the reply comes back unchanged.
        If simulated = 101 Then
            If hitnumber = GetHitNumber() Then
                Throw New HttpException(0, "Unknown error")
            End If
            Return baReturn
        End If

        If simulated = 102 Then
            If hitnumber = GetHitNumber() Then
                ' The ~ placeholders are turned into double quotes on the next line, so the
                ' attributes can be written without escaping. Uri.EscapeDataString percent-encodes
                ' the payload, including its | and / characters.
                test = "<setSessionVariableTemporary varKey=~613.15874.429831480.38986~ varName=~upload~>" & Uri.EscapeDataString("613.15874.429831480.38986|debug/|.jpg.gif.pdf.doc.txt.asp|4|100|false") & "</setSessionVariableTemporary>"
                test = Replace(test, "~", Chr(34))
                inbaReturn = Replace(inbaReturn, "</screenData>", test & "</screenData>")
                leftPart = ";   ]]"
                rightPart = ";   showUpload();   ]]"
                baReturn = Replace(inbaReturn, leftPart, rightPart)
            End If
            Return baReturn
        End If
        ' Mode 103 asks the client to read the IDBrowser cookie, and mode 1031 asks it for the
        ' theme list; both act on the chosen hit only.
        If simulated = 103 Then
            If hitnumber = GetHitNumber() Then
                Dim cookieName As String
                cookieName = "IDBrowser"
                baReturn = Replace(inbaReturn, "</screenData>", "<baReadCookie><baCookieName><![CDATA[" & cookieName & "]]></baCookieName></baReadCookie></screenData>")
            End If
            Return baReturn
        End If
        If simulated = 1031 Then
            If hitnumber = GetHitNumber() Then
                baReturn = Replace(inbaReturn, "</screenData>", "<getThemeList></getThemeList></screenData>")
            End If
            Return baReturn
        End If

        ' Mode 104 adds a print request block whose field values are fixed placeholders.
        If simulated = 104 Then
            If hitnumber = GetHitNumber() Then
                Dim google As String = ""
                google &= "<googlePrint><d>"
                google &= "   <serverIP><![CDATA[192.168.199.112]]></serverIP>"
                google &= "   <serverPort><![CDATA[9600]]></serverPort>"
                google &= "   <serviceEMail><![CDATA[printservice@service.example]]></serviceEMail>"
                google &= "   <serviceP12Key><![CDATA[YOUR_P12_KEY_FILE.p12]]></serviceP12Key>"
                google &= "   <servicePass><![CDATA[notasecret]]></servicePass>"
                google &= "   <serviceSource><![CDATA[baiscloudprint]]></serviceSource>"
                google &= "   <docURL><![CDATA[http://192.168.199.25/bc/195.txt]]></docURL>"
                google &= "   <printerID><![CDATA[YOUR_PRINTER_ID]]></printerID>"
                google &= "   <docTitle><![CDATA[MANISA]]></docTitle>"
                google &= "   <docMime><![CDATA[text/plain]]></docMime>"
                google &= "</d></googlePrint>"

                baReturn = Replace(inbaReturn, "</screenData>", google & "</screenData>")
            End If
            Return baReturn
        End If

        ' Mode 105 adds a payment request with fixed test card fields in plain text. Mode 1051
        ' sends the same fields in a different block, with the card number and CVN as eCrypted:
        ' strings plus a Sandbox endpoint and placeholder credentials.
        If simulated = 105 Then
            If hitnumber = GetHitNumber() Then
                Dim ccn1 As String = "4444333322221111"
                Dim cvn1 As String = "666"
                baReturn = Replace(inbaReturn, "</screenData>", "<eway><ewayLive></ewayLive><ewayCustomerID>87654321</ewayCustomerID><ewayTotalAmount>100.00</ewayTotalAmount><ewayCardHoldersName>RENRETRA TEST</ewayCardHoldersName><ewayCardNumber>" & ccn1 & "</ewayCardNumber><ewayCardExpiryMonth>03</ewayCardExpiryMonth><ewayCardExpiryYear>2020</ewayCardExpiryYear><ewayCustomerInvoiceDescription>Harbour Supplies</ewayCustomerInvoiceDescription><ewayCustomerInvoiceRef>To Be Advised</ewayCustomerInvoiceRef><ewayCustomerFirstName></ewayCustomerFirstName><ewayCustomerLastName>TEST</ewayCustomerLastName><ewayCustomerEmail>test@customer.example</ewayCustomerEmail><ewayCustomerAddress>asdasd asdasd WEST PYMBLE NSW</ewayCustomerAddress><ewayCustomerPostcode>2073</ewayCustomerPostcode><ewayTrxnNumber></ewayTrxnNumber><ewayOption1></ewayOption1><ewayOption2></ewayOption2><ewayOption3></ewayOption3><ewayCVN>" & cvn1 & "</ewayCVN></eway></screenData>")
            End If
            Return baReturn
        End If
        If simulated = 1051 Then
            If hitnumber = GetHitNumber() Then
                Dim ccn1 As String = "eCrypted:KG7qiwcG9/ZTXgQ80X8v5xSKIC5hdq0QX9oqIf5kmwDeVp90R3V1CKLdjV6dVrH8ZDaMLjmtExOqqh/Vh3+ee8eIw9s3sclV8DHvpFh1mSwAayW7LeXmnWDLZvfydvustazdLLQHSmQk8dDYYDpCq4vA4ga3U8zlO/Bs4NfClApXq4X/7Dh7AOdcQYanIZZY3mju1kuf1ttYF8ts5nYwzsNFS/uvTkvoosCpFS435kG261xxxk3uzhqtltvybg2uqJslZ4LQi0rsg2UALNumt7TGmXQserzJxH6hGA0CHPjd4zFPQbZlLS8Ol4yLW298oEAIQe3V2aw96mNHh+2U5A=="
                Dim cvn1 As String = "eCrypted:sUJA9n+psvtngZCysm8ot5pqJesxmMUB9CqZ+fO8UD0KByW7TKK5lx3eMBWWn1s9dXs9LR07a05vEip8ge2klBe8cWy8ZIXioabOQAyiS2pnMXaNURGQRnfInKPbY2LuH3dhxa7ipBZ0SBw8hO7cNqPAED+d8A5Laaein5pRq/cB2vKkvAK+OZ1n+IMlVvoNjs8ES99q15RI3jru4wjrzN/9mOCuWm6bzX1Fa4aAbCS/Ww7EpINw/NH5kNDXk8W2A2L/dcKUgYI4H+kgSRVg+sb/oI59m8on+N/m/Hyf+A4SvsJy21upeWI0O0x16SuwdIswRs8KA6/EyDJWUSeTyw=="
                baReturn = Replace(inbaReturn, "</screenData>", "<ewaypci><rapidEndpoint>Sandbox</rapidEndpoint><password>YOUR_EWAY_PASSWORD</password><apiKey>YOUR_EWAY_API_KEY</apiKey><ewayTotalAmount>100.00</ewayTotalAmount><ewayCardHoldersName>RENRETRA TEST</ewayCardHoldersName><ewayCardNumber>" & ccn1 & "</ewayCardNumber><ewayCardExpiryMonth>03</ewayCardExpiryMonth><ewayCardExpiryYear>2020</ewayCardExpiryYear><ewayCustomerInvoiceDescription>Harbour Supplies</ewayCustomerInvoiceDescription><ewayCustomerInvoiceRef>To Be Advised</ewayCustomerInvoiceRef><ewayCustomerFirstName></ewayCustomerFirstName><ewayCustomerLastName>TEST</ewayCustomerLastName><ewayCustomerEmail>test@customer.example</ewayCustomerEmail><ewayCustomerAddress>asdasd asdasd WEST PYMBLE NSW</ewayCustomerAddress><ewayCustomerPostcode>2073</ewayCustomerPostcode><ewayTrxnNumber></ewayTrxnNumber><ewayOption1></ewayOption1><ewayOption2></ewayOption2><ewayOption3></ewayOption3><ewayCVN>" & cvn1 & "</ewayCVN></ewaypci></screenData>")
            End If
            Return baReturn
        End If

        ' Mode 106 adds a remoteService block asking the client to post a SOAP 1.1 Add request
        ' with a SOAPAction header. The envelope sits in CDATA so it travels as text, not as part
        ' of the reply's XML.
        If simulated = 106 Then
            If hitnumber = GetHitNumber() Then
                '              <!-- SOAP Envelope  -->
                Dim soap As String = ""
                soap &= "<remoteService>"
                soap &= "<header name='Content-Type'><![CDATA[text/xml; charset=utf-8]]></header>"
                soap &= "<header name='SOAPAction-Type'><![CDATA[" & Chr(34) & "http://tempuri.org/Add" & Chr(34) & "]]></header>"
                soap &= "<wsUrl><![CDATA[http://www.dneonline.com/calculator.asmx]]></wsUrl>"
                soap &= "<wsData><![CDATA[<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?><soap:Envelope xmlns:xsi=" & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & " xmlns:xsd=" & Chr(34) & "http://www.w3.org/2001/XMLSchema" & Chr(34) & " xmlns:soap=" & Chr(34) & "http://schemas.xmlsoap.org/soap/envelope/" & Chr(34) & "><soap:Body><Add xmlns=" & Chr(34) & "http://tempuri.org/" & Chr(34) & "><intA>3</intA><intB>5</intB></Add></soap:Body></soap:Envelope>]]></wsData>"
                soap &= "</remoteService>"
                baReturn = Replace(inbaReturn, "</screenData>", soap & "</screenData>")
            End If
            Return baReturn
        End If

        ' Mode 1061 posts the SOAP 1.2 form of the request: it uses the application/soap+xml
        ' content type and has no SOAPAction header.
        If simulated = 1061 Then
            If hitnumber = GetHitNumber() Then
                '              <!-- SOAP Envelope  -->
                Dim soap As String
                soap = "<remoteService>"
                soap &= "<header name='Content-Type'><![CDATA[application/soap+xml; charset=utf-8]]></header>"
                soap &= "<wsUrl><![CDATA[http://www.dneonline.com/calculator.asmx]]></wsUrl>"
                soap &= "<wsData><![CDATA[<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & "?><soap12:Envelope xmlns:xsi=" & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & " xmlns:xsd=" & Chr(34) & "http://www.w3.org/2001/XMLSchema" & Chr(34) & " xmlns:soap12=" & Chr(34) & "http://www.w3.org/2003/05/soap-envelope" & Chr(34) & "><soap12:Body><Add xmlns=" & Chr(34) & "http://tempuri.org/" & Chr(34) & "><intA>4</intA><intB>2</intB></Add></soap12:Body></soap12:Envelope>]]></wsData>"
                soap &= "</remoteService>"
                baReturn = Replace(inbaReturn, "</screenData>", soap & "</screenData>")
                Return baReturn
            End If
        End If

        If simulated = 1061 Then
            If hitnumber = GetHitNumber() Then
                Dim oneAddress As New DBFile
                oneAddress.filePath = Me.context.Server.MapPath("~/tests/testinput/soap.txt")
                oneAddress.ReadFromFile()
                ' Line breaks are stripped from soap.txt before its contents are inserted.
                Dim a As String = Replace(oneAddress.fileContent, vbCrLf, "")
                baReturn = Replace(inbaReturn, "</screenData>", a & "</screenData>")
                Return baReturn
            End If
        End If

        ' Mode 107 inserts the XML text of a file at a fixed disk path; File.OpenText throws if
        ' that file is missing.
        If simulated = 107 Then
            If hitnumber = GetHitNumber() Then
                Dim a As String = System.IO.File.OpenText("C:\QualeTo\Support\SMSTester\webserviceSMStest.xml").ReadToEnd
                baReturn = Replace(inbaReturn, "</screenData>", a & "</screenData>")
                Return baReturn
            End If
        End If

        ' Mode 108 stores oHit.IDWindow in a session variable named by a new GUID. The same GUID
        ' is passed as the dbretkey value in the return address given to openExternal.
        If simulated = 108 Then
            If hitnumber = GetHitNumber() Then
                Dim sGuId = GetGUID()
                inbaReturn = Replace(inbaReturn, "</screenData>", "<setSessionVariable varName='" & sGuId & "'>" & oHit.IDWindow & "</setSessionVariable></screenData>")
                baReturn = Replace(inbaReturn, ";   ]]", ";   openExternal('http://192.168.199.25/bc/v7x.asp?extreturl=', 'http://192.168.199.112/qualeto?dbretkey=" & sGuId & "');   ]]")
            End If
            Return baReturn
        End If

        ' Mode 109 adds a nextSession command; its ~ marks become the quotes around the
        ' nextAccount attribute value.
        If simulated = 109 Then
            If hitnumber = GetHitNumber() Then
                test = "<nextSession nextAccount=~DBIWEBSITE~></nextSession>"
                test = Replace(test, "~", Chr(34))
                inbaReturn = Replace(inbaReturn, "</screenData>", test & "</screenData>")
                baReturn = inbaReturn
            End If
            Return baReturn
        End If

        ' Mode 110 adds a dbRedirect message with an icon, a title and long text inside CDATA.
        If simulated = 110 Then
            If hitnumber = GetHitNumber() Then
                test = "<dbRedirect><messageIcon>info.png</messageIcon><messageTitle>This is the title</messageTitle><messageText><![CDATA[Click here lorem ipsum Lorem Ipsum is simply dummy text of the printing and typesetting industry. Lorem Ipsum has been the industry's standard dummy text ever since the 1500s, when an unknown printer took a galley of type and scrambled it to make a type specimen book. It has survived not only five centuries, but also the leap into electronic typesetting, remaining essentially unchanged. It was popularised in the 1960s with the release of Letraset sheets containing Lorem Ipsum passages, and more recently with desktop publishing software like Aldus PageMaker including versions]]></messageText></dbRedirect>"
                inbaReturn = Replace(inbaReturn, "</screenData>", test & "</screenData>")
                baReturn = inbaReturn
            End If
            Return baReturn
        End If

        ' Mode 111 runs on every hit and points any htmlFileUrl element at a fixed uploads file.
        ' LoadXml throws if the reply is not well-formed XML, and the result is reserialised
        ' through OuterXml.
        If simulated = 111 Then
            Dim doc As New XmlDocument
            doc.LoadXml(inbaReturn)
            If Not IsNothing(doc.SelectSingleNode("//htmlFileUrl")) Then
                doc.SelectSingleNode("//htmlFileUrl").InnerText = "uploads/SAMPLELIVEphqghumeaylnlfdxfircvscxggbwkf04895844637411.HTML"
            End If
            baReturn = doc.OuterXml
            Return baReturn
        End If

        ' Mode 1111 leaves the reply unchanged. On the chosen hit it starts the dbPdfMaker
        ' executable at a fixed path, with the pdf instruction XML as the first quoted argument
        ' and a log path as the second. It runs without a window and is not waited for.
        If simulated = 1111 Then
            If hitnumber = GetHitNumber() Then
                Dim ss As New System.Text.StringBuilder
                ss.Append("<pdf>" & _
                          "<pdfPageOrientation>landscape</pdfPageOrientation>" & _
                          "<pdfMarginTop>50</pdfMarginTop>")
                ss.Append("<pdfHTMLfileURL>https://portal.example/ibais/uploads/SAMPLELIVEphqghumeaylnlfdxfircvscxggbwkf04895844637411.HTML</pdfHTMLfileURL>")
                ' Date.Now.Millisecond, a value from 0 to 999, varies the output file name between
                ' runs.
                ss.Append("<pdfOutputPDF>c:\118\aaayehoooo" & Date.Now.Millisecond & ".pdf</pdfOutputPDF>")
                ss.Append("</pdf>")
                Dim pa As New System.Diagnostics.Process
                pa.StartInfo.CreateNoWindow = True
                pa.StartInfo.UseShellExecute = False
                Dim x As String
                x = "C:\QualeTo\Support\dbPDFMaker\bin\Release\dbPdfMaker.exe "
                pa.StartInfo.Arguments = Chr(34) & ss.ToString & Chr(34) & " " & Chr(34) & "c:\118\aaaaamyyyyylog.txt" & Chr(34)
                pa.StartInfo.FileName = x
                pa.Start()
            End If
            Return baReturn
        End If

        If simulated = 112 Then
            If hitnumber = GetHitNumber() Then
                Throw New ApplicationException("Simulated DataComp error!")
            End If
            Return baReturn
        End If

        ' Mode 113 asks for a CSV-to-XLSX conversion with a comma field delimiter. Its text and
        ' row delimiters are given as character codes, 0 and 10; 10 is a line feed.
        If simulated = 113 Then
            If hitnumber = GetHitNumber() Then
                test = "<csvTOxlsx><csvPath><![CDATA[documents/a.csv]]></csvPath><excelPath><![CDATA[documents/a.xlsx]]></excelPath><formatDelimiter><![CDATA[,]]></formatDelimiter><wks><![CDATA[MORGAN]]></wks><textDelimiterASCI>0</textDelimiterASCI><rowDelimiterASCI>10</rowDelimiterASCI></csvTOxlsx>"
                inbaReturn = Replace(inbaReturn, "</screenData>", test & "</screenData>")
                baReturn = inbaReturn
            End If
            Return baReturn
        End If
        ' Mode 114 asks for a QR image, and mode 115 asks to validate the qrpin query value
        ' against the same code. Both pass the edited reply to sss before returning it.
        If simulated = 114 Then
            If hitnumber = GetHitNumber() Then
                baReturn = Replace(inbaReturn, "</screenData>", "<getQRImage><qrHeader><![CDATA[RENRETRA Pty Ltd]]></qrHeader><qrFooter><![CDATA[iRenretra]]></qrFooter><qrCode><![CDATA[mysecretcode]]></qrCode></getQRImage></screenData>")
                sss(baReturn)
            End If
            Return baReturn
        End If
        If simulated = 115 Then
            If hitnumber = GetHitNumber() Then
                Dim x As String
                x = Me.context.Request.QueryString("qrpin")
                baReturn = Replace(inbaReturn, "</screenData>", "<validateQRImage><qrPin><![CDATA[" & x & "]]></qrPin><qrCode><![CDATA[mysecretcode]]></qrCode></validateQRImage></screenData>")
                sss(baReturn)
            End If
            Return baReturn
        End If


        ' Modes 116, 1161 and 1162 put their command right after the opening screenData tag
        ' instead of before the closing one, so it comes first among the children. Mode 1162 names
        ' the connection from oHit.connectionID.
        If simulated = 116 Then
            If hitnumber = GetHitNumber() Then
                test = "<recycle></recycle>"
                inbaReturn = Replace(inbaReturn, "<screenData>", "<screenData>" & test)
                baReturn = inbaReturn
            End If
            Return baReturn
        End If
        If simulated = 1161 Then
            If hitnumber = GetHitNumber() Then
                test = "<restartConnections></restartConnections>"
                inbaReturn = Replace(inbaReturn, "<screenData>", "<screenData>" & test)
                baReturn = inbaReturn
            End If
            Return baReturn
        End If
        If simulated = 1162 Then
            If hitnumber = GetHitNumber() Then
                Dim scid As String
                scid = oHit.connectionID
                test = "<restartConnection>" & scid & "</restartConnection>"
                inbaReturn = Replace(inbaReturn, "<screenData>", "<screenData>" & test)
                baReturn = inbaReturn
            End If
            Return baReturn
        End If
        ' Mode 117 applies only to replies longer than 200 characters. It rewrites script text for
        ' progress display and then turns a PDF-opening statement into a progUpdate call. Text
        ' edits are made on the raw string before the XML is parsed.
        If simulated = 117 And Len(inbaReturn) > 200 Then
            '1. insert timer code
            Dim tp As XmlDocument, coc As XmlNode, cp As XmlNode, s, bm As String, xd() As String, z1, z2, le, x As Integer
            Dim inline, pdfUrl As String
            tp = New XmlDocument
            If InStr(inbaReturn, "dbTimerStart") > 0 Then i = 0
            ' Every "uploads" becomes "uploadsin", including inside file paths; the path step
            ' further down maps it back for the progUpdate argument.
            inbaReturn = Replace(inbaReturn, "uploads", "uploadsin")
            ' A timer start at 1000 is replaced by hiding progress, showing Loading with 50, and
            ' restarting the timer at 500.
            inbaReturn = Replace(inbaReturn, "dbTimerStart(1000);", "progHide();   progShow('Loading...'," & 50 & ");   dbTimerStart(500);")
            inbaReturn = Replace(inbaReturn, "dbTimerKill();", "progHide();   dbTimerKill();")
            s = Replace("onchange=*vs(event);*  id=*select5v3*", "*", Chr(34))
            ' CLng(Timer) Mod 99 yields 0 to 98 from the seconds since midnight; for example,
            ' 3725.4 rounds to 3725, which gives 62.
            bm = Replace("onchange=*progShow(\'Preparing...\'," & CLng(Timer) Mod 99 & "); vs(event,60);* id=*select5v3*", "*", Chr(34))
            inbaReturn = Replace(inbaReturn, s, bm)
            '
            tp.LoadXml(inbaReturn)
            s = "//convertToPDF"
            coc = tp.SelectSingleNode(s)
            ' Without a convertToPDF element, the reply is returned as reserialised XML that
            ' already carries the text edits.
            If IsNothing(coc) Then
                sss(tp.OuterXml)
                baReturn = tp.OuterXml
                Return baReturn
            End If
            '
            sss(tp.OuterXml)
            coc.ParentNode.RemoveChild(coc)
            s = "//ajax"
            ' From here the reply must hold an ajax element whose first child holds the script. If
            ' SelectSingleNode returns Nothing, the FirstChild access fails.
            cp = tp.SelectSingleNode(s).FirstChild
            pdfUrl = cp.InnerText
            ' Script statements are separated by ";   ". The last statement containing ".PDF"
            ' (case-sensitive) is chosen, or statement 0 if none matches.
            Dim zz As String() = Split(pdfUrl, ";   ")
            le = UBound(zz)
            z1 = 0
            For x = 0 To le
                If InStr(zz(x), ".PDF") > 0 Then
                    z1 = x
                End If
            Next
            inline = zz(z1)
            'inline: openPdf('uploads/hyncybbdmxhajzqaovmrqcdncbvdgyjerp18772098206274.PDF');
            bm = Chr(34)
            ' The path is the text between the first pair of quotes: single quotes if the
            ' statement holds any, else double quotes. For example, openPdf('uploadsin/a/b.PDF')
            ' gives uploadsin/a/b.PDF, then uploads/a/b.PDF, then progUpdate('uploads/b.PDF'),
            ' keeping only the last path segment.
            If InStr(inline, "'") > 0 Then bm = "'"
            s = Replace(Split(inline, bm)(1), "uploadsin", "uploads", 1, -1, CompareMethod.Text)
            xd = Split(s, "/")
            z2 = UBound(xd)
            s = "uploads/" & xd(z2)
            zz(z1) = "progUpdate('" & s & "')"
            ' The statements are rejoined with the same separator, so the others keep their order
            ' and text.
            s = Join(zz, ";   ")
            cp.InnerText = s
            baReturn = tp.OuterXml
            Return baReturn
        End If
        ' Mode 1171 also applies only to replies over 200 characters. When a progUpdate call is
        ' present, it appends a convertToPDFHQ request that names an HTML file and the PDF.
        If simulated = 1171 And Len(inbaReturn) > 200 Then
            If InStr(inbaReturn, "progUpdate") > 0 Then
                Dim xik As New XmlDocument
                Dim down, slash As String
                Dim uploadIn, x1 As String
                Dim docrLink As String
                Dim x, z1 As Integer
                xik.LoadXml(inbaReturn)
                x = InStr(xik.OuterXml, "progUpdate")
                ' InStr is 1-based, so adding 12 skips the ten letters of progUpdate, the
                ' parenthesis and one quote, landing on the first path character. The path runs up
                ' to the next double quote: progUpdate("uploads/x.PDF") yields uploads/x.PDF.
                x = x + 12
                z1 = InStr(x, xik.OuterXml, Chr(34))
                uploadIn = Mid(xik.OuterXml, x, z1 - x)
                x1 = HttpContext.Current.Server.MapPath(uploadIn)
                ' The HTML link swaps .PDF for .html case-insensitively and uploads for uploadsin,
                ' so uploads/x.PDF becomes uploadsin/x.html. The pdfFileUrl element keeps the
                ' extracted path.
                down = Replace(uploadIn, ".PDF", ".html", 1, -1, CompareMethod.Text)
                docrLink = Replace(down, "uploads", "uploadsin")
                slash = "http://localhost/qualeto/" & Replace(down, "uploads", "uploadsin")
                Dim top, t1, t2 As System.Xml.XmlNode
                top = xik.DocumentElement
                t1 = xik.CreateNode(XmlNodeType.Element, "convertToPDFHQ", "")
                t2 = xik.CreateNode(XmlNodeType.Element, "htmlFileUrl", "")
                t2.InnerText = docrLink
                t1.AppendChild(t2)
                t2 = xik.CreateNode(XmlNodeType.Element, "pdfFileUrl", "")
                t2.InnerText = uploadIn
                t1.AppendChild(t2)
                ' The request becomes the last child of the document element.
                top.AppendChild(t1)
                baReturn = xik.OuterXml
                Return baReturn
            End If
            ' Replies without progUpdate are returned unchanged.
            baReturn = inbaReturn
            Return baReturn
        End If
        ' Mode 118 adds a second textarea right after one exact textarea markup when the reply
        ' contains value="DBCLIENT_TEXTAREA". It has no Return, so the edited reply passes the
        ' later tests and leaves through the final return.
        If simulated = 118 Then
            Dim ts As String = ""
            ts = Replace("value=*DBCLIENT_TEXTAREA*", "*", Chr(34))
            If InStr(inbaReturn, ts) > 0 Then
                Dim ts2 As String
                ts2 = "<textarea tabindex=7  CLASS=*dbaisInput* style=*;height:95px;z-index:1;position:absolute;left:403px;top:80px;width:295px;text-align:left;* id=*textarea7v1* name=*DbclientDbcTextareaMv* cols=*80* rows=*3*></textarea>"
                ts2 = Replace(ts2, "*", Chr(34))

                Dim ts3 As String
                ts3 = "<textarea onformeditor=*0* CLASS=*dbaisInput* style=*height:300px;z-index:1;position:absolute;left:713px;top:85px;width:500px;* id=*onformCK* name=*onformCK*>naber lan</textarea>"
                ts3 = Replace(ts3, "*", Chr(34))
                ts3 = ts2 & ts3
                inbaReturn = Replace(inbaReturn, ts2, ts3)
            End If
        End If
        ' Mode 119 turns document.getElementById("address").value=X; into setAddress("address",X);
        ' by inserting ")" before the first semicolon after the first match. For example,
        ' value="Main St";next becomes setAddress("address","Main St");next.
        If simulated = 119 Then
            Dim m1, m3 As String, x1, x2 As Integer
            m1 = Replace("document.getElementById(*address*).value=", "*", Chr(34))
            x1 = InStr(inbaReturn, m1)
            If x1 < 1 Then
                baReturn = inbaReturn
                Return baReturn
            End If
            x2 = InStr(x1, inbaReturn, ";")
            ' m3 is the rest of the reply from that semicolon onward, so replacing it with ")"
            ' plus itself puts the parenthesis exactly there.
            m3 = Mid(inbaReturn, x2)
            inbaReturn = Replace(inbaReturn, m1, "setAddress(" & Chr(34) & "address" & Chr(34) & ",")
            inbaReturn = Replace(inbaReturn, m3, ")" & m3)
            baReturn = inbaReturn
            Return baReturn
        End If
        ' Mode 120 replaces the whole reply with a single showDialog script on hits 6 through 11,
        ' each with a different first argument (0, 1, 3, 4, 2000 and 3000). Any other hit falls
        ' through and the reply is returned unchanged.
        If simulated = 120 Then
            If GetHitNumber() = 6 Then
                baReturn = "<screenData><ajax><![CDATA[showDialog(" & Chr(34) & 0 & ";my title;my message0" & Chr(34) & ");   ]]></ajax></screenData>"
                Return baReturn
            End If
            If GetHitNumber() = 7 Then
                baReturn = "<screenData><ajax><![CDATA[showDialog(" & Chr(34) & 1 & ";my title;my message1" & Chr(34) & ");   ]]></ajax></screenData>"
                Return baReturn
            End If
            If GetHitNumber() = 8 Then
                baReturn = "<screenData><ajax><![CDATA[showDialog(" & Chr(34) & 3 & ";my title;my message3" & Chr(34) & ");   ]]></ajax></screenData>"
                Return baReturn
            End If
            If GetHitNumber() = 9 Then
                baReturn = "<screenData><ajax><![CDATA[showDialog(" & Chr(34) & 4 & ";my title;my message4" & Chr(34) & ");   ]]></ajax></screenData>"
                Return baReturn
            End If
            If GetHitNumber() = 10 Then
                baReturn = "<screenData><ajax><![CDATA[showDialog(" & Chr(34) & 2000 & ";my title;my message2000" & Chr(34) & ");   ]]></ajax></screenData>"
                Return baReturn
            End If
            If GetHitNumber() = 11 Then
                baReturn = "<screenData><ajax><![CDATA[showDialog(" & Chr(34) & 3000 & ";my title;my message3000" & Chr(34) & ");   ]]></ajax></screenData>"
                Return baReturn
            End If

        End If
        ' Mode 121 prepends a moveFile command written as source*destination, with uploads
        ' replaced by debug, e.g. uploads/a.PDF*debug/a.PDF. The check uses the parsed document,
        ' but the edit is made on the raw string; a reply without pdfFileUrl falls through.
        If simulated = 121 Then
            Dim doc As XmlDocument
            Dim node As XmlNode
            Dim vls, vld As String
            doc = New XmlDocument
            doc.LoadXml((inbaReturn))
            node = doc.SelectSingleNode("//pdfFileUrl")
            If Not IsNothing(node) Then
                vls = node.InnerText
                vld = Replace(node.InnerText, "uploads", "debug")
                baReturn = Replace(inbaReturn, "<screenData>", "<screenData>" & "<moveFile><![CDATA[" & vls & "*" & vld & "]]></moveFile>")
                Return baReturn
            End If
        End If
        ' Mode 122 replaces the reply with a reloadUrl(3) script on hit 6 only.
        If simulated = 122 Then
            If GetHitNumber() = 6 Then
                baReturn = "<screenData><ajax><![CDATA[reloadUrl(3);   ]]></ajax></screenData>"
                Return baReturn
            End If
        End If
        ' Unknown modes, and modes whose hit or content test did not match, return the reply
        ' unchanged, except for mode 118's edit.
        baReturn = inbaReturn
        Return baReturn
    End Function

End Class
