Imports System.IO

Public Class mailLog
    Public Sub LogIt(intext)
        ' All paths sit under an emailLog folder in the application's startup directory, created
        ' on first use.
        Dim logFilePath = Path.Combine(Application.StartupPath, "emailLog")
        Dim logFileName = Path.Combine(Application.StartupPath, "emailLog/emailLog.txt")
        Dim logBackupFileName1 = Path.Combine(Application.StartupPath, "emailLog/emailLog_OLD1.txt")
        Dim logBackupFileName2 = Path.Combine(Application.StartupPath, "emailLog/emailLog_OLD2.txt")
        If Not Directory.Exists(logFilePath) Then
            Directory.CreateDirectory(logFilePath)
        End If
        ' Any failure while rotating or writing is swallowed by the empty Catch, so logging never
        ' interrupts the caller.
        Try
            Dim fsize As Long
            Dim objWriter As StreamWriter

            If Not File.Exists(logFileName) Then
                objWriter = File.CreateText(logFileName) 'überschreibt falls bereits vorhanden
            Else
                Dim f As New FileInfo(logFileName)
                fsize = f.Length
                ' Once the log exceeds 200000 bytes it rotates: OLD2 is deleted, OLD1 becomes
                ' OLD2, the current log becomes OLD1 and a new file starts, so at most three files
                ' exist.
                If (fsize > 200000) Then
                    If (File.Exists(logBackupFileName2)) Then
                        File.Delete(logBackupFileName2)
                    End If
                    If (File.Exists(logBackupFileName1)) Then
                        File.Move(logBackupFileName1, logBackupFileName2)
                    End If
                    File.Move(logFileName, logBackupFileName1) 'already o.k. if existing before call
                    objWriter = File.CreateText(logFileName)
                Else
                    objWriter = File.AppendText(logFileName)
                End If
            End If

            ' Each entry is the text followed by "..." and the current local date and time.
            objWriter.WriteLine(intext & "..." & Now)
            objWriter.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub logMail(ByVal sResult As String, ByVal xEmlFileName As String, ByVal sTo As String, ByVal exMessage As String, ByVal xmldom As System.Xml.XmlDocument)
        Dim logLabel As String = "****"
        If Not IsNothing(xmldom) Then
            ' The label comes from the first logLabel element anywhere in the document; without a
            ' document or element it stays "****".
            If Not IsNothing(xmldom.SelectSingleNode("//logLabel")) Then
                logLabel = xmldom.SelectSingleNode("//logLabel").InnerText
            End If
        End If
        Dim tmp As String = ""
        ' Fields are joined with "..." in the order result, label, file name, recipient, message.
        tmp = sResult & "..." & logLabel & "..." & xEmlFileName & "..." & sTo & "..." & exMessage

        LogIt(tmp)
    End Sub
End Class
