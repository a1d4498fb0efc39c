Option Strict Off
Imports System.Web
Imports System.Drawing

Partial Public Class dbCaptcha
    ''' <summary>
    ''' Drawing settings for the image (220 by 50 with margins of 10); GetCaptcha declares its own
    ''' local bitmap, which shadows this field.
    ''' </summary>
    Dim bmpCaptcha As Bitmap
    Dim iBMPHeight As Integer = 50
    Dim iBMPWidth As Integer = 220
    Dim sLeftMargin As Single = 10
    Dim sTopMargin As Single = 10
    Dim g As Graphics
    Dim sWord As String
    Dim sLetter As String
    Dim sfLetter As SizeF
    Dim rfLetter As RectangleF
    Dim sX1 As Single = 0
    Dim sY1 As Single = 0
    Dim sX2 As Single = 0
    Dim sY2 As Single = 0
    Dim sTemp As Single
    Dim iAngle As Integer
    Dim sOffset As Single

    ''' <summary>
    ''' The key from the query string goes through simpleDeshuffle, and the result is rendered as a
    ''' GIF. Under On Error Resume Next, a failing step is skipped and the remaining steps still
    ''' run.
    ''' </summary>
    Sub GetCaptcha(context As HttpContext)
        Dim font As System.Drawing.Font = New System.Drawing.Font("arial", 30, System.Drawing.FontStyle.Regular)
        Dim sKey As String = context.Request.QueryString("key")
        Dim oEnc As New encdec
        sKey = oEnc.simpleDeshuffle(sKey)
        Dim bmpCaptcha As Bitmap
        On Error Resume Next
        bmpCaptcha = GenerateCaptcha(sKey)
        context.Response.ContentType = "image/GIF"
        bmpCaptcha.Save(context.Response.OutputStream, System.Drawing.Imaging.ImageFormat.Gif)
        font.Dispose()
        bmpCaptcha.Dispose()
    End Sub

    ''' <summary>
    ''' Returns an integer from iMin to iMax inclusive. For example, 3 and 5 give Int(3 × Rnd + 3),
    ''' which is 3, 4 or 5. Randomize reseeds from the timer on each call.
    ''' </summary>
    Private Function RndInterval(ByVal iMin As Integer, ByVal iMax As Integer) As Integer
        Randomize()
        Return Int((iMax - iMin + 1) * Rnd() + iMin)
    End Function

End Class
