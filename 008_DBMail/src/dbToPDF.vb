Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml
Imports WebSupergoo.ABCpdf8
Imports System.Drawing.Drawing2D

Public Class dbToPDF

    ''' <summary>
    ''' Selects the conversion route: "hiqpdf" hands the work to an external process, and any other
    ''' value renders in-process through ABCpdf using the layout values from the action node.
    ''' </summary>
    Public pdfMode As String = "hiqpdf"
    ''' <summary>
    ''' Appended as the last field of the external converter's argument string.
    ''' </summary>
    Public HIQImageCompressionLevel = 0
    Public Sub ConvertToPDF(actionNode As XmlNode)

        Dim attPath = actionNode.SelectSingleNode("attPath").FirstChild.InnerText

        ' Replaces every occurrence, ignoring case, so "C:\out\Report.HTML" becomes
        ' "C:\out\Report.pdf".
        Dim pdfFilePhysical As String = Replace(attPath, ".html", ".pdf", 1, -1, CompareMethod.Text)
        Dim login = actionNode.SelectSingleNode("login").InnerText
        Dim pass = actionNode.SelectSingleNode("pass").InnerText
        ' Login and pass are read for both routes but used only by the external process; the
        ' layout nodes below are read only on the ABCpdf route.
        If pdfMode = "hiqpdf" Then
            ConvertUsingHIQPDF(attPath, pdfFilePhysical, login, pass)
            Exit Sub
        End If

        Dim insetX = actionNode.SelectSingleNode("insetX").InnerText
        Dim insetY = actionNode.SelectSingleNode("insetY").InnerText
        Dim magnifyX = actionNode.SelectSingleNode("magnifyX").InnerText
        Dim magnifyY = actionNode.SelectSingleNode("magnifyY").InnerText
        Dim anchorX = actionNode.SelectSingleNode("anchorX").InnerText
        Dim anchorY = actionNode.SelectSingleNode("anchorY").InnerText

        Dim rotateAngle = actionNode.SelectSingleNode("rotateAngle").InnerText
        Dim rotateAnchorX = actionNode.SelectSingleNode("rotateAnchorX").InnerText
        Dim rotateAnchorY = actionNode.SelectSingleNode("rotateAnchorY").InnerText
        Dim pageRotateAngle = actionNode.SelectSingleNode("pageRotateAngle").InnerText


        Me.ConvertToPDFExec(attPath, pdfFilePhysical, insetX, insetY, magnifyX, magnifyY, anchorX, anchorY, rotateAngle, rotateAnchorX, rotateAnchorY, pageRotateAngle)

    End Sub
    ''' <summary>
    ''' Parameters are untyped and arrive as XML text, so numeric values are converted with CDbl or
    ''' implicit conversion at the point of use.
    ''' </summary>
    Private Sub ConvertToPDFExec(HTML_FILE_URL, PDF_FILE_URL, INSETX, INSETY, MAGNIFYX, MAGNIFYY, ANCHORX, ANCHORY, rotateAngle, rotateAnchorX, rotateAnchorY, pageRotateAngle)
        Dim sw = System.Diagnostics.Stopwatch.StartNew()
        XSettings.InstallRedistributionLicense("YOUR-ABCPDF-LICENSE-KEY")
        Dim pdfDoc As New Doc()

        pdfDoc.HtmlOptions.Engine = EngineType.MSHtml
        Dim htmlFileName As String = HTML_FILE_URL
        pdfDoc.HtmlOptions.Timeout = 5000
        pdfDoc.HtmlOptions.RetryCount = 2
        ' The inset and transforms are set before content is added, so the first page and every
        ' chained page render inside the same reduced rectangle with the same magnify and rotate.
        pdfDoc.Rect.Inset(INSETX, INSETY)
        pdfDoc.Page = pdfDoc.AddPage()
        pdfDoc.Transform.Magnify(MAGNIFYX, MAGNIFYY, CDbl(ANCHORX), CDbl(ANCHORY))
        pdfDoc.Transform.Rotate(CDbl(rotateAngle), CDbl(rotateAnchorX), CDbl(rotateAnchorY))


        Dim theID As Integer = pdfDoc.AddImageUrl(htmlFileName)

        ' While content remains, each pass adds a page and continues the same flow onto it.
        While pdfDoc.Chainable(theID)
            pdfDoc.Page = pdfDoc.AddPage()
            theID = pdfDoc.AddImageToChain(theID)
        End While

        ' Pages are numbered from 1; each page is flattened in turn.
        For i As Integer = 1 To pdfDoc.PageCount
            pdfDoc.PageNumber = i
            pdfDoc.Flatten()

        Next
        Dim objpos As Integer
        pageRotateAngle = CStr(pageRotateAngle)
        ' The rotation goes on the root Pages node, so pages inherit it; "0" leaves the pages
        ' unrotated.
        If pageRotateAngle <> "0" Then
            objpos = pdfDoc.GetInfo(pdfDoc.Root, "Pages")
            pdfDoc.SetInfo(objpos, "/Rotate", pageRotateAngle)
        End If

        pdfDoc.Save(PDF_FILE_URL)
        pdfDoc.Clear()
        pdfDoc.Dispose()

    End Sub
    Private Sub ConvertUsingHIQPDF(htmlFilePhysical, pdfFilePhysical, login, pass)
        Dim pdfpath As String
        ' Reads the file with the system default encoding and overwrites it in place as UTF-8
        ' before the external tool reads it.
        Dim strContents As String = System.IO.File.ReadAllText(htmlFilePhysical, System.Text.Encoding.Default)
        Dim themessage As Byte() = System.Text.Encoding.UTF8.GetBytes(strContents)
        System.IO.File.WriteAllBytes(htmlFilePhysical, themessage)
        Dim arg As String
        Dim p As New Process
        Dim sMessage As String = ""
        p.StartInfo.CreateNoWindow = True
        p.StartInfo.UseShellExecute = False

        pdfpath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbPdfMaker.exe")
        arg = ""
        ' Eight fields separated by "%|@": HTML path, two empty fields, PDF path, "yes", login,
        ' pass, compression level.
        arg = arg & htmlFilePhysical & "%|@"
        arg += "%|@"
        arg += "%|@"
        arg = arg & pdfFilePhysical & "%|@"
        arg += "yes" & "%|@"
        arg = arg & login & "%|@"
        arg = arg & pass & "%|@"
        arg = arg & HIQImageCompressionLevel

        ' Spaces become "~|~" so the whole string is passed as one space-free argument.
        p.StartInfo.Arguments = Replace("" & arg & "", " ", "~|~")
        p.StartInfo.FileName = pdfpath

        ' Returns without waiting, so the PDF may not exist yet when this method ends.
        p.Start()
    End Sub

End Class
