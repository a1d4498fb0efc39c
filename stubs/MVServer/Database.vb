' Stand-in for the MultiValue (Pick-style) database: the accounts, files of records with their
' dictionaries, locks, select lists and TCL verbs that both wire protocols of this program share.
' Everything lives in memory, loaded from data.xml at start; all access is under SyncLock Gate.

''' <summary>A file of records (dynamic arrays) kept in id order, with its dictionary.</summary>
Public Class MVFile
    Public ReadOnly Name As String
    Public ReadOnly Records As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
    Public Dict As MVFile

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub
End Class

''' <summary>One client connection: who logged on, its select lists, open files, result sets, a pending prompt and a transaction's undo log.</summary>
Public Class Session
    Private Shared count As Integer
    Public ReadOnly Number As Integer = Threading.Interlocked.Increment(count)
    Public Account As String = ""
    Public User As String = ""
    Public ReadOnly Lists As New Dictionary(Of Integer, Queue(Of String))
    Public Prompt As Func(Of String, String)
    Public ReadOnly OpenFiles As New Dictionary(Of String, MVFile)
    Public ReadOnly ResultSets As New Dictionary(Of String, ResultSet)
    Public Undo As List(Of Action)
    Public TransactionLevel As Integer
End Class

''' <summary>The rows a select computed, and where the next continued fetch starts.</summary>
Public Class ResultSet
    Public ReadOnly Rows As New List(Of String)
    Public Cursor As Integer
End Class

Public Module Database
    Public Const AM As Char = ChrW(254), VM As Char = ChrW(253), SVM As Char = ChrW(252)
    Public ReadOnly Gate As New Object
    Private ReadOnly files As New Dictionary(Of String, MVFile)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly accounts As New List(Of String())
    Private ReadOnly locks As New Dictionary(Of String, Session)
    Private ReadOnly savedLists As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    Public Sub Load(ByVal path As String)
        Dim doc As New XmlDocument
        doc.Load(path)
        For Each a As XmlElement In doc.SelectNodes("/mvserver/account")
            accounts.Add({a.GetAttribute("name"), a.GetAttribute("user"), a.GetAttribute("password")})
        Next
        For Each f As XmlElement In doc.SelectNodes("/mvserver/file")
            Dim file = CreateFile(f.GetAttribute("name"))
            For Each r As XmlElement In f.SelectNodes("record")
                file.Records(r.GetAttribute("id")) = Marks(r.InnerText)
            Next
            For Each r As XmlElement In f.SelectNodes("dict")
                file.Dict.Records(r.GetAttribute("id")) = Marks(r.InnerText)
            Next
        Next
    End Sub

    Private Function Marks(ByVal text As String) As String
        Return text.Replace("^"c, AM).Replace("]"c, VM).Replace("\"c, SVM)
    End Function

    Public Function CreateFile(ByVal name As String) As MVFile
        Dim file As New MVFile(name.ToUpper())
        file.Dict = New MVFile("DICT." & file.Name)
        files(file.Name) = file
        Return file
    End Function

    ''' <summary>Checks account, user and password; gives "", or why not: "080" no such account, "086" no such user, "087" wrong password.</summary>
    Public Function Logon(ByVal s As Session, ByVal user As String, ByVal password As String, ByVal account As String) As String
        Dim known = accounts.Where(Function(a) a(0).Equals(account, StringComparison.OrdinalIgnoreCase)).ToList()
        If known.Count = 0 Then Return "080"
        If Not known.Any(Function(a) a(1) = user) Then Return "086"
        If Not known.Any(Function(a) a(1) = user AndAlso a(2) = password) Then Return "087"
        s.Account = account
        s.User = user
        Return ""
    End Function

    ''' <summary>The file of that name; "DICT.NAME" is NAME's dictionary. Nothing when there is none.</summary>
    Public Function GetFile(ByVal name As String) As MVFile
        Dim file As MVFile = Nothing
        If name.StartsWith("DICT.", StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith("DICT ", StringComparison.OrdinalIgnoreCase) Then
            If files.TryGetValue(name.Substring(5), file) Then Return file.Dict
            Return Nothing
        End If
        files.TryGetValue(name, file)
        Return file
    End Function

    ''' <summary>Field n (1-based) of a record, or with vmc its value.</summary>
    Public Function Extract(ByVal record As String, ByVal n As Integer, Optional ByVal vmc As Integer = 0) As String
        Dim fields = record.Split(AM)
        If n < 1 OrElse n > fields.Length Then Return ""
        If vmc = 0 Then Return fields(n - 1)
        Dim values = fields(n - 1).Split(VM)
        Return If(vmc <= values.Length, values(vmc - 1), "")
    End Function

    Private Function LockKey(ByVal file As String, ByVal id As String) As String
        Return file.ToUpper() & ChrW(0) & id
    End Function

    Public Function LockedByOther(ByVal s As Session, ByVal file As String, ByVal id As String) As Boolean
        Dim owner As Session = Nothing
        If locks.TryGetValue(LockKey(file, id), owner) AndAlso owner IsNot s Then Return True
        Return locks.TryGetValue(LockKey(file, ChrW(0)), owner) AndAlso owner IsNot s
    End Function

    Public Function IsLocked(ByVal file As String, ByVal id As String) As Boolean
        Return locks.ContainsKey(LockKey(file, id))
    End Function

    ''' <summary>Takes the lock for this session; False when another session holds it. An id of ChrW(0) locks the whole file.</summary>
    Public Function Lock(ByVal s As Session, ByVal file As String, ByVal id As String) As Boolean
        If LockedByOther(s, file, id) Then Return False
        locks(LockKey(file, id)) = s
        Return True
    End Function

    Public Sub Unlock(ByVal s As Session, ByVal file As String, ByVal id As String)
        Dim owner As Session = Nothing
        If locks.TryGetValue(LockKey(file, id), owner) AndAlso owner Is s Then locks.Remove(LockKey(file, id))
    End Sub

    Public Sub ReleaseAll(ByVal s As Session)
        For Each key In locks.Where(Function(l) l.Value Is s).Select(Function(l) l.Key).ToList()
            locks.Remove(key)
        Next
    End Sub

    ''' <summary>The value of a dictionary item for a record: a field for D items, an expression for I items.</summary>
    Public Function Evaluate(ByVal file As MVFile, ByVal id As String, ByVal dictId As String) As String
        Dim item As String = Nothing
        Dim record As String = Nothing
        If Not file.Dict.Records.TryGetValue(dictId, item) OrElse Not file.Records.TryGetValue(id, record) Then Return Nothing
        Dim expression = Extract(item, 2)
        If Extract(item, 1).StartsWith("D") Then Return If(expression = "0", id, Extract(record, CInt(Val(expression))))
        ' An I item joins its terms with ":": field numbers, @ID and quoted text.
        Dim result As New Text.StringBuilder
        For Each term In Text.RegularExpressions.Regex.Matches(expression, """[^""]*""|@ID|\d+").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Value)
            If term.StartsWith("""") Then
                result.Append(term.Trim(""""c))
            ElseIf term = "@ID" Then
                result.Append(id)
            Else
                result.Append(Extract(record, CInt(term)))
            End If
        Next
        Return result.ToString()
    End Function

    ''' <summary>Writes a record (Nothing deletes it), keeping what it replaces in the session's undo log while a transaction is open.</summary>
    Public Sub Store(ByVal s As Session, ByVal file As MVFile, ByVal id As String, ByVal record As String)
        If s.Undo IsNot Nothing Then
            Dim old As String = Nothing
            Dim existed = file.Records.TryGetValue(id, old)
            s.Undo.Add(Sub()
                           If existed Then file.Records(id) = old Else file.Records.Remove(id)
                       End Sub)
        End If
        If record Is Nothing Then file.Records.Remove(id) Else file.Records(id) = record
    End Sub

    Public Function ActiveList(ByVal s As Session, ByVal listNo As Integer) As Queue(Of String)
        Dim list As Queue(Of String) = Nothing
        If s.Lists.TryGetValue(listNo, list) AndAlso list.Count > 0 Then Return list
        Return Nothing
    End Function

    Public Function SaveList(ByVal name As String, ByVal ids As IEnumerable(Of String)) As Integer
        savedLists(name) = ids.ToList()
        Return savedLists(name).Count
    End Function

    Public Function GetSavedList(ByVal name As String) As List(Of String)
        Dim ids As List(Of String) = Nothing
        savedLists.TryGetValue(name, ids)
        Return ids
    End Function

    ''' <summary>
    ''' Runs a TCL command. COUNT, SELECT/SSELECT, LIST/SORT (with XML), SAVE.LIST, GET.LIST and
    ''' CLEAR.FILE (which asks for a Y before it clears) are known.
    ''' </summary>
    Public Function Execute(ByVal s As Session, ByVal command As String, ByRef selected As Integer, ByRef returnCode As Integer) As String
        Dim words = command.Trim().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        selected = 0
        returnCode = 0
        If words.Length = 0 Then Return ""
        Dim verb = words(0).ToUpper().Replace("-", ".")
        If verb = "SAVE.LIST" OrElse verb = "GET.LIST" Then
            If words.Length < 2 Then returnCode = 1 : Return "A list name is required."
            If verb = "SAVE.LIST" Then
                Dim list = ActiveList(s, 0)
                If list Is Nothing Then returnCode = 1 : Return "No active select list."
                selected = SaveList(words(1), list)
                s.Lists.Remove(0)
                Return selected & " record(s) saved to list """ & words(1) & """."
            End If
            Dim ids = GetSavedList(words(1))
            If ids Is Nothing Then returnCode = 1 : Return "List """ & words(1) & """ not found."
            s.Lists(0) = New Queue(Of String)(ids)
            selected = ids.Count
            Return selected & " record(s) selected to list 0."
        End If
        If Not {"COUNT", "SELECT", "SSELECT", "LIST", "SORT", "CLEAR.FILE"}.Contains(verb) Then
            returnCode = 1
            Return "Verb """ & words(0) & """ is not in your VOC."
        End If
        If words.Length < 2 OrElse GetFile(words(1)) Is Nothing Then
            returnCode = 1
            Return "File """ & If(words.Length < 2, "", words(1)) & """ not found."
        End If
        Dim file = GetFile(words(1))
        Select Case verb
            Case "COUNT"
                selected = file.Records.Count
                Return selected & " record(s) counted."
            Case "SELECT", "SSELECT"
                s.Lists(0) = New Queue(Of String)(file.Records.Keys)
                selected = file.Records.Count
                Return selected & " record(s) selected to list 0."
            Case "CLEAR.FILE"
                s.Prompt = Function(answer)
                               s.Prompt = Nothing
                               If answer.Trim().ToUpper() <> "Y" Then Return "File """ & file.Name & """ not cleared."
                               file.Records.Clear()
                               Return "File """ & file.Name & """ cleared."
                           End Function
                Return "Clear file """ & file.Name & """ (Y/N)?"
        End Select
        ' LIST: the active select list, else every record; the named dictionary items as columns.
        Dim xml = words.Last().ToUpper() = "XML"
        Dim names = words.Skip(2).Where(Function(w) w.ToUpper() <> "XML").ToList()
        Dim keys As IEnumerable(Of String) = If(ActiveList(s, 0), CType(file.Records.Keys, IEnumerable(Of String)))
        keys = keys.Where(Function(k) file.Records.ContainsKey(k)).ToList()
        s.Lists.Remove(0)
        selected = keys.Count()
        Dim out As New Text.StringBuilder
        If xml Then
            Dim doc As New XmlDocument
            doc.AppendChild(doc.CreateElement("ROOT"))
            For Each k In keys
                Dim e = doc.CreateElement(file.Name.Replace(".", "_"))
                e.SetAttribute("_ID", k)
                For Each n In names
                    e.SetAttribute(n.ToUpper(), If(Evaluate(file, k, n.ToUpper()), ""))
                Next
                doc.DocumentElement.AppendChild(e)
            Next
            Return doc.OuterXml
        End If
        For Each k In keys
            out.Append(k)
            For Each n In names
                out.Append(" ").Append(If(Evaluate(file, k, n.ToUpper()), ""))
            Next
            out.Append(vbCrLf)
        Next
        Return out.Append(selected & " record(s) listed.").ToString()
    End Function
End Module
