Imports System.Net
Imports Newtonsoft.Json
Imports System.Text
Imports System.Collections.Specialized

''' <summary>
''' Callback page that the provider redirects to after the user signs in.
''' </summary>
Public Class dbloginreturn
    Inherits System.Web.UI.Page

    Dim oConfig As New dbConfig
    Dim oLogs As New dbLogs
    Dim oSess As New dbSession
    Dim oUtils As New dbUtils

    Dim user_email As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        '' Authenticate user with social provider (google, facebook)
        '' If successful, redirect from here with a key to the user's email in the session.
        '' Else, return without redirecting

        Dim myState As String = Request.QueryString("state")
        ' The state is a two-character provider tag followed by the GUID from dblogin, e.g. "go" &
        ' 32 hex characters.
        Dim mySource As String = Mid(myState, 3)          ' this is everything after the first two characters
        Dim mySource2 As String = oSess.GetKey("loginstate_" & mySource)

        ' Only a state that dblogin stored in this session passes. Otherwise the page returns
        ' without redirecting.
        If mySource <> mySource2 Then Return
        ' The key is removed before the code exchange, so each state value works only once.
        oSess.DeleteKey("loginstate_" & mySource)

        Try

            ' For any tag other than "go" or "fb", user_email stays empty and the length check
            ' below stops the redirect.
            If Left(myState, 2) = "go" Then processGoogle()

            If Left(myState, 2) = "fb" Then processFacebook()

        Catch ex As Exception
            '' If we get to catch we return without redirecting
            Return
        End Try

        '' If we get to here then authentication was sucessful and email is in user_email
        If Len(user_email) < 3 Then Return            '' hard to imagine a smaller email address

        ' InStr returns 0 when there is no "@".
        If InStr(user_email, "@") < 1 Then Return     '' need to test that the address contains an "@"

        '' Register user_email in session for retrieval by calmezo redirect from here.
        Dim secKey As String = oUtils.GetGUID()
        ' Only this fresh GUID travels in the URL. The email itself stays in the session.
        oSess.SetKey(secKey, user_email)

        ' Placed outside the Try, so the abort that Response.Redirect raises to end the response
        ' is not swallowed as a failure.
        Response.Redirect("calmezo.aspx?dbssoqs=" & secKey)


    End Sub

    Protected Function processGoogle()
        ' Go to Google to get the user email and store it in user_email.

        '' Step 1: load Google specific keys from web.config
        oConfig.selectPath = "//keySpec[@name='DBgoogleOAUTH2']"
        Dim client_id As String = oConfig.GetValue("oauth2Key", False)
        Dim client_secret As String = oConfig.GetValue("oauth2Pass", False)
        ' This must be the same URL dblogin sent in the authorization request, or the provider
        ' rejects the code exchange.
        Dim retURL As String = oUtils.getPageUrl("dbloginreturn.aspx")

        ' Now extract code from querystring
        ' and post to site
        Using wb As New WebClient
            ' Step 2: Provide our API credentials to receive
            ' a token and a token secret key
            Dim qs As New NameValueCollection
            qs.Add("code", Request.QueryString("code"))
            qs.Add("client_id", client_id)
            qs.Add("client_secret", client_secret)
            qs.Add("redirect_uri", retURL)
            qs.Add("grant_type", "authorization_code")
            ' A non-success HTTP status throws WebException, which Page_Load catches, so no
            ' redirect follows.
            Dim response As Byte() = wb.UploadValues(
                        "https://accounts.google.com/o/oauth2/token",
                        "POST",
                        qs)
            Dim tokenInfo As String = Encoding.UTF8.GetString(response)
            Dim tokenInfoDict =
                JsonConvert.DeserializeObject(Of Dictionary(Of String, String)) _
                        (tokenInfo)
            ' Step 3 : Access token is received in the below line
            Dim accessToken As String = tokenInfoDict("access_token")
            ' Step 4 : Completing the OAuth process by making call to get
            '  user's profile information as shown below
            Dim userProfileInfo As String = wb.DownloadString(
                    "https://www.googleapis.com/oauth2/v1/userinfo?access_token=" &
                    accessToken)
            Dim userProfileDict =
                JsonConvert.DeserializeObject _
                    (Of Dictionary(Of String, String))(userProfileInfo)

            ' If the profile has no "email" key, KeyNotFoundException is thrown and caught in
            ' Page_Load.
            user_email = userProfileDict("email")

        End Using

        ' The return value is not used. The result is passed back through user_email.
        Return ""
    End Function

    Public Function processFacebook()
        ' Go to facebook to get the user email and store it in user_email.

        '' Step 1: load Facebook specific keys from web.config
        oConfig.selectPath = "//keySpec[@name='DBfacebookOAUTH2']"
        Dim client_id As String = oConfig.GetValue("oauth2Key", False)
        Dim client_secret As String = oConfig.GetValue("oauth2Pass", False)
        Dim retURL As String = oUtils.getPageUrl("dbloginreturn.aspx")

        ' Now extract code from querystring
        ' and post to site
        Using wb As New WebClient
            ' Step 2: Provide our API credentials to receive
            ' a token and a token secret key
            Dim qs As New NameValueCollection
            qs.Add("code", Request.QueryString("code"))
            qs.Add("client_id", client_id)
            qs.Add("client_secret", client_secret)
            qs.Add("redirect_uri", retURL)
            qs.Add("grant_type", "authorization_code")
            ' The API version in this URL matches the dialog URL in dblogin.
            Dim response As Byte() = wb.UploadValues(
                        "https://graph.facebook.com/v2.11/oauth/access_token",
                        "POST",
                        qs)
            Dim tokenInfo As String = Encoding.UTF8.GetString(response)
            Dim tokenInfoDict =
                JsonConvert.DeserializeObject(Of Dictionary(Of String, String)) _
                        (tokenInfo)
            ' Step 3 : Access token is received in the below line
            Dim accessToken As String = tokenInfoDict("access_token")
            ' Step 4 : Completing the OAuth process by making call to get
            '  user's profile information as shown below
            Dim userProfileInfo As String = wb.DownloadString(
                    "https://graph.facebook.com/me?fields=id,name,email&access_token=" & accessToken)

            ' the three data elements we've asked for are id, name and email

            Dim userProfileDict =
                JsonConvert.DeserializeObject _
                    (Of Dictionary(Of String, String))(userProfileInfo)

            ' A missing "email" key throws here, for example when the user declined the email
            ' scope.
            user_email = userProfileDict("email")

        End Using
        Return ""
    End Function
End Class
