Public Class dbSecure
    Public Function checkToken(ByVal sTokenName As String, ByVal sTokenValue As String) As Boolean
        Dim dbaseConfig As New dbConfig
        Dim sTokenValueX As String
        Dim bReturn As Boolean = False
        Try
            ' An exception during the lookup, or a token with no value set, counts as a failed check and never as a pass.
            sTokenValueX = dbaseConfig.Setup(sTokenName, "")
            If sTokenValueX = sTokenValue And Len(sTokenValueX) > 0 Then
                bReturn = True
            Else
                bReturn = False
            End If
        Catch ex As Exception
            bReturn = False
        End Try
        Return bReturn
    End Function
End Class
