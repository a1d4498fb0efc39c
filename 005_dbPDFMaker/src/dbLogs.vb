' Writes, reads, moves and deletes files with retries, sleeping one second between attempts so
' that a file briefly held elsewhere can still be reached. LogToFile checks a size cap before
' handing off to RobustLogToFile, which falls back to an errors.txt file in the application folder
' when every attempt fails. The public methods report success as a Boolean.
Imports System.IO

Public Class dbLogs

    Public Function LogToFile(ByVal InText As String, ByVal sDebugFilePath As String) As Boolean
        ' A log larger than 500000 bytes is left unchanged and False is returned, so the file
        ' stops growing at about that size.
        If isFileAtLimit(sDebugFilePath, 500000) = True Then Return False
        Dim iret = RobustLogToFile(InText, sDebugFilePath)
        Return iret

    End Function

    ''' <summary>
    ''' Makes up to 10 attempts; on final failure it returns False, and sReturn then holds the last
    ''' exception message instead of file content.
    ''' </summary>
    Public Function RobustReadFile(ByVal sPath As String, ByRef sReturn As String) As Boolean

        Dim iRet As Boolean = False
        Dim sErr As String = ""
        Dim iTry = 10

        sErr = ""
        While Not iRet And iTry > 0
            iTry -= 1
            Try
                sReturn = My.Computer.FileSystem.ReadAllText(sPath)
                iRet = True
            Catch ex As Exception
                sReturn = ex.Message
                System.Threading.Thread.Sleep(1000)
            End Try
        End While

        RobustReadFile = iRet

    End Function

    Private Function RobustLogToFile(ByVal intext As String, ByVal sDebugFilePath As String) As Boolean
        Dim iRet As Boolean = False
        Dim sErr As String = ""
        Dim iTry = 5

        sErr = ""
        While Not iRet And iTry > 0
            iTry -= 1
            Try
                LogExec(intext, sDebugFilePath)
                iRet = True
            Catch ex As Exception
                sErr = ex.Message
                System.Threading.Thread.Sleep(1000)
            End Try
        End While
        ' After 5 failed attempts, the last error and the text that was not logged go to
        ' errors.txt; any failure there is ignored.
        If iRet = False Then
            Try
                Dim errorFile As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "errors.txt")


                LogExec("ERROR:" & sErr & vbCrLf & "INPUT:" & intext, errorFile)
            Catch ex As Exception

            End Try
        End If
        RobustLogToFile = iRet

    End Function

    ''' <summary>
    ''' Creates the file if it is missing, otherwise appends, writing the text as one line.
    ''' </summary>
    Private Sub LogExec(ByVal intext As String, ByVal sDebugFilePath As String)
        Dim objWriter As StreamWriter

        If System.IO.File.Exists(sDebugFilePath) = False Then
            objWriter = System.IO.File.CreateText(sDebugFilePath)
        Else
            objWriter = System.IO.File.AppendText(sDebugFilePath)
        End If
        objWriter.WriteLine(intext)
        objWriter.Close()
    End Sub

    Private Function isFileAtLimit(ByVal sFile As String, ByVal sizeLimit As Long) As Boolean
        If System.IO.File.Exists(sFile) = False Then
            Return False
        End If

        Dim f As New System.IO.FileInfo(sFile)
        Dim length As Long = f.Length

        ' The test is strictly greater, so a file of exactly the limit still accepts another
        ' entry.
        If length > sizeLimit Then Return True

        Return False
    End Function

    Public Function RobustMoveFile(ByVal srcFile As String, ByVal destFile As String) As Boolean
        ' The destination is cleared first because File.Move fails when the target exists; if it
        ' cannot be deleted, nothing is moved.
        If RobustDeleteFile(destFile) = False Then Return False

        Dim iRet As Boolean = False
        Dim sErr As String = ""
        Dim iTry = 10

        sErr = ""
        While Not iRet And iTry > 0
            iTry -= 1
            Try
                System.IO.File.Move(srcFile, destFile)
                iRet = True
            Catch ex As Exception
                sErr = ex.Message
                System.Threading.Thread.Sleep(1000)

            End Try
        End While

        RobustMoveFile = iRet
    End Function
    Public Function RobustDeleteFile(ByVal srcFile As String) As Boolean
        ' A missing file counts as already deleted.
        If System.IO.File.Exists(srcFile) = False Then Return True

        Dim iRet As Boolean = False
        Dim sErr As String = ""
        Dim iTry = 10

        sErr = ""
        While Not iRet And iTry > 0
            iTry -= 1
            Try
                System.IO.File.Delete(srcFile)
                iRet = True
            Catch ex As Exception
                sErr = ex.Message
                System.Threading.Thread.Sleep(1000)
            End Try
        End While

        RobustDeleteFile = iRet
    End Function
End Class
