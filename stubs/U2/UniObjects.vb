' Stand-in for IBM U2 UniObjects (IBMU2.UODOTNET), the UniVerse/UniData client, which cannot be had here.
' A plain stand-in: the site only closes such sessions, and it opens none.
Namespace IBMU2.UODOTNET
    Public Class UniSession
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class UniObjects
        Public Shared Sub CloseSession(ByVal session As UniSession)
        End Sub
    End Class
End Namespace
