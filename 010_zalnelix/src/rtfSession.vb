' Keeps string values as files named by key in a keyStore folder one level above the current
' request's path, so HttpContext.Current must be available. KeyPath maps each key to a full path
' and returns Nothing when the key resolves outside that folder, for example "..\x". SetKey then
' throws, while GetKey returns "" and DeleteKey does nothing. SetKey replaces any earlier value
' for the same key.
Imports System.IO
Imports System.Web

Public Class rtfSession

    Public Function SetKey(sKey As String, sValue As String) As String

        Dim s As String

        Dim p As String = KeyPath(sKey)
        If p Is Nothing Then
            Throw New System.ArgumentException("Invalid key.", "sKey")
        End If
        If File.Exists(p) Then
            File.Delete(p)
        End If
        Dim st As StreamWriter = System.IO.File.CreateText(p)

        st.Write(sValue)

        st.Close()

        s = "Success"

        Return s

    End Function


    Public Function GetKey(sKey As String) As String
        Dim s As String = ""

        Dim p As String = KeyPath(sKey)
        If p IsNot Nothing AndAlso File.Exists(p) Then
            s = System.IO.File.ReadAllText(p)
        End If

        Return s

    End Function

    Public Sub DeleteKey(sKey As String)

        Dim p As String = KeyPath(sKey)
        If p IsNot Nothing AndAlso File.Exists(p) Then
            File.Delete(p)
        End If

    End Sub

    Private Function KeyPath(sKey As String) As String

        Dim baseDir As String = Path.GetFullPath(HttpContext.Current.Server.MapPath("../keyStore/"))
        ' The trailing separator makes the prefix test reject sibling folders such as keyStoreX.
        If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseDir &= Path.DirectorySeparatorChar
        End If
        ' A Nothing key becomes "", which resolves to the folder itself and passes the check.
        Dim p As String = Path.GetFullPath(Path.Combine(baseDir, If(sKey, "")))
        If Not p.StartsWith(baseDir, System.StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If
        Return p

    End Function

    Private Function GetGUID()

        Return Replace(System.Guid.NewGuid().ToString(), "-", "")

    End Function


End Class
