Imports System.IO.Compression
Imports System.IO


Public Class dbZip

    Public Function Zip(ByVal filePath) As String
        Dim outFile As String = ""
        ' The archive sits beside the source with the same base name; if taken, a timer suffix is
        ' added, e.g. report.zip becomes report_25.zip.
        Dim zFile As String = Path.GetDirectoryName(filePath) & "\" & Path.GetFileNameWithoutExtension(filePath) & ".zip"
        If (File.Exists(zFile)) Then
            zFile = Path.GetDirectoryName(filePath) & "\" & Path.GetFileNameWithoutExtension(filePath) & "_" & GetRND() & ".zip"
        End If

        outFile = Application.StartupPath & "\zips"
        Directory.CreateDirectory(outFile)
        Dim tmp = Path.Combine(outFile, Path.GetFileName(filePath))
        If (File.Exists(tmp)) Then
            File.Delete(tmp)
        End If
        ' The source is moved, not copied, so it is gone from filePath afterwards; every file in
        ' the zips folder is zipped and then deleted.
        File.Move(filePath, tmp)

        System.IO.Compression.ZipFile.CreateFromDirectory(outFile, zFile)
        Dim sFilePath As String
        For Each sFilePath In Directory.GetFiles(outFile)
            File.Delete(sFilePath)
        Next
        Return zFile

    End Function
    Private Function GetRND() As String
        Dim ss As String() = Split(Replace(CStr(Timer), ",", "."), ".")
        If ss.Length < 2 Then Return "0"
        Return ss(1)
    End Function

End Class
