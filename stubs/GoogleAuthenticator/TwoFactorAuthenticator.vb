' Stand-in for Google.Authenticator 1.x, which NuGet does not serve in that form: the setup code
' (an otpauth URL behind a chart URL's chl= parameter, and the Base32 key to type in) and the PIN
' check, handed on to Otp.NET's TOTP (30-second steps, 6 digits).
Imports OtpNet

Namespace Google.Authenticator
    Public Class SetupCode
        Public Property ManualEntryKey As String
        Public Property QrCodeSetupImageUrl As String
    End Class

    Public Class TwoFactorAuthenticator
        Public Function GenerateSetupCode(ByVal issuer As String, ByVal accountTitleNoSpaces As String, ByVal accountSecretKey As String, ByVal qrCodeWidth As Integer, ByVal qrCodeHeight As Integer) As SetupCode
            Dim key = Base32Encoding.ToString(Text.Encoding.UTF8.GetBytes(accountSecretKey)).TrimEnd("="c)
            Dim url = "otpauth://totp/" & Uri.EscapeDataString(issuer & ":" & accountTitleNoSpaces) & "?secret=" & key & "&issuer=" & Uri.EscapeDataString(issuer)
            Return New SetupCode With {
                .ManualEntryKey = key,
                .QrCodeSetupImageUrl = "https://chart.googleapis.com/chart?cht=qr&chs=" & qrCodeWidth & "x" & qrCodeHeight & "&chl=" & Uri.EscapeDataString(url)
            }
        End Function

        Public Function ValidateTwoFactorPIN(ByVal accountSecretKey As String, ByVal twoFactorCodeFromClient As String) As Boolean
            Dim totp As New Totp(Text.Encoding.UTF8.GetBytes(accountSecretKey))
            Dim matched As Long
            Return totp.VerifyTotp(twoFactorCodeFromClient, matched, New VerificationWindow(1, 1))
        End Function
    End Class
End Namespace
