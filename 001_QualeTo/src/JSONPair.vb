''' <summary>
''' Holds one label and one value string, both empty by default.
''' </summary>
Public Class JSONPair
    Public label As String = ""
    Public value As String = ""
End Class
