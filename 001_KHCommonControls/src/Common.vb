Imports System.Security.Cryptography
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows
Imports System.IO
Imports System.ComponentModel
Imports System.Text

Public Class BoolVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' DirectCast throws for any value that is not a Boolean, including Nothing.
        If DirectCast(value, Boolean) Then
            Return Visibility.Visible
        Else
            ' The "hide" parameter gives Hidden, which keeps the element's layout space. Any other
            ' parameter gives Collapsed, which frees that space.
            If parameter = "hide" Then
                Return Visibility.Hidden
            End If
            Return Visibility.Collapsed
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        With DirectCast(value, Visibility)
            ' Only Visible maps back to True; Hidden and Collapsed both give False.
            If .Equals(Visibility.Visible) Then
                Return True
            End If
        End With
        Return False
    End Function
End Class
Public Class BoolInverterConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Non-Boolean input gives Nothing in both directions. Inversion is its own inverse, so the
        ' same logic serves two-way bindings.
        If TypeOf value Is Boolean Then
            Return Not CBool(value)
        End If
        Return Nothing

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is Boolean Then
            Return Not CBool(value)
        End If
        Return Nothing
    End Function
End Class
''' <summary>
''' Encrypts strings with AES to Base64 text and decrypts them back, with every key input held in
''' the shared fields below. Decrypt only reverses text that Encrypt produced with the same field
''' values.
''' </summary>
Friend NotInheritable Class Encryption
    Private Shared passPhrase As String = "PASSPHRASE_PLACEHOLDER"
    Private Shared saltValue As String = "SALT_PLACEHOLDER"
    Private Shared hashAlgorithm As String = "MD5"
    Private Shared passwordIterations As Integer = 5
    Private Shared initVector As String = "IV_PLACEHOLDER16"
    Private Shared keySize As Integer = 256

    Private Sub New()
    End Sub
    Public Shared Function Encrypt(plaintext As String) As String
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
        Dim plaintextBytes As Byte() = Encoding.UTF8.GetBytes(plaintext)
        ' Derives the key with PBKDF2 and SHA-1 over the pass phrase and salt. With keySize 256 it
        ' takes 32 bytes (256 \ 8), which selects AES-256.
        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations, HashAlgorithmName.SHA1)

        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)
        Dim symmetricKey As Object = Aes.Create()
        symmetricKey.Mode = CipherMode.CBC
        ' The IV is the ASCII bytes of initVector, and CreateEncryptor needs it to be 16 bytes,
        ' the AES block size.
        Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream()
        Dim cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
        cryptoStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        ' FlushFinalBlock writes the last block with padding (PKCS7 by default for Aes), so the
        ' output is a whole number of 16-byte blocks. For example, 5 bytes of UTF-8 become 16
        ' bytes of ciphertext.
        cryptoStream.FlushFinalBlock()
        Dim cipherTextBytes() As Byte = {}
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
            ' Base64 turns the binary ciphertext into text that can be stored or passed as a
            ' string.
            cipherText = Convert.ToBase64String(cipherTextBytes)
        End If
        Return cipherText
    End Function
    Public Shared Function Decrypt(cipherText As String) As String
        Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
        ' Text that is not valid Base64 throws a FormatException here, outside any Try, so it
        ' reaches the caller.
        Dim cipherTextBytes() As Byte = Convert.FromBase64String(cipherText)
        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations, HashAlgorithmName.SHA1)
        Dim keyBytes As Byte() = password.GetBytes(keySize \ 8)
        Dim symmetricKey As Object = Aes.Create()
        symmetricKey.Mode = CipherMode.CBC
        Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
        Dim memoryStream As New MemoryStream(cipherTextBytes)
        Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
        ' Padded ciphertext is never shorter than its plaintext, so a buffer of the ciphertext
        ' length always holds the result.
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length - 1) {}
        Dim decryptedByteCount As Integer = 0
        Try
            Dim nTotal As Integer = 0
            Dim nRead As Integer
            ' Read may return fewer bytes than requested, so the loop keeps reading at offset
            ' nTotal until Read returns 0 at the end of the stream.
            Do
                nRead = cryptoStream.Read(plainTextBytes, nTotal, plainTextBytes.Length - nTotal)
                nTotal += nRead
            Loop While nRead > 0
            ' Set only after the whole loop succeeds. A failure such as bad padding from a wrong
            ' key leaves the count at 0, even if some bytes were read first.
            decryptedByteCount = nTotal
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

        Dim plaintext As String = String.Empty
        ' Compared with an Integer, Nothing means 0, so a zero count from empty input or a failed
        ' read returns an empty string.
        If decryptedByteCount <> Nothing Then
            plaintext = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
        End If
        Return plaintext
    End Function
End Class
''' <summary>
''' Holds the OLE DB provider names and keeps the selection as both a name and an index. Each setter
''' brings the other value into line and raises change notifications for both.
''' </summary>
Friend Class ListOfOLEDBProviders
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private msSelectedProvider As String = String.Empty
    Public Property SelectedProvider As String
        Get
            Return msSelectedProvider
        End Get
        Set(ByVal value As String)
            ' Linear search for the first exact match. With Providers {"A","B"}, setting "B" gives
            ' index 1, while setting "C" gives index -1 and an empty name.
            Dim nIndex As Integer = -1
            For nCount As Integer = 0 To Providers.Count - 1
                If Providers.Item(nCount) = value Then
                    nIndex = nCount
                    Exit For
                End If
            Next
            If nIndex < 0 Then
                msSelectedProvider = String.Empty
            Else
                msSelectedProvider = value
            End If
            mnSelectedIndex = nIndex
            Call NotifyPropertyChanged("SelectedProvider")
            Call NotifyPropertyChanged("SelectedIndex")
        End Set
    End Property
    Private mnSelectedIndex As Integer = -1
    Public Property SelectedIndex As Integer
        Get
            Return mnSelectedIndex
        End Get
        Set(ByVal value As Integer)
            mnSelectedIndex = value
            Dim sProvider As String = String.Empty
            If mnSelectedIndex = -1 Then
                sProvider = String.Empty
            Else
                With Providers
                    ' An index outside the list makes Item throw, and the empty Catch leaves
                    ' sProvider empty. So index 5 on a two-item list falls back to -1.
                    Try
                        sProvider = .Item(mnSelectedIndex)
                    Catch
                    End Try
                End With
            End If
            ' An empty entry in the list is treated the same as no selection.
            If String.IsNullOrEmpty(sProvider) Then
                mnSelectedIndex = -1
                msSelectedProvider = String.Empty
            Else
                msSelectedProvider = sProvider
            End If
            Call NotifyPropertyChanged("SelectedProvider")
            Call NotifyPropertyChanged("SelectedIndex")
        End Set
    End Property
    Private moProviders As List(Of String) = Nothing
    Public ReadOnly Property Providers As List(Of String)
        Get
            ' Loaded once on first use and then reused, so removals made by RemoveProvider last
            ' for the life of this instance.
            If moProviders Is Nothing Then
                moProviders = GalvoNix.KHData.ListAvailableOLEDBProviders
            End If
            Return moProviders
        End Get
    End Property
    Public Sub RemoveProvider(ByVal sProvider As String)
        If moProviders Is Nothing Then
            moProviders = GalvoNix.KHData.ListAvailableOLEDBProviders
        End If
        ' List.Remove deletes only the first matching entry.
        If moProviders.Contains(sProvider) Then
            moProviders.Remove(sProvider)
        End If
        Call NotifyPropertyChanged("Providers")
        ' msSelectedProvider still holds the old name at this point, so this detects removal of
        ' the current provider. The selection then moves to index 0, or to -1 when the list is now
        ' empty.
        If sProvider = SelectedProvider Then
            If moProviders.Count = 0 Then
                SelectedIndex = -1
            Else
                SelectedIndex = 0
            End If

        End If
    End Sub
    Public Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub
End Class
''' <summary>
''' Maps a bound value to a checked state that is True when the value equals the ConverterParameter.
''' </summary>
Public Class ComparisonConverter
    Implements IValueConverter

    Private Function Convert(ByVal value As Object, ByVal targetType As Type,
                ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements IValueConverter.Convert

        If value Is Nothing Then
            ' A New Nullable(Of Boolean) has no value, which a three-state target such as a
            ' CheckBox shows as indeterminate.
            Dim defaultValue As New Nullable(Of Boolean)
            Return defaultValue
        End If
        ' Object.Equals also compares types, and a parameter written as a plain XAML string
        ' arrives as a String. So an Integer 1 does not equal the parameter "1".
        Return New Nullable(Of Boolean)(value.Equals(parameter))

    End Function

    Private Function ConvertBack(ByVal value As Object, ByVal targetType As Type,
                         ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements IValueConverter.ConvertBack

        If value IsNot Nothing AndAlso value.Equals(True) Then
            Return parameter
        End If
        ' Binding.DoNothing leaves the source unchanged when the target turns false. This way,
        ' clearing one of several bound controls does not overwrite the value that another one
        ' set.
        Return Binding.DoNothing

    End Function
End Class
