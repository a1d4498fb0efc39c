''' <summary>
''' Login page that reads branding settings for the markup and, when requested, starts an OAuth2
''' sign-in with Google or Facebook. Each load creates a random state value and stores it in session
''' under a loginstate_ key. The provider sends the state back to dbloginreturn.aspx, which drops
''' the two-letter provider prefix and compares the rest with that session entry. The state and
''' return URL are set before the provider branch because authGoogle and authFacebook read them from
''' fields.
''' </summary>
Public Class dblogin
    Inherits System.Web.UI.Page

    Dim oConfig As New dbConfig
    Dim oLogs As New dbLogs
    Dim oSess As New dbSession
    Dim oUtils As New dbUtils

    Public msg As String = ""

    '' Custom Logo Variable settings
    Public termsLink As String = ""
    Public privacyLink As String = ""
    Public companyCopyright As String = ""
    Public logoImageName As String = "dblogo.jpg"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        logoImageName = oConfig.Setup("logoImageName", "")

        '' Set variables used in ASPX/Masterpage for customised branding
        Dim custPrivacy = oConfig.Setup("privacyPolicy", "")
        Dim custTerms = oConfig.Setup("terms", "")
        Dim compName = oConfig.Setup("companyName", "")

        If Len(custPrivacy) > 0 Then privacyLink = "<a class='mutedLink' href='" & custPrivacy & "'>Privacy Policy</a>"
        If Len(custTerms) > 0 Then termsLink = "<a class='mutedLink' href='" & custTerms & "'>Terms and Conditions</a>"
        ' The year is read from the clock on each load.
        If Len(compName) > 0 Then companyCopyright = "<span class='mutedText'>@" & DatePart(DateInterval.Year, DateAndTime.Now()) & " " & compName & "</span>"

        '' Set the state for the query to make sure the returns are genuine
        myreturl = Server.UrlEncode(oUtils.getPageUrl("dbloginreturn.aspx"))
        ' The same GUID is used as both the session key suffix and the stored value, so the return
        ' page checks it by lookup and equality.
        myloginstate = oLogs.GetGUID
        oSess.SetKey("loginstate_" & myloginstate, myloginstate)

        Dim sso As String = Request.QueryString("authclient")
        Dim qsmsg As String = Request.QueryString("msg")

        ' Any other authclient value, or none, falls through and renders the page.
        If sso = "google" Then
            authGoogle()
            Return
        End If

        If sso = "facebook" Then
            authFacebook()
            Return
        End If

        ' if URL has msg= then we should display a message
        If Len(qsmsg) > 0 Then
            ' The msg value itself is never displayed; any non-empty value produces this fixed
            ' text.
            msg = "We're unable to process your login at this time.  Please try again in few minutes or contact web site administration."
        End If




    End Sub

#Region "OAUTH2 authentication functions"
    Dim myloginstate As String
    Dim myreturl As String = ""

    Private Sub authGoogle()

        oConfig.selectPath = "//keySpec[@name='DBgoogleOAUTH2']"
        Dim client_id As String = oConfig.GetValue("oauth2Key", False)
        Dim client_secret As String = oConfig.GetValue("oauth2Pass", False)

        Dim url = "https://accounts.google.com/o/oauth2/auth"
        url &= "?scope=email"
        ' "go" marks Google; dbloginreturn strips these two characters to recover the state.
        url &= "&state=go" & myloginstate
        ' Already URL-encoded in Page_Load, so it is appended as is.
        url &= "&redirect_uri=" & myreturl
        url &= "&client_id=" & client_id
        url &= "&response_type=code"
        url &= "&approval_prompt=auto"
        url &= "&access_type=online"
        Response.Redirect(url)

    End Sub

    Private Sub authFacebook()

        oConfig.selectPath = "//keySpec[@name='DBfacebookOAUTH2']"
        Dim client_id As String = oConfig.GetValue("oauth2Key", False)
        Dim client_secret As String = oConfig.GetValue("oauth2Pass", False)

        Dim url = "https://www.facebook.com/v2.11/dialog/oauth"
        url &= "?scope=email"
        ' "fb" marks Facebook, read by the return page the same way.
        url &= "&state=fb" & myloginstate
        url &= "&redirect_uri=" & myreturl
        url &= "&client_id=" & client_id
        Response.Redirect(url)
    End Sub

    Private Sub authTwitter()

    End Sub

    Private Sub authMicrosoft()

    End Sub
#End Region

End Class
