' Wraps one Rijndael instance fixed to ECB mode with ISO10126 padding, so the key set at
' construction serves all four calls. Encrypt and Decrypt convert strings through ASCII, while the
' B variants take raw bytes. Each call builds a fresh encryptor or decryptor, streams the whole
' input into memory and returns that buffer.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Friend Class TextEncryption

    Private _rj As RijndaelManaged

    Public Sub New(ByVal key As Byte())

        _rj = New RijndaelManaged()

        _rj.Mode = CipherMode.ECB
        _rj.Padding = PaddingMode.ISO10126
        ' Key length must be 16, 24 or 32 bytes or this throws; ECB needs no IV.
        _rj.Key = key

    End Sub

    Public Function Encrypt(ByVal plaintext As String) As Byte()

        Dim ms As New System.IO.MemoryStream()
        Dim cs As New CryptoStream(ms, _rj.CreateEncryptor(), CryptoStreamMode.Write)

        ' Non-ASCII characters become '?' here, so they don't survive a round trip.
        Dim clearBytes As Byte() = New ASCIIEncoding().GetBytes(plaintext)
        cs.Write(clearBytes, 0, clearBytes.Length)
        ' Closing flushes the final padded block: with 128-bit blocks, 5 input bytes give 16 out,
        ' and 16 give 32.
        cs.Close()


        Dim ret As Byte() = ms.ToArray()
        ms.Close()

        Return ret

    End Function

    Public Function EncryptB(ByVal plaintextbyte As Byte()) As Byte()

        Dim ms As New System.IO.MemoryStream()
        Dim cs As New CryptoStream(ms, _rj.CreateEncryptor(), CryptoStreamMode.Write)

        cs.Write(plaintextbyte, 0, plaintextbyte.Length)
        cs.Close()

        Dim ret As Byte() = ms.ToArray()
        ms.Close()

        Return ret

    End Function

    Public Function Decrypt(ByVal plaintextbyte As Byte()) As String

        Dim cipherbyte() As Byte

        Dim ms As New System.IO.MemoryStream()
        Dim cs As New CryptoStream(ms, _rj.CreateDecryptor(), CryptoStreamMode.Write)

        cs.Write(plaintextbyte, 0, plaintextbyte.Length)
        ' Padding is removed on Close, so a wrong key or damaged input may throw
        ' CryptographicException here.
        cs.Close()


        cipherbyte = ms.ToArray()
        ms.Close()



        Dim dectext As String

        dectext = New ASCIIEncoding().GetString(cipherbyte)

        Return dectext

    End Function

    Public Function DecryptB(ByVal plaintextbyte As Byte()) As Byte()

        Dim ms As New MemoryStream()
        Dim cs As New CryptoStream(ms, _rj.CreateDecryptor(), CryptoStreamMode.Write)
        cs.Write(plaintextbyte, 0, plaintextbyte.Length)
        cs.Close()

        Dim ret() As Byte = ms.ToArray()
        ms.Close()

        Return ret

    End Function
End Class
