Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports ASPNET = System.Web.UI.WebControls

''' <summary>
''' Loads the editor content for the query-string key from a one-time dbSession entry and exposes it
''' through public fields for the page markup.
''' </summary>
Public Class htmlEditor
    Inherits System.Web.UI.Page


    Public ckKey As String = ""
    Public htmlContent As String = ""
    Public printButton As String = "true"
    Public htmlReadOnly As String = "false"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ckKey = Request.QueryString("ckKey")

        Dim dbs As New dbSession
        Dim xdoc As New XmlDocument
        xdoc.LoadXml(dbs.GetKey(ckKey))
        ' The entry is deleted right after reading, so a ckKey works only once.
        dbs.DeleteKey(ckKey)
        ' htmlContent must have a first child node. The text is escaped so it can sit inside a
        ' JavaScript string literal.
        htmlContent = HttpUtility.JavaScriptStringEncode(xdoc.SelectSingleNode("//htmlContent").ChildNodes(0).InnerText)
        printButton = xdoc.SelectSingleNode("//printButton").InnerText
        htmlReadOnly = xdoc.SelectSingleNode("//htmlReadOnly").InnerText
    End Sub



End Class
