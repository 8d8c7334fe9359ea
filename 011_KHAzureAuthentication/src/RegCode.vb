Imports Microsoft.Win32

Friend Class RegCode

  ''' <summary>
  ''' Cached for the life of the process after the first successful lookup.
  ''' </summary>
  Private Shared msAzureDeviceID As String = Nothing  ' Holds the device ID for the azure device that I'm authenticating

  ''' <summary>
  ''' Opens HKCU\Software\Evlavel\KHFramework for writing, creating any missing level, and
  ''' returns Nothing on any failure. The caller owns the returned key.
  ''' </summary>
  Friend Shared Function GetAppRegistryKey() As RegistryKey
    Dim sAppName As String = "KHFramework"
    Dim rkCUSoftware As RegistryKey = Nothing
    Dim rkKHSoftware As RegistryKey = Nothing
    Dim rkAppSoftware As RegistryKey = Nothing

    Try
      rkCUSoftware = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
    Catch ex As Exception
    End Try

    If rkCUSoftware Is Nothing Then
      Try
        ' CreateSubKey also opens the key if it already exists.
        rkCUSoftware = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
      Catch ex As Exception
        Return Nothing
      End Try
    End If

    If rkCUSoftware Is Nothing Then
      Return Nothing
    End If

    ' Open or create the Evlavel key:
    rkKHSoftware = Nothing
    Try
      rkKHSoftware = rkCUSoftware.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
    Catch ex As Exception
    End Try
    If rkKHSoftware Is Nothing Then
      Try
        rkKHSoftware = rkCUSoftware.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
      Catch ex As Exception
        rkCUSoftware.Close()
        Return Nothing
      End Try
    End If
    rkCUSoftware.Close()
    If rkKHSoftware Is Nothing Then
      Return Nothing
    End If

    ' Open or create the subkey for the application:
    rkAppSoftware = Nothing
    Try
      rkAppSoftware = rkKHSoftware.OpenSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
    Catch ex As Exception
    End Try
    If rkAppSoftware Is Nothing Then
      Try
        rkAppSoftware = rkKHSoftware.CreateSubKey(sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
      Catch ex As Exception
        rkKHSoftware.Close()
        Return Nothing
      End Try
    End If
    rkKHSoftware.Close()
    If rkAppSoftware Is Nothing Then
      Return Nothing
    End If

    Return rkAppSoftware
  End Function

  Public Shared ReadOnly Property AzureDeviceID As String
    Get
      ' Regardless of how the device holds the Azzure username or OTP token information, the ID of the 
      ' device is solely and uniquely stored in the registry through a roamig setting:
      Try
        If msAzureDeviceID Is Nothing Then
          ' The stored value must come from Encryption.Encrypt, because it is decrypted below.
          ' If decryption throws, a new ID replaces the stored one.
          Dim sDevID As String = Evlavel365Authentication.GetRoamingValue("RO", String.Empty)
          ' If the ID doesn't exist, then create it
          If String.IsNullOrEmpty(sDevID) Then
            ' hmm, can't find a roaming value.  Create one if none exists:
            sDevID = Encryption.Encrypt(System.Guid.NewGuid.ToString)
            Evlavel365Authentication.SetRoamingValue("RO", sDevID)
          End If
          sDevID = Encryption.Decrypt(sDevID)
          msAzureDeviceID = sDevID
        End If
      Catch ex As Exception
        ' Falls through to the loop below, which writes a fresh GUID over "RO", so the device
        ' gets a new identifier.
        msAzureDeviceID = String.Empty
      End Try
      If String.IsNullOrEmpty(msAzureDeviceID) Then
        ' Still nothing?  Force one through here:
        Dim sNewDevID As String = String.Empty
        ' Loops until encryption, storing and decryption all succeed. If one of them
        ' throws, the ID stays empty and the next call tries again.
        While String.IsNullOrEmpty(sNewDevID)
          Try
            sNewDevID = Encryption.Encrypt(System.Guid.NewGuid.ToString)
            Evlavel365Authentication.SetRoamingValue("RO", sNewDevID)
            sNewDevID = Encryption.Decrypt(sNewDevID)
          Catch ex As Exception
            sNewDevID = String.Empty
            Exit While
          End Try
        End While
        msAzureDeviceID = sNewDevID
      End If

      Return msAzureDeviceID
    End Get
  End Property
End Class
