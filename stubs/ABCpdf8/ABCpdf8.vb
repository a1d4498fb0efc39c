' Stand-in for the ABCpdf 8 HTML-to-PDF renderer (WebSupergoo.ABCpdf8), which cannot be had here.
' A plain stand-in: no valid licence key exists, so InstallRedistributionLicense refuses every key,
' as the real library does for a key it does not accept; no renderer stands behind Doc.
Namespace WebSupergoo.ABCpdf8

    Public Enum EngineType
        MSHtml
    End Enum

    Public Class XSettings
        Public Shared Sub InstallRedistributionLicense(ByVal license As String)
            Throw New Exception("ABCpdf: the licence key is not valid.")
        End Sub
    End Class

    Public Class XHtmlOptions
        Public Property Engine As EngineType
        Public Property Timeout As Integer
        Public Property RetryCount As Integer
        Public Property LogonName As String
        Public Property LogonPassword As String
    End Class

    Public Class XRect
        Public Sub Inset(ByVal x As Double, ByVal y As Double)
        End Sub
    End Class

    Public Class XTransform
        Public Sub Magnify(ByVal x As Double, ByVal y As Double, ByVal anchorX As Double, ByVal anchorY As Double)
        End Sub
        Public Sub Rotate(ByVal angle As Double, ByVal anchorX As Double, ByVal anchorY As Double)
        End Sub
    End Class

    ''' <summary>The members the callers use; nothing renders without a licence.</summary>
    Public Class Doc : Implements IDisposable
        Public ReadOnly Property HtmlOptions As New XHtmlOptions
        Public ReadOnly Property Rect As New XRect
        Public ReadOnly Property Transform As New XTransform
        Public Property Page As Integer
        Public Property PageNumber As Integer
        Public ReadOnly Property PageCount As Integer
        Public ReadOnly Property Root As Integer

        Public Function AddPage() As Integer
            Throw New NotSupportedException("ABCpdf: no licence")
        End Function
        Public Function AddImageUrl(ByVal url As String) As Integer
            Throw New NotSupportedException("ABCpdf: no licence")
        End Function
        Public Function AddImageHtml(ByVal html As String) As Integer
            Throw New NotSupportedException("ABCpdf: no licence")
        End Function
        Public Function AddImageToChain(ByVal id As Integer) As Integer
            Throw New NotSupportedException("ABCpdf: no licence")
        End Function
        ''' <summary>
        ''' Always False in this stub; the real Doc returns True while chained content remains to
        ''' flow onto another page.
        ''' </summary>
        Public Function Chainable(ByVal id As Integer) As Boolean
            Return False
        End Function
        Public Function FrameRect() As Integer
            Return 0
        End Function
        Public Function Flatten() As Integer
            Return 0
        End Function
        ''' <summary>
        ''' Gives an empty string here, and SetInfo does nothing, whereas the real Doc reads and
        ''' writes the named property.
        ''' </summary>
        Public Function GetInfo(ByVal id As Integer, ByVal type As String) As String
            Return ""
        End Function
        Public Sub SetInfo(ByVal id As Integer, ByVal type As String, ByVal info As String)
        End Sub
        Public Sub Save(ByVal path As String)
            Throw New NotSupportedException("ABCpdf: no licence")
        End Sub
        Public Sub Clear()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
