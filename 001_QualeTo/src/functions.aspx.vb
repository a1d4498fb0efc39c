Option Strict On

Imports System.Drawing.Imaging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Amazon
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports HiQPdf
Imports HtmlAgilityPack

''' <summary>
''' Page whose load handler is empty, so the code-behind adds no output or state of its own during
''' load.
''' </summary>
Public Class reload
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class

''' <summary>
''' Same as the page above: an empty load handler, so nothing is written or set here when the page
''' loads.
''' </summary>
Public Class _return
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
