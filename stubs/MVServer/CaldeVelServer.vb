' Stand-in for the database's CaldeVel server: CaldeVel's protocol on 127.0.0.1:3471.
' Each message is a line (UTF-8, as the client's Encoding.Default is on Mono) starting "!!order¡¡",
' its fields split by char 129; LF and CR inside travel as char 127 and "€". The reply starts
' "!!OK¡¡", "!!NOK¡¡", "!!REG¡¡" (a record follows) or "!!RBLK¡¡" (locked). As a database stand-in
' it grants no licence: its greeting reports the demo licence as expired.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Public Module CaldeVelServer
    Private ReadOnly Utf8 As New Text.UTF8Encoding(False)
    Private Const RM As Char = ChrW(129)
    Private Const OK As String = "!!OK¡¡", NOK As String = "!!NOK¡¡", REG As String = "!!REG¡¡", LOCKED As String = "!!RBLK¡¡"

    Public Sub Start(ByVal port As Integer)
        Listen(port, AddressOf Serve)
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim s As New Session
        Try
            Using client
                Dim stream = client.GetStream()
                Send(stream, "!!097¡¡" & vbLf & OK)
                Do
                    Dim message = ReadLine(stream)
                    If message Is Nothing OrElse message.StartsWith("!!999¡¡") Then Exit Do
                    Dim reply As String
                    SyncLock Gate
                        Try
                            reply = Answer(s, message)
                        Catch ex As Exception When Not TypeOf ex Is IOException
                            reply = NOK & ex.Message
                        End Try
                    End SyncLock
                    Send(stream, reply.Replace(vbLf, ChrW(127)).Replace(vbCr, "€"))
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        Finally
            SyncLock Gate
                ReleaseAll(s)
                If s.Undo IsNot Nothing Then Rollback(s)
            End SyncLock
        End Try
    End Sub

    Private Sub Send(ByVal stream As Stream, ByVal text As String)
        Dim data = Utf8.GetBytes(text & vbLf)
        stream.Write(data, 0, data.Length)
    End Sub

    Private Function ReadLine(ByVal stream As Stream) As String
        Dim line As New MemoryStream
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return Nothing
            If b = 10 Then Exit Do
            line.WriteByte(CByte(b))
        Loop
        ' A lone byte 128 (a CR) is not UTF-8 and decodes to U+FFFD.
        Return Utf8.GetString(line.ToArray()).Replace(ChrW(127), vbLf).Replace(ChrW(&HFFFD), vbCr)
    End Function

    Private Sub Rollback(ByVal s As Session)
        For i = s.Undo.Count - 1 To 0 Step -1
            s.Undo(i)()
        Next
        s.Undo = Nothing
        s.TransactionLevel = 0
    End Sub

    Private Function Answer(ByVal s As Session, ByVal message As String) As String
        Dim order = message.Substring(2, Math.Max(0, message.IndexOf("¡¡") - 2))
        Dim f = message.Substring(message.IndexOf("¡¡") + 2).Split(RM)
        Dim Arg = Function(i As Integer) If(i < f.Length, f(i), "")
        If order = "016" Then
            Dim refused = Logon(s, Arg(1), Arg(2), Arg(0))
            Return "!!" & If(refused = "", "OK", refused) & "¡¡"
        End If
        If s.Account = "" Then Return NOK

        Select Case order
            Case "020", "030"
                Dim routine As Subroutine = Nothing
                If Not Catalogue.TryGetValue(Arg(0).ToUpper(), routine) Then Return NOK
                Dim args As String() = If(order = "030", Arg(1).Split(ChrW(2)), {Arg(1)})
                If args.Length > routine.ArgCount Then Return NOK
                ReDim Preserve args(routine.ArgCount - 1)
                For i = 0 To args.Length - 1
                    If args(i) Is Nothing Then args(i) = ""
                Next
                routine.Run(s, args)
                ' A one-string call gets back the routine's last argument.
                Return OK & If(order = "030", String.Join(ChrW(2), args), args.Last())
            Case "001"
                Dim opened = GetFile(Arg(0))
                If opened Is Nothing Then Return NOK
                Dim handle = (s.OpenFiles.Count + 1).ToString()
                Do While s.OpenFiles.ContainsKey(handle)
                    handle = (CInt(handle) + 1).ToString()
                Loop
                s.OpenFiles(handle) = opened
                Return "!!F" & handle & "¡¡" & RM & RM & Subroutines.Descriptor(opened)
            Case "008"
                Dim selected, returnCode As Integer
                Dim response = Execute(s, Arg(1), selected, returnCode)
                If returnCode <> 0 Then Return NOK
                Dim list = ActiveList(s, 0)
                s.Lists.Remove(0)
                If list IsNot Nothing Then s.Lists(CInt(Val(Arg(0)))) = list
                Return OK & response
            Case "010"
                s.Lists.Remove(CInt(Val(Arg(0))))
                Return OK
            Case "031"
                ' Result: isolation level, 0 for success, transaction id, nesting level.
                If s.Undo Is Nothing Then s.Undo = New List(Of Action)
                s.TransactionLevel += 1
                Return OK & Val(message.Substring(message.IndexOf("¡¡") + 3)) & AM & "0" & AM & s.Number & AM & s.TransactionLevel
            Case "032", "033"
                If s.Undo Is Nothing Then Return NOK
                s.TransactionLevel -= 1
                If order = "033" Then
                    Rollback(s)
                ElseIf s.TransactionLevel = 0 Then
                    s.Undo = Nothing
                End If
                Return OK
        End Select

        ' The rest name an open file by its handle, then usually an item id.
        Dim file As MVFile = Nothing
        If Not s.OpenFiles.TryGetValue(Arg(0), file) Then Return NOK
        Dim id = Arg(1)
        Select Case order
            Case "028"
                s.OpenFiles.Remove(Arg(0))
                Return OK
            Case "017"
                If id = "" Then
                    For Each key In file.Records.Keys.ToList()
                        Unlock(s, file.Name, key)
                    Next
                Else
                    Unlock(s, file.Name, id)
                End If
                Return OK
            Case "029"
                For Each key In file.Records.Keys.ToList()
                    Store(s, file, key, Nothing)
                Next
                Return OK
            Case "009"
                Dim list = ActiveList(s, CInt(Val(id)))
                If list Is Nothing Then Return NOK
                Dim nextId = list.Dequeue()
                Dim found As String = Nothing
                file.Records.TryGetValue(nextId, found)
                Return REG & nextId & RM & found
        End Select
        If LockedByOther(s, file.Name, id) Then Return LOCKED
        Dim record As String = Nothing
        Dim exists = file.Records.TryGetValue(id, record)
        Select Case order
            Case "003", "004"
                If order = "003" Then Lock(s, file.Name, id)
                Return If(exists, REG & record, NOK)
            Case "005", "006"
                Store(s, file, id, Arg(2))
                If order = "005" Then Unlock(s, file.Name, id) Else Lock(s, file.Name, id)
                Return OK
            Case "019"
                If Not exists Then Return NOK
                Store(s, file, id, Nothing)
                Unlock(s, file.Name, id)
                Return OK
        End Select
        Return NOK
    End Function
End Module
