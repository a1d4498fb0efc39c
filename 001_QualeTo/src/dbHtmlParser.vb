' Collects upload rules for a page's file inputs and stores them, AES-encrypted, in an HttpOnly
' cookie named after the page. GenerateXML first reads type=file inputs from the HTML with
' HtmlAgilityPack. It then scans the same HTML for rdSetAttribute calls that override allowedExt,
' allowedSize, allowedCount or targetFolder. Both passes merge into one fileControls document
' through AddOrUpdateNode, keyed by control id, and WriteUploadCookie needs a live HttpContext to
' send the result.
Imports System.Text.RegularExpressions
Imports System.Web
Imports HtmlAgilityPack
Imports System.Xml.Linq
Imports System.Linq
Imports System.Linq.Enumerable

Public Class dbHtmlParser

    Public Sub New()

    End Sub

    Public Sub GenerateXML(pageName As String, fullHTML As String)
        ' The cookie name is the page name with a dbx prefix, so "upload" becomes "dbxupload".
        pageName = "dbx" + pageName
        '1st pass - find all the existing file upload controls
        Dim xmlDoc As New XDocument(New XElement("fileControls"))
        Try
            Dim doc As New HtmlDocument()
            doc.LoadHtml(fullHTML)
            ' SelectNodes gives Nothing when no input matches, which throws in For Each; the empty
            ' catch then leaves the first pass with no entries, as it does for any parse error,
            ' and the second pass still runs.
            For Each node As HtmlNode In doc.DocumentNode.SelectNodes("//input[@type='file']")
                Dim id As String = node.GetAttributeValue("id", "") '' Unique ID
                Dim allowedext As String = node.GetAttributeValue("allowedext", "") '' txt, doc etc
                Dim allowedsize As String = node.GetAttributeValue("allowedsize", "")   ''24000000
                Dim allowedcount As String = node.GetAttributeValue("allowedcount", "")
                Dim targetFolder As String = node.GetAttributeValue("targetFolder", "")
                ' Format 1 marks values taken from the markup alone.
                AddOrUpdateNode(xmlDoc, pageName, id, allowedext, allowedsize, allowedcount, targetFolder, 1)
            Next

        Catch ex As Exception
        End Try
        '2nd pass - process user generated settings
        Dim matchList As MatchCollection = Regex.Matches(fullHTML, "rdSetAttribute\(""([^""]+)"",""element"",""(allowedExt|allowedSize|allowedCount|targetFolder)"",""([^""]+)"",0\)")
        ' Worked case: <input type="file" id="f1" allowedext="pdf"> plus
        ' rdSetAttribute("f1","element","allowedSize","5000",0) leaves one fileControl with format
        ' 2, allowedext pdf and allowedsize 5000.
        For Each m As Match In matchList
            Dim id As String = m.Groups(1).Value
            Dim fieldName As String = m.Groups(2).Value
            Dim value As String = m.Groups(3).Value
            Select Case fieldName
                Case "allowedExt"
                    ' Format 2 marks controls that at least one script setting touched; an id with
                    ' no matching input creates a new entry holding only that value.
                    AddOrUpdateNode(xmlDoc, pageName, id, value, "", "", "", 2)
                Case "allowedSize"
                    AddOrUpdateNode(xmlDoc, pageName, id, "", value, "", "", 2)
                Case "allowedCount"
                    AddOrUpdateNode(xmlDoc, pageName, id, "", "", value, "", 2)
                Case "targetFolder"
                    AddOrUpdateNode(xmlDoc, pageName, id, "", "", "", value, 2)
            End Select
        Next

        Dim x As String = xmlDoc.ToString()
        WriteUploadCookie(pageName, x)
    End Sub

    Private Sub AddOrUpdateNode(xmlDoc As XDocument, pageName As String, id As String, allowedext As String, allowedsize As String, allowedcount As String, targetFolder As String, format As Integer)
        'add if not exists
        Dim fileControl = xmlDoc.Root.Elements("fileControl").FirstOrDefault(Function(x) x.Element("id").Value = id)
        If fileControl Is Nothing Then
            ' targetFolder starts as CDATA; a later update sets Value, which replaces it with a
            ' plain text node holding the same string.
            fileControl = New XElement("fileControl", New XAttribute("page", pageName), New XAttribute("format", format), New XElement("id", id), New XElement("allowedext", allowedext), New XElement("allowedsize", allowedsize), New XElement("allowedcount", allowedcount), New XElement("targetFolder", New XCData(targetFolder)))
            xmlDoc.Root.Add(fileControl)
        Else
            'update
            fileControl.Attribute("format").Value = format.ToString()
            If Not String.IsNullOrEmpty(allowedext) Then fileControl.Element("allowedext").Value = allowedext
            If Not String.IsNullOrEmpty(allowedsize) Then fileControl.Element("allowedsize").Value = allowedsize
            If Not String.IsNullOrEmpty(allowedcount) Then fileControl.Element("allowedcount").Value = allowedcount
            If Not String.IsNullOrEmpty(targetFolder) Then fileControl.Element("targetFolder").Value = targetFolder
        End If
    End Sub

    Private Sub WriteUploadCookie(pageName As String, inxml As String)
        Dim DBCookie As DBCookie
        DBCookie = New DBCookie("")
        Dim encdec As encdec = New encdec()
        ' Drops any cookie already queued on this response under the same name before the new one
        ' is written.
        HttpContext.Current.Response.Cookies.Remove(pageName) '' Clear old upload cookie
        DBCookie.baCookieName = pageName
        DBCookie.baCookieHttpOnly = "TRUE"
        DBCookie.baCookieExpiresDays = "0"
        DBCookie.baCookieExpiresHours = "0"
        DBCookie.baCookieExpiresMinutes = 30
        ' Whatever reads this cookie must decrypt it with the same key, db.config's uploadCookieKey.
        Dim encCookie As String = encdec.AES_Encrypt(inxml, (New dbConfig).Setup("uploadCookieKey"))
        DBCookie.baCookieValue = encCookie
        DBCookie.WriteCookie()
    End Sub

End Class
