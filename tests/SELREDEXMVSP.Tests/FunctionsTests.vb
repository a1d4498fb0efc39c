Imports SELREDEX.MVSP
Imports Xunit

Public Class FunctionsTests
    ''' <summary>
    ''' Every test calls the MVSP functions through this one instance.
    ''' </summary>
    Private ReadOnly fn As New Functions
    ''' <summary>
    ''' The record has three attributes, A, then B1 B2 B3 as values, then C; ChrW(254) separates
    ''' attributes and ChrW(253) separates values.
    ''' </summary>
    Private Const rec As String = "A" & ChrW(254) & "B1" & ChrW(253) & "B2" & ChrW(253) & "B3" & ChrW(254) & "C"

    ''' <summary>
    ''' Expected records can be written with ^ for ChrW(254), ] for ChrW(253) and \ for ChrW(252).
    ''' </summary>
    Private Shared Function M(ByVal s As String) As String
        Return s.Replace("^", ChrW(254)).Replace("]", ChrW(253)).Replace("\", ChrW(252))
    End Function

    <Fact>
    Public Sub ExtractReadsAttributeValueAndSubvalue()
        Assert.Equal("C", fn.Extract(rec, 3))
        Assert.Equal("B2", fn.Extract(rec, 2, 2))
        Assert.Equal("C2", fn.Extract(M("A^B^C1\C2]D"), 3, 1, 2))
        ' Attribute 5 of a three-attribute record, and position 0, both read as an empty string.
        Assert.Equal("", fn.Extract(rec, 5))
        Assert.Equal("", fn.Extract(rec, 0))
    End Sub

    <Fact>
    Public Sub ReplaceAndInsertPadWithMarks()
        Assert.Equal(M("A^X^C"), fn.Replace(rec, 2, "X"))
        Assert.Equal(M("A^B1]X]B3^C"), fn.Replace(rec, 2, 2, "X"))
        ' Replacing attribute 5 of three pads with an empty attribute 4, which gives ^^X at the
        ' end.
        Assert.Equal(M("A^B1]B2]B3^C^^X"), fn.Replace(rec, 5, "X"))
        Assert.Equal(M("A^X^B1]B2]B3^C"), fn.Insert(rec, 2, "X"))
        Assert.Equal(M("A^B1]X]B2]B3^C"), fn.Insert(rec, 2, 2, "X"))
        ' -1 appends a new attribute or value and puts the value there.
        Assert.Equal(M("A^B1]B2]B3^C^X"), fn.Replace(rec, -1, 1, "X"))
        Assert.Equal(M("A^B1]B2]B3^C^X"), fn.Replace(rec, -1, 1, 1, "X"))
        Assert.Equal(M("A^B1]B2]B3]X^C"), fn.Replace(rec, 2, -1, 1, "X"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAttributeValueOrSubvalue()
        Assert.Equal(M("A^C"), fn.Delete(rec, 2))
        ' Deleting the first attribute also drops the mark that follows it.
        Assert.Equal(M("B1]B2]B3^C"), fn.Delete(rec, 1))
        Assert.Equal(M("A^B1]B3^C"), fn.Delete(rec, 2, 2))
        Assert.Equal(M("A^B1]B2]B3^C1]D"), fn.Delete(M("A^B1]B2]B3^C1\C2]D"), 3, 1, 2))
        ' Deleting the last attribute also drops the mark before it, so ^X^Y becomes ^X.
        Assert.Equal(M("^X"), fn.Delete(M("^X^Y"), 3))
        Assert.Equal(M("^^A]C"), fn.Delete(M("^^A]B]C"), 3, 2))
        Assert.Equal(M("^^A1"), fn.Delete(M("^^A1\A2"), 3, 1, 2))
    End Sub

    <Fact>
    Public Sub DcountFieldAndSwap()
        Assert.Equal(3, fn.Dcount(rec, ChrW(254)))
        ' An empty string counts 0, while rec, with two marks, counts 3.
        Assert.Equal(0, fn.Dcount("", ChrW(254)))
        Assert.Equal("b", fn.Field("a*b*c", "*", 2))
        Assert.Equal("", fn.Field("a*b*c", "*", 4))
        Assert.Equal("a-b-c", fn.Swap("a*b*c", "*", "-"))
    End Sub
End Class
