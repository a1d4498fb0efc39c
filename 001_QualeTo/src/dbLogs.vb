' Writes diagnostic text to files under the web application's folders. The methods differ in how
' they name the file, how large it may grow and what happens once it is too big. Most file names
' start with the normalised machine name, so each server writes to its own files. A writer appends
' when the file exists and creates it otherwise. When a file is too large the entry is either
' dropped or, in logVerbose, the file is rotated into two older generations, and every method
' swallows its own errors so logging never raises to the caller.
Imports System.Data.SqlClient

Public Class dbLogs

    Sub log2(intext As String, filName As String,
                  Optional folRelativePath As String = "debug",
                  Optional fSizeMaxKB As Integer = 300)

        Try

            Dim xFil As New DBFile
            ' The cap is given in KB and multiplied by 1000, so the default 300 becomes 300000.
            xFil.truncateSize = fSizeMaxKB * 1000
            xFil.filePath = System.Web.HttpContext.Current.Request.ApplicationPath & "/" & folRelativePath & "/" & getNormalisedText(GetComputerName, 12) & "_" & filName & ".txt"
            xFil.fileAppend = 8 'appends only if specified file previously exists, and does nothing if specified file does not exist.
            xFil.fileContent = intext & vbCrLf
            ' Any exception here or above, including HttpContext.Current being Nothing outside a
            ' request, is caught and ignored.
            xFil.WriteToFile()

        Catch ex As Exception

        End Try

        Return

    End Sub

    Public Sub LogToFile(intext As String, Optional filePrefix As String = "", Optional folderName As String = "~/debug")

        ' This is a catch-all (Session State, Sales history etc) and does not return any data.

        On Error GoTo failedLog

        ' Passing "auto" replaces the prefix with six hex characters from a new GUID.
        If filePrefix = "auto" Then filePrefix = GetPrefix()

        Dim myPath As String
        ' The name ends in a freshly generated 32-character GUID, so each call normally lands in a
        ' new file; the existence and size checks below only act if a name repeats.
        myPath = System.Web.HttpContext.Current.Server.MapPath(folderName & "/" & filePrefix & "_" & GetGUID() & ".txt")

        Dim fs As System.IO.StreamWriter

        If Not System.IO.File.Exists(myPath) Then
            fs = System.IO.File.CreateText(myPath)
        Else
            Dim fi As System.IO.FileInfo = New System.IO.FileInfo(myPath)
            Dim fLength As Long
            fLength = fi.Length
            ' Files past 750000 bytes get no more entries, and the text is dropped without notice.
            If fLength > 750000 Then
                '' stop
                Return
            End If
            fs = System.IO.File.AppendText(myPath)
        End If

        ' Converting Now() to String uses the current culture's date format.
        Dim tim As String = Now()
        fs.WriteLine(intext & " [" & tim & "]")
        fs.Close()
        Exit Sub

' Reached on any runtime error after the On Error above; clearing Err and falling out of the Sub
' keeps failures silent.
failedLog:
        Err.Clear()

    End Sub


    ''' <summary>
    ''' insuffix goes into the name unchanged after the normalised machine name, e.g. machine WEB01
    ''' and suffix sales give ~/debug/WEB01_sales.txt.
    ''' </summary>
    Public Sub logVerbose(intext As String, insuffix As String, Optional ByVal fSizeMaxKB As Integer = 300)

        '' This stores all log events in a single file - if the file gets too large it removes it and starts again

        Dim logNam As String = System.Web.HttpContext.Current.Server.MapPath("~/debug/" & getNormalisedText(Environment.MachineName, 12) & "_" & insuffix)
        Dim folPath As String = System.Web.HttpContext.Current.Server.MapPath("~/debug")
        Dim logPath As String = logNam & ".txt"
        Dim logPathOLD As String = logNam & "_OLD.txt"    ' this gets moved to old if logged item gets too large
        Dim logPathOLD2 As String = logNam & "_OLD2.txt"  ' this replaces old item

        Try


            Dim fs As System.IO.StreamWriter

            If Not System.IO.File.Exists(logPath) Then
                fs = System.IO.File.CreateText(logPath)
            Else
                Dim fi As System.IO.FileInfo = New System.IO.FileInfo(logPath)
                Dim fLength As Long
                fLength = fi.Length
                ' Rotation with the default 300 KB: a 300001-byte log becomes _OLD, the previous
                ' _OLD becomes _OLD2 and the previous _OLD2 is deleted, leaving at most three
                ' files per suffix. _OLD2 is deleted first because File.Move throws when the
                ' destination already exists.
                If fLength > fSizeMaxKB * 1000 Then

                    '' delete older file
                    If System.IO.File.Exists(logPathOLD2) Then System.IO.File.Delete(logPathOLD2)

                    '' move current to older file
                    If System.IO.File.Exists(logPathOLD) Then System.IO.File.Move(logPathOLD, logPathOLD2)

                    '' create new file : logPathOLD
                    System.IO.File.Move(logPath, logPathOLD)
                    fs = System.IO.File.CreateText(logPath)

                Else
                    fs = System.IO.File.AppendText(logPath)
                End If
            End If

            ' Each entry is three lines: the timestamp, the text, then a separator rule.
            Dim tim As String = Now()
            fs.WriteLine(tim)
            fs.WriteLine(intext)
            fs.WriteLine("============================================================================")
            fs.Close()


        Catch ex As Exception
            ' A failure at any point, including partway through rotation, abandons the entry
            ' silently.
            Return
        End Try

    End Sub


    ''' <summary>
    ''' Keeps only ASCII letters, digits, space and hyphen, then truncates when maxLen is positive.
    ''' With "WEB-SRV_01.local" and 12, stripping gives "WEB-SRV01local" and truncation gives
    ''' "WEB-SRV01loc". If Replace throws, for example on Nothing, the preset fallback text is
    ''' returned.
    ''' </summary>
    Private Function getNormalisedText(inText As String, Optional maxLen As Integer = 0)
        Dim outText As String = "COULDnotDECODE"
        Try
            Dim rgx As New System.Text.RegularExpressions.Regex("[^a-zA-Z0-9 -]")
            outText = rgx.Replace(inText, "")
        Catch ex As Exception
        End Try
        If maxLen > 0 Then outText = Left(outText, maxLen)
        Return outText
    End Function


    Function GetPrefix()
        ' Returns the first six characters of a new GUID with its hyphens removed.
        Return Left(Replace(Guid.NewGuid.ToString(), "-", ""), 6)
    End Function

    Function GetGUID()
        On Error Resume Next
        Dim tid As New Guid
        tid = Guid.NewGuid()
        ' Returns 32 hex characters. dblogin uses this as the OAuth state value.
        Return Replace(tid.ToString(), "-", "")
    End Function

    Public Sub qLog(intext, Optional inFile = "", Optional underRoot = False, Optional addCompName = False, Optional underFolder = "")

        '' copied from Workflow 1

        If addCompName And inFile <> "" Then inFile = getNormalisedText(GetComputerName, 12) & "_" & inFile

        ' The default name already includes the machine name, so addCompName only affects
        ' caller-supplied names. Those names are used with whatever extension the caller gives.
        If inFile = "" Then inFile = getNormalisedText(GetComputerName, 12) & "_miscdebug.txt"

        Dim myPath As String
        ' Path precedence: underFolder when it is non-empty; otherwise the site root when
        ' underRoot is True; otherwise the debug folder.
        myPath = System.Web.HttpContext.Current.Server.MapPath("~/" & inFile)
        If Not underRoot Then
            myPath = System.Web.HttpContext.Current.Server.MapPath("~/debug/" & inFile)
        End If
        If Len(underFolder) > 0 Then
            myPath = System.Web.HttpContext.Current.Server.MapPath("~/" & underFolder & "/" & inFile)
        End If

        Try

            Dim fs As System.IO.StreamWriter

            If Not System.IO.File.Exists(myPath) Then
                fs = System.IO.File.CreateText(myPath)
            Else
                Dim fi As System.IO.FileInfo = New System.IO.FileInfo(myPath)
                Dim fLength As Long
                fLength = fi.Length
                ' The cap here is 250000 bytes, lower than the other writers.
                If fLength > 250000 Then
                    '' stop
                    Return
                End If
                fs = System.IO.File.AppendText(myPath)
            End If

            fs.WriteLine(intext)
            fs.Close()


        Catch ex As Exception
            Return
        End Try

    End Sub

    '' Development version of q logging function
    Public Sub sss(intext)

        Dim myPath As String
        ' Always the same file for a given machine, e.g. ~/debug/WEB01_debug_debug.txt.
        myPath = System.Web.HttpContext.Current.Server.MapPath("~/debug/" & getNormalisedText(GetComputerName, 12) & "_debug_debug.txt")

        Dim folderName = System.Web.HttpContext.Current.Server.MapPath("~/debug")

        Try

            Dim fs As System.IO.StreamWriter

            If Not System.IO.File.Exists(myPath) Then
                fs = System.IO.File.CreateText(myPath)
            Else
                Dim fi As System.IO.FileInfo = New System.IO.FileInfo(myPath)
                Dim fLength As Long
                fLength = fi.Length
                If fLength > 750000 Then
                    '' stop
                    Return
                End If
                fs = System.IO.File.AppendText(myPath)
            End If

            Dim tim As String = Now()
            ' WriteLine adds a third line break after the two appended ones, leaving two blank
            ' lines between entries.
            fs.WriteLine(intext & vbCrLf & vbCrLf)
            fs.Close()


        Catch ex As Exception
            Return
        End Try

    End Sub

    Friend Function GetComputerName()
        ' Returns the raw machine name. Callers pass it through getNormalisedText before putting
        ' it in file names.
        Return Environment.MachineName
    End Function

End Class
