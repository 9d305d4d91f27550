Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Drawing
''' <summary>
''' Shared helpers for converting images to and from bytes, encrypting strings with a passphrase,
''' and building SQL text with quoted values.
''' </summary>
Public Class Publics
    Public Shared Sub BytestoImageFile(ByVal filename As String, ByVal Bytes() As Byte)
        File.WriteAllBytes(filename, Bytes)
    End Sub
    Public Shared Function ImageFiletoBytes(ByVal filename As String) As Byte()
        Return My.Computer.FileSystem.ReadAllBytes(filename)
    End Function
    ''' <summary>
    ''' The MemoryStream is left open because GDI+ needs the source stream for the whole lifetime of
    ''' an Image created by FromStream. The return type is Object.
    ''' </summary>
    Public Shared Function BytestoImage(ByVal Bytes() As Byte)
        Dim ms As MemoryStream = New MemoryStream(Bytes)
        Return Image.FromStream(ms)
    End Function
    ''' <summary>
    ''' Always re-encodes as GIF, whatever the source format, so the bytes differ from those of the
    ''' original file.
    ''' </summary>
    Public Shared Function ImagetoBytes(ByVal Images As Image) As Byte()
        Dim stream As New System.IO.MemoryStream()
        Images.Save(stream, System.Drawing.Imaging.ImageFormat.Gif)
        Return stream.ToArray()
    End Function
    ''' <summary>
    ''' Derives a 32-byte key (keySize 256 \ 8) from the passphrase and a fixed salt, encrypts the
    ''' UTF-8 text with Rijndael in CBC mode, and returns Base64. Decrypt must use exactly the same
    ''' salt, hash, iteration count, IV and key size, or decryption fails.
    ''' </summary>
    Public Shared Function Encrypt(ByVal plainText As String, ByVal yourPassPhrase As String) As String

        Dim passPhrase As String = yourPassPhrase
        Dim saltValue As String = "mySaltValue"
        Dim hashAlgorithm As String = "SHA1"
        Dim passwordIterations As Integer = 2
        ' Its ASCII bytes become the IV, so it must be exactly one block long, which is 16
        ' characters for the default 128-bit block.
        Dim initVector As String = "@1B2c3D4e5F6g7H8"
        Dim keySize As Integer = 256

        Dim initVectorBytes() As Byte
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes() As Byte
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)

        Dim plainTextBytes() As Byte
        plainTextBytes = Encoding.UTF8.GetBytes(plainText)

        Dim password As PasswordDeriveBytes
        password = New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

        Dim keyBytes() As Byte
        keyBytes = password.GetBytes(keySize \ 8)

        Dim symmetricKey As New RijndaelManaged
        symmetricKey.Mode = CipherMode.CBC
        Dim encryptor As ICryptoTransform
        encryptor = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

        Dim memoryStream As New MemoryStream()
        Dim cipherStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
        cipherStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' FlushFinalBlock writes the padded last block. With the default PKCS7 padding, 5
        ' plaintext bytes become 16 cipher bytes, or 24 Base64 characters.
        cipherStream.FlushFinalBlock()

        Dim cipherTextBytes() As Byte
        cipherTextBytes = memoryStream.ToArray()

        memoryStream.Close()
        cipherStream.Close()

        Dim cipherText As String
        cipherText = Convert.ToBase64String(cipherTextBytes)

        Return cipherText

    End Function
    ''' <summary>
    ''' Reverses Encrypt: it turns Base64 back into bytes, rebuilds the same key and IV, and
    ''' decrypts through a read-mode stream.
    ''' </summary>
    Public Shared Function Decrypt(ByVal cipherText As String, ByVal yourPassPhrase As String) As String

        Dim passPhrase As String = yourPassPhrase
        Dim saltValue As String = "mySaltValue"
        Dim hashAlgorithm As String = "SHA1"
        Dim passwordIterations As Integer = 2
        Dim initVector As String = "@1B2c3D4e5F6g7H8"
        Dim keySize As Integer = 256

        Dim initVectorBytes() As Byte
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes() As Byte
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)

        Dim cipherTextBytes() As Byte
        cipherTextBytes = Convert.FromBase64String(cipherText)

        Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

        Dim keyBytes() As Byte
        keyBytes = password.GetBytes(keySize \ 8)

        Dim symmetricKey As New RijndaelManaged
        symmetricKey.Mode = CipherMode.CBC

        Dim decryptor As ICryptoTransform
        decryptor = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

        Dim memoryStream As New MemoryStream(cipherTextBytes)
        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)

        Dim plainTextBytes() As Byte
        ' The plaintext is never longer than the padded ciphertext, so this buffer is large
        ' enough, and decryptedByteCount limits decoding to the bytes actually produced.
        ReDim plainTextBytes(cipherTextBytes.Length - 1)

        Dim decryptedByteCount As Integer
        decryptedByteCount = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)

        memoryStream.Close()
        cryptoStream.Close()

        Dim plainText As String

        plainText = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)

        Return plainText

    End Function

    ''' <summary>
    ''' Fills each %P in Text, left to right, with the next value in single quotes and doubles any
    ''' quote inside it. For example, "a=%P AND b=%P" with "O'Neil" and "x" gives "a='O''Neil' AND
    ''' b='x'". Values beyond the placeholders are ignored, leftover %P stay as they are, and a
    ''' Nothing value throws at Replace.
    ''' </summary>
    Public Shared Function CommandBuilder(ByVal Text As String, ByVal ParamArray Data() As String) As String
        Dim result = Text
        ' The search resumes after each inserted value, so a %P inside a value stays text.
        Dim start As Integer = 0
        For Each d In Data
            Dim at As Integer = result.IndexOf("%P", start, StringComparison.Ordinal)
            If at < 0 Then Exit For
            Dim quoted As String = "'" & d.Replace("'", "''") & "'"
            result = result.Substring(0, at) & quoted & result.Substring(at + 2)
            start = at + quoted.Length
        Next
        Return result
    End Function
End Class
