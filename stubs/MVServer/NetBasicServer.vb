' Stand-in for the database's NetBasic server: NoDotNet's protocol on 127.0.0.1:9003.
' A request is a 10-digit length and then "type \x01 field \x01 field...", ISO-8859-1; the reply
' has the same framing, its first field a status. One reply per request. A reply to a prompt
' comes unframed, ended by a carriage return.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Answers framed requests over TCP, with one Session per connection, each served on its own thread
''' through Listen. Serve reads each request with ReadRequest and computes the reply with Answer
''' while holding SyncLock Gate; it then joins the reply fields with char 1 and sends them after a
''' 10-digit, zero-padded length. An exception other than IOException becomes a reply of "1" and the
''' message. When the connection ends, ReleaseAll frees all of that session's locks. Answer refuses
''' everything but Logon until the session has an account, then handles the message types in this
''' order: heartbeat, commands and subroutine calls; select lists numbered by the first field; then
''' file, lock, write and delete messages; and last the reads, which answer "2" when another session
''' holds the lock. ExecuteCommand answers "0" instead of "1" while a command awaits a prompt reply,
''' and that reply arrives unframed and goes to Session.Prompt.
''' </summary>
Public Module NetBasicServer
    Private ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")

    ''' <summary>The message types as NoDotNet numbers them (NetSession.MessageType).</summary>
    Private Enum MessageType
        Logon = 1
        [Exit]
        ExecuteCommand
        ClearList
        FormList
        GetList
        ReadList
        SaveList
        SelectNext
        [Select]
        CheckLastRecordRead
        OpenFile
        OpenDictionary
        ReadRecord
        ClearFile
        CloseFile
        DeleteRecord
        IsRecordLocked
        LockFile
        UnLockFile
        iType
        LockRecord
        UnLockRecord
        ReadField
        ReadFields
        ReadNamedField
        ReadNamedFields
        Write
        WriteField
        WriteFields
        CallSubroutine
        HeatBeat
    End Enum

    ' NoDotNet's NetSession.ClientCommandStatus.
    Private Const CommandInProgress As String = "0", CommandComplete As String = "1"

    Public Sub Start(ByVal port As Integer)
        Listen(port, AddressOf Serve)
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim s As New Session
        Try
            Using client
                Dim stream = client.GetStream()
                Do
                    Dim request = ReadRequest(stream)
                    If request Is Nothing Then Exit Do
                    Dim reply As String()
                    SyncLock Gate
                        Try
                            reply = Answer(s, request)
                        Catch ex As Exception When Not TypeOf ex Is IOException
                            reply = {"1", ex.Message}
                        End Try
                    End SyncLock
                    Dim body = String.Join(ChrW(1), reply)
                    Dim data = Latin1.GetBytes(body.Length.ToString().PadLeft(10, "0"c) & body)
                    stream.Write(data, 0, data.Length)
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        Finally
            SyncLock Gate
                ReleaseAll(s)
            End SyncLock
        End Try
    End Sub

    ''' <summary>The fields of one request; an unframed reply comes back as {"", text}. Nothing at the end of the stream.</summary>
    Private Function ReadRequest(ByVal stream As Stream) As String()
        Dim head As New List(Of Byte)
        Do While head.Count < 10
            Dim b = stream.ReadByte()
            If b < 0 Then Return Nothing
            head.Add(CByte(b))
            If b < AscW("0"c) OrElse b > AscW("9"c) Then
                Do While b <> 13
                    b = stream.ReadByte()
                    If b < 0 Then Return Nothing
                    head.Add(CByte(b))
                Loop
                Return {"", Latin1.GetString(head.ToArray()).TrimEnd(ChrW(13))}
            End If
        Loop
        Dim body(CInt(Latin1.GetString(head.ToArray())) - 1) As Byte
        Dim read = 0
        Do While read < body.Length
            Dim n = stream.Read(body, read, body.Length - read)
            If n <= 0 Then Return Nothing
            read += n
        Loop
        Return Latin1.GetString(body).Split(ChrW(1))
    End Function

    Private Function Arg(ByVal request As String(), ByVal i As Integer) As String
        Return If(i < request.Length, request(i), "")
    End Function

    Private Function Answer(ByVal s As Session, ByVal request As String()) As String()
        If request(0) = "" Then
            ' A reply to a prompt: the command that asked goes on with it.
            If s.Prompt Is Nothing Then Return {CommandComplete, "0", "0", ""}
            Return {CommandComplete, "0", "0", s.Prompt(request(1))}
        End If
        Dim type = CType(CInt(request(0)), MessageType)
        If type = MessageType.Logon Then
            Dim refused = Logon(s, Arg(request, 1), Arg(request, 2), Arg(request, 3))
            If refused = "" Then Return {"0", ""}
            Return {"1", If(refused = "080", "Invalid Account Setup: " & Arg(request, 3), "Invalid user name or password")}
        End If
        If s.Account = "" Then Return {"1", "Not logged on"}

        Dim fileName = Arg(request, 1)
        Dim file = GetFile(fileName)
        Dim id = Arg(request, 2)
        Select Case type
            Case MessageType.HeatBeat
                Return {"0", ""}
            Case MessageType.ExecuteCommand
                Dim selected, returnCode As Integer
                s.Prompt = Nothing
                Dim response = Execute(s, Arg(request, 2), selected, returnCode)
                Return {If(s.Prompt Is Nothing, CommandComplete, CommandInProgress), selected.ToString(), returnCode.ToString(), response}
            Case MessageType.CallSubroutine
                Dim args = Arg(request, 3).Split(ChrW(2))
                Dim routine As Subroutine = Nothing
                If Not Catalogue.TryGetValue(Arg(request, 1).ToUpper(), routine) Then Return {"1", ""}
                If CInt(Val(Arg(request, 2))) <> routine.ArgCount OrElse args.Length <> routine.ArgCount Then Return {"2", ""}
                routine.Run(s, args)
                Return {"0", String.Join(ChrW(2), args)}
        End Select

        ' The select-list messages name the list in the first field.
        Dim listNo = CInt(Val(fileName))
        Select Case type
            Case MessageType.Select
                If file Is Nothing Then Return {"1", ""}
                s.Lists(CInt(Val(id))) = New Queue(Of String)(file.Records.Keys)
                Return {"0", file.Records.Count.ToString()}
            Case MessageType.SelectNext
                Dim list = ActiveList(s, listNo)
                If list Is Nothing Then Return {"1", ""}
                Return {"0", list.Dequeue()}
            Case MessageType.CheckLastRecordRead
                Return {If(ActiveList(s, listNo) Is Nothing, "1", "0"), ""}
            Case MessageType.ReadList
                Dim list = ActiveList(s, listNo)
                s.Lists.Remove(listNo)
                Return {If(list Is Nothing, "1", "0"), If(list Is Nothing, "", String.Join(AM, list))}
            Case MessageType.FormList
                s.Lists(listNo) = New Queue(Of String)(id.Split({AM}, StringSplitOptions.RemoveEmptyEntries))
                Return {"0", ""}
            Case MessageType.GetList
                Dim ids = GetSavedList(id)
                If ids Is Nothing Then Return {"1", ""}
                s.Lists(listNo) = New Queue(Of String)(ids)
                Return {"0", ids.Count.ToString()}
            Case MessageType.SaveList
                Dim list = ActiveList(s, listNo)
                If list Is Nothing Then Return {"1", ""}
                Return {"0", SaveList(id, list).ToString()}
            Case MessageType.ClearList
                s.Lists.Remove(listNo)
                Return {"0", ""}
            Case MessageType.OpenDictionary
                Return {If(GetFile("DICT." & fileName) Is Nothing, "1", "0"), ""}
        End Select

        ' The rest work on a file.
        If file Is Nothing Then Return {"1", "File " & fileName & " not found"}
        Select Case type
            Case MessageType.OpenFile, MessageType.CloseFile
                Return {"0", ""}
            Case MessageType.ClearFile
                file.Records.Clear()
                Return {"0", ""}
            Case MessageType.LockFile
                Return {If(Lock(s, file.Name, ChrW(0)), "0", "1"), ""}
            Case MessageType.UnLockFile
                Unlock(s, file.Name, ChrW(0))
                Return {"0", ""}
            Case MessageType.LockRecord
                Return {If(Lock(s, file.Name, id), "0", "1"), ""}
            Case MessageType.UnLockRecord
                Unlock(s, file.Name, id)
                Return {"0", ""}
            Case MessageType.IsRecordLocked
                Return {If(IsLocked(file.Name, id), "1", "0"), ""}
            Case MessageType.Write
                If LockedByOther(s, file.Name, id) Then Return {"2", ""}
                file.Records(id) = Arg(request, 3)
                Unlock(s, file.Name, id)
                Return {"0", ""}
            Case MessageType.DeleteRecord
                If LockedByOther(s, file.Name, id) Then Return {"2", ""}
                Dim found = file.Records.Remove(id)
                Unlock(s, file.Name, id)
                Return {If(found, "0", "1"), ""}
            Case MessageType.iType
                Dim value = Evaluate(file, id, Arg(request, 3))
                Return {If(value Is Nothing, "1", "0"), If(value, "")}
        End Select

        ' Reads: file, id, lock strategy, release strategy, blocking strategy[, fields].
        If LockedByOther(s, file.Name, id) Then Return {"2", ""}
        Dim record As String = Nothing
        If Not file.Records.TryGetValue(id, record) Then Return {"1", ""}
        If Arg(request, 3) <> "0" AndAlso Arg(request, 3) <> "" Then Lock(s, file.Name, id)
        Dim fields = Arg(request, 6)
        Select Case type
            Case MessageType.ReadRecord
                Return {"0", record}
            Case MessageType.ReadField
                Return {"0", Extract(record, CInt(Val(fields)))}
            Case MessageType.ReadFields
                Return {"0", String.Join(AM, fields.Split(","c).Select(Function(n) Extract(record, CInt(Val(n)))))}
            Case MessageType.ReadNamedField, MessageType.ReadNamedFields
                Return {"0", String.Join(AM, fields.Split("|"c).Select(Function(n) If(Evaluate(file, id, n.ToUpper()), "")))}
        End Select
        Return {"1", "Unknown message " & request(0)}
    End Function
End Module
