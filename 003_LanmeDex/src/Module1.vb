' Deletes stale files from the folders listed in purgeconfig.xml and logs each action. Main reads
' every folder element and checks that its text is an existing directory with a numeric hours
' attribute. It then deletes top-level files last written more than that many hours ago, skipping
' any path that contains web.config. Every step is reported through sss, which appends to
' purgeLog.txt next to the executable.
Imports System.IO
Imports System.Xml

Module Module1

    Sub Main()
        ' BaseDirectory ends with a separator, so GetDirectoryName returns that folder itself, not
        ' its parent.
        Dim PurgeConfigPath As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory) & "\purgeconfig.xml"
        Dim doc As XmlDocument = New XmlDocument()
        doc.Load(PurgeConfigPath)

        sss("STARTED:" & Now())
        Dim nodes As XmlNodeList = doc.SelectNodes("//folder")
        Dim hoursText As String = ""
        Dim hours As Integer = 48
        For Each node As XmlNode In nodes
            ' A folder that is missing or lacks a numeric hours attribute is skipped without any
            ' log entry.
            If Directory.Exists(node.InnerText) Then
                If Not node.Attributes.GetNamedItem("hours") Is Nothing Then
                    hoursText = node.Attributes.GetNamedItem("hours").Value
                    If IsNumeric(hoursText) Then
                        hours = CLng(hoursText)


                        Dim files As String() = Nothing
                        ' GetFiles lists only the folder's own files; subfolders are never purged.
                        files = Directory.GetFiles(node.InnerText)
                        For Each filePath As String In files
                            ' DateDiff counts hour boundaries crossed, so 10:59 to 12:00 gives 2.
                            ' The web.config test runs on the full lower-cased path, so a folder
                            ' path containing that text protects every file in it.
                            If DateDiff(DateInterval.Hour, File.GetLastWriteTime(filePath), Now) > hours _
                                And Not LCase(filePath).Contains("web.config") Then
                                ' A failed delete is logged and the loop continues with the next
                                ' file.
                                Try
                                    File.Delete(filePath)
                                    sss("DELETED: " & filePath)
                                Catch ex As Exception
                                    sss("**************FAILED: " & filePath & vbNewLine & ex.ToString)
                                End Try

                            End If

                        Next

                    End If



                End If
            End If
        Next

        sss("FINISHED:" & Now())


    End Sub

    Public Sub sss(intext)
        Dim execPath1 As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory) & "\purgeLog.txt"
        Dim execPath1OLD As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory) & "\purgeLogOLD.txt"
        Dim execPath As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory)

        ' Once the log exceeds 200000 bytes it is moved to purgeLogOLD.txt, deleting any older
        ' copy first so the move can succeed. Logging errors are swallowed, so logging never stops
        ' a purge.
        Try
            Dim logLength As Long
            Dim sw As StreamWriter

            If Not File.Exists(execPath1) Then
                sw = File.CreateText(execPath1)
            Else
                Dim fiTest As New IO.FileInfo(execPath1)
                logLength = fiTest.Length
                If logLength > 200000 Then
                    If File.Exists(execPath1OLD) Then File.Delete(execPath1OLD)
                    File.Move(execPath1, execPath1OLD)
                    sw = File.CreateText(execPath1)
                Else
                    sw = File.AppendText(execPath1)
                End If
            End If

            sw.WriteLine(intext)
            sw.Close()
        Catch ex As Exception

        End Try

    End Sub

End Module
