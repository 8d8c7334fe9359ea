Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Encrypt and Decrypt rebuild the same AES key and IV from the shared fields below on every call,
''' so text from Encrypt can only be read back by Decrypt while those fields keep the same values.
''' </summary>
Friend NotInheritable Class Encryption
    '
    ' IMPORTANT: 
    ' if you change any of these then everyone must change them!
    '
    Private Shared passPhrase As String = "<PASS_PHRASE>"
    ''' <summary>
    ''' Its ASCII bytes become the key-derivation salt, and Rfc2898DeriveBytes rejects a salt
    ''' shorter than 8 bytes.
    ''' </summary>
    Private Shared saltValue As String = "<SALT_VALUE>"
    Private Shared hashAlgorithm As String = "MD5"
    ''' <summary>
    ''' Key-derivation iteration count; together with passPhrase and saltValue it fixes the exact
    ''' key bytes both methods get.
    ''' </summary>
    Private Shared passwordIterations As Integer = 5
    ''' <summary>
    ''' Its ASCII encoding must be exactly 16 bytes, the AES block size, or CreateEncryptor and
    ''' CreateDecryptor throw.
    ''' </summary>
    Private Shared initVector As String = "<INIT_VECTOR16B>"
    ''' <summary>
    ''' Given in bits: both methods request keySize \ 8 = 32 bytes from the derivation, which makes
    ''' the cipher AES-256.
    ''' </summary>
    Private Shared keySize As Integer = 256

    Private Sub New()
    End Sub

    '--------------------------------------------
    ' Basic # of bits is 16*8=128...can go up to
    ' 32*8=256 for greater security.
    '--------------------------------------------
    Public Shared Function Encrypt(ByVal plaintext As String) As String

        Dim initVectorBytes() As Byte
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes() As Byte
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)

        Dim plaintextBytes() As Byte
        plaintextBytes = Encoding.UTF8.GetBytes(plaintext)

        ' PBKDF2 with SHA1 over passPhrase, salt and passwordIterations; Decrypt makes the
        ' identical call, which is what lets the two sides agree on the key.
        Dim dPass As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations, HashAlgorithmName.SHA1)
        Dim keyBytes() As Byte = dPass.GetBytes(keySize \ 8)

        ' Aes.Create pads with PKCS7 by default, so output is rounded up to whole 16-byte blocks.
        ' For example, "abc" is 3 UTF-8 bytes, padded to 16, giving 16 cipher bytes and a
        ' 24-character Base64 string.
        Dim symmetricKey As Aes = Aes.Create()
        symmetricKey.Mode = CipherMode.CBC

        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

        Dim memoryStream As MemoryStream = New MemoryStream()
        Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, _
                                                        encryptor, _
                                                        CryptoStreamMode.Write)

        cryptoStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        ' FlushFinalBlock writes the padded last block; without it the buffer would lack that
        ' block and Decrypt could not finish.
        cryptoStream.FlushFinalBlock()

        ' Starts empty so that, if ToArray throws, the method returns an empty string instead of
        ' failing.
        Dim cipherTextBytes() As Byte = New Byte(-1) {}

        Try
            cipherTextBytes = memoryStream.ToArray()
        Catch
        End Try

        Try
            memoryStream.Close()
        Catch
        End Try

        Try
            memoryStream.Dispose()
        Catch
        End Try

        Try
            cryptoStream.Close()
        Catch
        End Try

        Try
            cryptoStream.Dispose()
        Catch
        End Try

        Dim cipherText As String = String.Empty

        If cipherTextBytes IsNot New Object() {} Then
            cipherText = Convert.ToBase64String(cipherTextBytes)
        End If

        ' Base64 keeps the cipher bytes usable as ordinary text, and Decrypt takes exactly this
        ' form.
        Return cipherText
    End Function

    Public Shared Function Decrypt(ByVal cipherText As String) As String
        Dim initVectorBytes() As Byte
        initVectorBytes = Encoding.ASCII.GetBytes(initVector)

        Dim saltValueBytes() As Byte
        saltValueBytes = Encoding.ASCII.GetBytes(saltValue)

        Dim cipherTextBytes() As Byte
        ' Input that is not valid Base64 makes FromBase64String throw, and since no Try surrounds
        ' this call the exception reaches the caller.
        cipherTextBytes = Convert.FromBase64String(cipherText)

        Dim dPass As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations, HashAlgorithmName.SHA1)
        Dim keyBytes() As Byte = dPass.GetBytes(keySize \ 8)

        Dim symmetricKey As Aes = Aes.Create()
        symmetricKey.Mode = CipherMode.CBC

        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

        Dim memoryStream As MemoryStream = New MemoryStream(cipherTextBytes)
        Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, _
                                                        decryptor, _
                                                        CryptoStreamMode.Read)

        ' Sized to the cipher length because unpadded plaintext is never longer than its
        ' ciphertext, so the reads below cannot overrun it.
        Dim plaintextBytes(cipherTextBytes.Length - 1) As Byte
        Dim decryptedByteCount As Integer = 0

        Try
            Dim bytesRead As Integer
            ' Read may return fewer bytes than asked, so the loop keeps reading at the running
            ' offset until a read returns 0.
            Do
                bytesRead = cryptoStream.Read(plaintextBytes, decryptedByteCount, plaintextBytes.Length - decryptedByteCount)
                decryptedByteCount += bytesRead
            Loop While bytesRead > 0
        Catch
            ' A wrong key or IV, or corrupt padding, makes the read throw; zeroing the count turns
            ' that into an empty result instead of partial text.
            decryptedByteCount = 0
        End Try

        Try
            memoryStream.Close()
        Catch
        End Try

        Try
            memoryStream.Dispose()
        Catch
        End Try

        Try
            cryptoStream.Close()
        Catch
        End Try

        Try
            cryptoStream.Dispose()
        Catch
        End Try

        Dim plaintext As String = String.Empty
        ' An empty string is returned both when decryption failed and when the original plaintext
        ' was empty.
        If decryptedByteCount <> 0 Then
            plaintext = Encoding.UTF8.GetString(plaintextBytes, 0, decryptedByteCount)
        End If

        Return plaintext
    End Function

End Class
