''' <summary>
''' Builds AESEncryption objects in two ways. One derives a 16-byte key from a password with PBKDF2
''' (Rfc2898DeriveBytes) over a fixed salt and pairs it with a fixed vector. The other decodes hex
''' strings of a key and vector through HexToByteArray.
''' </summary>
Friend Module Common

    Friend Function GenerateEncryptionFromPassword(ByVal password As String) As AESEncryption
        Dim Key As Byte()
        Dim vect As Byte()
        Dim offlineSalt = HexToByteArray("9951743E92384E65A767110D60B67A1E")
        ' The salt and iteration count are fixed, so the same password always yields the same key,
        ' and data can be read again by deriving it anew.
        Dim k2 As New Security.Cryptography.Rfc2898DeriveBytes(password, offlineSalt, 1000)
        Key = k2.GetBytes(16)
        vect = HexToByteArray("0757BAAED5F047E395437DA717375B06")

        Dim ae As New AESEncryption(Key, vect)
        Return ae
    End Function

    Friend Function GenerateEncryption(ByVal key As String, ByVal iv As String) As AESEncryption
        Dim byteKey As Byte() = HexToByteArray(key)
        Dim byteIV As Byte() = HexToByteArray(iv)

        For i = 0 To byteKey.Length - 1
            byteKey(i) = byteKey(i)
        Next
        For i = 0 To byteIV.Length - 1
            byteIV(i) = byteIV(i)
        Next

        Dim ae As New AESEncryption(byteKey, byteIV)
        Return ae
    End Function

    Private Function HexToByteArray(ByVal data As String) As Byte()
        ' Two hex digits make one byte, so "0AFF" gives a 2-byte array {10, 255}; an empty string
        ' gives an empty array, and an odd length makes Substring throw on the last digit.
        Dim ret(data.Length \ 2 - 1) As Byte
        For i = 0 To data.Length - 1 Step 2
            ret(i \ 2) = Convert.ToByte(data.Substring(i, 2), 16)
        Next
        Return ret
    End Function

    'Common Interface Methods
    Friend Function GenerateLorvoniaEncryption(ByVal key As String, ByVal vector As String) As AESEncryption
        ' Dashes are removed so a GUID string in its usual 8-4-4-4-12 form becomes 32 hex digits,
        ' which HexToByteArray turns into 16 bytes.
        key = key.Replace("-", "")
        vector = key.Replace("-", "")
        Return GenerateEncryption(key, vector)
    End Function
End Module
