Imports System
Imports System.Web
Imports System.Xml
Imports System.IO
Imports System.Net.Mail

''' <summary>
''' Reads an XML request body whose netservice element carries a netaction attribute, and replies
''' with the same XML after replacing the element's text. Actions other than encrypt and decrypt
''' write no body.
''' </summary>
Public Class dbnetservices : Implements IHttpHandler
Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        context.Response.ContentType = "text/xml"

        Dim oDom = Me.getXml(context)

        Dim cmd As String = oDom.SelectSingleNode("//netservice").Attributes.GetNamedItem("netaction").InnerText

        Dim o_encdec As New encdec

        ' A fresh 9-character prefix is combined into the key and also placed before the
        ' ciphertext, so the decrypt branch can read it back.
        Dim k As String = GetRndChar()

        Select Case cmd
            Case "encrypt"
                Dim In_txt = oDom.SelectSingleNode("//netservice").InnerText
                Dim out_txt = k & o_encdec.AES_Encrypt(In_txt, k & "KEY_SUFFIX_PLACEHOLDER")

                oDom.SelectSingleNode("//netservice").InnerText = out_txt
                context.Response.Write(oDom.OuterXml)

            Case "decrypt"
                Dim In_txt = oDom.SelectSingleNode("//netservice").InnerText
                ' The first 9 characters rebuild the key, and Mid's 1-based start of 10 takes the
                ' ciphertext that follows.
                k = Left(In_txt, 9)
                In_txt = Mid(In_txt, 10)
                Dim out_txt = o_encdec.AES_Decrypt(In_txt, k & "KEY_SUFFIX_PLACEHOLDER")

                oDom.SelectSingleNode("//netservice").InnerText = out_txt
                context.Response.Write(oDom.OuterXml)
        End Select

    End Sub

    Private Function getXml(ByVal context As HttpContext) As XmlDocument

        Dim xmlstr = ""
        Dim strm As New MemoryStream
        ' The body is copied and rewound before reading; LoadXml throws on malformed XML.
        context.Request.InputStream.CopyTo(strm)

        strm.Position = 0
        Using reader As New StreamReader(strm)
            xmlstr = reader.ReadToEnd

        End Using

        Dim xDoc = New XmlDocument
        xDoc.LoadXml(xmlstr)

        Return xDoc

    End Function

    ''' <summary>
    ''' For each of the 9 characters, a first draw picks digits (below 0.3), uppercase letters
    ''' (below 0.6) or lowercase letters. A second draw picks the code in that range; for example,
    ''' 0.5 for uppercase gives Int(26*0.5+65) = 78, which is "N".
    ''' </summary>
    Private Function GetRndChar() As String
        Dim cc = ""

        Dim i As Integer

        For i = 1 To 9

            Dim r1, r2 As Integer

            Select Case SecureRnd()

                Case Is < 0.3
                    r1 = 48
                    r2 = 57
                Case Is < 0.6
                    r1 = 65
                    r2 = 90
                Case Else
                    r1 = 97
                    r2 = 122

            End Select

            Dim d1 As Single
            d1 = Int((r2 - r1 + 1) * SecureRnd() + r1)

            Dim c1 As Char = CChar(Chr(Math.Round(d1)))

            cc = cc & c1

        Next

        Return cc

    End Function

    Private Function SecureRnd() As Single
        Dim bytes(3) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        ' The top 24 bits of four cryptographic random bytes are divided by 2^24, giving a value
        ' from 0 up to, but not including, 1.
        Return CSng((BitConverter.ToUInt32(bytes, 0) >> 8) / 16777216.0)
    End Function

    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False makes ASP.NET create a new handler instance for each request.
            Return False
        End Get
    End Property
End Class
