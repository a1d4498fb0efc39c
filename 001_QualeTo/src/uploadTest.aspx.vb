' On every load, creates a fresh GUID key and builds a setSessionVariableTemporary XML element
' whose text is URL-escaped, pipe-separated upload settings beginning with that key. The element
' is parsed and handed to setSessionVariableTemporary. That method stores the same value in a
' cookie named by the varName attribute and in the session under varKey.
Imports System.Net
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml

Public Class uploadTest
    Inherits System.Web.UI.Page
    Dim sys As dbSystem = New dbSystem
    Dim oSess As dbSession = New dbSession

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim varKey As String = sys.GetGUID()
        ' The tilde marks stand in for double quotes so the string literal needs no doubled
        ' quotes; the next line swaps them back. Escaping keeps the slash and pipes as plain XML
        ' text.
        Dim xSetUpload As String = "<setSessionVariableTemporary varKey=~" & varKey & "~ varName=~upload~>" & System.Uri.EscapeDataString(varKey & "|uploads/|.jpg.gif.pdf.doc.txt.png.mp3.mp4.zip|4|2000|false") & "</setSessionVariableTemporary>"
        xSetUpload = Replace(xSetUpload, "~", """")
        Dim xmldom As XmlDocument = New XmlDocument()
        xmldom.LoadXml(xSetUpload)
        setSessionVariableTemporary(xmldom)
    End Sub
    Private Sub setSessionVariableTemporary(xmldom As XmlDocument)
        ' A missing element or attribute here would raise a NullReferenceException, because the
        ' results are used without checks.
        Dim varName As String = xmldom.SelectSingleNode("//setSessionVariableTemporary").Attributes.GetNamedItem("varName").InnerText
        Dim varKey As String = xmldom.SelectSingleNode("//setSessionVariableTemporary").Attributes.GetNamedItem("varKey").InnerText
        Dim varValue As String = xmldom.SelectSingleNode("//setSessionVariableTemporary").InnerText
        Dim cookie As DBCookie = New DBCookie("")
        cookie.baCookieName = varName
        cookie.baCookieValue = varValue
        cookie.baCookieHttpOnly = "False"
        cookie.baCookieExpiresDays = "0"
        cookie.baCookieExpiresHours = "3"
        cookie.WriteCookie()
        ' The session entry is keyed by the per-load GUID, so each page load adds a new entry
        ' rather than replacing the old one.
        oSess.SetKey(varKey, varValue)
    End Sub


End Class
