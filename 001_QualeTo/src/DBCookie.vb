Imports System.Web
Imports System.Web.HttpContext
Imports System.Xml

''' <summary>
''' Holds one cookie's settings as strings. The constructor or BuildFromXML fills them, and
''' WriteCookie turns them into an HttpCookie on the current response.
''' </summary>
Public Class DBCookie


    Public baCookieName As String = ""
    Public baCookieValue As String = ""
    ''' <summary>
    ''' Kept as text and converted to Boolean when WriteCookie assigns it, so it must read as a
    ''' Boolean such as "TRUE" or "FALSE".
    ''' </summary>
    Public baCookieHttpOnly As String = ""
    ''' <summary>
    ''' The three expiry offsets go through CLng in WriteCookie, so each must hold whole-number
    ''' text; negative values give a past date.
    ''' </summary>
    Public baCookieExpiresDays As String = ""
    Public baCookieExpiresHours As String = ""
    Public baCookieExpiresMinutes As String = ""
    Public baCookieDomain As String = ""
    Public baCookiePath As String = ""

    ''' <summary>
    ''' The default is a cookie that is not HttpOnly and lasts seven days; domain and path stay
    ''' empty so WriteCookie falls back to the setup section.
    ''' </summary>
    Public Sub New(Optional ByVal sCookieName As String = "")

        baCookieName = sCookieName

        baCookieHttpOnly = "FALSE"
        baCookieExpiresDays = "7"
        baCookieExpiresHours = "0"
        baCookieExpiresMinutes = "0"


    End Sub

    ''' <summary>
    ''' Each value comes from the first element of that name anywhere in the document, taking its
    ''' first child's text (a text or CDATA node). A missing element keeps the current value.
    ''' </summary>
    Public Sub BuildFromXML(ByVal xmldom As XmlDocument)

        If Not IsNothing(xmldom.SelectSingleNode("//baCookieName")) Then
            baCookieName = xmldom.SelectSingleNode("//baCookieName").FirstChild.InnerText
        End If

        If Not IsNothing(xmldom.SelectSingleNode("//baCookieValue")) Then
            baCookieValue = xmldom.SelectSingleNode("//baCookieValue").FirstChild.InnerText
        End If

        If Not IsNothing(xmldom.SelectSingleNode("//baCookieHttpOnly")) Then
            baCookieHttpOnly = xmldom.SelectSingleNode("//baCookieHttpOnly").FirstChild.InnerText
        End If

        If Not IsNothing(xmldom.SelectSingleNode("//baCookieExpiresDays")) Then
            baCookieExpiresDays = xmldom.SelectSingleNode("//baCookieExpiresDays").FirstChild.InnerText
        End If

        If Not IsNothing(xmldom.SelectSingleNode("//baCookieExpiresHours")) Then
            baCookieExpiresHours = xmldom.SelectSingleNode("//baCookieExpiresHours").FirstChild.InnerText
        End If

        If Not IsNothing(xmldom.SelectSingleNode("//baCookieExpiresMinutes")) Then
            baCookieExpiresMinutes = xmldom.SelectSingleNode("//baCookieExpiresMinutes").FirstChild.InnerText
        End If


        If Not IsNothing(xmldom.SelectSingleNode("//baCookieDomain")) Then
            baCookieDomain = xmldom.SelectSingleNode("//baCookieDomain").FirstChild.InnerText
        End If

        If Not IsNothing(xmldom.SelectSingleNode("//baCookiePath")) Then
            baCookiePath = xmldom.SelectSingleNode("//baCookiePath").FirstChild.InnerText
        End If

    End Sub

    Public Sub WriteCookie()
        Dim myCookie As New HttpCookie(baCookieName)

        Dim dCookieDomain As String
        Dim dCookiePath As String

        Dim dCookieExpiresDate As Date
        Dim dConfig As New dbConfig
        dCookiePath = ""
        dCookieDomain = ""

        ' Setup throws when the node is missing and no default is given, so any failure here
        ' leaves the value empty.
        Try
            dCookiePath = dConfig.Setup("cookiePath")
        Catch ex As Exception
            dCookiePath = ""
        End Try

        Try
            dCookieDomain = dConfig.Setup("cookieDomain")
        Catch ex As Exception
            dCookieDomain = ""
        End Try

        myCookie.HttpOnly = baCookieHttpOnly
        myCookie.Value = baCookieValue

        ' Example: days "7", hours "0" and minutes "0" expire seven days from now. DeleteCookie's
        ' "-20" puts the date twenty days in the past, so the browser drops the cookie.
        dCookieExpiresDate = Date.Now.AddDays(CLng(baCookieExpiresDays))
        dCookieExpiresDate = dCookieExpiresDate.AddHours(CLng(baCookieExpiresHours))
        dCookieExpiresDate = dCookieExpiresDate.AddMinutes(CLng(baCookieExpiresMinutes))
        myCookie.Expires = dCookieExpiresDate

        ' This object's own domain wins; the setup domain applies only when the own domain is
        ' empty, and with both empty Domain is left unset.
        If Len(baCookieDomain) > 0 Then
            myCookie.Domain = baCookieDomain
        ElseIf Len(dCookieDomain) > 0 Then
            myCookie.Domain = dCookieDomain
        End If

        ' "auto" means the application's virtual path in lower case. A setup path is applied only
        ' when it is "auto"; any other setup value is ignored.
        If Len(baCookiePath) > 0 Then
            If baCookiePath = "auto" Then
                myCookie.Path = Current.Request.ApplicationPath.ToLower
            Else
                myCookie.Path = baCookiePath
            End If
        Else
            If dCookiePath = "auto" Then
                myCookie.Path = Current.Request.ApplicationPath.ToLower
            End If
        End If

        ' The cookie is marked Secure when the request scheme is https or a forwarding proxy
        ' reports https in x-forwarded-proto.
        Dim reqScheme = LCase(Current.Request.Url.Scheme)
        Dim httpsProto = LCase(Current.Request.Headers("x-forwarded-proto"))


        If reqScheme = "https" Or httpsProto = "https" Then
            myCookie.Secure = True
        End If

        Current.Response.Cookies.Add(myCookie)

    End Sub

    ''' <summary>
    ''' A supplied name replaces the stored one for later calls. A missing cookie or any exception
    ''' yields an empty string.
    ''' </summary>
    Public Function ReadCookie(Optional ByVal sCookieName As String = "") As String

        If Len(sCookieName) > 0 Then baCookieName = sCookieName

        Try
            If Not IsNothing(Current.Request.Cookies(baCookieName)) Then
                ReadCookie = Current.Request.Cookies(baCookieName).Value.ToString
            Else
                ReadCookie = ""
            End If
        Catch ex As Exception
            ReadCookie = ""
        End Try

    End Function

    ''' <summary>
    ''' This also overwrites the stored day count, so a later WriteCookie on this object writes an
    ''' expired cookie too.
    ''' </summary>
    Public Sub DeleteCookie()
        baCookieExpiresDays = "-20"
        Call WriteCookie()
    End Sub

    Public Sub DeleteAllCookies()
        Dim allCookies As String() = Current.Request.Cookies.AllKeys
        Dim cookie As String

        ' Each is expired with the path and domain that WriteCookie gives it.
        For Each cookie In allCookies
            ' Only the name changes for each cookie, so every cookie is rewritten with this
            ' object's current value and offsets.
            baCookieName = cookie
            DeleteCookie()
        Next
    End Sub

End Class
