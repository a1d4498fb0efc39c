' Sends one mail with a CSV converted to an XLSX attachment, and one QuickMail, to the SMTP server
' named on the command line: DBMailExample.exe host port to-address
Imports System.IO
Imports System.Xml

Module Program
    Sub Main(ByVal args As String())
        Dim mail As New DBMail.DBMail
        mail.eSmtpHost = args(0)
        mail.eSmtpPort = args(1)
        Dim csv = Path.Combine(Path.GetTempPath(), "example-statement.csv")
        File.WriteAllText(csv, "item,amount" & vbLf & "rent,1200" & vbLf & "power,85" & vbLf)
        Dim doc As New XmlDocument
        doc.LoadXml("<email><to>" & args(2) & "</to><from>shop@example.test</from><subject>Statement</subject><message><![CDATA[<p>Your statement is attached.</p>]]></message>" &
                    "<attachment convert=""XLS""><attPath>" & csv & "</attPath><wks>Statement</wks><formatDelimiter>,</formatDelimiter>" &
                    "<textDelimiterASCI>0</textDelimiterASCI><rowDelimiterASCI>10</rowDelimiterASCI></attachment></email>")
        Console.WriteLine("SendDBMail: " & mail.SendDBMail("statement.eml", doc))
        mail.QuickMail(args(2), "shop@example.test", "Quick note", "Your order has shipped.")
        Console.WriteLine("QuickMail sent")
    End Sub
End Module
