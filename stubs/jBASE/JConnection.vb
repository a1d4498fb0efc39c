' Stand-in for the jBASE client (jBASE.jrcs), which cannot be had here.
' A plain stand-in: the site only closes and disposes such connections, and it opens none.
Namespace jBASE.jrcs
    Public Class JConnection
        Implements IDisposable

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
