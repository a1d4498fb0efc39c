' Derives the PDF page orientation and size for a report from letters near the end of its file
' name, using only the part before the first dot. The constructor reads the second-to-last
' character for orientation and the third-to-last for size, then maps those strings to HiQPdf enum
' values. An unmatched or unreadable code falls back to landscape and A4.
Imports System.Web
Imports HiQPdf

Public Class dbHiQPDFHelper
    Public pageOrientation As PdfPageOrientation
    Public pageSize As PdfPageSize = PdfPageSize.A4

    ''' <summary>
    ''' Example: "rptfPx.pdf" gives "rptfPx"; its second-to-last character "P" means portrait and
    ''' its third-to-last "f" maps to A4.
    ''' </summary>
    Public Sub New(ByVal inFile As String)
        pageOrientation = GetSelectedPageOrientation(getPageOrient(inFile))
        Dim reportPageSize As String = getPageSize(inFile)
        pageSize = GetSelectedPageSize(reportPageSize)

    End Sub

    Private Function getPageOrient(ByVal fname As String) As String
        Try
            ' Only the text before the first dot counts, so "a.b.pdf" yields "a".
            Dim clearFname As String = Split(fname, ".")(0)
            ' Takes the second-to-last character; a name shorter than two characters gives Mid a
            ' start below 1, which throws, so the catch returns landscape.
            Dim l As String = Mid( clearFname, Len(clearFname) - 1, 1)
            ' Case-insensitive: "p" or "P" means portrait, and every other character means
            ' landscape.
            If LCase(l) = "p" Then Return "portrait" Else Return "landscape"
        Catch ex As Exception
            Return "landscape"
        End Try

    End Function

    Private Function getPageSize(ByVal fname As String) As String
        Try
            Dim clearFname As String = Split(fname, ".")(0)
            ' Takes the third-to-last character; a name shorter than three characters makes Mid
            ' throw, so the catch returns A4.
            Dim l As String = Mid( clearFname, Len(clearFname) - 2, 1)
            Dim pageCodes As String(,)
            ' Each row pairs a lowercase code with a size name that GetSelectedPageSize accepts,
            ' except "3" → "Custom", which has no case there and so ends up as A4.
            pageCodes = {{"a", "A0"}, {"b", "A1"}, {"c", "A10"}, {"d", "A2"}, {"e", "A3"}, {"f", "A4"}, {"g", "A5"}, {"h", "A6"}, {"i", "A7"}, {"j", "A8"}, {"k", "A9"}, {"l", "ArchA"}, {"m", "ArchB"}, {"n", "ArchC"}, {"o", "ArchD"}, {"p", "ArchE"}, {"q", "B0"}, {"r", "B1"}, {"s", "B2"}, {"t", "B3"}, {"u", "B4"}, {"v", "B5"}, {"w", "Flsa"}, {"x", "HalfLetter"}, {"y", "Ledger"}, {"z", "Legal"}, {"0", "Letter"}, {"1", "Letter11x17"}, {"2", "Note"}, {"3", "Custom"}}
            Dim i As Integer
            For i = 0 To pageCodes.GetLength(0) - 1
                ' The character is lowercased before the lookup, so "F" and "f" both give A4; a
                ' character not in the 30 rows falls through to the default.
                If pageCodes(i, 0) = LCase(l) Then Return pageCodes(i, 1)
            Next
            Return "A4" ' return default
        Catch ex As Exception
            Return "A4"
        End Try
    End Function

    Private Function GetSelectedPageSize(ByVal sPageSize As String) As PdfPageSize
        ' Select Case compares exactly, so names must match the table's casing; any other string
        ' falls through to A4 below.
        Select Case sPageSize
            Case "A0"
                Return PdfPageSize.A0
            Case "A1"
                Return PdfPageSize.A1
            Case "A10"
                Return PdfPageSize.A10
            Case "A2"
                Return PdfPageSize.A2
            Case "A3"
                Return PdfPageSize.A3
            Case "A4"
                Return PdfPageSize.A4
            Case "A5"
                Return PdfPageSize.A5
            Case "A6"
                Return PdfPageSize.A6
            Case "A7"
                Return PdfPageSize.A7
            Case "A8"
                Return PdfPageSize.A8
            Case "A9"
                Return PdfPageSize.A9
            Case "ArchA"
                Return PdfPageSize.ArchA
            Case "ArchB"
                Return PdfPageSize.ArchB
            Case "ArchC"
                Return PdfPageSize.ArchC
            Case "ArchD"
                Return PdfPageSize.ArchD
            Case "ArchE"
                Return PdfPageSize.ArchE
            Case "B0"
                Return PdfPageSize.B0
            Case "B1"
                Return PdfPageSize.B1
            Case "B2"
                Return PdfPageSize.B2
            Case "B3"
                Return PdfPageSize.B3
            Case "B4"
                Return PdfPageSize.B4
            Case "B5"
                Return PdfPageSize.B5
            Case "Flsa"
                Return PdfPageSize.Flsa
            Case "HalfLetter"
                Return PdfPageSize.HalfLetter
            Case "Ledger"
                Return PdfPageSize.Ledger
            Case "Legal"
                Return PdfPageSize.Legal
            Case "Letter"
                Return PdfPageSize.Letter
            Case "Letter11x17"
                Return PdfPageSize.Letter11x17
            Case "Note"
                Return PdfPageSize.Note
        End Select
        Return PdfPageSize.A4
    End Function

    Private Function GetSelectedPageOrientation(ByVal sPageOrientation As String) As PdfPageOrientation
        ' Only the exact lowercase string "portrait" gives portrait.
        If sPageOrientation = "portrait" Then Return PdfPageOrientation.Portrait Else Return PdfPageOrientation.Landscape

    End Function

End Class
