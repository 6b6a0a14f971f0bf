Option Strict On
Option Explicit On

Namespace JalmedorLicense
Public Class ProductKey

    ''' <summary>
    ''' Encrypts plainText as UTF-8 bytes with Rijndael in CBC mode under a key derived from
    ''' passPhrase and saltValue, and returns Base64 text. Decrypt reverses it only when given the
    ''' same passPhrase, saltValue, initVector, hashAlgorithm, passwordIterations and keySize.
    ''' </summary>
    Public Shared Function Encrypt(ByVal plainText As String, _
                                     Optional ByVal passPhrase As String = "YOUR_PASSPHRASE", _
                                     Optional ByVal saltValue As String = "YOUR_SALT", _
                                     Optional ByVal initVector As String = "YOUR_16_BYTE_IV_", _
                                     Optional ByVal hashAlgorithm As String = "SHA1", _
                                     Optional ByVal passwordIterations As Integer = 2, _
                                     Optional ByVal keySize As Integer = 256) As String

        Dim initVectorBytes() As Byte
        ' The ASCII byte count of initVector must equal the cipher's block size, which is 16 bytes
        ' for RijndaelManaged by default, or CreateEncryptor throws.
        initVectorBytes = Text.Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes() As Byte
        saltValueBytes = Text.Encoding.ASCII.GetBytes(saltValue)

        Dim plainTextBytes() As Byte
        plainTextBytes = Text.Encoding.UTF8.GetBytes(plainText)

        Dim password As Security.Cryptography.PasswordDeriveBytes = New Security.Cryptography.PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
        ' The "/" operator yields a Double, so CInt turns it back into a byte count: 256 / 8 gives
        ' 32 key bytes. Rijndael accepts 128, 192 or 256 bits, that is 16, 24 or 32 bytes.
        Dim keyBytes() As Byte = password.GetBytes(CInt(keySize / 8))

        Dim symmetricKey As New Security.Cryptography.RijndaelManaged()
        symmetricKey.Mode = Security.Cryptography.CipherMode.CBC
        Dim encryptor As Security.Cryptography.ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

        Dim memoryStream As New IO.MemoryStream()
        Dim cryptoStream As New Security.Cryptography.CryptoStream(memoryStream, encryptor, Security.Cryptography.CryptoStreamMode.Write)
        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' Writes the last block with its padding; without this the final partial block never
        ' reaches memoryStream. For example, 20 UTF-8 bytes pad to 32 cipher bytes, which Base64
        ' renders as 44 characters.
        cryptoStream.FlushFinalBlock()
        Dim cipherTextBytes() As Byte = memoryStream.ToArray()
        memoryStream.Close()
        cryptoStream.Close()

        Dim cipherText As String
        cipherText = Convert.ToBase64String(cipherTextBytes)

        Return cipherText

    End Function

    Public Shared Function Decrypt(ByVal cipherText As String, _
                                     Optional ByVal passPhrase As String = "YOUR_PASSPHRASE", _
                                     Optional ByVal saltValue As String = "YOUR_SALT", _
                                     Optional ByVal initVector As String = "YOUR_16_BYTE_IV_", _
                                     Optional ByVal hashAlgorithm As String = "SHA1", _
                                     Optional ByVal passwordIterations As Integer = 2, _
                                     Optional ByVal keySize As Integer = 256) As String

        Dim initVectorBytes() As Byte
        initVectorBytes = Text.Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes() As Byte
        saltValueBytes = Text.Encoding.ASCII.GetBytes(saltValue)

        Dim cipherTextBytes() As Byte
        ' Throws FormatException when cipherText is not valid Base64, before any key derivation is
        ' done.
        cipherTextBytes = Convert.FromBase64String(cipherText)

        Dim password As Security.Cryptography.PasswordDeriveBytes = New Security.Cryptography.PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
        Dim keyBytes() As Byte = password.GetBytes(CInt(keySize / 8))

        Dim symmetricKey As New Security.Cryptography.RijndaelManaged()
        symmetricKey.Mode = Security.Cryptography.CipherMode.CBC
        Dim decryptor As Security.Cryptography.ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

        Dim memoryStream As New IO.MemoryStream(cipherTextBytes)
        Dim cryptoStream As New Security.Cryptography.CryptoStream(memoryStream, decryptor, Security.Cryptography.CryptoStreamMode.Read)
        ' VB sizes arrays by upper bound, so the buffer holds Length + 1 bytes. Padded ciphertext
        ' is always at least as long as its plaintext, so the decrypted bytes fit.
        Dim plainTextBytes(cipherTextBytes.Length) As Byte
        Dim decryptedByteCount As Integer
        ' A wrong passphrase, salt or IV usually surfaces here as a CryptographicException on
        ' invalid padding rather than as wrong text.
        decryptedByteCount = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
        memoryStream.Close()
        cryptoStream.Close()

        Dim plainText As String
        ' Only the first decryptedByteCount bytes are decoded, so the unused tail of the oversized
        ' buffer does not appear as trailing zero characters.
        plainText = System.Text.Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)

        Return plainText

    End Function

End Class
End Namespace
