' Converts an HTML file into one PDF by cutting its body into groups of page-break pieces,
' rendering each group in parallel with HiQPdf and merging the results in group order.
' convertToPdf calls SplitHTML, which fills vhpages with self-contained HTML documents and sizes
' partPdfs to match, then starts one BackgroundWorker per group. Each worker runs RunOneThread,
' which renders its group through getDoc into its own partPdfs slot. HandleThreadCompletion counts
' finished workers down in thrCount, and the last one writes outputPDFPath. Progress, "OK" and
' "FAILED" go as text to a status file beside the output via sendUpdate, so set the public fields
' and credentials before calling convertToPdf, since every worker reads them.
Imports System.IO
Imports System.Text
Imports HiQPdf
Imports System.ComponentModel


Public Class dbHtmlToPdf
    Public pdfPageOrientation As String = "portrait"
    Public pdfPageSize As String = "A4"
    Public pdfBrowserWidth As Long = 100
    Public pdfBrowserHeight As Long
    Public pdfLoadHtmlTimeout As Long = 120
    Public pdfMarginLeft As Long = 0
    Public pdfMarginRight As Long = 0
    Public pdfMarginTop As Long = 0
    Public pdfMarginBottom As Long = 0
    ''' <summary>
    ''' Passed unchanged to the converter's ImagesCompression in getDoc.
    ''' </summary>
    Public HIQImageCompressionLevel = 0

    Public HTMLfilePath As String = ""
    Public outputPDFPath As String = ""
    Public pdfBaseURL As String = ""
    Public basePath As String = ""
    Public login As String = ""
    Public pass As String = ""
    Public statusFile As String = ""
    Private bFailedOnce As Boolean = False

    ''' <summary>
    ''' Counts progress events; each group reports once when its worker starts and once when it
    ''' finishes, so the count ends at numberOfParts * 2.
    ''' </summary>
    Dim iAction = 0
    Dim numberOfParts = 0
    ''' <summary>
    ''' Workers still outstanding; it is set to the group count before any worker starts and
    ''' decremented under bLock, so the completion that brings it to zero does the merge.
    ''' </summary>
    Dim thrCount = 0
    ''' <summary>
    ''' vhpages(i) holds the full HTML of group i and partPdfs(i) receives its rendered PDF bytes;
    ''' both arrays are sized together so their indices line up.
    ''' </summary>
    Dim vhpages() As Object
    Dim partPdfs

    ''' <summary>
    ''' Started in convertToPdf; its elapsed milliseconds form the third field of each progress
    ''' message.
    ''' </summary>
    Dim sw As New Stopwatch()

    Public Sub setLogin(ByVal inlogin)
        login = inlogin.ToString()
    End Sub


    ''' <summary>
    ''' The incoming value is first tried as AES ciphertext keyed on the machine name; if decryption
    ''' throws, it is kept as the plain password.
    ''' </summary>
    Public Sub setPass(ByVal inpass)
        Dim edc As New encdec
        Dim newpass As String = ""
        Try
            newpass = edc.AES_Decrypt(inpass, Environment.MachineName)
        Catch ex As Exception
            newpass = inpass
        End Try
        pass = newpass.ToString()
    End Sub


    ''' <summary>
    ''' Renders one page group. e.Argument is its index into vhpages and partPdfs.
    ''' </summary>
    Private Sub RunOneThread(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Once any worker has recorded a failure, later workers skip rendering.
        If Len(sFailed) > 0 Then Exit Sub

        Try

            'e.Argument contains the index of the page group to convert
            Dim x As Long = CInt(e.Argument.ToString())


            ' iAction is shared by all workers, so the increment and the message built from it are
            ' locked together to keep the counts in order; with 3 groups the messages run from
            ' 1/6/ms up to 6/6/ms.
            SyncLock bLock

                iAction += 1

                Dim c = iAction & "/" & numberOfParts * 2 & "/" & sw.ElapsedMilliseconds
                sendUpdate(c)
            End SyncLock

            Dim idata As Byte() = getDoc(x)

            ' Each worker writes only its own slot of partPdfs, so the slots need no lock.
            partPdfs(x) = idata


            'Return that argument as a return value
            e.Result = e.Argument.ToString()

        Catch ex As Exception
            ' The recorded failure is announced as FAILED by the completion handler, once only.
            sFailed = ex.ToString
            sFailedShort = ex.Message
            bCompleted = True
        End Try
    End Sub

    ''' <summary>
    ''' Runs after each worker finishes; the lock guards thrCount, iAction and the merge, so only
    ''' one completion can reach thrCount = 0 and build the output.
    ''' </summary>
    Private Sub HandleThreadCompletion(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        SyncLock bLock
            Try
                Dim val As String = e.Result.ToString()

                thrCount -= 1
                iAction += 1

                Dim c = iAction & "/" & numberOfParts * 2 & "/" & sw.ElapsedMilliseconds
                sendUpdate(c)

                If thrCount = 0 Then
                    Dim hMaxPage As Integer = UBound(vhpages)
                    Dim targetPdfPath As String = outputPDFPath
                    Dim outPDFDocument As PdfDocument = New PdfDocument()
                    outPDFDocument.SerialNumber = "YOUR-HIQPDF-SERIAL-NUMBER"
                    outPDFDocument.CloseExternalDocuments = True

                    ' Parts are appended by index, not in the order the workers finished, so the
                    ' page order follows the source HTML.
                    For hpage As Integer = 0 To hMaxPage
                        Dim idata As Byte() = partPdfs(hpage)
                        Dim partDocument As PdfDocument = New PdfDocument()
                        partDocument.SerialNumber = "YOUR-HIQPDF-SERIAL-NUMBER"
                        partDocument = PdfDocument.FromStream(New System.IO.MemoryStream(idata))
                        outPDFDocument.AddDocument(partDocument)
                    Next

                    outPDFDocument.WriteToFile(targetPdfPath)
                    outPDFDocument.Close()
                    ' OK is written only after the file is saved, so a reader of the status file
                    ' can take it as the signal that the PDF is ready.
                    sendUpdate("OK")
                    bCompleted = True
                End If
            Catch ex As Exception
                sFailed = ex.ToString
                sFailedShort = ex.Message
                bCompleted = True
            End Try

        End SyncLock

        ' bFailedOnce keeps FAILED from being written by more than one completion.
        If Len(sFailed) > 0 And Not bFailedOnce Then

            Try
                SyncLock bLock
                    bFailedOnce = True
                    sendUpdate("FAILED")
                End SyncLock
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless standAlone is "no". updateStatus returns True when the write failed, so
    ''' the loop retries every 100 ms until a write succeeds or about 10 seconds have passed.
    ''' </summary>
    Public Sub sendUpdate(ByVal mystatus)
        If standAlone <> "no" Then Exit Sub
        Dim iret = updateStatus(mystatus)
        Dim l As Long = 0
        Dim startTime = DateTime.Now
        While iret And l < 10
            Threading.Thread.Sleep(100)
            l = DateDiff(DateInterval.Second, startTime, Now)
            iret = updateStatus(mystatus)
        End While

    End Sub

    Public Function updateStatus(ByVal mystatus) As Boolean
        updateStatus = False

        statusFile = Replace(outputPDFPath, ".pdf", ".progress", , , vbTextCompare)
        statusFile = Replace(statusFile, Path.DirectorySeparatorChar & "uploads" & Path.DirectorySeparatorChar, Path.DirectorySeparatorChar & "uplprogress" & Path.DirectorySeparatorChar, , , vbTextCompare)
        Try
            System.IO.File.WriteAllText(statusFile, mystatus)
            updateStatus = False
        Catch ex As Exception
            ' True signals failure here, which is the condition sendUpdate loops on.
            updateStatus = True
        End Try

    End Function

    Private Function getDoc(ByVal idPageGroup As Long) As Byte()
        ' A new converter per call keeps the parallel workers from sharing one converter instance.
        Dim htmlToPdfConverter As HtmlToPdf = New HtmlToPdf()
        htmlToPdfConverter.SerialNumber = "YOUR-HIQPDF-SERIAL-NUMBER"
        htmlToPdfConverter.HttpCookies.AddCookie("IDBrowser", "YOUR-IDBROWSER-COOKIE-VALUE")
        htmlToPdfConverter.HttpHeaders.AddRequestHeader("PDFConsole", "GalbeZa")

        htmlToPdfConverter.Document.PageOrientation = GetSelectedPageOrientation()
        htmlToPdfConverter.Document.PageSize = GetSelectedPageSize()
        htmlToPdfConverter.BrowserWidth = pdfBrowserWidth

        htmlToPdfConverter.Document.Margins.Top = pdfMarginTop
        htmlToPdfConverter.Document.Margins.Left = pdfMarginLeft
        htmlToPdfConverter.Document.Margins.Bottom = pdfMarginBottom
        htmlToPdfConverter.Document.Margins.Right = pdfMarginRight

        htmlToPdfConverter.Document.ImagesCompression = HIQImageCompressionLevel


        ' Credentials are sent only when a login was set; pass is used as setPass stored it.
        If Len(login) > 0 Then
            htmlToPdfConverter.Authentication.Username = login
            htmlToPdfConverter.Authentication.Password = pass
        End If

        Dim pdfOutBytes As Byte() = Nothing


        ' pdfBaseURL resolves relative links, images and styles in the group's HTML.
        pdfOutBytes = htmlToPdfConverter.ConvertHtmlToMemory(vhpages(idPageGroup), pdfBaseURL)
        Return pdfOutBytes

    End Function

    ''' <summary>
    ''' Returns as soon as the workers are started; completion is signalled through bCompleted and
    ''' the status file.
    ''' </summary>
    Public Sub convertToPdf()
        sw.Start()
        Try
            SplitHTML(HTMLfilePath)
        Catch ex As Exception
            ' Any error while splitting falls back to converting the whole file as a single group.
            ' For example, a file with no "<table" gives Left a length of -1, which throws.
            ReDim vhpages(0)
            vhpages(0) = System.IO.File.ReadAllText(HTMLfilePath, System.Text.Encoding.UTF8)
            ReDim partPdfs(0)
        End Try

        Dim hMaxPage As Integer = UBound(vhpages)
        ' thrCount is set before the first worker starts, so an early completion cannot see zero.
        thrCount = hMaxPage + 1
        numberOfParts = thrCount

        Dim i As Integer
        For i = 0 To hMaxPage

            Dim work As New BackgroundWorker
            ' Tell the background worker the name of the DoWork event handler
            AddHandler work.DoWork, AddressOf RunOneThread
            ' Tell the background worker the name of the Completed event handler
            AddHandler work.RunWorkerCompleted, AddressOf HandleThreadCompletion
            ' Run the code
            work.RunWorkerAsync(i)

        Next

    End Sub

    Private Function GetSelectedPageSize() As HiQPdf.PdfPageSize
        ' Names that match no case below fall back to A4.
        Dim result As HiQPdf.PdfPageSize = HiQPdf.PdfPageSize.A4

        Select Case pdfPageSize
            Case "A0"
                result = HiQPdf.PdfPageSize.A0
                Exit Select
            Case "A1"
                result = HiQPdf.PdfPageSize.A1
                Exit Select
            Case "A10"
                result = HiQPdf.PdfPageSize.A10
                Exit Select
            Case "A2"
                result = HiQPdf.PdfPageSize.A2
                Exit Select
            Case "A3"
                result = HiQPdf.PdfPageSize.A3
                Exit Select
            Case "A4"
                result = HiQPdf.PdfPageSize.A4
                Exit Select
            Case "A5"
                result = HiQPdf.PdfPageSize.A5
                Exit Select
            Case "A6"
                result = HiQPdf.PdfPageSize.A6
                Exit Select
            Case "A7"
                result = HiQPdf.PdfPageSize.A7
                Exit Select
            Case "A8"
                result = HiQPdf.PdfPageSize.A8
                Exit Select
            Case "A9"
                result = HiQPdf.PdfPageSize.A9
                Exit Select
            Case "ArchA"
                result = HiQPdf.PdfPageSize.ArchA
                Exit Select
            Case "ArchB"
                result = HiQPdf.PdfPageSize.ArchB
                Exit Select
            Case "ArchC"
                result = HiQPdf.PdfPageSize.ArchC
                Exit Select
            Case "ArchD"
                result = HiQPdf.PdfPageSize.ArchD
                Exit Select
            Case "ArchE"
                result = HiQPdf.PdfPageSize.ArchE
                Exit Select
            Case "B0"
                result = HiQPdf.PdfPageSize.B0
                Exit Select
            Case "B1"
                result = HiQPdf.PdfPageSize.B1
                Exit Select
            Case "B2"
                result = HiQPdf.PdfPageSize.B2
                Exit Select
            Case "B3"
                result = HiQPdf.PdfPageSize.B3
                Exit Select
            Case "B4"
                result = HiQPdf.PdfPageSize.B4
                Exit Select
            Case "B5"
                result = HiQPdf.PdfPageSize.B5
                Exit Select
            Case "Flsa"
                result = HiQPdf.PdfPageSize.Flsa
                Exit Select
            Case "HalfLetter"
                result = HiQPdf.PdfPageSize.HalfLetter
                Exit Select
            Case "Ledger"
                result = HiQPdf.PdfPageSize.Ledger
                Exit Select
            Case "Legal"
                result = HiQPdf.PdfPageSize.Legal
                Exit Select
            Case "Letter"
                result = HiQPdf.PdfPageSize.Letter
                Exit Select
            Case "Letter11x17"
                result = HiQPdf.PdfPageSize.Letter11x17
                Exit Select
            Case "Note"
                result = HiQPdf.PdfPageSize.Note
                Exit Select
        End Select

        Return result
    End Function

    Private Function GetSelectedPageOrientation() As HiQPdf.PdfPageOrientation
        ' Only the value "portrait" gives portrait; any other value gives landscape.
        Return If(pdfPageOrientation = "portrait", HiQPdf.PdfPageOrientation.Portrait, HiQPdf.PdfPageOrientation.Landscape)
    End Function

    ''' <summary>
    ''' Keeps everything before the first "&lt;table" as a shared head and everything from the first
    ''' "&lt;/body" on as a shared tail. It then splits the middle at the page-break divider and
    ''' wraps each group of pieces in that head and tail, so each group renders as a complete
    ''' document.
    ''' </summary>
    Private Sub SplitHTML(ByVal infile)


        Dim sB As String = "<div style=*height:1px;page-break-before:always*>&nbsp;</div>"

        ' The asterisks become double quotes, and the split below is binary, so the divider must
        ' match the file's markup exactly.
        Dim splitBy As String = Replace(sB, "*", Chr(34), , , vbTextCompare)

        Dim iPages As Double
        Dim myInnerHTML As String

        Dim htail As String
        Dim hhead As String

        myInnerHTML = System.IO.File.ReadAllText(infile, System.Text.Encoding.UTF8)
        Dim ift = InStr(myInnerHTML, "<table", vbTextCompare)
        hhead = Left(myInnerHTML, ift - 1)

        ift = InStr(myInnerHTML, "</body", vbTextCompare)

        htail = Mid(myInnerHTML, ift)

        ' Replace removes every occurrence of the head and tail text, not only the first.
        myInnerHTML = Replace(myInnerHTML, hhead, "")
        myInnerHTML = Replace(myInnerHTML, htail, "")

        Dim vT() As String = Split(myInnerHTML, splitBy, , vbBinaryCompare)

        Dim iT As Integer = UBound(vT)

        Dim piecesPerGroup As Integer
        piecesPerGroup = 8

        ' The group count is the number of pieces divided by 8, rounded up: 20 pieces give 2.5, so
        ' there are 3 groups of 8, 8 and 4.
        iPages = (iT + 1) / piecesPerGroup

        If iPages = CInt(iPages) Then
            iPages = CInt(iPages)
        Else
            iPages = Int(iPages) + 1
        End If

        ReDim vhpages(iPages - 1)
        ReDim partPdfs(iPages - 1)


        Dim t As Long = 0
        Dim page As Integer = 0
        Dim sTable As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim i As Integer
        For i = 0 To iT
            sTable.Append(vT(i))
            ' The divider is put back between pieces inside a group but dropped at a group
            ' boundary and after the last piece, since each group becomes a separate PDF.
            If t = piecesPerGroup - 1 Then
                t = 0
                vhpages(page) = sTable.ToString()
                page = page + 1
                sTable.Clear()
            Else
                t = t + 1
                If i < iT Then sTable.Append(splitBy)
            End If
        Next

        ' Leftover pieces that did not fill a whole group go into the last slot; with 20 pieces,
        ' that is pieces 16 to 19 in vhpages(2).
        If sTable.ToString().Length > 0 Then
            vhpages(page) = vhpages(page) & sTable.ToString()
        End If


        For i = 0 To UBound(vhpages)
            vhpages(i) = hhead & vhpages(i) & htail
        Next
    End Sub

End Class
