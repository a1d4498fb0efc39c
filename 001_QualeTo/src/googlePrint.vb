Imports System.IO
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Net.Mime

''' <summary>
''' Reads serverIP and serverPort from the message XML and sends the whole message over TCP. It
''' returns everything the server sends until the server closes the connection.
''' </summary>
Public Class googlePrint
    Public Function CloudPrint(ByVal message As String) As String

        Dim docXMLin As New XmlDocument
        docXMLin.LoadXml(message)

        Dim serverIP As String = docXMLin.SelectSingleNode("//serverIP").ChildNodes(0).InnerText
        Dim serverPort As Integer = CInt(docXMLin.SelectSingleNode("//serverPort").ChildNodes(0).InnerText)

        ' Pads shorter messages to 10001 characters. Longer ones are sent unchanged, because
        ' PadRight never truncates.
        message = message.PadRight(10001, " "c)

        Dim client As TcpClient
        client = New TcpClient(serverIP, serverPort)
        Try

            ' ASCII encoding turns any non-ASCII character into "?".
            Dim data As [Byte]() = System.Text.Encoding.ASCII.GetBytes(message)

            Dim stream As NetworkStream = client.GetStream()

            stream.Write(data, 0, data.Length)

            ' The buffer holds 10001 bytes, because a VB array bound is the last index, not the
            ' length.
            Dim bytes As [Byte]() = New [Byte](10000) {}

            Dim responseData As [String] = [String].Empty

            Dim i As Int32 = [stream].Read(bytes, 0, bytes.Length)

            ' The reply ends when the print server closes the connection.
            While i <> 0
                responseData += System.Text.Encoding.ASCII.GetString(bytes, 0, i)
                i = [stream].Read(bytes, 0, bytes.Length)
            End While

            Return responseData
        Finally
            ' Closing in Finally releases the socket even when the write or a read throws.
            client.Close()
        End Try
    End Function
End Class
