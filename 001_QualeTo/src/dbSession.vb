' Stores string values as text files in the application's ~/keyStore folder, one file per key
' name. SetKey replaces the file, GetKey returns its contents, and DeleteKey removes it. All three
' resolve the name through keyPath, which refuses names whose full path falls outside that folder.
' Every call needs a current HttpContext.
Imports System.Web

Public Class dbSession
    Public Function SetKey(ByVal sKey As String, ByVal sValue As String) As String
        Dim stPath As String = keyPath(sKey)
        ' An existing file is removed first, so the stored value is exactly sValue with nothing
        ' left over from before.
        If IO.File.Exists(stPath) Then IO.File.Delete(stPath)
        Dim oFile As IO.StreamWriter = IO.File.CreateText(stPath)
        oFile.Write(sValue)
        oFile.Close()
        Return "Success"
    End Function
    Public Function GetKey(ByVal sKey As String) As String
        ' An absent key yields "" rather than Nothing.
        GetKey = ""
        Dim sReturn As String = ""
        Dim stPath As String = keyPath(sKey)
        If IO.File.Exists(stPath) Then GetKey = IO.File.ReadAllText(stPath)
    End Function

    Public Sub DeleteKey(ByVal sKey As String)
        Dim stPath As String = keyPath(sKey)
        If IO.File.Exists(stPath) Then IO.File.Delete(stPath)
    End Sub

    Private Function keyPath(ByVal sKey As String) As String
        ' The base path ends in exactly one separator, so a sibling such as "C:\site\keyStore2\a"
        ' does not pass the prefix test against "C:\site\keyStore\".
        Dim stBase As String = IO.Path.GetFullPath(HttpContext.Current.Server.MapPath("~/keyStore/")).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim stPath As String = IO.Path.GetFullPath(HttpContext.Current.Server.MapPath("~/keyStore/" & sKey))
        ' A name such as "..\web.config" resolves outside the folder and raises ArgumentException
        ' before any file is touched.
        If Not stPath.StartsWith(stBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid key name.", "sKey")
        End If
        Return stPath
    End Function

    Private Function GetGUID()
        Return Replace(Guid.NewGuid().ToString(), "-", "")
    End Function

End Class
