Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports WebSupergoo.ABCpdf8

Public Class dbPDF

    Private oLog As New dbLogs


    Private Function GetFileHTML(HTML_FILE_URL, fullyQualifiedUrl)

        Dim outHTML As String
        Dim sAppPath As String
        sAppPath = HttpContext.Current.Server.MapPath(HTML_FILE_URL)

        Dim p1 As Integer = InStr(sAppPath, Path.DirectorySeparatorChar & "uploads")
        sAppPath = "file://" & Left(sAppPath, p1 - 1)

        Dim p2 As Integer = InStr(fullyQualifiedUrl, "/uploads")
        Dim sSiteUrl As String = Left(fullyQualifiedUrl, p2 - 1)

        Dim oFile As New DBFile
        oFile.filePath = HttpContext.Current.Server.MapPath(HTML_FILE_URL)
        oFile.ReadFromFile()

        outHTML = oFile.fileContent
        outHTML = Replace(outHTML, sSiteUrl, sAppPath, , , CompareMethod.Text)

        Return outHTML

    End Function

    ''' <summary>
    ''' All the numeric arguments arrive as strings and pass through CDbl, so non-numeric text
    ''' throws. The inset, the first page and the transform are applied before the content is added,
    ''' so they govern its placement.
    ''' </summary>
    Public Sub ConvertToPDF(HTML_FILE_URL As String, PDF_FILE_URL As String, INSETX As String, INSETY As String, MAGNIFYX As String, MAGNIFYY As String, ANCHORX As String, ANCHORY As String, rotateAngle As String, rotateAnchorX As String, rotateAnchorY As String, pageRotateAngle As String)


        Dim imageChain As Integer
        Dim iPagesID As Integer

        XSettings.InstallRedistributionLicense("ABCPDF_LICENSE_KEY_PLACEHOLDER")

        Dim ADoc As New WebSupergoo.ABCpdf8.Doc
        With ADoc

            .HtmlOptions.Engine = EngineType.MSHtml

            Dim fullyQualifiedUrl As String

            fullyQualifiedUrl = ConvertRelativeUrlToAbsoluteUrl(HTML_FILE_URL)

            ' Ensure that Abcpdf has 5 seconds to render the page before timeout occurs 
            .HtmlOptions.Timeout = 5000

            ' Retry up to 2 times, if not rendered correctly by ABCpdf
            .HtmlOptions.RetryCount = 2

            .Rect.Inset(CDbl(INSETX), CDbl(INSETY))

            .Page = .AddPage()

            .Transform.Magnify(CDbl(MAGNIFYX), CDbl(MAGNIFYY), CDbl(ANCHORX), CDbl(ANCHORY))
            .Transform.Rotate(CDbl(rotateAngle), CDbl(rotateAnchorX), CDbl(rotateAnchorY))


            Dim oDb As New dbConfig
            oDb.selectPath = "//setup"
            ' A pdfMethod of "url" renders the live page; any other value renders the file's HTML
            ' through GetFileHTML.
            Dim method As String = oDb.GetValue("pdfMethod", True)

            ' authenticate the doc object
            Try

                Dim oDbc As New dbConfig
                Dim a As String = HttpContext.Current.Request.QueryString("ac")
                ' The qcode attribute is lower-cased but the "ac" value is only stripped of
                ' apostrophes, so only an all-lowercase value can match. Any failure leaves the
                ' document without logon details.
                oDbc.selectPath = "//entryPoint[translate(@qcode, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz') = '" & Replace(a, "'", "") & "']"
                Dim userName As String = oDbc.GetValue("loginUser", False)
                Dim password As String = oDbc.GetValue("loginPassword", False)
                .HtmlOptions.LogonName = userName
                .HtmlOptions.LogonPassword = password

            Catch ex As Exception

            End Try

            If method = "url" Then
                imageChain = .AddImageUrl(fullyQualifiedUrl)
            Else
                Dim html As String = GetFileHTML(HTML_FILE_URL, fullyQualifiedUrl)
                imageChain = .AddImageHtml(html)
            End If


            ' Each rendered area is framed, and while content remains chainable, a new page is
            ' added and the chain continues, so long HTML spans as many pages as it needs.
            Do

                .FrameRect()

                If .Chainable(imageChain) Then

                    .Page = .AddPage()

                    imageChain = .AddImageToChain(imageChain)

                Else
                    Exit Do

                End If

            Loop

            'Flatten everypage..
            For pagenumber As Integer = 1 To .PageCount

                ' Every page is flattened once layout is complete, with page numbers counted from
                ' 1.
                .PageNumber = pagenumber

                .Flatten()

            Next

            ' Unless the angle is "0", /Rotate is set on the root Pages node, which applies it to
            ' pages that inherit it.
            If Not pageRotateAngle = "0" Then

                iPagesID = .GetInfo(.Root, "Pages")

                ' set all pages to rotatePPageAngle
                .SetInfo(iPagesID, "/Rotate", pageRotateAngle)

            End If

            .Save(HttpContext.Current.Server.MapPath(PDF_FILE_URL))

            ' TIDY UP RESOURCES
            ADoc = Nothing


        End With

    End Sub

    Public Function ConvertRelativeUrlToAbsoluteUrl(ByVal relativeUrl As String) As String

        ' Create a new Uri object based on the Url of the page making the call
        Dim sourceUri As New Uri(HttpContext.Current.Request.Url, relativeUrl)
        Dim returnString As String = sourceUri.AbsoluteUri
        ' Return the Uri as a string. This method automatically resolves the relativeUrl
        ' to a full url. Including the domain
        Return returnString

    End Function

End Class
