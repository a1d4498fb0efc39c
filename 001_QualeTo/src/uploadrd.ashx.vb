Imports QualeTo.files
Imports System.Web
Imports Newtonsoft
Imports System.IO
Imports System.Web.UI
Imports System.IO.Path
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Data.SqlClient

''' <summary>
''' Takes posted files and checks them against limits held in an encrypted per-page cookie. It saves
''' them under random prefixes and replies with "OK_" and the saved names, or with a "FAIL_"
''' message.
''' </summary>
Public Class uploadrd
    Implements System.Web.IHttpHandler

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim n As dbConfig = New dbConfig
        Dim sallowedExt As String, smaxFileNumber As String

        Dim targetFolder As String = "uploads", smaxsize As String
        ' Site-wide defaults, replaced below by the control's own limits when its cookie entry
        ' supplies usable values.
        sallowedExt = n.Setup("RDallowedUploadExtensions", ".gif.png.jpg.jpeg.tif.tiff.pdf.mov.avi")
        smaxFileNumber = n.Setup("RDallowedUploadFileCount", 3)
        smaxsize = n.Setup("RDallowedUploadSizeMB", 10)


        Dim curUploadxml As System.Xml.XmlNode

        Dim axtend As String = ""
        Dim axcount As String = ""
        Dim axsize As String = ""

        Dim loc As System.Xml.XmlDocument = New XmlDocument()

        Dim lstFiles As New List(Of String)
        Dim i As Integer
        Dim dbxpage As String, cinput As String, ctrlID As String
        Dim sourceFile As HttpPostedFile
        Dim collection As HttpFileCollection = Nothing
        Dim totalsize As Long = 0

        collection = context.Request.Files

        Dim CurrentContext As HttpContext
        Dim Request As HttpRequest
        Dim form As Collections.Specialized.NameValueCollection
        Dim dbx As DBCookie = New DBCookie("")
        CurrentContext = HttpContext.Current
        Request = CurrentContext.Request
        form = Request.Form


        Try
            ctrlID = context.Request.QueryString("f")
            dbxpage = context.Request.QueryString("p")
            cinput = context.Request.QueryString("i")
            ' The cookie name is "dbx" plus the page value. An empty cookie means the session
            ' expired, so the handler stops before touching any file.
            Dim xx As String = dbx.ReadCookie("dbx" & dbxpage)
            If Len(xx) = 0 Then
                context.Response.Write("FAIL_Your upload session has expired.  Please reload this page and try again. Tech note:" & "dbx" & HttpUtility.HtmlEncode(dbxpage))
                Exit Sub
            End If
            Dim ctr As New encdec

            ' Decryption, XML parsing and the node lookups all share this Try. A bad key,
            ' malformed XML or a missing node (null reference) ends in "FAIL_Parameter error."
            ' with the exception text.
            Dim uploadState As String = ctr.AES_Decrypt(xx, (New dbConfig).Setup("uploadCookieKey"))
            Dim ctrlXml = New XmlDocument
            ctrlXml.LoadXml(uploadState)

            ' Matches the fileControl whose page attribute is "dbx" plus the page value and whose
            ' id child equals the f query value.
            curUploadxml = ctrlXml.SelectSingleNode("//fileControl[@page='" & "dbx" & dbxpage & "' and id='" & ctrlID & "']")
            targetFolder = curUploadxml.SelectSingleNode("targetFolder").FirstChild.InnerText
            If Len(targetFolder) = 0 Then targetFolder = "uploads"
            axtend = curUploadxml.SelectSingleNode("allowedext").InnerText
            axcount = curUploadxml.SelectSingleNode("allowedcount").InnerText
            axsize = curUploadxml.SelectSingleNode("allowedsize").InnerText

        Catch ex As Exception
            context.Response.Write("FAIL_Parameter error." & ex.Message)
            Exit Sub
        End Try

        ' The folder is resolved through Server.MapPath and must already exist; it is never
        ' created here.
        If System.IO.Directory.Exists(context.Server.MapPath(targetFolder)) = False Then
            context.Response.Write("FAIL_Target folder not found")
            Exit Sub
        End If

        ' An extension list of one character or less is ignored. Numeric count and size values
        ' replace the defaults, e.g. allowedsize "2.5" makes the limit 2.5.
        If Len(axtend) > 1 Then sallowedExt = axtend
        If IsNumeric(axcount) Then smaxFileNumber = CInt(axcount)
        If IsNumeric(axsize) Then smaxsize = CDbl(axsize)


        For i = 0 To collection.Count - 1

            sourceFile = collection(i)

            ' Uses the whole collection count, so the first iteration decides. With 3 allowed and
            ' 4 posted, it fails before any file is saved.
            If collection.Count > CDbl(smaxFileNumber) Then
                context.Response.Write("FAIL_" & "At most " & smaxFileNumber & " files can be uploaded.")
                Exit Sub
            End If
            ' Empty parts are skipped: they add no size and are never extension-checked.
            If (sourceFile.ContentLength > 0) Then
                totalsize += sourceFile.ContentLength
                Dim ext As String = System.IO.Path.GetExtension(sourceFile.FileName)

                If Not IsAllowedExtension(sallowedExt, ext) Then
                    context.Response.Write("FAIL_" & "Invalid file type:" & LCase(ext))
                    Exit Sub
                End If
            End If
        Next

        ' Size is in decimal megabytes. With a limit of 10, a total of 10,500,000 bytes gives 10.5
        ' and fails, while exactly 10,000,000 passes.
        If totalsize / 1000000 > smaxsize Then
            context.Response.Write("FAIL_" & "Total size of files exceeds the allowed limit of " & smaxsize & " MB.")
            Exit Sub
        End If

        ' Files are saved only after every check has passed. A save error midway still leaves the
        ' files already written on disk.
        For i = 0 To collection.Count - 1
            sourceFile = collection(i)
            If (sourceFile.ContentLength > 0) Then

                Dim prefix As String = Left(RandomString, 4)
                ' GetFileName drops any directory part the client sent with the name.
                Dim fileName = System.IO.Path.GetFileName(sourceFile.FileName)

                Dim uniqueFileName = prefix & "_" & fileName

                Try
                    sourceFile.SaveAs(context.Server.MapPath(System.IO.Path.Combine(targetFolder, uniqueFileName)))
                Catch ex As Exception
                    context.Response.Write("FAIL_" & "cannot save files." & ex.Message)
                    Exit Sub
                End Try

                lstFiles.Add(uniqueFileName)   'collect all file names.

                ' lstFiles will hold names of all uploaded files

            End If
        Next

        ' If every part was empty, the reply is just "OK_".
        context.Response.Write("OK_" + String.Join("*", lstFiles))
        ' Throw all file names in response   
        ' file1.gif*file2.pdf
        ' So delimeter * can be used to parse and get all file names after upload.

    End Sub

    ''' <summary>
    ''' Both sides are lowercased and leading dots are trimmed. ".JPG" against ".gif.png.jpg" yields
    ''' "jpg", which matches a split part. A name with no extension is rejected.
    ''' </summary>
    Private Shared Function IsAllowedExtension(ByVal allowedList As String, ByVal ext As String) As Boolean
        Dim wanted As String = LCase(ext).TrimStart("."c).Trim()
        If Len(wanted) = 0 Then Return False
        For Each part As String In LCase(allowedList).Split(New Char() {"."c, ","c, ";"c, " "c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
            If part.Trim() = wanted Then Return True
        Next
        Return False
    End Function

    Public Function RandomString()
        Dim s As String

        ' Base64 of the 16 GUID bytes is 24 characters ending in "==". Stripping "=", "+" and "/"
        ' leaves at most 22 characters, of which the caller keeps four.
        s = Convert.ToBase64String(System.Guid.NewGuid().ToByteArray())
        s = Replace(s, "=", "")
        s = Replace(s, "+", "")
        s = Replace(s, "/", "")

        Return s
    End Function

    ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            ' Returning False makes ASP.NET create a new handler instance for each request.
            Return False
        End Get
    End Property

End Class
