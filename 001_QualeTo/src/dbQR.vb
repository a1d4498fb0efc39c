Imports System
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QRCoder
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Web.UI.HtmlControls
Imports Google.Authenticator

Public Class dbQR

    Public Shared Function GenerateQRCodeImage(data As String) As String

        data = HttpUtility.UrlDecode(data)

        Dim imageFolder As String = HttpContext.Current.Server.MapPath("~/images/qr")

        If IO.Directory.Exists(imageFolder) = False Then

            IO.Directory.CreateDirectory(imageFolder)

        End If

        Dim imageName As String = "XQR" & GenerateRandomString(10) & ".png"

        Dim imagePath As String = Path.Combine(imageFolder, imageName)

        Dim qrGenerator As New QRCodeGenerator()

        Using qrCodeData As QRCodeData = qrGenerator.CreateQrCode(data, QRCodeGenerator.ECCLevel.Q)

            Using qrCode As New QRCode(qrCodeData)

                Using img As Bitmap = qrCode.GetGraphic(20)

                    img.Save(imagePath, ImageFormat.Png)

                End Using

            End Using

        End Using

        ' Pruning runs after the save and removes XQR*.png files created more than 2 days ago;
        ' errors are ignored.
        DeleteOldFiles(imageFolder, "XQR*.png", 2)

        Dim u As HttpRequest = HttpContext.Current.Request

        ' TrimEnd keeps a single slash even when the application path is just "/".
        Dim absoluteUri As String = String.Concat(u.Url.Scheme, "://", u.Url.Authority, u.ApplicationPath.TrimEnd("/"c), "/")

        Dim qrImagePath As String = absoluteUri & "images/qr/" & imageName

        Return qrImagePath

    End Function

    Private Shared Function GenerateRandomString(length As Integer) As String

        Dim randomGen As New Random()

        Dim chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

        ' Builds ten random uppercase letters from a Random created on each call.
        Return New String(Enumerable.Repeat(chars, length).[Select](Function(s) s(randomGen.[Next](s.Length))).ToArray())

    End Function

    Private Shared Sub DeleteOldFiles(folderPath As String, searchPattern As String, daysOld As Integer)
        Try

            ' Get all files matching the search pattern

            Dim files As String() = Directory.GetFiles(folderPath, searchPattern)


            For Each oldFile As String In files

                ' Check the file's creation date

                If (DateTime.Now - File.GetCreationTime(oldFile)).TotalDays > daysOld Then

                    ' Delete the file if it is older than daysOld

                    File.Delete(oldFile)

                End If

            Next


        Catch ex As Exception


        End Try


    End Sub


    ''' <summary>
    ''' Asks the authenticator for setup details, takes the URL-encoded payload after "chl=" in its
    ''' image URL and renders it locally. It returns "OK|||key|||url" on success, or the exception
    ''' message, so callers check for the "OK|||" prefix; a URL without "chl=" throws at index 1 and
    ''' lands in the Catch.
    ''' </summary>
    Public Function getCode(header, footer, code) As String


        Dim qrCodeImageUrl = ""

        Dim manualSecretCode = ""

        Try


            Dim secretKey1 As String = code

            Dim tfa As New TwoFactorAuthenticator()

            Dim setupInfo As SetupCode = tfa.GenerateSetupCode(header, footer, secretKey1, 300, 300)

            qrCodeImageUrl = setupInfo.QrCodeSetupImageUrl

            Dim imageUrl = Split(qrCodeImageUrl, "chl=")(1)


            qrCodeImageUrl = GenerateQRCodeImage(imageUrl)

            manualSecretCode = setupInfo.ManualEntryKey


            Dim outStr = "OK|||" & manualSecretCode & "|||" & qrCodeImageUrl

            Return outStr

        Catch ex As Exception

            Return ex.Message

        End Try

    End Function


    ''' <summary>
    ''' code is the secret and pin is the user's entry. The Boolean result is returned as the text
    ''' "True" or "False", and any exception returns its message instead.
    ''' </summary>
    Public Function ValidateCode(pin, code) As String


        Dim isValid = False

        Try


            Dim tfa As New TwoFactorAuthenticator()

            'secret text is the unique key for the customer

            isValid = tfa.ValidateTwoFactorPIN(code, pin)

            Return isValid


        Catch ex As Exception

            Return ex.Message

        End Try

    End Function


End Class
