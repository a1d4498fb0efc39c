' Stand-in for the HiQPdf HTML-to-PDF renderer, which cannot be had here.
' A plain stand-in, not a browser: it writes the text of the HTML onto pages of the size and
' orientation set, and merges documents page after page, handing the PDF work to PdfPig.
' No valid serial number exists, so it always works in evaluation mode and says so on each page.
Imports System.Text.RegularExpressions
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer

Namespace HiQPdf

    Public Enum PdfPageOrientation
        Portrait
        Landscape
    End Enum

    ''' <summary>A page size in points (1/72 inch), portrait.</summary>
    Public Class PdfPageSize
        Public ReadOnly Width As Single
        Public ReadOnly Height As Single

        Public Sub New(ByVal width As Single, ByVal height As Single)
            Me.Width = width
            Me.Height = height
        End Sub

        Public Shared ReadOnly A0 As New PdfPageSize(2384, 3370), A1 As New PdfPageSize(1684, 2384),
            A2 As New PdfPageSize(1191, 1684), A3 As New PdfPageSize(842, 1191), A4 As New PdfPageSize(595, 842),
            A5 As New PdfPageSize(420, 595), A6 As New PdfPageSize(298, 420), A7 As New PdfPageSize(210, 298),
            A8 As New PdfPageSize(147, 210), A9 As New PdfPageSize(105, 147), A10 As New PdfPageSize(74, 105),
            B0 As New PdfPageSize(2835, 4008), B1 As New PdfPageSize(2004, 2835), B2 As New PdfPageSize(1417, 2004),
            B3 As New PdfPageSize(1001, 1417), B4 As New PdfPageSize(709, 1001), B5 As New PdfPageSize(499, 709),
            ArchA As New PdfPageSize(648, 864), ArchB As New PdfPageSize(864, 1296), ArchC As New PdfPageSize(1296, 1728),
            ArchD As New PdfPageSize(1728, 2592), ArchE As New PdfPageSize(2592, 3456), Flsa As New PdfPageSize(612, 936),
            HalfLetter As New PdfPageSize(396, 612), Ledger As New PdfPageSize(1224, 792), Legal As New PdfPageSize(612, 1008),
            Letter As New PdfPageSize(612, 792), Letter11x17 As New PdfPageSize(792, 1224), Note As New PdfPageSize(540, 720)
    End Class

    Public Class PdfMargins
        Public Property Top As Single
        Public Property Left As Single
        Public Property Bottom As Single
        Public Property Right As Single
    End Class

    Public Class PdfDocumentControl
        Public Property PageOrientation As PdfPageOrientation = PdfPageOrientation.Portrait
        Public Property PageSize As PdfPageSize = PdfPageSize.A4
        Public ReadOnly Property Margins As New PdfMargins
        Public Property ImagesCompression As Integer
    End Class

    Public Class HttpCookiesCollection
        Inherits Dictionary(Of String, String)
        Public Sub AddCookie(ByVal name As String, ByVal value As String)
            Me(name) = value
        End Sub
    End Class

    Public Class HttpHeadersCollection
        Inherits Dictionary(Of String, String)
        Public Sub AddRequestHeader(ByVal name As String, ByVal value As String)
            Me(name) = value
        End Sub
    End Class

    Public Class HttpAuthentication
        Public Property Username As String = ""
        Public Property Password As String = ""
    End Class

    Public Class HtmlToPdf
        Private Const FontSize As Double = 10, LineHeight As Double = 12
        Friend Const EvaluationNote As String = "HiQPdf Evaluation"

        Public Property SerialNumber As String = ""
        ''' <summary>
        ''' Stored but never read here, and the same holds for HttpCookies, HttpHeaders and
        ''' Authentication; the real converter uses them when it loads the page.
        ''' </summary>
        Public Property BrowserWidth As Integer = 1200
        Public ReadOnly Property HttpCookies As New HttpCookiesCollection
        Public ReadOnly Property HttpHeaders As New HttpHeadersCollection
        Public ReadOnly Property Authentication As New HttpAuthentication
        Public ReadOnly Property Document As New PdfDocumentControl

        ''' <summary>The HTML's text, a line per block, wrapped and laid out page after page.</summary>
        Public Function ConvertHtmlToMemory(ByVal html As String, ByVal baseUrl As String) As Byte()
            ' baseUrl is ignored in this stub, so relative links and images are not resolved; the
            ' real converter loads them against it.
            Dim text As String = Regex.Replace(html, "<(script|style|head)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            text = Regex.Replace(text, "<(br|/p|/div|/tr|/li|/h\d|/table)\b[^>]*>", vbLf, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<[^>]*>", " ")
            ' The standard font writes plain ASCII: accents are dropped, other characters become "?".
            text = Regex.Replace(System.Net.WebUtility.HtmlDecode(text).Normalize(System.Text.NormalizationForm.FormD), "\p{Mn}", "")

            Dim width As Double = Document.PageSize.Width, height As Double = Document.PageSize.Height
            If Document.PageOrientation = PdfPageOrientation.Landscape Then
                width = Document.PageSize.Height : height = Document.PageSize.Width
            End If
            Dim m = Document.Margins
            ' Margins below 20 points count as 20, unlike the real converter, which uses them as
            ' set. On A4 portrait with no margins, a line holds CInt(555 / 5) = 111 characters.
            Dim left As Double = Math.Max(m.Left, 20), top As Double = height - Math.Max(m.Top, 20) - LineHeight
            Dim bottom As Double = Math.Max(m.Bottom, 20)
            Dim charsPerLine As Integer = Math.Max(10, CInt((width - left - Math.Max(m.Right, 20)) / (FontSize * 0.5)))

            Dim lines As New List(Of String)
            For Each block In text.Split(ChrW(10))
                Dim line As String = Regex.Replace(Regex.Replace(block, "[^\x09-\x0D\x20-\x7E]", "?"), "\s+", " ").Trim()
                Do While line.Length > charsPerLine
                    Dim cut As Integer = line.LastIndexOf(" "c, charsPerLine)
                    If cut <= 0 Then cut = charsPerLine
                    lines.Add(line.Substring(0, cut))
                    line = line.Substring(cut).Trim()
                Loop
                If line <> "" Then lines.Add(line)
            Next

            Dim builder As New PdfDocumentBuilder()
            Dim font = builder.AddStandard14Font(Standard14Font.Helvetica)
            Dim page As PdfPageBuilder = Nothing
            Dim y As Double = bottom
            Dim i As Integer = 0
            Do
                If page Is Nothing OrElse y < bottom Then
                    page = builder.AddPage(width, height)
                    page.AddText(EvaluationNote, 8, New PdfPoint(left, height - 14), font)
                    y = top
                End If
                If i < lines.Count Then page.AddText(lines(i), FontSize, New PdfPoint(left, y), font)
                y -= LineHeight
                i += 1
            Loop While i < lines.Count
            Return builder.Build()
        End Function
    End Class

    Public Class PdfDocument
        Private ReadOnly parts As New List(Of Byte())

        Public Property SerialNumber As String = ""
        ''' <summary>
        ''' Never read in this stub, and neither is SerialNumber; the merge works only on the stored
        ''' bytes.
        ''' </summary>
        Public Property CloseExternalDocuments As Boolean

        Public Shared Function FromStream(ByVal stream As IO.Stream) As PdfDocument
            Dim doc As New PdfDocument()
            Using ms As New IO.MemoryStream()
                stream.CopyTo(ms)
                doc.parts.Add(ms.ToArray())
            End Using
            Return doc
        End Function

        Public Sub AddDocument(ByVal doc As PdfDocument)
            parts.AddRange(doc.parts)
        End Sub

        Public Sub WriteToFile(ByVal path As String)
            IO.File.WriteAllBytes(path, PdfMerger.Merge(parts))
        End Sub

        Public Sub Close()
            parts.Clear()
        End Sub
    End Class

End Namespace
