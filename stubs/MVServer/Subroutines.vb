' Stand-in for the database's catalogued BASIC subroutines: those that this repository's code
' calls. Each takes its arguments in and hands them back changed.

Public Class Subroutine
    Public ReadOnly ArgCount As Integer
    Public ReadOnly Run As Action(Of Session, String())

    Public Sub New(ByVal argCount As Integer, ByVal run As Action(Of Session, String()))
        Me.ArgCount = argCount
        Me.Run = run
    End Sub
End Class

Public Module Subroutines
    Public ReadOnly Catalogue As New Dictionary(Of String, Subroutine) From {
        {"BAWEBEXECNET", New Subroutine(2, AddressOf BaWebExec)}
    }

    ''' <summary>
    ''' The application behind the web back end: argument 0 is the request (XML), argument 1 the
    ''' reply, a screenData document computed from the request.
    ''' </summary>
    Private Sub BaWebExec(ByVal s As Session, ByVal args As String())
        args(1) = WebApplication.Reply(s, args(0))
    End Sub
End Module
