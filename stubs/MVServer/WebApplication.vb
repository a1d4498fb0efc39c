' Stand-in for the application behind the web back end (the BAWEBEXECNET subroutine): it
' computes each reply from the request it is sent.

Public Module WebApplication

    Public Function Reply(ByVal s As Session, ByVal request As String) As String
        Dim req As New XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml("<screenData/>")
        Try
            req.LoadXml(request)
        Catch ex As XmlException
            Script(doc, "alert(" & Js("Bad request: " & ex.Message) & ");")
            Return doc.OuterXml
        End Try
        ' The fields sent come back in a script that names each with its value.
        Dim fields = req.SelectNodes("//req/*").Cast(Of XmlNode)().Select(Function(n) Js(n.Name) & ":" & Js(n.InnerText))
        Script(doc, "dbReply({account:" & Js(s.Account) & ",fields:{" & String.Join(",", fields) & "}});")
        Return doc.OuterXml
    End Function

    Private Sub Script(ByVal doc As XmlDocument, ByVal js As String)
        doc.DocumentElement.AppendChild(doc.CreateElement("ajax")).AppendChild(doc.CreateCDataSection(js))
    End Sub

    Private Function Js(ByVal text As String) As String
        Return """" & text.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n") & """"
    End Function
End Module
