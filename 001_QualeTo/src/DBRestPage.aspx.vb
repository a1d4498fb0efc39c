' Builds a rest request describing a POST to a target URL, with base64 test data, a file path, two
' headers and login details, and hands it to DBRest.GetRest. It then base64-decodes the text of
' the reply's response element and writes the whole reply to the page as HTML-escaped text, one
' tag per line. The query-string value mode = 1 picks an external echo service as the target. Any
' other value picks dbresthandler.ashx in the same folder as this page.
Imports System
Imports System.IO.Compression
Imports System.Text
Public Class DBRestPage
	Inherits System.Web.UI.Page

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		Dim stMode As String
		Dim targetUrl As Object = Nothing
		stMode = Request.QueryString.Item("mode")

		If stMode = 1 Then
			targetUrl = "http://httpbin.org/post"
		Else
			targetUrl = Request.Url.ToString.Substring(0, Request.Url.ToString.LastIndexOf("/")) + "/dbresthandler.ashx"
		End If


		Dim restXML, restResponse As String
		' The target URL sits in CDATA, so an "&" in it needs no escaping; the data element
		' carries the base64 form of the test text.
		restXML = "<rest txid=""ABCDE01234567891234"" debug= ""false"" timeoutsec=""5""><targeturl><![CDATA[" & targetUrl & "]]></targeturl><targetmethod>POST</targetmethod><data>" & convertTobase64("DBRest Testing...") & "</data><filepath><![CDATA[uploads/8PKA_biometrikfoto.pdf]]></filepath><header><![CDATA[content-type:text/xml]]></header><header><![CDATA[cache-control:no-cache]]></header><login><![CDATA[sampleuser]]></login><password><![CDATA[YOUR_PASSWORD]]></password></rest>"
		Dim oDBRest As New DBRest
		restResponse = oDBRest.GetRest(restXML)
        Response.Headers.Add("content-type", "xml/text;charset=UTF-8")
        Dim oXML As New Xml.XmlDocument
		oXML.LoadXml(restResponse)
		Dim stData As String
		' The response element's text is taken as base64. A missing element or non-base64 text
		' throws here or in convertFromBase64, and nothing catches it.
		stData = oXML.SelectSingleNode("//response").InnerText
		stData = convertFromBase64(stData)
		oXML.SelectSingleNode("//response").InnerText = stData
		' OuterXml escapes the decoded text, so xmlEntities turns the entities back into
		' characters and markup inside the reply shows as markup.
		restResponse = xmlEntities(oXML.OuterXml)
		restResponse = restResponse.Replace("><", Chr(62) + Environment.NewLine + Chr(60))
		' The text is escaped again so the browser shows it literally inside the pre block.
		Response.Write("<pre>" & htmlEntities(restResponse) & "</pre>")
	End Sub
	Private Function htmlEntities(str)
		Return str.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&quot;")
	End Function
	Private Function xmlEntities(str)
		Return str.Replace("&amp;", "&").Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", "'")
	End Function

	Private Function convertFromBase64(str As String)
		Dim stData As Byte() = Convert.FromBase64String(str)
		Dim stDecoded As String = System.Text.Encoding.UTF8.GetString(stData)
		Return stDecoded
	End Function

	Private Function convertTobase64(s As String)
		Dim bData As Byte() = System.Text.Encoding.UTF8.GetBytes(s)
		Dim stEncoded As String = System.Convert.ToBase64String(bData)
		Return stEncoded
	End Function

End Class
