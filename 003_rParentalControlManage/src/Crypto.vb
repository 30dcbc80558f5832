''' <summary>
''' The .dat files' line format: Base64 of an 8-byte random IV followed by the TripleDES (CBC)
''' ciphertext of the UTF-8 text. Compiled into 004_torsaVo as well.
''' </summary>
Module CryptoFuncs

    ''' <summary>
    ''' Splits the decoded line into its first 8 bytes, used as the IV, and the rest as ciphertext.
    ''' Any failure, such as bad Base64 or bad padding, shows a message box and returns Nothing, so
    ''' callers must cope with Nothing.
    ''' </summary>
    Friend Function DeCrypt(ByVal sData As String) As String
        Try
            Dim Key(), IV(), bin() As Byte
            Dim ivlen, stxtlen As Integer
            Key = MakeKey("ENCRYPTION_KEY_PLACEHOLDER") '密钥
            ivlen = 8

            ReDim IV(ivlen - 1)
            bin = Convert.FromBase64String(sData)
            ' stxtlen is the last ciphertext index, not a length, because VB array bounds are
            ' upper bounds: a 24-byte input gives stxtlen 15, so cipherBytes holds the 16 bytes at
            ' positions 8 to 23.
            stxtlen = bin.Count - ivlen - 1
            Dim cipherBytes(stxtlen) As Byte
            For i = 0 To IV.Count - 1
                IV(i) = bin(i)
            Next
            For i = 0 To stxtlen
                cipherBytes(i) = bin(IV.Count + i)
            Next
            Return DecryptTextFromMemory(cipherBytes, Key, IV)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A fresh random IV on each call means the same text encrypts to a different line each time;
    ''' failures show a message box and return Nothing.
    ''' </summary>
    Friend Function EnCrypt(ByVal sData As String) As String
        Try
            Dim Key(), IV(), bin() As Byte
            Key = MakeKey("ENCRYPTION_KEY_PLACEHOLDER") '密钥
            ReDim IV(7)
            Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                rng.GetBytes(IV)
            End Using
            bin = EncryptTextToMemory(sData, Key, IV)

            Dim ivAndCipher() As Byte
            ReDim ivAndCipher(IV.Count - 1)
            ivAndCipher = IV
            ' ReDim Preserve builds a new, longer array whose first 8 bytes are the IV, and IV
            ' itself stays 8 bytes long; the loop then appends the ciphertext after it.
            ReDim Preserve ivAndCipher(IV.Count + bin.Count - 1)
            For i = 0 To bin.Count - 1
                ivAndCipher(IV.Count + i) = bin(i)
            Next
            Return Convert.ToBase64String(ivAndCipher) '加密字符串
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The TripleDES key: the MD5 hash (16 bytes, a two-key TripleDES key) of the key string.
    ''' </summary>
    Friend Function MakeKey(ByVal keyString As String) As Byte()
        Using md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
            Return md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(keyString))
        End Using
    End Function

    Friend Function EncryptTextToMemory(ByVal Data As String, ByVal Key() As Byte, ByVal IV() As Byte) As Byte()
        Dim plain() As Byte = System.Text.Encoding.UTF8.GetBytes(Data)
        Using tdes As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
            Using encryptor As System.Security.Cryptography.ICryptoTransform = tdes.CreateEncryptor(Key, IV)
                ' With the provider's default CBC mode and PKCS7 padding, the text is rounded up
                ' to the next 8 bytes: "RULEENABLE=True" is 15 bytes and gives 16, so the stored
                ' line is Base64 of 24 bytes, 32 characters.
                Return encryptor.TransformFinalBlock(plain, 0, plain.Length)
            End Using
        End Using
    End Function

    Friend Function DecryptTextFromMemory(ByVal Data() As Byte, ByVal Key() As Byte, ByVal IV() As Byte) As String
        Using tdes As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
            Using decryptor As System.Security.Cryptography.ICryptoTransform = tdes.CreateDecryptor(Key, IV)
                Return System.Text.Encoding.UTF8.GetString(decryptor.TransformFinalBlock(Data, 0, Data.Length))
            End Using
        End Using
    End Function

End Module
