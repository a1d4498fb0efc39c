Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>A small SMTP server on 127.0.0.1 that takes one message and keeps what it was sent.</summary>
Public Class SmtpListener
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Received As Threading.Tasks.Task(Of String)

    Public Sub New()
        listener.Start()
        Received = Threading.Tasks.Task.Run(AddressOf Serve)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Function Serve() As String
        Dim message As New Text.StringBuilder
        Using client = listener.AcceptTcpClient(), stream = client.GetStream(), reader As New StreamReader(stream), writer As New StreamWriter(stream)
            writer.NewLine = vbCrLf
            writer.AutoFlush = True
            writer.WriteLine("220 localhost")
            Do
                Dim line = reader.ReadLine()
                If line Is Nothing Then Exit Do
                Dim verb = line.Split(" "c)(0).ToUpper()
                If verb = "DATA" Then
                    writer.WriteLine("354 go on")
                    Do
                        line = reader.ReadLine()
                        If line Is Nothing OrElse line = "." Then Exit Do
                        message.AppendLine(line)
                    Loop
                    writer.WriteLine("250 queued")
                ElseIf verb = "QUIT" Then
                    writer.WriteLine("221 bye")
                    Exit Do
                Else
                    writer.WriteLine("250 ok")
                End If
            Loop
        End Using
        listener.Stop()
        Return message.ToString()
    End Function
End Class
