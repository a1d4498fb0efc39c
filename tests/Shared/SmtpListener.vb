Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>A small SMTP server on 127.0.0.1 for the tests: it keeps every message it is sent.</summary>
Public Class SmtpListener
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system pick a free port, which Port reads after Start.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' The blocking collection lets NextMessage wait for a message that the serving task adds.
    ''' </summary>
    Public ReadOnly Messages As New Concurrent.BlockingCollection(Of String)

    Public Sub New()
        listener.Start()
        ' Clients are accepted and served one at a time on a pool task; once Dispose stops the
        ' listener, AcceptTcpClient throws and the catch ends the loop.
        Threading.Tasks.Task.Run(Sub()
                                     Try
                                         Do
                                             Serve(listener.AcceptTcpClient())
                                         Loop
                                     Catch ex As Exception
                                     End Try
                                 End Sub)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>The next message, or Nothing when none comes within the time.</summary>
    Public Function NextMessage(Optional ByVal seconds As Integer = 30) As String
        Dim message As String = Nothing
        ' The timeout is in milliseconds, so the default of 30 gives 30000; when nothing arrives,
        ' message stays Nothing.
        Messages.TryTake(message, seconds * 1000)
        Return message
    End Function

    Private Sub Serve(ByVal client As TcpClient)
        Using stream = client.GetStream(), reader As New StreamReader(stream), writer As New StreamWriter(stream)
            ' SMTP lines end in CRLF, and AutoFlush sends each reply at once, since the client
            ' waits for it before going on.
            writer.NewLine = vbCrLf
            writer.AutoFlush = True
            writer.WriteLine("220 localhost")
            Do
                Dim line = reader.ReadLine()
                If line Is Nothing Then Exit Do
                ' The verb is the text before the first space, upper-cased, so "data" and "quit"
                ' also match.
                Dim verb = line.Split(" "c)(0).ToUpper()
                If verb = "DATA" Then
                    writer.WriteLine("354 go on")
                    Dim message As New Text.StringBuilder
                    Do
                        line = reader.ReadLine()
                        ' A line holding only "." ends the message; a closed connection ends it
                        ' too, and what was read is still queued.
                        If line Is Nothing OrElse line = "." Then Exit Do
                        message.AppendLine(line)
                    Loop
                    Messages.Add(message.ToString())
                    writer.WriteLine("250 queued")
                ElseIf verb = "QUIT" Then
                    writer.WriteLine("221 bye")
                    Exit Do
                Else
                    ' Every other command, such as HELO, MAIL or RCPT, is simply accepted.
                    writer.WriteLine("250 ok")
                End If
            Loop
        End Using
        client.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
