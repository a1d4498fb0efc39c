' Stand-in for IBM U2 UniObjects (IBMU2.UODOTNET), the UniVerse/UniData client, which cannot be had here.
' A plain stand-in: the site only closes such sessions, and it opens none.
Namespace IBMU2.UODOTNET
    Public Class UniSession
        Implements IDisposable

        Public Property IsActive As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
            IsActive = False
        End Sub
    End Class

    Public Class UniObjects
        Public Shared Sub CloseSession(ByVal session As UniSession)
            If session IsNot Nothing Then session.IsActive = False
        End Sub
    End Class
End Namespace
