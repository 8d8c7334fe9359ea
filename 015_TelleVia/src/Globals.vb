' Holds process-wide settings behind shared properties that load on first read and then serve the
' value cached in shared fields. Both precedent folder paths come from one database query that
' fills the two fields together. The Azure blob storage flag, account name, key and folder names
' come from configuration settings read through KHCommonControls.SharedProc, and their setters
' write the setting back as well as the cache. Each read of UseAzureBlobStorage also copies the
' account name and key into KHAzureFunctions.AzureFunctions. The preview viewer choice comes from
' a per-user registry key that GetFrameworkRegistryKey opens, creating any missing levels.
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports DocProperties = EvlaVelDocInfo.DocProperties
Imports KHDocInfoDAL
Imports DatabaseAccess
Imports DocumentAccess
Imports EvlaVelDocInfo
Imports DBCode
Imports GarlaZo

Partial Friend Class Globals
#Region "Properties"
	''' <summary>
	''' Nothing means the precedent paths have not been loaded yet; ReadPrecedentPathInfo sets this
	''' field and the UNC field together.
	''' </summary>
	Private Shared msPrecedentFolder As String = Nothing
	Private Shared msPrecedentFolderUNC As String = Nothing
	''' <summary>
	''' Tri-state cache: 0 means not read yet, 1 means True and 2 means False, so the setting is
	''' read only until a value is cached.
	''' </summary>
	Private Shared mnUseAzureBlobStorage As Int32 = 0
	Private Shared msAzureBlobStorageAccountName As String = Nothing
	Private Shared msAzureBlobStorageAccountKey As String = Nothing
	Private Shared msAzureBlobStorageClientFolder As String = Nothing
	Private Shared msAzureBlobStorageClientVersionsFolder As String = Nothing
	Private Shared msAzureBlobStorageTemplatesFolder As String = Nothing
	''' <summary>
	''' Returns the stored UseAdobeForPreview value, or "Adobe" when it is absent. Stored "False" or
	''' "True" is rewritten to "Moon" or "Adobe" and saved, so later reads see the new form; any
	''' other value is returned as stored.
	''' </summary>
	Friend Shared Function GetAdobeViewer() As String

		Dim sValue As String
		Dim oFrameworkSubkey As RegistryKey = GetFrameworkRegistryKey()

		Try
			sValue = CStr(oFrameworkSubkey.GetValue("UseAdobeForPreview", "Adobe"))
			If sValue = "False" Then
				oFrameworkSubkey.SetValue("UseAdobeForPreview", "Moon")
				sValue = "Moon"
			ElseIf sValue = "True" Then
				oFrameworkSubkey.SetValue("UseAdobeForPreview", "Adobe")
				sValue = "Adobe"
			End If
		Finally
			' The key from GetFrameworkRegistryKey belongs to this caller, so it is closed here
			' even when reading or writing throws.
			If oFrameworkSubkey IsNot Nothing Then oFrameworkSubkey.Close()
		End Try
		GetAdobeViewer = sValue

	End Function

	''' <summary>
	''' Opens HKCU\Software\Evlavel\KHFramework for read and write, creating each level that is
	''' missing. Returns Nothing if any level can neither be opened nor created.
	''' </summary>
	Private Shared Function GetFrameworkRegistryKey() As RegistryKey

		Dim SoftwareKey As Microsoft.Win32.RegistryKey = Nothing
		Dim EvlavelKey As Microsoft.Win32.RegistryKey
		Dim FrameworkSubkey As Microsoft.Win32.RegistryKey
		Dim sSubKeyName As String = "KHFramework"

		'Open the current user's Software subkey with write permissions.
		EvlavelKey = Nothing

		' Each level (Software, Evlavel, KHFramework) is first opened and then, if that gives
		' Nothing or throws, created. A failure at any level closes the parent keys opened so far.
		Try
			SoftwareKey = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
		Catch Excep As Exception
		End Try

		If SoftwareKey Is Nothing = True Then
			Try
					SoftwareKey = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
			Catch Excep As Exception

					GetFrameworkRegistryKey = Nothing
					Exit Function
			End Try

		End If

		If SoftwareKey Is Nothing = True Then

				GetFrameworkRegistryKey = Nothing
				Exit Function
		End If

		'---Now that you have the user Software key open, open the Evlavel subkey.
		'Evlavel will contain framework subkey information.
		FrameworkSubkey = Nothing
		Try
			EvlavelKey = SoftwareKey.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
		Catch Excep As Exception

		End Try
		If EvlavelKey Is Nothing = True Then
			Try
				EvlavelKey = SoftwareKey.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
			Catch Excep As Exception

					SoftwareKey.Close()
					GetFrameworkRegistryKey = Nothing
					Exit Function
			End Try


		End If

		If EvlavelKey Is Nothing = True Then

				SoftwareKey.Close()
				GetFrameworkRegistryKey = Nothing
				Exit Function
		End If


		'---Now that you have the Evlavel key open, get the framework subkey.
		FrameworkSubkey = Nothing
		Try
			FrameworkSubkey = EvlavelKey.OpenSubKey(sSubKeyName, RegistryKeyPermissionCheck.ReadWriteSubTree)
		Catch Excep As Exception

		End Try
		If FrameworkSubkey Is Nothing = True Then
			Try
				FrameworkSubkey = EvlavelKey.CreateSubKey(sSubKeyName, RegistryKeyPermissionCheck.ReadWriteSubTree)
			Catch Excep As Exception

					EvlavelKey.Close()
					SoftwareKey.Close()
					GetFrameworkRegistryKey = Nothing
					Exit Function
			End Try

		End If

		' Closing the parent keys does not close the child handle, so FrameworkSubkey stays usable
		' and the caller must close it.
		EvlavelKey.Close()
		SoftwareKey.Close()
		If FrameworkSubkey Is Nothing = True Then
				GetFrameworkRegistryKey = Nothing
				Exit Function
		End If

		GetFrameworkRegistryKey = FrameworkSubkey


	End Function

	''' <summary>
	''' Leaves both fields Nothing when the query fails or returns no rows. If the columns exist but
	''' either cannot be converted (for example DBNull, where CStr throws), both fields become
	''' String.Empty together.
	''' </summary>
	Private Shared Sub ReadPrecedentPathInfo()
		Dim oData As DataSet = Nothing

		Try
			oData = DBCode.FillDataSetWithoutTransaction("GetPrecedentFolderPath")
			If oData Is Nothing = False Then
				If oData.Tables Is Nothing = False Then
					If oData.Tables.Count > 0 Then
						If oData.Tables(0).Rows Is Nothing = False Then
							If oData.Tables(0).Rows.Count > 0 Then
								Try
									msPrecedentFolder = CStr(oData.Tables(0).Rows(0).Item("PRECEDENTFOLDER"))
									msPrecedentFolderUNC = CStr(oData.Tables(0).Rows(0).Item("PRECEDENTFOLDERUNC"))
								Catch
									msPrecedentFolder = String.Empty
									msPrecedentFolderUNC = String.Empty
								End Try
							End If
						End If
					End If
				End If
			End If
		Catch
		Finally
			If oData Is Nothing = False Then
				Try
					oData.Dispose()
				Catch
				End Try
			End If
			' Disposal errors are swallowed, so a failed query never escapes to the property
			' getters.
			oData = Nothing
		End Try
	End Sub
	''' <summary>
	''' When the query returns no rows, the field stays Nothing after ReadPrecedentPathInfo, and the
	''' getter then stores "*****NONE*****", so the query runs only on the first read.
	''' </summary>
	Public Shared ReadOnly Property PrecedentFolder() As String
		Get
			If msPrecedentFolder Is Nothing Then
				ReadPrecedentPathInfo()
				If String.IsNullOrEmpty(msPrecedentFolder) Then msPrecedentFolder = "*****NONE*****"
			End If
			If String.IsNullOrEmpty(msPrecedentFolder) Then msPrecedentFolder = "*****NONE*****"
			Return msPrecedentFolder
		End Get
	End Property
	''' <summary>
	''' Reading PrecedentFolder first usually fills this field too, so no second query runs. If the
	''' query returned no rows this field is still Nothing, and the first read here queries again
	''' before falling back to "*****NONE*****".
	''' </summary>
	Public Shared ReadOnly Property PrecedentFolderUNC() As String
		Get
			If msPrecedentFolderUNC Is Nothing Then
				ReadPrecedentPathInfo()
				If String.IsNullOrEmpty(msPrecedentFolderUNC) Then msPrecedentFolderUNC = "*****NONE*****"
			End If
			If String.IsNullOrEmpty(msPrecedentFolderUNC) Then msPrecedentFolderUNC = "*****NONE*****"
			Return msPrecedentFolderUNC
		End Get
	End Property


	Public Shared Property UseAzureBlobStorage() As Boolean
		Get

			' Only the exact text "False" caches as 2; "True", "false" or an empty string all
			' cache as 1. If the read throws, False is returned and the cache stays 0, so the next
			' read tries again.
			If mnUseAzureBlobStorage = 0 Then
				Dim sValue As String = String.Empty
				Try
					sValue = KHCommonControls.SharedProc.GetConfigurationSetting("UseAzureBlobStorage")
				Catch
					sValue = "False"
					Return False
				End Try
				If sValue = "False" Then
					mnUseAzureBlobStorage = 2
				Else
					mnUseAzureBlobStorage = 1
				End If
			End If

            ' Runs on every read, not just the first; reading the two account properties also
            ' triggers their own lazy load.
            Try
                KHAzureFunctions.AzureFunctions.AccountName = AzureBlobStorageAccountName
            Catch
            End Try

            Try
                KHAzureFunctions.AzureFunctions.AccountKey = AzureBlobStorageAccountKey
            Catch
            End Try


			If mnUseAzureBlobStorage = 1 Then
				Return True
			Else
				Return False
			End If
		End Get
		Set(value As Boolean)
			' The configuration is written before the cache is updated, so if the write throws,
			' the cached flag keeps its old value.
			If value = True Then
                KHCommonControls.SharedProc.SetConfigurationSetting("UseAzureBlobStorage", "True")
				mnUseAzureBlobStorage = 1
			Else
                KHCommonControls.SharedProc.SetConfigurationSetting("UseAzureBlobStorage", "False")
				mnUseAzureBlobStorage = 2
			End If
		End Set
	End Property
	Public Shared Property AzureBlobStorageAccountName() As String
		Get
			' The stored setting is encrypted and decrypted here. Any failure in reading or
			' decrypting caches String.Empty, so later reads do not retry.
			If msAzureBlobStorageAccountName Is Nothing Then
				Dim sValue As String = String.Empty
				Try
					sValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountName")
					If String.IsNullOrEmpty(sValue) = False Then
						sValue = Encryption.Decrypt(sValue)
					End If
				Catch
					sValue = String.Empty
				End Try
				If String.IsNullOrEmpty(sValue) = True Then sValue = String.Empty
				msAzureBlobStorageAccountName = sValue
			End If
			Return msAzureBlobStorageAccountName
		End Get
		Set(value As String)
			' The plain value is cached before encrypting, so the cache changes even if encryption
			' or the configuration write then throws.
			msAzureBlobStorageAccountName = value
			value = Encryption.Encrypt(value)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountName", value)
		End Set
	End Property

	Public Shared Property AzureBlobStorageAccountKey() As String
		Get
			' A Nothing result is cached as String.Empty, which stops later reads from going back
			' to the configuration.
			If msAzureBlobStorageAccountKey Is Nothing Then
				Dim sValue As String = String.Empty
                sValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKey", String.Empty, True)
				If String.IsNullOrEmpty(sValue) = True Then sValue = String.Empty
				msAzureBlobStorageAccountKey = sValue
			End If
			Return msAzureBlobStorageAccountKey
		End Get
		Set(value As String)
			msAzureBlobStorageAccountKey = value
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountKey", value, True)
		End Set
	End Property

	Public Shared Property AzureBlobStorageClientFolder() As String
		Get
			' A missing or empty setting, or a read that throws, gives "clientdocuments", and the
			' result is cached either way.
			If msAzureBlobStorageClientFolder Is Nothing Then
				Dim sValue As String = String.Empty
				Try
					sValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientFolder")
				Catch
					sValue = "clientdocuments"
				End Try
				If String.IsNullOrEmpty(sValue) = True Then sValue = "clientdocuments"
				msAzureBlobStorageClientFolder = sValue
			End If
			Return msAzureBlobStorageClientFolder
		End Get
		Set(value As String)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageClientFolder", value)
			msAzureBlobStorageClientFolder = value
		End Set
	End Property
	Public Shared Property AzureBlobStorageClientVersionsFolder() As String
		Get
			' Falls back to "clientdocumentversions" in the same way as the client folder, and
			' caches the result.
			If msAzureBlobStorageClientVersionsFolder Is Nothing Then
				Dim sValue As String = String.Empty
				Try
					sValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientVersionsFolder")
				Catch
					sValue = "clientdocumentversions"
				End Try
				If String.IsNullOrEmpty(sValue) = True Then sValue = "clientdocumentversions"
				msAzureBlobStorageClientVersionsFolder = sValue
			End If
			Return msAzureBlobStorageClientVersionsFolder
		End Get
		Set(value As String)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageClientVersionsFolder", value)
			msAzureBlobStorageClientVersionsFolder = value
		End Set
	End Property
	Public Shared Property AzureBlobStorageTemplatesFolder() As String
		Get
			' Falls back to "templates" when the setting is missing, empty or cannot be read, and
			' caches it.
			If msAzureBlobStorageTemplatesFolder Is Nothing Then
				Dim sValue As String = String.Empty
				Try
					sValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageTemplatesFolder")
				Catch
					sValue = "templates"
				End Try
				If String.IsNullOrEmpty(sValue) = True Then sValue = "templates"
				msAzureBlobStorageTemplatesFolder = sValue
			End If
			Return msAzureBlobStorageTemplatesFolder
		End Get
		Set(value As String)
            ' As with the other folder setters, the cache is updated only after the configuration
            ' write succeeds.
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageTemplatesFolder", value)
			msAzureBlobStorageTemplatesFolder = value
		End Set
	End Property

#End Region


End Class
