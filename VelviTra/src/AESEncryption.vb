Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

<System.Runtime.InteropServices.ComVisible(False)> Friend Class AESEncryption
    Public m_AES As New AesCryptoServiceProvider
    Private m_utf8 As New UTF8Encoding

    Private m_key As Byte()
    Private m_iv As Byte()

#Region "Constructors"
    ' Initializes AES with a random key and initialization vector
    Sub New()
        m_AES.GenerateKey()
        m_AES.GenerateIV()

        m_key = m_AES.Key
        m_iv = m_AES.IV
    End Sub

    ' Initializes AES with the specified key and initialization vector
    Sub New(ByVal key As Byte(), ByVal iv As Byte())
        m_key = key
        m_iv = iv
    End Sub

#End Region

    ReadOnly Property IV() As Byte()
        Get
            Return m_iv
        End Get
    End Property
    ReadOnly Property Key() As Byte()
        Get
            Return m_key
        End Get
    End Property

    ' Set AES mode to Electronic Codebook Book (ECB). 
    Public Sub UseECBChipher()
        m_AES.Mode = CipherMode.ECB
    End Sub

    ' Set AES mode to Cipher Block Chaining mode (CBC)
    Public Sub UseDefaultCipher()
        m_AES.Mode = CipherMode.CBC
    End Sub

    ' Encode/Decode as byte array
    Public Function Encrypt(ByVal input As Byte()) As Byte()
        Return Transform(input, m_AES.CreateEncryptor(m_key, m_iv))
    End Function
    Public Function Decrypt(ByVal input As Byte()) As Byte()
        Return Transform(input, m_AES.CreateDecryptor(m_key, m_iv))
    End Function

    ' Encode/Decode as String 
    Public Function Encrypt(ByVal text As String) As String
        Dim input() As Byte
        Dim output() As Byte

        input = m_utf8.GetBytes(text)
        output = Transform(input, m_AES.CreateEncryptor(m_key, m_iv))
        Return Convert.ToBase64String(output)
    End Function
    Public Function Decrypt(ByVal text As String) As String
        Dim input() As Byte
        Dim output() As Byte

        input = Convert.FromBase64String(text)
        output = Transform(input, m_AES.CreateDecryptor(m_key, m_iv))
        Return m_utf8.GetString(output, 0, output.Length)
    End Function
    Private Function Transform(ByVal input As Byte(), _
                               ByVal CryptoTransform As ICryptoTransform) As Byte()
        ' Create the necessary streams
        Dim memStream As MemoryStream
        Dim cryptStream As CryptoStream
        memStream = New MemoryStream
        cryptStream = New CryptoStream(memStream, CryptoTransform, _
                                       CryptoStreamMode.Write)

        ' Transform the bytes as requested
        cryptStream.Write(input, 0, input.Length)
        cryptStream.FlushFinalBlock()

        ' Read the memory stream and convert it back into byte array
        memStream.Position = 0
        Dim result(CInt(memStream.Length - 1)) As Byte
        memStream.Read(result, 0, CInt(result.Length))

        ' Release resources and return transformed data
        memStream.Close()
        cryptStream.Close()
        Return (result)
    End Function
End Class
