Imports System.Web
Imports System.Web.HttpContext
Imports System.Xml
''' <summary>
''' Holds a file's path, write mode and content. WriteToFile creates, overwrites or appends and can
''' rotate an oversized file first; ReadFromFile loads content back.
''' </summary>
Public Class DBFile

    Public filePath As String = ""
    ''' <summary>
    ''' "2" overwrites an existing file; any other value appends.
    ''' </summary>
    Public fileAppend As String = ""
    Public fileContent As String = ""
    Public fileEncoding As String = ""
    ''' <summary>
    ''' Size limit in bytes; zero turns rotation off.
    ''' </summary>
    Public truncateSize As Long = 0

    Public Sub New()
        fileAppend = "2"
        fileEncoding = "none"
    End Sub

    ''' <summary>
    ''' Content is read from the element's first child, so it can sit in a CDATA section. The other
    ''' values take the whole element text.
    ''' </summary>
    Public Sub BuildFromXML(ByVal xmldom As XmlDocument)

        If Not IsNothing(xmldom.SelectSingleNode("//filePath")) Then
            filePath = xmldom.SelectSingleNode("//filePath").InnerText

        End If

        If Not IsNothing(xmldom.SelectSingleNode("//fileAppend")) Then
            fileAppend = xmldom.SelectSingleNode("//fileAppend").InnerText
        End If

        If Not IsNothing(xmldom.SelectSingleNode("//fileContent")) Then
            fileContent = xmldom.SelectSingleNode("//fileContent").FirstChild.InnerText
        End If

        If Not IsNothing(xmldom.SelectSingleNode("//fileEncoding")) Then
            fileEncoding = xmldom.SelectSingleNode("//fileEncoding").InnerText
        End If
    End Sub

    ''' <summary>
    ''' Sets filePath to the physical path of the first file in ~/debug whose name contains the
    ''' prefix plus an underscore, or to empty when none matches. For example, "abc" searches
    ''' "*abc_*".
    ''' </summary>
    Public Sub GetErrorFileByPrefix(ByVal sPrefix As String)
        Dim searchPath As String = Current.Server.MapPath("~/debug")

        Dim fileDir As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
        fileDir = My.Computer.FileSystem.GetFiles(
            searchPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*" & sPrefix & "_*")

        If fileDir.Count > 0 Then
            filePath = My.Computer.FileSystem.GetFiles(
            searchPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*" & sPrefix & "_*")(0)
        Else
            filePath = ""
        End If


    End Sub

    Public Sub WriteToFile()
        'check file exists. If not create it.
        'if not exists then create file, delete content or append
        Dim useDir As String
        Dim physicalFilePath As String = Current.Server.MapPath(filePath)

        ' Example: with a limit of 1000, a 1500-byte file is moved to name.old, replacing any
        ' earlier .old, and a fresh file is created below.
        If truncateSize > 0 And System.IO.File.Exists(physicalFilePath) Then
            Dim fi As New System.IO.FileInfo(physicalFilePath)
            If fi.Length > truncateSize Then
                Dim mvFile As String = fi.FullName & ".old"
                If System.IO.File.Exists(mvFile) Then System.IO.File.Delete(mvFile)
                fi.MoveTo(mvFile)
            End If
        End If

        ' Example: "~/logs/app.txt" becomes "~/logs/", so the folder can be mapped and created
        ' before the file is opened.
        Dim fPath As String() = Split(filePath, "/")
        Dim ub As Integer = UBound(fPath)
        fPath(ub) = ""

        useDir = Join(fPath, "/")

        Dim physicalFileDir As String = Current.Server.MapPath(useDir)

        If Not System.IO.Directory.Exists(physicalFileDir) Then
            System.IO.Directory.CreateDirectory(physicalFileDir)
        End If

        Dim file As System.IO.StreamWriter
        If Not System.IO.File.Exists(physicalFilePath) Then
            file = System.IO.File.CreateText(physicalFilePath)
        Else
            'overwrite content
            If fileAppend = "2" Then
                file = System.IO.File.CreateText(physicalFilePath)
            Else
                'append to file
                file = System.IO.File.AppendText(physicalFilePath)

            End If
        End If

        file.Write(fileContent)
        ' Close flushes the writer and releases the file.
        file.Close()

    End Sub

    ''' <summary>
    ''' Uses filePath without mapping it, so it expects a physical path such as the one
    ''' GetErrorFileByPrefix sets.
    ''' </summary>
    Public Sub ReadFromFile()
        fileContent = System.IO.File.ReadAllText(filePath)
    End Sub

End Class
