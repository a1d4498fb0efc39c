Public Class dbScrambler
    Public Function Scramble(ByVal plainText)
        Dim iRandNum As Integer = 20
        Dim sHexNum As String = "0"
        Dim iRand As Integer = 0
        Dim sHex As String = ""
        Dim i As Integer

        Dim pBuffer As String = ""
        Dim sHexed As String = ""
        Dim loBase As Integer = 0
        Dim loXor As Integer = 0
        Dim lnAscii As Integer = 0
        Dim slAscii As String = ""
        Dim iToNumber As Integer = 20

        ' blank out final string
        pBuffer = ""
        sHex = ""
        ' check for blank plain text
        If Len(plainText) < 1 Then
            Scramble = pBuffer
            Exit Function
        End If
        Try

            For i = 1 To Len(plainText)
                ' generate a random two digit number
                loBase = CInt(32 + Int(Rnd() * 68))
                sHexNum = Hex(loBase)
                ' find the ascii code of the letter
                lnAscii = Asc(Mid(plainText, i, 1))
                ' add the random number to the ascii value
                loXor = lnAscii + loBase

                ' change the sum into hex
                sHex = Hex(loXor)
                ' add the random number hex and the sum hex
                pBuffer = pBuffer + sHexNum + sHex

            Next i

            Scramble = pBuffer

        Catch ex As Exception
            ' Any failure yields an empty string, not a partial result.
            Scramble = ""
        End Try

    End Function

    Public Function Unscramble(ByVal scrambledText)
        Dim sInput As String = ""
        Dim pBuffer As String = ""
        Dim sXorNumHex As String = ""
        Dim sInputCharHex As String = ""
        Dim iInputCharHex As Integer = 0
        Dim iXorNumHex As Integer = 0
        Dim iOldValue As Integer = 0
        Dim sOldValue As String = ""

        Try
            ' Steps four characters at a time, matching the two-digit offset plus two-digit sum
            ' written by Scramble.
            For s = 1 To Len(scrambledText) Step 4
                ' get next two characters as the random number
                sXorNumHex = Mid(scrambledText, s, 2)
                ' get the next two characters as the scrambled character
                sInputCharHex = Mid(scrambledText, s + 2, 2)
                iXorNumHex = Convert.ToInt32(sXorNumHex, 16)
                iInputCharHex = Convert.ToInt32(sInputCharHex, 16)

                ' subtract the random number to get the original character
                iOldValue = iInputCharHex - iXorNumHex
                sOldValue = Chr(iOldValue)
                pBuffer += sOldValue
            Next s
            Unscramble = pBuffer
        Catch ex As Exception
            Unscramble = ""
        End Try
    End Function


End Class
