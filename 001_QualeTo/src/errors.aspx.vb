Imports System.Web
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO

Public Class httperror
    Inherits System.Web.UI.Page

    Protected WithEvents logo As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents disp As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents website As System.Web.UI.HtmlControls.HtmlGenericControl
    Private oLog As New QualeTo.dbLogs
    Private oSystem As New dbSystem

    ''' <summary>
    ''' Works out what the pending server error should show: a bare 404 for a missing page, or else
    ''' the error's message with a logged reference number and a retry link taken from the query
    ''' string.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load



        ' urlNot404 is set True when the request is to be answered with a bare 404, as its uses
        ' below show.
        Dim logFailure As Boolean = False
        Dim urlNot404 As Boolean = False
        Dim sMessage As String = "An error occured."
        Dim sdetail As String = ""
        Try
            Dim oSystem As New dbSystem
            ' With no error pending, as when this page is opened directly, GetLastError is Nothing
            ' and this line throws. The catch then sets logFailure, and only then, if no 404 was
            ' already found, is the 404 decided by whether the requested file exists.
            Dim sFULLError As String = Context.Server.GetLastError.GetBaseException.ToString

            If TypeOf Context.Server.GetLastError Is HttpException Then
                Dim sServerError As HttpException = CType(Context.Server.GetLastError, HttpException)

                ' A 404 gets a bare status. Any other HttpException shows its own message, and
                ' other exception types keep the generic text.
                If sServerError.GetHttpCode = 404 Then
                    urlNot404 = True
                Else
                    sMessage = Context.Server.GetLastError.Message
                End If
            End If

            ' The login message is shown as it is, with nothing logged and no number.
            If InStr(sMessage, "Unauthorised. Please login") > 0 Then
                sdetail = ""
            Else
                '=========== START LOG ALL OTHER ERRORS ============
                sdetail = "Please report this number to your system administrator:" & oSystem.logErr(sFULLError, "Page_Load", "C:\QualeTo\QualeTo\httperror.aspx.vb", 35, "")
                '=========== END LOG ALL OTHER ERRORS ============
            End If

        Catch exc As Exception
            '------------------------------------------------------------
            ' no error if this failed !!
            '------------------------------------------------------------
            logFailure = True
        End Try
        Dim oIntrusion As New dbIntrusionDetector

        Dim sPath As String = oIntrusion.getUrl
        If urlNot404 = False And logFailure = True Then urlNot404 = checkIf404(sPath)


        Try : oIntrusion.logIntrusion() : Catch ex As Exception : End Try
        If urlNot404 = True Then
            ' Response.End stops the page here, so a 404 never reaches the message and link below.
            Response.Clear()
            Response.StatusCode = 404
            Response.End()
        End If
        ' The back end hands over the error's number and, in base64, the URL to try again.
        If Len(Request.QueryString("dbqsfval")) > 0 Then sdetail = "Please report this number to your system administrator:" & Server.HtmlEncode(Request.QueryString("dbqsfval"))
        Dim sRetryUrl As String = Request.ApplicationPath
        ' A '+' in the base64 arrives as a space once the query string is decoded, so spaces are
        ' turned back before decoding. The URL is HTML-encoded because it goes inside the href
        ' attribute below.
        If Len(Request.QueryString("dbqsuval")) > 0 Then sRetryUrl = Server.HtmlEncode(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Replace(Request.QueryString("dbqsuval"), " ", "+"))))
        disp.InnerHtml = Server.HtmlEncode(sMessage) & "<br />" & sdetail
        website.InnerHtml = "Please click <a href='" & sRetryUrl & "'>here</a> to try again."

    End Sub
    ''' <summary>
    ''' True, meaning answer with 404, when the path maps to no file on disk. MapPath throwing, for
    ''' example for a path outside the application, gives False, so the error page is shown instead.
    ''' </summary>
    Private Function checkIf404(ByVal myOriginalUrl) As Boolean
        Try
            If System.IO.File.Exists(Server.MapPath(myOriginalUrl)) = False Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
End Class
