' Stand-in for the database's catalogued BASIC subroutines: those that this repository's code
' calls. Each takes its arguments in and hands them back changed.

Public Class Subroutine
    Public ReadOnly ArgCount As Integer
    Public ReadOnly Run As Action(Of Session, String())

    Public Sub New(ByVal argCount As Integer, ByVal run As Action(Of Session, String()))
        Me.ArgCount = argCount
        Me.Run = run
    End Sub
End Class

Public Module Subroutines
    Public ReadOnly Catalogue As New Dictionary(Of String, Subroutine) From {
        {"BAWEBEXECNET", New Subroutine(2, AddressOf BaWebExec)},
        {"ENTORNO", New Subroutine(1, AddressOf Entorno)},
        {"GET_DICTS", New Subroutine(1, AddressOf GetDicts)},
        {"GENERAR_LISTADO", New Subroutine(1, AddressOf GenerarListado)},
        {"GET_LISTADO", New Subroutine(1, AddressOf GetListado)}
    }

    ''' <summary>
    ''' The application behind the web back end: argument 0 is the request (XML), argument 1 the
    ''' reply, a screenData document computed from the request.
    ''' </summary>
    Private Sub BaWebExec(ByVal s As Session, ByVal args As String())
        args(1) = WebApplication.Reply(s, args(0))
    End Sub

    ''' <summary>
    ''' The server's environment as CaldeVel reads it, 17 fields joined by "*": dates and times now,
    ''' the session number, the database type, and a demo licence that expired yesterday.
    ''' </summary>
    Private Sub Entorno(ByVal s As Session, ByVal args As String())
        Dim today = (Date.Today - New Date(1967, 12, 31)).Days
        args(0) = String.Join("*", {today.ToString(), Date.Today.ToString("dd/MM/yyyy"), CInt(Date.Now.TimeOfDay.TotalSeconds).ToString(),
            Date.Now.ToString("HH:mm:ss"), s.Number.ToString(), "UV", "True", "DEMO", (today - 31).ToString(), "0", "1", "0", "5.0.0.1",
            "YES", Environment.OSVersion.Platform.ToString(), "Yes", (today - 1).ToString()})
    End Sub

    ''' <summary>A file's dictionary as CaldeVel reads it: the count, then an entry per item, joined by char 129.</summary>
    Public Function Descriptor(ByVal file As MVFile) As String
        Dim entries As New List(Of String)
        For Each item In file.Dict.Records
            Dim type = Extract(item.Value, 1)
            Dim conversion = Extract(item.Value, 3)
            Dim kind = If(conversion.StartsWith("D"), "D", If(conversion.StartsWith("MT"), "H", If(conversion.StartsWith("M"), "N", "A")))
            ' 0 name, 1 type, 2 column, 3 kind, 7 width, 11 conversion, 12 formula, 13 structure,
            ' 14 heading, 16 read-only; the others (no-dups, no-nulls, allow-null, detail set) are empty.
            entries.Add(String.Join(AM, {item.Key, type, If(type = "D", Extract(item.Value, 2), "-1"), kind, "", "", "", Extract(item.Value, 5),
                "", "", "", conversion, If(type = "D", "", Extract(item.Value, 2)), Extract(item.Value, 6), Extract(item.Value, 4), "", If(type = "D", "", "Y"), "", "", ""}))
        Next
        entries.Insert(0, entries.Count.ToString())
        Return String.Join(ChrW(129), entries)
    End Function

    Private Sub GetDicts(ByVal s As Session, ByVal args As String())
        Dim file = GetFile(args(0))
        args(0) = If(file Is Nothing, "-1", Descriptor(file))
    End Sub

    ''' <summary>
    ''' Selects a table's rows: in "table^criteria^sort^columns" (criteria joined by char 129, each
    ''' NAME op "value"; sort as BY NAME or BY.DSND NAME), out "reference^count". Each row holds the
    ''' columns' values joined by char 253, a value's own marks as char 129.
    ''' </summary>
    Private Sub GenerarListado(ByVal s As Session, ByVal args As String())
        Dim request = args(0).Split(AM)
        Dim file = GetFile(request(0))
        If file Is Nothing OrElse request.Length < 4 Then args(0) = "Table " & request(0) & " not found" : Return
        Dim ids = file.Records.Keys.AsEnumerable()
        For Each criterion In request(1).Split(ChrW(129)).Where(Function(c) c.Trim() <> "")
            Dim m = Text.RegularExpressions.Regex.Match(criterion, "^\s*(?:WITH\s+)?(\S+?)\s*(<>|>=|<=|=<|=>|=|#|<|>)\s*""(.*)""\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then args(0) = "Criteria not understood: " & criterion : Return
            Dim name = m.Groups(1).Value.ToUpper(), op = m.Groups(2).Value, wanted = m.Groups(3).Value
            ids = ids.Where(Function(k) Compares(If(Evaluate(file, k, name), ""), op, wanted)).ToList()
        Next
        Dim sortWords = request(2).ToUpper().Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        For i = sortWords.Length - 2 To 0 Step -2
            Dim name = sortWords(i + 1)
            Dim key As Func(Of String, String) = Function(k) If(Evaluate(file, k, name), "")
            ids = If(sortWords(i).Contains("DSND"), ids.OrderByDescending(key, StringComparer.Ordinal), ids.OrderBy(key, StringComparer.Ordinal)).ToList()
        Next
        Dim columns = request(3).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim result As New ResultSet
        For Each k In ids
            result.Rows.Add(String.Join(VM, columns.Select(Function(c) If(Evaluate(file, k, c.ToUpper()), "").Replace(VM, ChrW(129)))))
        Next
        Dim reference = "L" & s.Number & "_" & (s.ResultSets.Count + 1)
        s.ResultSets(reference) = result
        args(0) = reference & AM & result.Rows.Count
    End Sub

    Private Function Compares(ByVal value As String, ByVal op As String, ByVal wanted As String) As Boolean
        Dim a, b As Double
        Dim order = If(Double.TryParse(value, a) AndAlso Double.TryParse(wanted, b), a.CompareTo(b), String.CompareOrdinal(value, wanted))
        Select Case op
            Case "=" : Return order = 0
            Case "#", "<>" : Return order <> 0
            Case "<" : Return order < 0
            Case ">" : Return order > 0
            Case "<=", "=<" : Return order <= 0
            Case Else : Return order >= 0
        End Select
    End Function

    ''' <summary>
    ''' Hands out rows of a selection: in "reference^start^count", out the rows joined by char 254.
    ''' With no start it goes on from the last row handed out, which comes again.
    ''' </summary>
    Private Sub GetListado(ByVal s As Session, ByVal args As String())
        Dim request = args(0).Split(AM)
        Dim result As ResultSet = Nothing
        If request.Length < 3 OrElse Not s.ResultSets.TryGetValue(request(0), result) Then args(0) = "" : Return
        Dim start = If(request(1) = "", result.Cursor, CInt(Val(request(1))))
        Dim rows = result.Rows.Skip(start).Take(Math.Max(1, CInt(Val(request(2))))).ToList()
        result.Cursor = start + Math.Max(0, rows.Count - 1)
        args(0) = String.Join(AM, rows)
    End Sub
End Module
