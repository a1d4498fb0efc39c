' Stand-in for Microsoft.JScript, which Mono lacks: only GlobalObject.unescape, JavaScript's
' unescape (%XX and %uXXXX sequences to characters; anything else stays as it is).
Namespace Microsoft.JScript
    Public Class GlobalObject
        Public Shared Function unescape(ByVal escaped As String) As String
            If escaped Is Nothing Then Return "undefined"
            Return System.Text.RegularExpressions.Regex.Replace(escaped, "%u([0-9A-Fa-f]{4})|%([0-9A-Fa-f]{2})",
                Function(m) ChrW(Convert.ToInt32(If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value), 16)))
        End Function
    End Class
End Namespace
