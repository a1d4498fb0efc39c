Partial Public Class codeEditor
    Inherits System.Web.UI.Page
    Dim oSetup As New dbConfig
    Dim oScrambler As New dbScrambler
    Public usr As String = ""
    Public acc As String = ""
    Public fil As String = ""
    Public rec As String = ""
    Public linenum As Long = 1

    ''' <summary>
    ''' The dbparams value is unscrambled into a query string whose usr, acc, fil, rec and lin
    ''' entries fill the public fields. Each backslash is doubled, so a\b becomes a\\b. Without
    ''' dbparams, the fields keep "" and 1.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Len(Request.QueryString("dbparams")) > 0 Then
            Dim sParams As String = Request.QueryString("dbparams")
            Dim oResult = oScrambler.Unscramble(sParams)
            Dim oparams As System.Collections.Specialized.NameValueCollection =
            System.Web.HttpUtility.ParseQueryString(oResult)
            usr = Replace(oparams("usr"), "\", "\\")
            acc = Replace(oparams("acc"), "\", "\\")
            fil = Replace(oparams("fil"), "\", "\\")
            rec = Replace(oparams("rec"), "\", "\\")
            linenum = Replace(oparams("lin"), "\", "\\")
        End If
    End Sub

    ''' <summary>
    ''' Builds the current URL with the editor path swapped for calmezo.aspx, then adds editor=yes
    ''' after "&amp;" or "?" depending on whether a query string is already there.
    ''' </summary>
    Public Function getFrameUrl() As String
        ' Replace is case-sensitive, but GetCurrentURL lowercases the whole URL, including the
        ' query string, so the lowercase pattern matches.
        Dim surl As String = Replace(GetCurrentURL(), "codeeditor/codeeditor.aspx", "calmezo.aspx")
        If InStr(surl, "?") > 0 Then
            getFrameUrl = surl & "&editor=yes"
        Else
            getFrameUrl = surl & "?editor=yes"
        End If
    End Function
    Private Function GetCurrentURL() As String
        ' Forwarded protocol and port headers take priority over the server's own HTTPS flag and
        ' port. The port is left out when it is the default for the scheme: https on 443 gives no
        ' port, while http on 8080 gives ":8080".
        Dim sProtocol As String = LCase(Context.Request.ServerVariables("HTTP_X_FORWARDED_PROTO"))
        If Len(sProtocol) = 0 Then
            If LCase(Context.Request.ServerVariables("HTTPS")) = "on" Then
                sProtocol = "https"
            Else
                sProtocol = "http"
            End If
        End If
        Dim sHostname As String = LCase(System.Web.HttpContext.Current.Request.Url.Host)
        Dim sPort = Context.Request.ServerVariables("HTTP_X_FORWARDED_PORT")
        If Len(sPort) = 0 Then
            sPort = Context.Request.ServerVariables("SERVER_PORT")
        End If
        Dim sPortBit As String = ""
        If sProtocol = "http" And sPort <> "80" Then
            sPortBit = ":" & sPort
        ElseIf sProtocol = "https" And sPort <> "443" Then
            sPortBit = ":" & sPort
        Else
            sPortBit = ""
        End If
        Dim sPath As String = Context.Request.ServerVariables("URL")
        Dim sQs As String = Request.QueryString.ToString
        If Len(sQs) > 0 Then
            sQs = "?" & sQs
        End If
        GetCurrentURL = LCase(sProtocol & "://" & sHostname & sPortBit & sPath & sQs)
    End Function

    ''' <summary>
    ''' Reads the key from the //setup section each time it is called.
    ''' </summary>
    Public Function setup(ByVal sKey As String) As String
        oSetup.selectPath = "//setup"
        setup = oSetup.GetValue(sKey, False)
    End Function

End Class
