''' <summary>
''' Exception type whose default, message, and message-with-inner constructors pass straight through
''' to Exception.
''' </summary>
Public Class dbExcp
    Inherits Exception
    Public Sub New()
        MyBase.New("dbExcp...error occurred..")
    End Sub

    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub

    Public Sub New(ByVal msg As String, ByVal inner As System.Exception)
        MyBase.New(msg, inner)
    End Sub
End Class
