' GalvoNix.KDCommon.KDEncryption: the string cipher KHData uses for its stored and handed-out values (AES-256-CBC, key and IV derived by PBKDF2 from the key name and date, Base64 text).
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace KDCommon
    Public NotInheritable Class KDEncryption
        Private Const DefaultKey As String = "GalvoNix.KDCommon"
        Private Const DefaultSalt As String = "KDEncryption"

        Private Sub New()
        End Sub

        Public Shared Function Encrypt(sText As String) As String
            Return Encrypt(sText, DefaultKey, DefaultSalt)
        End Function

        ''' <summary>The same text, key and salt always give the same cipher text; Nothing or "" gives "".</summary>
        Public Shared Function Encrypt(sText As String, sKey As String, sSalt As String) As String
            If String.IsNullOrEmpty(sText) Then Return String.Empty
            Using oAes As Aes = CreateAes(sKey, sSalt), oOut As New MemoryStream()
                Using oCrypt As New CryptoStream(oOut, oAes.CreateEncryptor(), CryptoStreamMode.Write)
                    Dim aBytes() As Byte = Encoding.UTF8.GetBytes(sText)
                    oCrypt.Write(aBytes, 0, aBytes.Length)
                End Using
                Return Convert.ToBase64String(oOut.ToArray())
            End Using
        End Function

        Public Shared Function Decrypt(sText As String) As String
            Return Decrypt(sText, DefaultKey, DefaultSalt)
        End Function

        ''' <summary>Reverses Encrypt with the same key and salt; "" gives "", and so does text that is not such cipher text.</summary>
        Public Shared Function Decrypt(sText As String, sKey As String, sSalt As String) As String
            If String.IsNullOrEmpty(sText) Then Return String.Empty
            Try
                Dim aCipher() As Byte = Convert.FromBase64String(sText)
                Using oAes As Aes = CreateAes(sKey, sSalt), oIn As New MemoryStream(aCipher)
                    Using oCrypt As New CryptoStream(oIn, oAes.CreateDecryptor(), CryptoStreamMode.Read), oReader As New StreamReader(oCrypt, Encoding.UTF8)
                        Return oReader.ReadToEnd()
                    End Using
                End Using
            Catch
                Return String.Empty
            End Try
        End Function

        Private Shared Function CreateAes(sKey As String, sSalt As String) As Aes
            Dim aSalt() As Byte = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(If(sSalt, String.Empty)))
            Using oDerive As New Rfc2898DeriveBytes(If(sKey, String.Empty), aSalt, 10000)
                Dim oAes As Aes = Aes.Create()
                oAes.Mode = CipherMode.CBC
                oAes.Padding = PaddingMode.PKCS7
                oAes.Key = oDerive.GetBytes(32)
                oAes.IV = oDerive.GetBytes(16)
                Return oAes
            End Using
        End Function
    End Class
End Namespace
