Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text


Public Class encdec : Implements IDisposable
    ''' <summary>
    ''' Used by both ECB methods, which set its key and mode on each call; the CBC methods create
    ''' their own provider instead.
    ''' </summary>
    Private AES As New RijndaelManaged

    Private Hash_AES As New MD5CryptoServiceProvider

    ''' <summary>
    ''' "2" routes AES_Encrypt and AES_Decrypt to the CBC methods; any other value uses ECB, so both
    ''' ends must agree on the mode.
    ''' </summary>
    Public cryptoMode As String = "1"
    Private disposedValue As Boolean ' To detect redundant calls

    Public Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String
        If cryptoMode = "2" Then
            Return AES_Encrypt_CBC(input, pass)
        Else
            Return AES_Encrypt_ECB(input, pass)
        End If

    End Function

    Public Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        If cryptoMode = "2" Then
            Return AES_Decrypt_CBC(input, pass)
        Else
            Return AES_Decrypt_ECB(input, pass)
        End If
    End Function

    Public Function AES_Encrypt_ECB(ByVal input As String, ByVal pass As String) As String
        Dim AES_Encrypted As String = ""

        Dim AES_Key(31) As Byte
        ' The 32-byte key is filled from the 16-byte MD5 hash of the ASCII password copied in
        ' twice, so the same password always yields the same key; ECB uses no IV.
        Dim temphash() As Byte = Hash_AES.ComputeHash(ASCIIEncoding.ASCII.GetBytes(pass))
        Array.Copy(temphash, 0, AES_Key, 0, 16)
        Array.Copy(temphash, 0, AES_Key, 15, 16)

        AES.Key = AES_Key
        AES.Mode = CipherMode.ECB 'ECB für Simpleaccess, CBC für Masteraccess (würde Direktverbindung zu SQL-Server bedingen)

        Dim DataToEncrypt() As Byte = UTF8Encoding.UTF8.GetBytes(input)

        Dim Encryptor As ICryptoTransform = AES.CreateEncryptor

        ' Input is UTF-8 encoded and padded by the provider's default padding; even an empty
        ' string yields one encrypted block, returned as Base64.
        AES_Encrypted = Convert.ToBase64String(Encryptor.TransformFinalBlock(DataToEncrypt, 0, DataToEncrypt.Length))

        Return AES_Encrypted
    End Function

    Public Function AES_Decrypt_ECB(ByVal input As String, ByVal pass As String) As String
        Dim AES_Decrypted As String = ""
        Dim AES_Key(31) As Byte
        Dim temphash() As Byte = Hash_AES.ComputeHash(ASCIIEncoding.ASCII.GetBytes(pass))
        Array.Copy(temphash, 0, AES_Key, 0, 16)
        Array.Copy(temphash, 0, AES_Key, 15, 16)

        AES.Key = AES_Key
        AES.Mode = CipherMode.ECB 'ECB für Simpleaccess, CBC für Masteraccess (würde Direktverbindung zu SQL-Server bedingen)

        ' Input must be Base64 made with the same password in ECB mode, otherwise FromBase64String
        ' or the final transform throws.
        Dim DataToDecrypt() As Byte = Convert.FromBase64String(input)

        Dim Decryptor As ICryptoTransform = AES.CreateDecryptor

        AES_Decrypted = UTF8Encoding.UTF8.GetString(Decryptor.TransformFinalBlock(DataToDecrypt, 0, DataToDecrypt.Length))
        Return AES_Decrypted
    End Function

    Public Function GetMd5Hash(ByVal input As String) As String
        Dim md5Hash As MD5 = MD5.Create()

        ' Convert the input string to a byte array and compute the hash. 
        Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))

        ' Create a new Stringbuilder to Collect the bytes 
        ' and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data  
        ' and format each one as a hexadecimal string. 
        For i As Integer = 0 To data.Length - 1
            ' Each of the 16 hash bytes becomes two lowercase hex digits, giving a 32-character
            ' string.
            sBuilder.Append(data(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string. 
        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Returns Base64 of 48 bytes: a random 16-byte salt followed by a 32-byte key derived from the
    ''' password with 10000 PBKDF2 iterations.
    ''' </summary>
    Private Shared Function GenerateSaltKey(ByVal password As String) As String

        ' Create PBKDF2 (RFC2898) derive bytes  
        Dim derive As New Rfc2898DeriveBytes(password, 16, 10000)

        ' Get Salt bytes  
        Dim keybytes As Byte() = New Byte(47) {}
        Buffer.BlockCopy(derive.Salt, 0, keybytes, 0, 16)

        ' Get pass bytes  
        Dim temp As Byte() = derive.GetBytes(32)
        Buffer.BlockCopy(temp, 0, keybytes, 16, 32)
        ' Result  
        Return Convert.ToBase64String(keybytes)
    End Function
    Private Shared Function GenerateKey(ByVal password As String, ByVal salt As Byte()) As Byte()
        ' Given the salt stored in the ciphertext and the same iteration count, this rederives the
        ' key GenerateSaltKey produced.
        Dim derive As New Rfc2898DeriveBytes(password, salt, 10000)
        Return derive.GetBytes(32)
    End Function

    Public Function AES_Encrypt_CBC(ByVal plain As String, ByVal password As String) As String
        ' Null or empty text returns Nothing instead of ciphertext, and AES_Decrypt_CBC maps
        ' Nothing or empty back to Nothing.
        If plain Is Nothing OrElse plain.Length = 0 Then
            Return Nothing
        End If

        Dim key As String = GenerateSaltKey(password)
        Dim keyBuffer As Byte() = Convert.FromBase64String(key)
        Dim salt As Byte() = New Byte(15) {}
        Dim passbytes As Byte() = New Byte(31) {}

        Buffer.BlockCopy(keyBuffer, 0, salt, 0, 16)
        Buffer.BlockCopy(keyBuffer, 16, passbytes, 0, 32)
        key = Nothing
        keyBuffer = Nothing
        Dim plainArray As Byte() = UTF8Encoding.UTF8.GetBytes(plain)
        Dim cipherArray As Byte()
        Using stream As New MemoryStream()
            Using crypto As New AesCryptoServiceProvider()
                crypto.KeySize = 256
                crypto.BlockSize = 128
                ' A fresh random IV and salt per call mean the same text and password encrypt
                ' differently each time.
                crypto.GenerateIV()
                crypto.Padding = PaddingMode.PKCS7
                crypto.Mode = CipherMode.CBC
                crypto.Key = passbytes
                passbytes = Nothing
                Dim cs As New CryptoStream(stream, crypto.CreateEncryptor(), CryptoStreamMode.Write)
                ' IV and salt go straight to the memory stream before any ciphertext, giving
                ' IV(16) + salt(16) + ciphertext, which AES_Decrypt_CBC reads back; e.g. 16 bytes
                ' of text pad to 32 cipher bytes, 64 bytes in all.
                stream.Write(crypto.IV, 0, crypto.IV.Length)
                stream.Write(salt, 0, 16)
                cs.Write(plainArray, 0, plainArray.Length)
                ' FlushFinalBlock writes the PKCS7-padded last block; without it stream.ToArray
                ' would lack the final block.
                cs.FlushFinalBlock()
            End Using
            cipherArray = stream.ToArray()
        End Using

        Return Convert.ToBase64String(cipherArray)

    End Function
    Public Function AES_Decrypt_CBC(ByVal cipher As String, ByVal password As String) As String
        If cipher Is Nothing OrElse cipher.Length = 0 Then
            Return Nothing
        End If
        Dim fullCipher As Byte() = Convert.FromBase64String(cipher)
        Dim plainArray As Byte()
        Using stream As New MemoryStream(fullCipher)
            Using crypto As New AesCryptoServiceProvider()
                Dim iv As Byte() = New Byte(15) {}
                Dim salt As Byte() = New Byte(15) {}
                ' Reading the first 32 bytes as IV and salt leaves the stream at the start of the
                ' ciphertext for the CryptoStream.
                stream.Read(iv, 0, 16)
                stream.Read(salt, 0, 16)
                crypto.KeySize = 256
                crypto.BlockSize = 128
                crypto.IV = iv
                crypto.Padding = PaddingMode.PKCS7
                crypto.Mode = CipherMode.CBC
                crypto.Key = GenerateKey(password, salt)
                Dim csd As New CryptoStream(stream, crypto.CreateDecryptor(), CryptoStreamMode.Read)
                ' VB bounds are inclusive, so the buffer holds stream.Length - 32 + 1 bytes;
                ' plainArray is then trimmed to the count Read returns, which excludes padding.
                Dim cipherArray As Byte() = New Byte(stream.Length - 16 - 16) {}
                plainArray = New Byte(csd.Read(cipherArray, 0, cipherArray.Length) - 1) {}
                Buffer.BlockCopy(cipherArray, 0, plainArray, 0, plainArray.Length)
            End Using
        End Using


        Return UTF8Encoding.UTF8.GetString(plainArray)
    End Function

    Public Function simpleShuffle(ByVal strPlain As String) As String
        ' Each character is replaced by the one at the same position in key2; e.g. "1" is at
        ' position 2 of key1 and becomes "X". Characters outside key1, such as lowercase letters,
        ' give position 0, which Mid rejects with an exception.
        Dim key1 As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim key2 As String = "6XPM40NBJDK7SGAFU39LTC2W8AHQAARY5EZV"
        Dim strPlainLen, pos As Integer
        Dim SingleChar, StrEnc As String
        strPlainLen = Len(strPlain)
        StrEnc = ""
        For i As Integer = 1 To strPlainLen
            SingleChar = Mid(strPlain, i, 1)
            pos = InStr(key1, SingleChar)
            StrEnc = StrEnc & Mid(key2, pos, 1)
        Next
        Return StrEnc
    End Function

    Public Function simpleDeshuffle(ByVal strEnc As String) As String
        Dim key1 As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim key2 As String = "6XPM40NBJDK7SGAFU39LTC2W8AHQAARY5EZV"
        Dim strEncLen As Integer, pos As Integer
        Dim SingleChar As String, StrPlain As String
        strEncLen = Len(strEnc)
        StrPlain = ""
        For i As Integer = 1 To strEncLen
            SingleChar = Mid(strEnc, i, 1)
            ' Looks up the position in key2 and takes the key1 character there, so "X" returns to
            ' "1".
            pos = InStr(key2, SingleChar)
            StrPlain = StrPlain & Mid(key1, pos, 1)
        Next
        Return StrPlain
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Releases the AES provider and MD5 hasher only on the first call; disposedValue is set
        ' even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                If Not AES Is Nothing Then
                    AES.Dispose()
                    AES = Nothing
                End If
                If Not Hash_AES Is Nothing Then
                    Hash_AES.Dispose()
                    Hash_AES = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
