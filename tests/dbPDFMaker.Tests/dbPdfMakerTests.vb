Imports System.IO
Imports Xunit

Public Class dbPdfMakerTests

    ''' <summary>Starts the converter as PDFConsole does: one argument, fields joined by %|@, spaces as ~|~.</summary>
    <Fact>
    Public Sub ConvertsAnHtmlFileToAPdfHoldingItsText()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "pdfmaker test " & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim html As String = Path.Combine(dir, "invoicefpx.html")
        Dim pdf As String = Path.Combine(dir, "invoicefpx.pdf")
        File.WriteAllText(html, "<html><body><h1>Invoice 42</h1><table><tr><td>Widgets</td><td>7</td></tr></table></body></html>")

        Dim p As New Process
        p.StartInfo.FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbPdfMaker.exe")
        p.StartInfo.UseShellExecute = False
        ' Eight fields: source HTML, empty, output folder, PDF path, "yes", two empty fields, "0".
        ' Spaces become ~|~ because the temporary folder name contains one.
        p.StartInfo.Arguments = Replace(Join({html, "", dir, pdf, "yes", "", "", "0"}, "%|@"), " ", "~|~")
        p.Start()
        Assert.True(p.WaitForExit(60000))

        Using doc = UglyToad.PdfPig.PdfDocument.Open(pdf)
            Dim page = doc.GetPage(1)
            ' 595 points is the width of an A4 page, allowing a tolerance of 0.
            Assert.Equal(595.0, page.Width, 0)
            Assert.Contains("Invoice 42", page.Text)
            Assert.Contains("Widgets", page.Text)
            ' The converter is expected to add an evaluation marking to the page text.
            Assert.Contains("Evaluation", page.Text)
        End Using
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub FailedConversionTracesTheJobWithoutItsPassword()
        Dim logs = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs")
        ' The parent folder is a fresh GUID that is never created, so the conversion must fail.
        Dim missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "invoicefpx.html")
        Dim p As New Process
        p.StartInfo.FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbPdfMaker.exe")
        p.StartInfo.UseShellExecute = False
        p.StartInfo.Arguments = Join({missing, "", Path.GetTempPath(), missing & ".pdf", "yes", "ann", "s3cret", "0"}, "%|@")
        p.Start()
        Assert.True(p.WaitForExit(60000))
        ' Takes the most recently written log file that contains a trace.
        Dim trace = Directory.GetFiles(logs).OrderBy(Function(f) File.GetLastWriteTime(f)).Select(Function(f) File.ReadAllText(f)).Last(Function(t) t.Contains("TRACE START"))
        ' The sixth and seventh fields appear as *** in the trace, while the final "0" is kept.
        Assert.Contains("%|@***%|@***%|@0", trace)
        Assert.DoesNotContain("s3cret", trace)
    End Sub
End Class
