Option Strict Off
Imports System.Drawing

Partial Public Class dbCaptcha

    ''' <summary>Draws the word on a 220×50 picture, each letter turned by its own random angle, over a few noise lines.</summary>
    Private Function GenerateCaptcha(ByVal sKey As String) As Bitmap
        sWord = sKey
        bmpCaptcha = New Bitmap(iBMPWidth, iBMPHeight)
        g = Graphics.FromImage(bmpCaptcha)
        g.Clear(Color.White)
        ' The four noise lines are drawn before the letters, so the letters sit on top of them.
        For i As Integer = 1 To 4
            sX1 = RndInterval(0, iBMPWidth) : sY1 = RndInterval(0, iBMPHeight)
            sX2 = RndInterval(0, iBMPWidth) : sY2 = RndInterval(0, iBMPHeight)
            g.DrawLine(Pens.Silver, sX1, sY1, sX2, sY2)
        Next
        Dim font As New Font("arial", 22, FontStyle.Bold)
        ' sOffset is where the next letter's box starts. It grows by each measured width, so the
        ' letters sit side by side.
        sOffset = sLeftMargin
        For i As Integer = 1 To Len(sWord)
            sLetter = Mid(sWord, i, 1)
            sfLetter = g.MeasureString(sLetter, font)
            iAngle = RndInterval(-25, 25)
            ' Moving the origin to the letter's centre makes the rotation turn it about that
            ' centre. Without ResetTransform, the next letter's translation would stack on this
            ' one.
            g.TranslateTransform(sOffset + sfLetter.Width / 2, sTopMargin + sfLetter.Height / 2)
            g.RotateTransform(iAngle)
            g.DrawString(sLetter, font, Brushes.Black, -sfLetter.Width / 2, -sfLetter.Height / 2)
            g.ResetTransform()
            sOffset += sfLetter.Width
        Next
        ' Only the font and Graphics are released here. The bitmap goes to the caller.
        font.Dispose()
        g.Dispose()
        Return bmpCaptcha
    End Function

End Class
