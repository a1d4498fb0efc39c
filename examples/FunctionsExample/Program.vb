' Shows SELREDEX.MVSP.Functions on a dynamic array; ^ ] \ stand for the attribute, value and subvalue marks.
Imports SELREDEX.MVSP

Module Program
    Function Show(ByVal rec As String) As String
        ' Swaps the marks ChrW(254), 253 and 252 for ^ ] \ only in the printed copy; the record
        ' itself is unchanged.
        Return rec.Replace(ChrW(254), "^").Replace(ChrW(253), "]").Replace(ChrW(252), "\")
    End Function

    Sub Main()
        Dim fn As New Functions
        ' Attribute 1 is Alice, attribute 2 holds the values London and Paris, and attribute 3 is
        ' 100, which Show prints as Alice^London]Paris^100.
        Dim rec As String = "Alice" & ChrW(254) & "London" & ChrW(253) & "Paris" & ChrW(254) & "100"
        Console.WriteLine("record:          " & Show(rec))
        Console.WriteLine("Extract(2,2):    " & fn.Extract(rec, 2, 2))
        Console.WriteLine("Replace(3):      " & Show(fn.Replace(rec, 3, "250")))
        Console.WriteLine("Insert(2,1):     " & Show(fn.Insert(rec, 2, 1, "Leeds")))
        Console.WriteLine("Delete(2,1):     " & Show(fn.Delete(rec, 2, 1)))
        Console.WriteLine("Dcount(AM):      " & fn.Dcount(rec, ChrW(254)))
        Console.WriteLine("Field(2) by ','  " & fn.Field("a,b,c", ",", 2))
        Console.WriteLine("Swap:            " & Show(fn.Swap(rec, "London", "York")))
    End Sub
End Module
