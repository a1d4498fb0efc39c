Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own temporary folder and SMTP
''' listener, and Dispose stops the listener and deletes the folder with all it holds.
''' </summary>
Public Class DBMailTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID in the name keeps folders from runs at the same time apart.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "dbmail" & Guid.NewGuid().ToString("N"))
    Private ReadOnly smtp As New SmtpListener

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Private Function Mailer() As DBMail.DBMail
        Dim mail As New DBMail.DBMail
        ' Mail goes to the local listener on its own port, so the tests read back exactly what was
        ' sent.
        mail.eSmtpHost = "127.0.0.1"
        mail.eSmtpPort = smtp.Port
        Return mail
    End Function

    Private Function Email(ByVal body As String) As XmlDocument
        Dim doc As New XmlDocument
        ' The fragment goes inside the email element after the sender, the subject and an HTML
        ' message in CDATA, so each test adds only recipients and attachments.
        doc.LoadXml("<email><from>shop@customer.example</from><subject>Your statement</subject><message><![CDATA[<p>Statement</p>]]></message>" & body & "</email>")
        Return doc
    End Function

    Private Function CsvFile(ByVal name As String) As String
        Dim csv = Path.Combine(folder, name)
        ' A header line and two rows, ended by LF, which is why the conversion below passes
        ' rowDelimiterASCI 10.
        File.WriteAllText(csv, "item,amount" & vbLf & "rent,1200" & vbLf & "power,85" & vbLf)
        Return csv
    End Function

    <Fact>
    Public Sub SendsToEachRecipientWithCcAndConvertedAndZippedAttachments()
        Dim note = Path.Combine(folder, "note.txt")
        File.WriteAllText(note, "see the statement")
        Dim result = Mailer().SendDBMail("statement.eml", Email(
            "<to>ann@customer.example;bob@customer.example</to><CC>acct@shop.example</CC>" &
            "<attachment convert=""XLS""><attPath>" & CsvFile("statement.csv") & "</attPath><wks>Statement</wks><formatDelimiter>,</formatDelimiter>" &
            "<textDelimiterASCI>0</textDelimiterASCI><rowDelimiterASCI>10</rowDelimiterASCI></attachment>" &
            "<attachment zip=""true""><attPath>" & note & "</attPath></attachment>"))
        Assert.Equal("OK", result)
        ' Both "to" addresses are in one element, split at the semicolon, and each gets its own
        ' message, in the order listed.
        Dim first = smtp.NextMessage()
        Dim second = smtp.NextMessage()
        Assert.Contains("To: ann@customer.example", first)
        Assert.Contains("To: bob@customer.example", second)
        For Each message In {first, second}
            Assert.Contains("Cc: acct@shop.example", message)
            ' Cell A2 holds "rent" because row 1 of the sheet is the CSV's header line.
            Using package As New OfficeOpenXml.ExcelPackage(Attached(message, "statement.xlsx"))
                Assert.Equal("rent", package.Workbook.Worksheets(1).Cells("A2").Text)
            End Using
            Using zip As New IO.Compression.ZipArchive(Attached(message, "note.zip"))
                Assert.Equal("see the statement", New StreamReader(zip.Entries(0).Open()).ReadToEnd())
            End Using
        Next
    End Sub

    ''' <summary>The content of the message's attachment of that name (base64 after its part's headers).</summary>
    Private Shared Function Attached(ByVal message As String, ByVal name As String) As Stream
        ' The pattern finds the name header holding the file name, with or without quotes, skips
        ' the part's remaining header lines up to the blank line, and captures the base64 lines
        ' after it; if nothing matches, the stream is empty and the reader opened on it fails.
        Dim part = Text.RegularExpressions.Regex.Match(message, "name=""?[^\n]*?" & name & """?\r?\n(?:.+\n)*\r?\n([A-Za-z0-9+/=\r\n]+)")
        Return New MemoryStream(Convert.FromBase64String(part.Groups(1).Value))
    End Function

    <Fact>
    Public Sub HoldKeepsTheAttachmentsInAFolderInsteadOfSending()
        Dim held = Path.Combine(folder, "held")
        Directory.CreateDirectory(held)
        Dim report = Path.Combine(folder, "report.txt")
        File.WriteAllText(report, "quarterly")
        ' With "HOLD@" and a folder in the "to" element, the attachments are copied to that folder
        ' and no mail is sent.
        Assert.Equal("OK", Mailer().SendDBMail("held.eml", Email("<to>HOLD@" & held & "</to><attachment><attPath>" & report & "</attPath></attachment>")))
        Assert.Equal("quarterly", File.ReadAllText(Path.Combine(held, "report.txt")))
        ' NextMessage is called with the argument 2 here, and it gives Nothing when no message has
        ' arrived.
        Assert.Null(smtp.NextMessage(2))
    End Sub

    <Fact>
    Public Sub LargeAttachmentBecomesALink()
        Dim big = Path.Combine(folder, "big.txt")
        ' 5000 characters against a maxAttachmentSize of 1 pushes the file over the limit, so it
        ' is published to largeAttachmentPath and linked.
        File.WriteAllText(big, New String("x"c, 5000))
        Dim copy = Path.Combine(folder, "published-big.txt")
        Mailer().SendDBMail("big.eml", Email("<to>ann@customer.example</to><attachment><attPath>" & big & "</attPath><maxAttachmentSize>1</maxAttachmentSize>" &
                                             "<largeAttachmentUrl>https://shop.example/files/big.txt</largeAttachmentUrl><largeAttachmentPath>" & copy & "</largeAttachmentPath></attachment>"))
        ' The body comes quoted-printable: soft line breaks and =3D for "=".
        Dim message = Text.RegularExpressions.Regex.Replace(smtp.NextMessage(), "=\r?\n", "").Replace("=3D", "=")
        Assert.Contains("Please follow this link to open the attachment: <a href='https://shop.example/files/big.txt'>", message)
        ' The missing attachment header shows that the file was linked rather than also attached.
        Assert.DoesNotContain("name=big.txt", message)
        Assert.True(File.Exists(copy))
    End Sub

    <Fact>
    Public Sub QuickMailSendsAPlainMessage()
        Mailer().QuickMail("ann@customer.example", "shop@customer.example", "Ready", "Your order is ready.")
        Dim message = smtp.NextMessage()
        Assert.Contains("Subject: Ready", message)
        Assert.Contains("Your order is ready.", message)
        ' QuickMail sends the body as plain text, with no HTML part.
        Assert.DoesNotContain("text/html", message)
    End Sub

    <Fact>
    Public Sub CommaDelimitedRecipientsAreMailedOneByOne()
        Dim mail = Mailer()
        ' The switch is a string; with it, commas split the addresses within one "to" element, so
        ' two elements give three messages.
        mail.eSmtpUseCommaDelimiter = "true"
        Assert.Equal("OK", mail.SendDBMail("list.eml", Email("<to>ann@customer.example,bob@customer.example</to><to>cy@customer.example</to>")))
        For Each address In {"ann", "bob", "cy"}
            ' The newline before and the line end after keep one address from matching as part of
            ' a longer one.
            Assert.Matches("\nTo: " & address & "@customer.example\r?\n", smtp.NextMessage())
        Next
    End Sub

    <Fact>
    Public Sub EncdecKeepsTextThatIsNotAscii()
        Dim crypto As New DBMail.encdec
        ' Encrypting and decrypting with key "k" must bring back the umlaut and the euro sign
        ' unchanged.
        Assert.Equal("Müller, 5 €", crypto.AES_Decrypt(crypto.AES_Encrypt("Müller, 5 €", "k"), "k"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        smtp.Dispose()
        ' The folder is deleted with everything in it, including the held and published copies.
        Directory.Delete(folder, True)
    End Sub
End Class
