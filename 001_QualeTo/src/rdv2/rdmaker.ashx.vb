Imports System.IO
Imports System.Web

Namespace rdv2
''' <summary>
''' Handles every request to this handler in one of three ways. A delfile query deletes a file. A
''' dbfileName query releases a page lock and a site-root lock. Otherwise the posted XML body names
''' a command in its dbcmd element, and the matching db* function's string result is written back as
''' text/plain.
''' </summary>
Public Class rdmaker : Implements System.Web.IHttpHandler
    Public delfile

    Dim oLogs As New dbLogs
    ''' <summary>
    ''' Site folder relative to sites for the current request, stored with "/" turned into "" so
    ''' that site &amp; "/" &amp; name gives "/name" rather than "//name". The db* functions read
    ''' this field instead of taking a parameter, so ProcessRequest must set it before dispatching.
    ''' IsReusable returns False, so a new instance is created for each request.
    ''' </summary>
    Private site As Object = ""

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements IHttpHandler.ProcessRequest
        Dim html As String = ""
        ' Later MapPath and DirectoryInfo calls under sites expect this folder to exist.
        If Not IO.Directory.Exists(context.Server.MapPath("sites")) Then
            IO.Directory.CreateDirectory(context.Server.MapPath("sites"))
        End If

        context.Response.ContentType = "text/plain"

        ' The value is decoded with JScript unescape (%XX and %uXXXX) and mapped from the
        ' application path. inSites throws instead of returning for a path outside the sites
        ' folder, so File.Delete only runs on paths under sites.
        If Len(context.Request.QueryString("delfile")) > 0 Then
            Dim delThis = Microsoft.JScript.GlobalObject.unescape(context.Request.QueryString("delfile"))
            IO.File.Delete(inSites(context.Server.MapPath(delThis), context))
            context.Response.Write("OK")
            Exit Sub
        End If
        Dim dbfileName, rootName, key
        ' Releases both the page lock and the site-root lock for the given key. unlockIt leaves a
        ' lock held by another key in place but still answers OK, so this branch always writes OK
        ' once it gets past the unlock calls.
        If Len(context.Request.QueryString("dbfileName")) > 0 Then
            dbfileName = Microsoft.JScript.GlobalObject.unescape(context.Request.QueryString("dbfileName"))
            rootName = Microsoft.JScript.GlobalObject.unescape(context.Request.QueryString("rootName"))
            key = context.Request.QueryString("mykey")
            site = Microsoft.JScript.GlobalObject.unescape(context.Request.QueryString("site"))
            ' With site "/" and dbfileName "index.html" the lock key is "/index.html". With site
            ' "/shop" it is "/shop/index.html", the same form that dbFileOpen and dbFileSave
            ' build.
            If site = "/" Then site = ""
            Dim dbf = site & "/" & dbfileName
            Dim rtf = site & "/" & rootName
            unlockIt(dbf, key, context)
            unlockIt(rtf, key, context)
            context.Response.Write("OK")
            Exit Sub
        End If


        'decipher postData to find command
        Try
            Dim cmd As String
            Dim xmlresponse As String
            Dim data As String = ""
            Dim dbFileDoc As Xml.XmlDocument
            Dim wsdl As String

            Dim myMemoryStream As New IO.MemoryStream()
            context.Request.InputStream.CopyTo(myMemoryStream)

            ' CopyTo leaves the stream positioned at its end. Without rewinding it, ReadToEnd
            ' would return "" and LoadXml would fail.
            myMemoryStream.Position = 0

            Using reader As New IO.StreamReader(myMemoryStream)
                data = reader.ReadToEnd()
            End Using

            dbFileDoc = New Xml.XmlDocument
            dbFileDoc.LoadXml(data)
            ' A body with no dbcmd element makes SelectSingleNode return Nothing. InnerText then
            ' throws, and the general Catch below writes the exception message as the response.
            cmd = dbFileDoc.SelectSingleNode("//dbcmd").InnerText
            ' A site element in the body replaces any earlier value. Without one, site stays ""
            ' and paths resolve to the sites root.
            site = "" 'capture site
            If Not IsNothing(dbFileDoc.SelectSingleNode("//site")) Then

                site = dbFileDoc.SelectSingleNode("//site").InnerText
                If site = "/" Then site = ""
            End If
            xmlresponse = ""
            ' A command not listed here leaves xmlresponse as "", so the client gets an empty
            ' body.
            Select Case cmd
                Case "open"
                    xmlresponse = dbFileOpen(dbFileDoc, context)

                Case "lock"

                    xmlresponse = dbFileLock(dbFileDoc, context)
                Case "unlock"

                    xmlresponse = dbFileUnlock(dbFileDoc, context)
                Case "save"

                    xmlresponse = dbFileSave(dbFileDoc, context)
                Case "saveas"
                    ' Same save path, but bSaveAs makes dbFileSave refuse a file that already
                    ' exists.
                    xmlresponse = dbFileSave(dbFileDoc, context, True)
                Case "folders"
                    xmlresponse = dbGetFolders(dbFileDoc, context)
                Case "files"
                    xmlresponse = dbGetFiles(dbFileDoc, context)
                Case "setsite"
                    xmlresponse = dbSetSite(dbFileDoc, context)
                Case "deletefiles"
                    xmlresponse = dbDeleteFiles(dbFileDoc, context)
                Case "getthemes"
                    xmlresponse = dbGetThemes(dbFileDoc, context)
                Case "publish"
                    xmlresponse = dbPublish(dbFileDoc, context)


            End Select
            context.Response.Write(xmlresponse)

        Catch ex1 As IO.DirectoryNotFoundException
            oLogs.LogToFile(ex1.ToString, , "~/debug")
            context.Response.Write("Directory not found")
        Catch ex2 As IO.FileNotFoundException
            oLogs.LogToFile(ex2.ToString, , "~/debug")
            context.Response.Write("File not found")
        Catch ex As Exception
            oLogs.LogToFile(ex.ToString, , "~/debug")
            context.Response.Write(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Returns the Places script tag only when geoloc is exactly the string "true"; any other value
    ''' gives "".
    ''' </summary>
    Public Function getGooglePlacesLink(geoloc)
        If geoloc <> "true" Then
            Return ""
        End If
        Dim link = "<script type='text/javascript'  src='https://maps.googleapis.com/maps/api/js?key=GOOGLEKEY&callback=initMap&libraries=places' async defer></script>"

        Return link
    End Function

    ''' <summary>
    ''' Loads rdtemplate.dbais and stores it as CDATA under the rd element. It fills the metaLinks
    ''' element from the page's meta file plus the optional Places script, then posts the
    ''' dbWebService element's outer XML to webservice.ashx. It returns either the service's reply
    ''' or the exception message, so callers cannot tell the two apart by type.
    ''' </summary>
    Public Function dbPublish(oXml As Xml.XmlDocument, context As Web.HttpContext) As String
        Dim dbhtml As String = ""
        Dim postpath = context.Request.Url.AbsoluteUri.ToLower
        Dim webserviceName As String
        Dim metaLinks As String
        Dim designFile, metaFile, metaLocalFile As String ' les in xml
        Dim cdata As Xml.XmlCDataSection
        Dim designFolder, partns() As String
        Dim envelope As Xml.XmlNode
        Dim wsuri As String
        Dim version As String
        'Determine webservice link:
        Dim pathpts() As String = postpath.Split("/")
        Dim n As Integer = UBound(pathpts)
        version = LCase(pathpts(n - 1))
        webserviceName = version & "/rdmaker.ashx"
        'append template to put into dbWebService
        Dim template = IO.File.OpenText(context.Server.MapPath("rdtemplate.dbais")).ReadToEnd

        template = Replace(template, "../", "")
        template = Replace(template, "---VERSIONFOLDER---", version) ' so webservice can load correct version folder
        designFolder = oXml.SelectSingleNode("//designFolder").InnerText
        metaLinks = "" '<-google places only atm
        'metatags...
        Try
            ' A missing geoloc element makes InnerText throw; the Catch turns that into no extra
            ' links.
            Dim geoloc = oXml.SelectSingleNode("//geoloc").InnerText
            metaLinks = getGooglePlacesLink(geoloc)

        Catch ex As Exception
            metaLinks = ""

        End Try
        designFile = oXml.SelectSingleNode("//designFile").InnerText
        ' The value is expected with a leading and a trailing slash. For example, "/shop/cakes/"
        ' becomes "shop/cakes/", then "shop/cakes", then "shop-cakes", the same folder naming that
        ' dbSetSite uses under res.
        designFolder = Mid(designFolder, 2)
        designFolder = Left(designFolder, Len(designFolder) - 1)
        partns = Split(designFolder, "/")
        designFolder = Join(partns, "-") 'root virtual folder name

        ' For designFolder "shop-cakes" and designFile "index", this is
        ' "res/shop-cakes/meta/index.meta", read relative to the folder above this handler's
        ' folder.
        metaLocalFile = "res/" & designFolder & "/meta/" & designFile & ".meta"


        metaFile = ""
        If IO.File.Exists(context.Server.MapPath("../" & metaLocalFile)) Then
            metaFile = IO.File.ReadAllText(context.Server.MapPath("../" + metaLocalFile))
            ' The metaLinks element must already have a child node, because its FirstChild
            ' receives the text. The meta file's content comes before the Places script.
            oXml.SelectSingleNode("//metaLinks").FirstChild.InnerText = metaFile & metaLinks
        Else
            oXml.SelectSingleNode("//metaLinks").FirstChild.InnerText = metaLinks
        End If

        ' CDATA keeps the template's markup from being parsed as XML. The template reaches the web
        ' service only if the rd element lies inside dbWebService, since only that element's outer
        ' XML is uploaded.
        envelope = oXml.CreateNode("element", "template", "")
        cdata = oXml.CreateCDataSection(template)
        envelope.AppendChild(cdata)
        oXml.SelectSingleNode("//rd").AppendChild(envelope)
        Dim wc As New WebClient2
        wc.Encoding = System.Text.Encoding.UTF8
        Dim ss = GetCurrentURL()
        wsuri = Replace(LCase(ss), webserviceName, "webservice.ashx")
        Dim result As String = ""
        Dim wsdl = oXml.SelectSingleNode("//dbWebService").OuterXml
        ' ServicePointManager.SecurityProtocol is process-wide, so this setting also applies to
        ' every later outgoing connection in the application domain.
        If Left(LCase(wsuri), 5) = "https" Then
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Ssl3 Or Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
        End If
        Try
            result = wc.UploadString(wsuri, wsdl) 'this is the zip file
        Catch ex As Exception
            result = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Asks the web service to remove the database records first. Only when its message is exactly
    ''' the success text are the listed files backed up and deleted under the site folder. The
    ''' result is an HTML report in either case.
    ''' </summary>
    Public Function dbDeleteFiles(oXml As Xml.XmlDocument, context As Web.HttpContext) As String
        Dim retstr As String
        Dim noFilesDeleted = "<p class='smallf'>No files have been deleted.</p>"
        ' If either element is missing, the check throws and the exception is swallowed here.
        ' Processing then continues, and a missing site element fails at the read below, where
        ' ProcessRequest's Catch reports it.
        Try
            If Len(oXml.SelectSingleNode("//dbfilesToDelete").InnerText) < 1 Then
                Return noFilesDeleted
            End If
            If Len(oXml.SelectSingleNode("//site").InnerText) < 1 Then
                Return noFilesDeleted
            End If
        Catch ex As Exception

        End Try

        Dim postpath = context.Request.Url.AbsoluteUri.ToLower
        Dim partns = postpath.Split("/")
        Dim n = UBound(partns)
        Dim version = LCase(partns(n - 1))
        Dim wsName As String = version & "/rdmaker.ashx"

        Dim scrFileFolder As String
        Dim siteStr As String
        siteStr = oXml.SelectSingleNode("//site").InnerText
        ' An empty site becomes "/", so the folder maps to "sites/"; site "/shop" maps to
        ' "sites/shop".
        If siteStr = "" Then siteStr = "/"
        scrFileFolder = "sites" & siteStr
        scrFileFolder = context.Server.MapPath(scrFileFolder)

        Dim wc As New WebClient2 'webClient2
        wc.Encoding = System.Text.Encoding.UTF8
        Dim ss = GetCurrentURL()
        Dim msg As String = ""
        Dim deleteProblem As String
        Dim result As String
        Dim wsuri = Replace(LCase(ss), wsName, "webservice.ashx")

        Dim uploadData = oXml.SelectSingleNode("//dbWebService").OuterXml
        If Left(LCase(wsuri), 5) = "https" Then
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Ssl3 Or Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
        End If
        Try
            result = wc.UploadString(wsuri, uploadData)

            Dim gethFile As New Xml.XmlDocument
            gethFile.LoadXml(result)
            msg = gethFile.SelectSingleNode("//message").InnerXml
        Catch ex As Exception
            msg = ex.Message
        End Try
        deleteProblem = ""
        ' The match is on the exact message text. Any other reply, including an exception message
        ' from the upload or the XML parse, leaves every file in place.
        If msg = "Files have been deleted successfully" Then
            Dim wsOk = True
            If Not IsNothing(oXml.SelectSingleNode("//dbfilesToDelete")) Then
                ' For example, "a.html||b.html" yields two names, each combined with the site's
                ' physical folder.
                Dim delFiles = Split(oXml.SelectSingleNode("//dbfilesToDelete").InnerText, "||")
                For Each delFile In delFiles
                    Dim filepath As String = Path.Combine(scrFileFolder, delFile)
                    Try
                        ' Each file has its own Try. A path rejected by inSites, or a failed
                        ' delete, is reported for that file alone, and the loop goes on with the
                        ' rest. The backup is taken before File.Delete so a copy exists first.
                        inSites(filepath, context)
                        takeBackup(scrFileFolder, delFile)
                        IO.File.Delete(filepath)
                        deleteProblem = deleteProblem & "<li class='smallf'>" & delFile & "...Deleted OK</li>"
                    Catch ex As Exception
                        wsOk = False
                        deleteProblem = deleteProblem & "<li class='smallf'>" & delFile & " ..." & ex.Message & "</li>"
                    End Try
                Next
            End If
            ' wsOk is False when at least one file failed. In that case the per-file list is
            ' returned; otherwise a single success line is returned.
            If Not wsOk Then
                deleteProblem = "<p class='smallf'>Associated records have been deleted from the database but file deletion was not successful on the web server as follows:</p><ul>" & deleteProblem & "</ul>"
            Else
                deleteProblem = "<p class='smallf'>Specified files have been deleted.</p>"
            End If
        Else
            deleteProblem = "<p class='smallf'><p>" & msg & "</p><p class='smallf'>  No files have been deleted from the web server.</p>"
        End If


        Return deleteProblem


    End Function
    ''' <summary>
    ''' Runs only when the RDbackup setting is "true". The backup folder comes from replacing every
    ''' "sites" in the physical folder path with "backup", so "...\rdv2\sites\shop" maps to
    ''' "...\rdv2\backup\shop". A previous backup with the same name is deleted first, because
    ''' File.Copy without overwrite throws when the target exists. All errors are swallowed, so the
    ''' caller's delete goes ahead even when the backup failed.
    ''' </summary>
    Sub takeBackup(scrFileFolder As String, srcFileName As String)
        Dim objConfig As New dbConfig
        Dim backupDesired = objConfig.Setup("RDbackup")
        If backupDesired <> "true" Then Exit Sub
        Try
            Dim scrFilePath As String = Path.Combine(scrFileFolder, srcFileName)
            Dim backupRelFolder As String = Replace(scrFileFolder, "sites", "backup")
            Dim backupFilePath As String = Path.Combine(backupRelFolder, srcFileName)
            If Not IO.Directory.Exists(backupRelFolder) Then
                IO.Directory.CreateDirectory(backupRelFolder)
            End If
            If IO.File.Exists(backupFilePath) Then
                IO.File.Delete(backupFilePath)
            End If
            IO.File.Copy(scrFilePath, backupFilePath)
            HouseKeep("backup", 9, 30)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Keeps the time of the last run in Application state under storename. A missing entry is
    ''' seeded with 2000-01-01 so the first call always runs, and later calls return early until
    ''' more than checkintervalHours have passed. It then deletes files whose LastWriteTime is at
    ''' least oldtherThanDays whole days old: with 30, a file 30 days 2 hours old goes, but one 29
    ''' days 23 hours old stays. GetFiles without options lists only the files directly in the
    ''' folder.
    ''' </summary>
    Private Sub HouseKeep(storename As String, checkintervalHours As Integer, oldtherThanDays As Integer)
        'deletes expired files
        Try
            Dim objApp As Object = HttpContext.Current.Application

            'first check if is time to housekeep:
            If Len(objApp(storename)) < 1 Then objApp(storename) = New DateTime(2000, 1, 1)
            ' Len is 0 only while the entry is unset, so a stored date always counts as present.
            ' MapPath below resolves storename relative to the current request's folder.
            If (Now() - CDate(objApp(storename))).TotalHours <= checkintervalHours Then Exit Sub

            'else reset entry date
            objApp(storename) = Now()
            Dim targetFolder = HttpContext.Current.Server.MapPath(storename)
            Dim directory As New IO.DirectoryInfo(targetFolder)
            For Each File As IO.FileInfo In directory.GetFiles
                Dim fileCreatedDate As DateTime = File.LastWriteTime
                Dim timSpan As TimeSpan = Now() - fileCreatedDate
                If (timSpan.Days >= oldtherThanDays) Then
                    File.Delete()
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Creates the site's folder under sites one level at a time. It also creates the site's res
    ''' folder with fonts, images, meta and css subfolders, and copies the theme files into css only
    ''' when that folder is new, so edited stylesheets are kept. If dbfileName is posted, it
    ''' force-releases the lock on that page under oldsite. It returns "OK:" followed by the site.
    ''' </summary>
    Public Function dbSetSite(oXml As Xml.XmlDocument, context As System.Web.HttpContext) As String
        Dim vfol = oXml.SelectSingleNode("//site").InnerText

        Dim parts() As String

        ' For "/shop/cakes" the parts are "sites", "shop" and "cakes". p grows through "sites/",
        ' "sites/shop/" and "sites/shop/cakes/", and each missing level is created.
        parts = Split("sites" & vfol, "/")
        Dim n As Integer = UBound(parts)
        Dim n2 As Integer = 0
        Dim p As String = ""
        While n2 <= n
            p = p & parts(n2) & "/"
            Dim mp = context.Server.MapPath("" & p)
            If Not IO.Directory.Exists(mp) Then IO.Directory.CreateDirectory(mp)
            n2 = n2 + 1
        End While
        Dim stg = vfol
        If stg = "/" Then stg = "/default"
        ' Site "/" becomes "default" and "/shop/cakes" becomes "shop-cakes", giving
        ' "../res/shop-cakes". dbPublish and dbGetThemes use the same naming.
        Dim p2 = "../res/" & Replace(Mid(stg, 2), "/", "-")
        Dim folp = context.Server.MapPath(p2)
        If Not IO.Directory.Exists(folp) Then IO.Directory.CreateDirectory(folp)
        folp = context.Server.MapPath(p2 & "/fonts")
        If Not IO.Directory.Exists(folp) Then IO.Directory.CreateDirectory(folp)
        folp = context.Server.MapPath(p2 & "/images")
        If Not IO.Directory.Exists(folp) Then IO.Directory.CreateDirectory(folp)
        folp = context.Server.MapPath(p2 & "/meta")
        If Not IO.Directory.Exists(folp) Then IO.Directory.CreateDirectory(folp)
        folp = context.Server.MapPath(p2 & "/css")
        If Not IO.Directory.Exists(folp) Then
            IO.Directory.CreateDirectory(folp)
            'copy themes to 
            Dim targetFol As String
            Dim themeFol As String = context.Server.MapPath("themes")
            Dim srcFileName As String
            Dim srcFilePath As String
            Dim targetFilePath As String
            ' Only top-level files in themes are copied. The css folder was just created, so
            ' File.Copy without overwrite finds no existing target.
            For Each theme In IO.Directory.GetFiles(themeFol)
                srcFilePath = theme
                srcFileName = IO.Path.GetFileName(theme)
                targetFilePath = folp & "\" & srcFileName
                IO.File.Copy(srcFilePath, targetFilePath)
            Next
        End If
        ''delete any sessions locks on home page.
        ''make this more generic in future - but for now this ok.
        If Not IsNothing(oXml.SelectSingleNode("//dbfileName")) Then
            ' When dbfileName is present, the oldsite and key elements must also be present, or
            ' InnerText throws. The home page lock is removed with "force", whoever holds it.
            Dim oldsite = ""
            oldsite = oXml.SelectSingleNode("//oldsite").InnerText
            If oldsite = "/" Then oldsite = ""
            Dim p3 = oXml.SelectSingleNode("//key").InnerText
            Dim tsite = oldsite
            Dim homeFile As String = oXml.SelectSingleNode("//dbfileName").ChildNodes(0).InnerText
            Dim homeKey = oldsite & "/" & homeFile

            unlockIt(homeKey, "force", context)
        End If

        Return "OK:" & vfol
    End Function

    ''' <summary>
    ''' Calls dbSetSite first, so the css folder exists and has been seeded with themes before it is
    ''' listed. That call also force-releases a home page lock when dbfileName is posted. The result
    ''' is the .css names without extension joined by "|", such as "blue|dark", or "" when there are
    ''' none.
    ''' </summary>
    Public Function dbGetThemes(oXml As Xml.XmlDocument, context As System.Web.HttpContext) As String

        dbSetSite(oXml, context)
        ''we need to scan folder res/.../css
        Dim options As String
        Dim siteName As String = ""
        Try
            siteName = oXml.SelectSingleNode("//site").InnerText
            If siteName = "/" Then siteName = "/default"
            siteName = Mid(siteName, 2)

            Dim mp = context.Server.MapPath("../res/" & Replace(siteName, "/", "-") & "/css")
            Dim filepath As String
            Dim filename As String
            options = ""
            For Each paf In IO.Directory.GetFiles(mp, "*.css")
                filepath = paf
                filename = IO.Path.GetFileNameWithoutExtension(paf)
                options = options & "|" & filename
            Next
            ' Mid from position 2 drops the leading "|" that the loop adds before every name.
            options = Mid(options, 2)
        Catch ex As Exception
            options = "<option>No CSS in " & siteName & "</option>"
        End Try

        Return options

    End Function

    ''' <summary>
    ''' Turns a site-relative path into a flat lock key, so "/shop/index.html" becomes
    ''' "_shop_index.html".
    ''' </summary>
    Public Function gfn(invirfile)
        Return Replace(invirfile, "/", "_") 'genericfilename for concurrent updates
    End Function


    ''' <summary>
    ''' Resolves the page path and checks it with inSites and File.Exists. Unless openReadOnly is
    ''' set, it releases the caller's old root lock, optionally breaks the existing lock, and takes
    ''' the lock under the caller's key. It returns either the file's text or an "ERROR:" string.
    ''' </summary>
    Public Function dbFileOpen(oXml As Xml.XmlDocument, context As Web.HttpContext) As String
        Dim dbFileName As String = oXml.SelectSingleNode("//dbfileName").ChildNodes(0).InnerText
        Dim key As String = oXml.SelectSingleNode("//key").InnerText
        Dim rd As String = context.Server.MapPath("" & "sites" & site)
        'get root name for site if on site root

        Dim vFileName As String = ""
        Dim filepath As String = ""
        ' A leading "/" means the name is already site-relative, such as "/shop/index.html", and
        ' is used both as the lock key and as the path under sites. Otherwise the name is joined
        ' to the current site.
        If Left(dbFileName, 1) = "/" Then ' the site root will always be passed by rd script
            'pageload
            'will look for rootname file in xml
            vFileName = dbFileName
            filepath = context.Server.MapPath("sites" & dbFileName)
        Else
            '  preopen for saveas(new folder/filename)
            vFileName = site & "/" & dbFileName
            filepath = rd & "\" & dbFileName
        End If
        ' Only the throw matters here; the returned path is the same one passed in.
        inSites(filepath, context)
        If Not IO.File.Exists(filepath) Then
            oLogs.LogToFile("ERROR:File not found;" + filepath, , "~/debug")

            ' The log gets the full physical path, while the client gets only the file name.
            Return "ERROR:File not found;" & gp(filepath)
        End If

        Dim openReadOnly As String = ""
        If Not IsNothing(oXml.SelectSingleNode("//openReadOnly")) Then
            openReadOnly = oXml.SelectSingleNode("//openReadOnly").InnerText
        End If
        ' Any non-empty openReadOnly value skips locking, so the file is read without checking or
        ' taking a lock.
        If openReadOnly = "" Then

            Dim roots As String = ""
            If Not IsNothing(oXml.SelectSingleNode("//rootName")) Then
                roots = oXml.SelectSingleNode("//rootName").InnerText
            End If
            ' For example, with root "index.html" on site "/shop", opening "about.html" releases
            ' "/shop/index.html" if this key holds it. This leaves the user holding a single page
            ' lock.
            If roots <> dbFileName And roots <> "" Then 'remove old site lock:
                Dim rootkey As String = site & "/" & roots
                unlockIt(rootkey, key, context)
            End If


            Dim force = ""
            Dim myp As Xml.XmlNode
            myp = oXml.SelectSingleNode("//force")
            force = ""
            If Not IsNothing(myp) Then
                force = oXml.SelectSingleNode("//force").InnerText
            End If
            ' "force" deletes the lock whoever holds it, so the lockIt call that follows succeeds.
            If force = "true" Then unlockIt(vFileName, "force", context)
            Dim fileLockStatus As String = lockIt(vFileName, key)
            If fileLockStatus <> "OK" Then
                Return fileLockStatus
            End If
        End If


        Dim html As String = IO.File.ReadAllText(filepath)

        Return html

    End Function


    ''' <summary>
    ''' Saves the posted HTML under the current site. It allows only .html or .htm names under
    ''' sites, checks or takes the page lock, keeps the guid already on disk, and returns "OK" or
    ''' "OK:GUID:" plus the guid. Error cases come back as "ERROR:" strings, or as exceptions for a
    ''' bad path or extension.
    ''' </summary>
    Public Function dbFileSave(oXml As Xml.XmlDocument, context As Web.HttpContext, Optional bSaveAs As Boolean = False) As String
        Dim dbHtml As String = ""
        dbHtml = oXml.SelectSingleNode("//dbhtml").ChildNodes(0).InnerText
        Dim dbFileName As String = oXml.SelectSingleNode("//dbfileName").ChildNodes(0).InnerText
        Dim key As String = oXml.SelectSingleNode("//key").InnerText
        Dim vFileName = site & "/" & dbFileName
        Dim vRootName As String
        Dim roots As String = ""
        If Not IsNothing(oXml.SelectSingleNode("//rootName")) Then
            roots = oXml.SelectSingleNode("//rootName").InnerText
        End If
        vRootName = site & "/" & roots 'root will only change 
        Dim rd As String = context.Server.MapPath("" & "sites" & site)
        Dim fn As String = inSites(rd & "\" & dbFileName, context)
        ' The extension test is case-insensitive through LCase. A failure throws, and
        ' ProcessRequest writes the message "Only .html pages are saved".
        If Array.IndexOf({".html", ".htm"}, LCase(IO.Path.GetExtension(fn))) < 0 Then Throw New ArgumentException("Only .html pages are saved")
        Dim force = ""
        Dim myp As Xml.XmlNode
        myp = oXml.SelectSingleNode("//force")
        Dim result As String

        force = ""
        If Not IsNothing(myp) Then
            force = oXml.SelectSingleNode("//force").InnerText
        End If
        ' The forced path drops the caller's root lock and takes over the target's lock
        ' unconditionally. It skips the locked and file-exists checks of the other branch.
        If force = "true" Then
            unlockIt(vRootName, key, context) 'remove old lock
            unlockIt(vFileName, "force", context)
            lockIt(vFileName, key)
        Else
            ' isLocked is True only when a different key holds the lock; the caller's own lock or
            ' no lock gives False.
            Dim islk = isLocked(vFileName, key)

            If CBool(islk) Then
                oLogs.LogToFile("ERROR:File is locked;" & gp(dbFileName), , "~/debug")
                Return "ERROR:File is locked;" & gp(dbFileName)
            End If
            ' A plain save overwrites the file; only saveas refuses an existing one.
            If IO.File.Exists(fn) And bSaveAs Then

                oLogs.LogToFile("ERROR:File exists;" + fn, , "~/debug")
                Return "ERROR:File exists;" & gp(fn)
            End If
            result = lockIt(vFileName, key)
            If result <> "OK" Then Return result
            ' After a successful saveas, the caller's lock moves from the old root page to the new
            ' page.
            If bSaveAs And roots <> dbFileName And roots <> "" Then 'remove old site lock:
                Dim rootkey As String = site & "/" & roots
                unlockIt(rootkey, key, context)
            End If
        End If


        Dim guid As String = ""
        Try
            ' The saved page keeps the guid of the page on disk, when both have one.
            Dim stg = If(IO.File.Exists(fn), IO.File.ReadAllText(fn), "")
            If InStr(stg, "guid=") > 0 AndAlso InStr(dbHtml, "guid=") > 0 Then


                ' InStr is 1-based and adding 6 skips "guid=" plus the opening quote. For disk
                ' text containing guid="abc1", loc1 points at "a", loc2 at the closing quote, and
                ' guid is "abc1". The posted value between its own quotes is then replaced with
                ' it, which assumes a double quote follows "guid=" in both texts.
                Dim loc1 = InStr(stg, "guid=") + 6
                Dim loc2 As Integer = InStr(loc1, stg, """")
                guid = Mid(stg, loc1, loc2 - loc1)
                loc1 = InStr(dbHtml, "guid=") + 6
                loc2 = InStr(loc1, dbHtml, """")

                dbHtml = Left(dbHtml, loc1 - 1) & guid & Mid(dbHtml, loc2)
            Else
                guid = ""

            End If



        Catch ex As Exception
        End Try
        If Len(guid) > 0 Then
            guid = ":GUID:" & guid
        End If

        ' Encoding.UTF8 writes a byte order mark at the start of the file.
        IO.File.WriteAllText(fn, dbHtml, System.Text.UTF8Encoding.UTF8)
        Return "OK" & guid


    End Function


    ''' <summary>
    ''' unlockIt returns "OK" on every path, and any exception here is also turned into "OK". This
    ''' command therefore always answers OK.
    ''' </summary>
    Public Function dbFileUnlock(oXml As Xml.XmlDocument, context As Web.HttpContext) As String
        Dim sessionLock As String
        Try
            Dim dbFileName As String = oXml.SelectSingleNode("//dbfileName").ChildNodes(0).InnerText
            Dim vFileName = site & "/" & dbFileName
            Dim key As String = oXml.SelectSingleNode("//key").InnerText
            sessionLock = unlockIt(vFileName, key, context)
        Catch ex As Exception

            sessionLock = "OK"
        End Try
        Return sessionLock

    End Function

    ''' <summary>
    ''' Checks that the page exists under the current site, then tries to take its lock under the
    ''' posted key. The result is lockIt's "OK" or "ERROR:" string.
    ''' </summary>
    Public Function dbFileLock(oXml As Xml.XmlDocument, context As Web.HttpContext) As String
        Dim dbFileName As String = oXml.SelectSingleNode("//dbfileName").ChildNodes(0).InnerText

        Dim rd As String = context.Server.MapPath("" & "sites" & site)

        Dim filepath As String = rd & "\" & dbFileName

        Dim vFileName As String


        vFileName = site & "/" & dbFileName

        Dim key1 As String
        key1 = oXml.SelectSingleNode("//key").InnerText
        If Not IO.File.Exists(filepath) Then
            oLogs.LogToFile("ERROR:File not found;" + filepath, , "~/debug")

            Return "ERROR:File not found;" & gp(filepath)
        End If
        Return lockIt(vFileName, key1)

    End Function
    ''' <summary>
    ''' The lock lives in dbSession under the flattened name. It is refused only when a different
    ''' key already holds it. A missing lock or one held by the same key is set, or set again, to
    ''' this key and returns "OK".
    ''' </summary>
    Function lockIt(inFile, key)
        Dim gfn As String
        'generic filename for concurent updates 
        gfn = Me.gfn(inFile)
        Dim sess As New dbSession
        If sess.GetKey(gfn).Length > 0 Then
            If sess.GetKey(gfn) <> key Then
                oLogs.LogToFile("ERROR:File is locked." & inFile, , "~/debug")

                Return "ERROR:File is locked;" & gp(inFile)
            End If
        End If

        sess.SetKey(gfn, key)

        Return "OK"

    End Function
    ''' <summary>A path inside the sites folder, as it is; any other is not found.</summary>
    Function inSites(filePath As String, context As Web.HttpContext) As String
        ' Throws with only the file name, so a rejected path reaches the client as "File not
        ' found" without its physical location.
        If Not (New dbUtils).isInFolder(context.Server.MapPath("sites"), filePath) Then Throw New IO.FileNotFoundException("File not found", CStr(gp(filePath)))
        Return filePath
    End Function
    ''' <summary>
    ''' Returns the last path segment, such as "index.html", which is what the "ERROR:" strings sent
    ''' to the client contain.
    ''' </summary>
    Function gp(inp)
        Return IO.Path.GetFileName(inp)
    End Function
    ''' <summary>
    ''' "force" deletes the lock whoever holds it. Any other key deletes it only when it is unset or
    ''' held by that same key. A lock held by someone else is logged and kept, yet the result is
    ''' still "OK", so callers cannot detect it.
    ''' </summary>
    Function unlockIt(inFile As String, key As String, Optional context As Web.HttpContext = Nothing) As Object
        Dim gfn As String

        gfn = Me.gfn(inFile)
        Dim sess As New dbSession
        If key = "force" Then
            sess.DeleteKey(gfn)
            Return "OK"
        End If
        If sess.GetKey(gfn).Length > 0 Then
            If sess.GetKey(gfn) <> key Then
                oLogs.LogToFile("ERROR:File is locked." & inFile, , "~/debug")
                Return "OK"
            End If
        End If

        sess.DeleteKey(gfn)
        Return "OK"
    End Function

    ''' <summary>
    ''' Returns a Boolean as Object; dbFileSave converts it with CBool.
    ''' </summary>
    Function isLocked(inFile, key)
        Dim gfn As String

        gfn = Me.gfn(inFile)
        Dim sess As New dbSession
        If sess.GetKey(gfn).Length > 0 Then
            If sess.GetKey(gfn) <> key Then
                Return True
            End If
        End If
        Return False
    End Function

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Lists only the files directly in the current site folder, each as an li inside one ul.
    ''' </summary>
    Public Function dbGetFiles(oXml As Xml.XmlDocument, context As Web.HttpContext) As String
        Dim rd As String = context.Server.MapPath("" & "sites" & site)

        Dim di As New IO.DirectoryInfo(rd)
        Dim aryFi As IO.FileInfo() = di.GetFiles()
        Dim fi As IO.FileInfo
        Dim myFiles As New ArrayList
        For Each fi In aryFi

            myFiles.Add("<li class='lifile'>" & fi.Name & "</li>")
        Next
        Dim compiledFiles As String = "<ul class='lifiles'>" & Join(myFiles.ToArray, "") & "</ul>"
        Return compiledFiles
    End Function
    ''' <summary>
    ''' Builds a folder tree for the client. The root "/" comes first, then each segment of the
    ''' selected path indented 10px per level, with the last segment marked folsel. The selected
    ''' folder's subfolders follow one level deeper.
    ''' </summary>
    Public Function dbGetFolders(oXml As Xml.XmlDocument, context As Web.HttpContext) As String
        Dim selFol As String = oXml.SelectSingleNode("//fol").ChildNodes(0).InnerText
        ' selFol is appended to the site path, so it is expected to start with "/".
        Dim rd As String = context.Server.MapPath("" & "sites" & site & selFol)

        Dim di As New IO.DirectoryInfo(rd)
        Dim arydi As IO.DirectoryInfo() = di.GetDirectories()
        Dim aryFi As IO.FileInfo() = di.GetFiles()
        Dim fi As IO.FileInfo

        Dim di2 As IO.DirectoryInfo


        Dim myFolders As New ArrayList
        Dim indent As Integer

        ' The root item is marked selected only when the selected folder is the site root itself.
        If selFol = "/" Then
            myFolders.Add("<li style='padding-left:" & 10 & "px' class='lifolder folsel'>/</li>")
        Else
            myFolders.Add("<li style='padding-left:" & 10 & "px' class='lifolder'>/</li>")
        End If
        ' For "/shop/cakes" the parts are "", "shop" and "cakes", so Length is 3. "shop" gets
        ' indent 2 (20px, not selected) and "cakes" gets indent 3, which equals Length, so it is
        ' selected at 30px. Subfolders then go at 40px.
        Dim folparts() As String = selFol.Split("/")
        Dim folname As String
        indent = 1

        For Each folname In folparts
            If Len(folname) > 0 Then
                indent = indent + 1
                If indent = folparts.Length Then
                    myFolders.Add("<li par='true' style='padding-left:" & 10 * indent & "px' class='lifolder folsel'>" & folname & "</li>")
                Else
                    myFolders.Add("<li par='true' style='padding-left:" & 10 * indent & "px' class='lifolder'>" & folname & "</li>")
                End If
            End If

        Next
        indent = indent + 1

        For Each di2 In arydi
            myFolders.Add("<li style='padding-left:" & 10 * indent & "px'  class='lifolder'>" & di2.Name & "</li>")
        Next

        Dim compiledFolders = "<ul class='lifiles'>" & Join(myFolders.ToArray, "") & "</ul>"

        Return compiledFolders

    End Function

    Private Function GetCurrentURL() As String
        Dim proto, thisHost, p, thisPort, thisPage As String
        proto = LCase(HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_PROTO"))
        If Len(proto) = 0 Then
            If LCase(HttpContext.Current.Request.ServerVariables("HTTPS")) = "on" Then
                proto = "https"
            Else
                proto = "http"
            End If

        End If

        thisHost = LCase(HttpContext.Current.Request.Url.Host)

        p = HttpContext.Current.Request.ServerVariables("HTTP_X_FORWARDED_PORT")
        If Len(p) = 0 Then p = HttpContext.Current.Request.ServerVariables("SERVER_PORT")

        thisPort = ""
        If proto = "http" And p <> "80" Then
            thisPort = ":" & p
        ElseIf proto = "https" And p <> "443" Then
            thisPort = ":" & p
        Else
            thisPort = ""
        End If
        thisPage = HttpContext.Current.Request.ServerVariables("URL") ' requesting page url without querystring
        GetCurrentURL = proto & "://" & thisHost & thisPort & thisPage

    End Function
End Class
End Namespace
