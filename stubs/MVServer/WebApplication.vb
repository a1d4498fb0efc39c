' Stand-in for the application behind the web back end (the BAWEBEXECNET subroutine): it
' computes each reply from the request it is sent. The request is the back end's screenData
' (security counters, baAction, the browser's event and fields); the reply is a screenData that
' echoes the security node and carries a script (ajax): the entry point's first screen for
' GETSESSION, else the event with its field values and the results that the back end sends back
' (what its directives yielded). A field named "directive" asks for that directive (XML) in the
' reply. A web service gets a <ws> reply with the request's elements (or its text). A reply longer
' than BlockSize is handed out in blocks: first "name|count", then GETBLOCK|name|i.

Public Module WebApplication
    Public Const BlockSize As Integer = 8000
    Private ReadOnly blocks As New Dictionary(Of String, List(Of String))

    Public Function Reply(ByVal s As Session, ByVal request As String) As String
        If request.StartsWith("GETBLOCK|") Then Return GetBlock(request.Split("|"c))
        Dim req As New XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml("<screenData/>")
        Try
            req.LoadXml(request)
        Catch ex As XmlException
            Script(doc, "alert(" & Js("Bad request: " & ex.Message) & ");")
            Return doc.OuterXml
        End Try
        Dim webService = req.SelectSingleNode("//dbWebService")
        If webService IsNot Nothing Then
            Dim ws = doc.CreateElement("ws")
            ws.SetAttribute("account", s.Account)
            If webService.SelectSingleNode("*") Is Nothing Then ws.AppendChild(doc.CreateCDataSection(webService.InnerText))
            For Each element As XmlNode In webService.SelectNodes("*")
                ws.AppendChild(doc.ImportNode(element, True))
            Next
            ' Files named for deletion have their records dropped, as the application does.
            If Len(webService.SelectSingleNode(".//dbfilesToDelete")?.InnerText) > 0 Then ws.AppendChild(doc.CreateElement("message")).InnerText = "Files have been deleted successfully"
            Return ws.OuterXml
        End If
        Dim security = req.SelectSingleNode("//security")
        If security IsNot Nothing Then doc.DocumentElement.AppendChild(doc.ImportNode(security, True))
        Dim action = If(req.SelectSingleNode("//baAction")?.InnerText, "")
        If action = "GETSESSION" Then
            Script(doc, "dbScreen({account:" & Js(s.Account) & ",user:" & Js(If(req.SelectSingleNode("//security/@loginDisplay")?.Value, "")) & ",screen:""INIT""});")
        Else
            ' The fields sent come back in a script that names the event and each field with its value.
            Dim fields = req.SelectNodes("//field[@name]").Cast(Of XmlElement)().Select(Function(f) Js(f.GetAttribute("name")) & ":" & Js(f.GetAttribute("value"))).
                Concat(req.SelectNodes("//req/*").Cast(Of XmlNode)().Select(Function(n) Js(n.Name) & ":" & Js(n.InnerText)))
            Dim results = req.DocumentElement.ChildNodes.Cast(Of XmlNode)().Where(Function(n) Not {"security", "baAction", "req", "AJAX"}.Contains(n.Name))
            Script(doc, "dbReply({account:" & Js(s.Account) & ",session:" & s.Number & ",event:" & Js(If(req.SelectSingleNode("//eventSource")?.InnerText, "")) &
                   ",type:" & Js(If(req.SelectSingleNode("//eventType")?.InnerText, "")) & ",fields:{" & String.Join(",", fields) & "}" &
                   ",results:" & Js(String.Concat(results.Select(Function(n) n.OuterXml))) & "});")
            Dim directive = req.SelectSingleNode("//field[@name='directive']/@value")
            If directive IsNot Nothing Then
                Dim fragment = doc.CreateDocumentFragment()
                fragment.InnerXml = directive.Value
                doc.DocumentElement.AppendChild(fragment)
            End If
        End If
        Dim text = doc.OuterXml
        If text.Length <= BlockSize Then Return text
        Dim name = "BLK" & Guid.NewGuid().ToString("N").Substring(0, 20)
        Dim parts As New List(Of String)
        For i = 0 To text.Length - 1 Step BlockSize
            parts.Add(text.Substring(i, Math.Min(BlockSize, text.Length - i)))
        Next
        blocks(name) = parts
        Return name & "|" & parts.Count
    End Function

    ''' <summary>Part i (from 1) of a long reply; the last part frees the reply.</summary>
    Private Function GetBlock(ByVal request As String()) As String
        Dim parts As List(Of String) = Nothing
        If request.Length < 3 OrElse Not blocks.TryGetValue(request(1), parts) Then Return ""
        Dim i = CInt(Val(request(2)))
        If i >= parts.Count Then blocks.Remove(request(1))
        Return If(i >= 1 AndAlso i <= parts.Count, parts(i - 1), "")
    End Function

    Private Sub Script(ByVal doc As XmlDocument, ByVal js As String)
        doc.DocumentElement.AppendChild(doc.CreateElement("ajax")).AppendChild(doc.CreateCDataSection(js))
    End Sub

    Private Function Js(ByVal text As String) As String
        Return """" & text.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace("]]>", "]]\x3e") & """"
    End Function
End Module
