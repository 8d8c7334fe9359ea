' Shared helpers for logging document access, undoing checkouts, exposing Azure blob storage
' settings, holding the precedents folder credentials and running file-system calls under
' impersonation. The database methods get a KHData object from GetKHD, pass OleDb parameters to a
' stored procedure and dispose the object whatever happens. Precedents settings are read lazily
' from the configuration store into shared fields, and the stored user name is split into domain
' and user parts exposed as separate properties. Each directory helper builds an
' ImpersonationClass for the target path, starts impersonation, makes one System.IO call, disposes
' the wrapper and only then rethrows any captured error.
Imports System.Data.OleDb
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Security
Imports KHAzureFunctions
Imports KHCommonControls
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices.ComTypes
Imports System.IO
Imports CalvoTo
Imports GalvoNix

Partial Public Class NetworkSecurity

#Region "Azure Functions"

#Region "Tracking"

	''' <summary>
	'''	Logs an access to a document.
	''' </summary>
	''' <param name="nTrackReference">TrackReference of the document accessed</param>
	''' <param name="sCurrentHandler">The current Handler</param>
	''' <param name="sComment">Comment to log with the access</param>
	Public Shared Sub LogDocumentAccess(ByVal nTrackReference As Integer, ByVal sCurrentHandler As String, ByVal sComment As String)
		' Every error is swallowed, so a failed log entry never reaches the caller. Finally
		' releases the KHData object whether GetKHD, parameter setup or the procedure call throws.
		Dim oKHD As GalvoNix.KHData = Nothing
		Dim oDs As DataSet = Nothing
		Try
			oKHD = GetKHD()
			Dim oParamID As OleDb.OleDbParameter = New OleDb.OleDbParameter("@TrackReference", OleDb.OleDbType.Integer)
			oParamID.Value = nTrackReference
			' Handler is declared as VarChar of size 10 and Comment as VarChar of size 2000;
			' TrackReference is a plain Integer.
			Dim oParamCH As OleDb.OleDbParameter = New OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarChar, 10)
			oParamCH.Value = sCurrentHandler
			Dim oParamCM As OleDb.OleDbParameter = New OleDb.OleDbParameter("@Comment", OleDb.OleDbType.VarChar, 2000)
			oParamCM.Value = sComment
			Dim oParams() As OleDb.OleDbParameter = {oParamID, oParamCH, oParamCM}
			oKHD.ExecuteNonQuery("[dbo].[ky_NETSPDocumentAccess]", oParams, True)
		Catch
		Finally
			If (oDs IsNot Nothing) Then
				Try
					oDs.Dispose()
				Catch
				End Try
				oDs = Nothing
			End If
			If (oKHD IsNot Nothing) Then
				Try
					oKHD.Dispose()
				Catch
				End Try
				oKHD = Nothing
			End If
		End Try
	End Sub

#End Region

	''' <summary>
	'''Undo Checkout
	''' </summary>
	''' <param name="nTrackReference">TrackReference of the letter to undo checkout for</param>
	''' <param name="sCurrentHandler">The current Handler</param>
	Public Shared Function UndoCheckout(ByVal nTrackReference As Integer, ByVal sCurrentHandler As String) As Boolean
		' Returns True only when the procedure call completes without throwing. Any failure,
		' including GetKHD throwing, falls through to Return False. Finally still disposes the
		' connection object before the True result reaches the caller.
		Dim oKHD As GalvoNix.KHData = Nothing
		Try
			oKHD = GetKHD()
			Dim oParamTR As OleDb.OleDbParameter = New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
			oParamTR.Value = nTrackReference
			Dim oParamCH As OleDb.OleDbParameter = New OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
			oParamCH.Value = sCurrentHandler
			Dim oParams() As OleDb.OleDbParameter = {oParamTR, oParamCH}
			oKHD.ExecuteNonQuery("[dbo].[ky_NETSPUndoCheckoutTrackReference]", oParams, True)
			Return True
		Catch
		Finally
			' The null-conditional call covers the case where GetKHD threw and oKHD was never
			' assigned.
			oKHD?.Dispose()
			oKHD = Nothing
		End Try
		Return False
	End Function

#Region "Azure Blob Storage"

	''' <summary>
	''' Forwards every argument unchanged and in the same order to Globals. The read-only properties
	''' below keep no copies of their own and read Globals each time.
	''' </summary>
	Public Shared Sub SetAzureBlobStorageWithoutUpdate(ByVal bValue As Boolean, ByVal sAzureBlobStorageAccountName As String, ByVal sAzureBlobStorageAccountKey As String, ByVal sAzureBlobStorageBriefMirrors As String, ByVal sAzureBlobStorageBriefs As String, ByVal sAzureBlobStorageClientFolder As String, ByVal sAzureBlobStorageClientVersionsFolder As String, ByVal sAzureBlobStorageTemplatesFolder As String)
		Globals.SetAzureBlobStorageWithoutUpdate(bValue, sAzureBlobStorageAccountName, sAzureBlobStorageAccountKey, sAzureBlobStorageBriefMirrors, sAzureBlobStorageBriefs, sAzureBlobStorageClientFolder, sAzureBlobStorageClientVersionsFolder, sAzureBlobStorageTemplatesFolder)
	End Sub

	Public Shared ReadOnly Property UseAzureBlobStorage As Boolean
		Get
			Return Globals.UseAzureBlobStorage
		End Get
	End Property

	Public Shared ReadOnly Property AzureBlobStorageBriefMirrors As String
		Get
			Return Globals.AzureBlobStorageBriefMirrors
		End Get
	End Property

	Public Shared ReadOnly Property AzureBlobStorageClientFolder As String
		Get
			Return Globals.AzureBlobStorageClientFolder
		End Get
	End Property

	Public Shared ReadOnly Property AzureBlobStorageClientVersionsFolder As String
		Get
			Return Globals.AzureBlobStorageClientVersionsFolder
		End Get
	End Property

	Public Shared ReadOnly Property AzureBlobStorageTemplatesFolder As String
		Get
			Return Globals.AzureBlobStorageTemplatesFolder
		End Get
	End Property

#End Region

#End Region

#Region "PrecedentsFolder"

	''' <summary>
	'''	Use_Precedents_Folder_Security setting
	''' </summary>
	''' <returns>Boolean</returns>
	Public Shared Property UsePrecedentsFolderSecurity() As Boolean
		Get
			' The field is a three-state cache: 0 means not yet read, 1 means on and 2 means off.
			' Once it is nonzero, configuration is not consulted again until the setter runs.
			If mnUsePrecedentsFolderSecurity = 0 Then
				' Azure blob storage forces folder security off without reading configuration. For
				' example, UseAzureBlobStorage True with a stored "True" still caches 2 and
				' returns False.
				If Globals.UseAzureBlobStorage Then
					mnUsePrecedentsFolderSecurity = 2
				Else
					' Only the text True turns the setting on. Any other stored text, or an empty
					' or absent setting, caches 2.
					If SharedProc.GetConfigurationSetting("UsePrecedentsFolderSecurity") = "True" Then
						mnUsePrecedentsFolderSecurity = 1
					Else
						mnUsePrecedentsFolderSecurity = 2
					End If
				End If
			End If
			If mnUsePrecedentsFolderSecurity = 1 Then
				Return True
			Else
				Return False
			End If
		End Get
		Set
			' The setter persists the value and updates the cache without checking Azure storage.
			' Because the cache is then nonzero, a later get returns the set value even when Azure
			' storage is on.
			If Value Then
				SharedProc.SetConfigurationSetting("UsePrecedentsFolderSecurity", "True")
				mnUsePrecedentsFolderSecurity = 1
			Else
				SharedProc.SetConfigurationSetting("UsePrecedentsFolderSecurity", "False")
				mnUsePrecedentsFolderSecurity = 2
			End If
		End Set
	End Property

	Public Shared Function GetPrecedentsSecurityUserName(ByVal sValue As String) As String
		' The caller must pass the encrypted form of a fixed phrase joined with today's local date
		' as yyyyMMdd. A mismatch returns an encrypted refusal string instead of the name. Because
		' the date is part of the phrase, a value built on one day stops matching after local
		' midnight.
		If sValue <> Encryption.Encrypt("KHFramework42GetPrecedentsSecurityUserName" & Date.Today.ToString("yyyyMMdd")) Then
			Return Encryption.Encrypt("NoPrecedentsSecurityUserNameForYou")
		Else
			' Encrypts the lazily loaded user name, which is an empty string when nothing is
			' configured.
			Return Encryption.Encrypt(PrecedentsSecurityUserName)
		End If
	End Function

	Public Shared Sub SetPrecedentsSecurityUserName(ByVal sValue1 As String, ByVal sValue2 As String)
		' Uses the same daily check with a different phrase. A mismatch changes nothing and
		' reports nothing.
		If sValue1 = Encryption.Encrypt("KHFramework42SetPrecedentsSecurityUserName" & Date.Today.ToString("yyyyMMdd")) Then
			' Null or empty clears the name. Otherwise sValue2 must arrive encrypted; it is
			' decrypted here and re-encrypted by the property setter before it is written to
			' configuration.
			If String.IsNullOrEmpty(sValue2) Then
				PrecedentsSecurityUserName = String.Empty
			Else
				PrecedentsSecurityUserName = Encryption.Decrypt(sValue2)
			End If
		End If
	End Sub

	Friend Shared Property PrecedentsSecurityUserName() As String
		Get
			' Nothing marks the name as not loaded. The domain and user fields are reset first, so
			' after one load all three fields are non-Nothing.
			If msPrecedentsSecurityUserName Is Nothing Then
				Dim sTemp As String = SharedProc.GetConfigurationSetting("PrecedentsSecurityUserName")
				msPrecedentsSecurityDomain = String.Empty
				msPrecedentsSecurityUser = String.Empty
				If String.IsNullOrEmpty(sTemp) Then
					msPrecedentsSecurityUserName = String.Empty
				Else
					msPrecedentsSecurityUserName = Encryption.Decrypt(sTemp)
					' The name is split at its first backslash. For example, CORP\svc gives domain
					' CORP and user svc, while svc alone gives an empty domain and user svc.
					If msPrecedentsSecurityUserName.IndexOf("\") < 0 Then
						msPrecedentsSecurityUser = msPrecedentsSecurityUserName
					Else
						msPrecedentsSecurityDomain = msPrecedentsSecurityUserName.Substring(0, msPrecedentsSecurityUserName.IndexOf("\"))
						msPrecedentsSecurityUser = msPrecedentsSecurityUserName.Substring(msPrecedentsSecurityUserName.IndexOf("\") + 1)
					End If
				End If
			End If
			Return msPrecedentsSecurityUserName
		End Get
		Set
			' Nothing is stored as an empty setting. Any other value is written to configuration
			' encrypted but cached in plain form.
			If Value Is Nothing Then
				SharedProc.SetConfigurationSetting("PrecedentsSecurityUserName", String.Empty)
				msPrecedentsSecurityUserName = String.Empty
			Else
				SharedProc.SetConfigurationSetting("PrecedentsSecurityUserName", Encryption.Encrypt(Value))
				msPrecedentsSecurityUserName = Value
			End If
			' The split is recomputed on every set, so the domain and user fields never lag behind
			' a new name.
			msPrecedentsSecurityDomain = String.Empty
			msPrecedentsSecurityUser = msPrecedentsSecurityUserName
			If msPrecedentsSecurityUserName.IndexOf("\") >= 0 Then
				msPrecedentsSecurityDomain = msPrecedentsSecurityUserName.Substring(0, msPrecedentsSecurityUserName.IndexOf("\"))
				msPrecedentsSecurityUser = msPrecedentsSecurityUserName.Substring(msPrecedentsSecurityUserName.IndexOf("\") + 1)
			End If
		End Set
	End Property

	Public Shared Function GetPrecedentsSecurityPassword(ByVal sValue As String) As String
		' Uses the same date-bound check as the user name getter, with its own phrase. A mismatch
		' returns an encrypted refusal string.
		If sValue <> Encryption.Encrypt("KHFramework42GetPrecedentsSecurityPassword" & Date.Today.ToString("yyyyMMdd")) Then
			Return Encryption.Encrypt("NoPrecedentsSecurityPasswordForYou")
		Else
			Return Encryption.Encrypt(PrecedentsSecurityPassword)
		End If
	End Function

	Public Shared Sub SetPrecedentsSecurityPassword(ByVal sValue1 As String, ByVal sValue2 As String)
		' A mismatched first argument silently leaves the password unchanged. An empty second
		' argument clears it; otherwise it is decrypted and then re-encrypted by the property
		' setter.
		If sValue1 = Encryption.Encrypt("KHFramework42SetPrecedentsSecurityPassword" & Date.Today.ToString("yyyyMMdd")) Then
			If String.IsNullOrEmpty(sValue2) Then
				PrecedentsSecurityPassword = String.Empty
			Else
				PrecedentsSecurityPassword = Encryption.Decrypt(sValue2)
			End If
		End If
	End Sub

	Friend Shared Property PrecedentsSecurityPassword() As String
		Get
			' Loads once from configuration and decrypts the stored value. An absent setting
			' caches an empty string, so later reads skip configuration.
			If msPrecedentsSecurityPassword Is Nothing Then
				Dim sTemp As String = SharedProc.GetConfigurationSetting("PrecedentsSecurityPassword")
				If String.IsNullOrEmpty(sTemp) Then
					msPrecedentsSecurityPassword = String.Empty
				Else
					msPrecedentsSecurityPassword = Encryption.Decrypt(sTemp)
				End If
			End If
			Return msPrecedentsSecurityPassword
		End Get
		Set
			' Nothing clears both the stored setting and the cache.
			If Value Is Nothing Then
				SharedProc.SetConfigurationSetting("PrecedentsSecurityPassword", String.Empty)
				msPrecedentsSecurityPassword = String.Empty
			Else
				SharedProc.SetConfigurationSetting("PrecedentsSecurityPassword", Encryption.Encrypt(Value))
				msPrecedentsSecurityPassword = Value
			End If
		End Set
	End Property

	Friend Shared ReadOnly Property PrecedentsSecurityUser() As String
		Get
			' Reading PrecedentsSecurityUserName is done only for its side effect of filling the
			' user and domain fields; the local s is discarded.
			If msPrecedentsSecurityUser Is Nothing Then
				Dim s As String = PrecedentsSecurityUserName
			End If
			Return msPrecedentsSecurityUser
		End Get
	End Property

	Friend Shared ReadOnly Property PrecedentsSecurityDomain() As String
		Get
			' Uses the same side-effect load as PrecedentsSecurityUser, which fills the domain
			' field.
			If msPrecedentsSecurityDomain Is Nothing Then
				Dim s As String = PrecedentsSecurityUserName
			End If
			Return msPrecedentsSecurityDomain
		End Get
	End Property

	''' <summary>
	'''	Precedents Folder
	''' </summary>
	''' <returns>String</returns>
	Public Shared ReadOnly Property PrecedentsFolder() As String
		Get
			' The folder is cached only after a successful read. A failed connection, an empty
			' result or a failed conversion leaves it Nothing, so the next read queries the
			' database again.
			If msPrecedentsFolder Is Nothing Then
				Dim oKHD As KHData = Nothing
				Try
					' If GetKHD fails, no query runs and the property returns Nothing.
					oKHD = GetKHD()
				Catch
				End Try
				If oKHD IsNot Nothing Then
					Dim oDs As DataSet = Nothing
					Try
						' Only the SCPRECEDENTFOLDER column of the first row is used. A DBNull
						' there makes CStr throw, which the Catch absorbs.
						oDs = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetPrecedentsFolder]", False)
						If oDs IsNot Nothing Then
							If oDs.Tables.Count > 0 Then
								If oDs.Tables(0).Rows.Count > 0 Then
									msPrecedentsFolder = CStr(oDs.Tables(0).Rows.Item(0).Item("SCPRECEDENTFOLDER"))
								End If
							End If
						End If
					Catch
					End Try
					If oDs IsNot Nothing Then
						Try
							oDs.Dispose()
						Catch
						End Try
						oDs = Nothing
					End If
				End If
				' Close and Dispose are guarded separately, so a failing close still lets the
				' object be disposed.
				If oKHD IsNot Nothing Then
					Try
						oKHD.CloseConnection()
					Catch
					End Try
					Try
						oKHD.Dispose()
					Catch
					End Try
				End If
			End If
			Return msPrecedentsFolder
		End Get
	End Property

#End Region

#Region "File and Directory functionality"
	''' <summary>
	''' Client document security is tested first. The precedents setting, and its lazy configuration
	''' read, is evaluated only when that is False.
	''' </summary>
	Friend Shared Function UseAnyFolderSecurity() As Boolean
		If UseClientDocumentFolderSecurity Then
			Return True
		ElseIf UsePrecedentsFolderSecurity Then
			Return True
		Else
			Return False
		End If
	End Function
	''' <summary>
	''' Reports whether sPath lies at or under the folder sCheck, ignoring letter case. A null or
	''' empty argument, or any exception, gives False.
	''' </summary>
	Friend Shared Function CheckPath(ByVal sCheck As String, ByVal sPath As String) As Boolean
		Try
			If String.IsNullOrEmpty(sCheck) Then
				Return False
			ElseIf String.IsNullOrEmpty(sPath) Then
				Return False
			End If
			' A trailing backslash is added to both paths so the match respects folder boundaries.
			' For example, C:\Prec becomes C:\Prec\ and no longer matches C:\Precedents\a.doc\,
			' but still matches C:\Prec\a.doc\.
			If sCheck.LastIndexOf("\") < (sCheck.Length - 1) Then
				sCheck &= "\"
			End If
			If sPath.LastIndexOf("\") < (sPath.Length - 1) Then
				sPath &= "\"
			End If
			' IndexOf returning 0 means the folder text is a prefix of the path.
			If sPath.ToLower.IndexOf(sCheck.ToLower) = 0 Then
				Return True
			End If
		Catch
		End Try
		Return False
	End Function

	Public Shared Function DirectoryExists(ByVal sDirectory As String) As Boolean
		' The wrapper is created from the path itself, so whether and how impersonation happens
		' depends on that path.
		Dim oSecurityWrapper As ImpersonationClass = New ImpersonationClass(sDirectory)
		oSecurityWrapper.StartImpersonation()
		Dim bReturn As Boolean = False
		Try
			' Directory.Exists returns False rather than throwing for missing, inaccessible or
			' malformed paths, so False does not distinguish those cases.
			bReturn = System.IO.Directory.Exists(sDirectory)
		Catch
		End Try
		If oSecurityWrapper IsNot Nothing Then
			Try
				oSecurityWrapper.Dispose()
			Catch
			End Try
			oSecurityWrapper = Nothing
		End If
		Return bReturn
	End Function

	Public Shared Function DirectoryCreate(ByVal sDirectory As String) As DirectoryInfo
		Dim eReturn As Exception = Nothing
		' The exception is captured rather than thrown at once, so the wrapper is disposed before
		' the error reaches the caller.
		Dim oSecurityWrapper As ImpersonationClass = New ImpersonationClass(sDirectory)
		oSecurityWrapper.StartImpersonation()
		Dim oReturn As DirectoryInfo = Nothing
		Try
			' CreateDirectory creates any missing parent folders and returns the existing
			' directory's info when it is already present.
			oReturn = System.IO.Directory.CreateDirectory(sDirectory)
		Catch e As Exception
			eReturn = e
		End Try
		If oSecurityWrapper IsNot Nothing Then
			Try
				oSecurityWrapper.Dispose()
			Catch
			End Try
			oSecurityWrapper = Nothing
		End If
		If eReturn IsNot Nothing Then
			Throw eReturn
		End If
		Return oReturn
	End Function

	Public Overloads Shared Sub DirectoryDelete(ByVal sDirectory As String)
		Dim eReturn As Exception = Nothing
		Dim oSecurityWrapper As ImpersonationClass = New ImpersonationClass(sDirectory)
		oSecurityWrapper.StartImpersonation()
		Try
			' This non-recursive delete throws if the directory still holds files or subfolders.
			' That error is rethrown after the wrapper is disposed.
			System.IO.Directory.Delete(sDirectory)
		Catch e As Exception
			eReturn = e
		End Try
		If oSecurityWrapper IsNot Nothing Then
			Try
				oSecurityWrapper.Dispose()
			Catch
			End Try
			oSecurityWrapper = Nothing
		End If
		If eReturn IsNot Nothing Then
			Throw eReturn
		End If
	End Sub

	<DebuggerHidden>
	Public Overloads Shared Sub DirectoryDelete(ByVal sDirectory As String, ByVal recursive As Boolean)
		Dim eReturn As Exception = Nothing
		Dim oSecurityWrapper As ImpersonationClass = New ImpersonationClass(sDirectory)
		oSecurityWrapper.StartImpersonation()
		Try
			' With recursive True, the whole tree is removed under a single impersonation session.
			System.IO.Directory.Delete(sDirectory, recursive)
		Catch e As Exception
			eReturn = e
		End Try
		If oSecurityWrapper IsNot Nothing Then
			Try
				oSecurityWrapper.Dispose()
			Catch
			End Try
			oSecurityWrapper = Nothing
		End If
		If eReturn IsNot Nothing Then
			Throw eReturn
		End If
	End Sub

	<DebuggerHidden>
	Public Overloads Shared Sub DirectoryDelete(ByVal sDirectory As String, ByVal bHard As Boolean, ByVal recursive As Boolean)
		' A soft delete delegates to the two-argument overload, whose errors propagate to the
		' caller. A hard delete is best-effort: every file-system error below is swallowed, and
		' the method never reports a partial failure.
		If bHard = False Then
			DirectoryDelete(sDirectory, recursive)
			Return
		End If
		Dim oSecurityWrapper As ImpersonationClass = New ImpersonationClass(sDirectory)
		oSecurityWrapper.StartImpersonation()
		' Subfolders are emptied first so that the final non-recursive delete of this folder can
		' succeed. Each nested call starts its own wrapper for the subfolder path.
		If recursive = True Then
			Dim sDirectories() As String = Nothing
			Try
				sDirectories = Directory.GetDirectories(sDirectory)
				If sDirectories IsNot Nothing Then
					Try
						For Each sSubDirectory As String In sDirectories
							Try
								DirectoryDelete(sSubDirectory, bHard, recursive)
							Catch es As Exception
							End Try
						Next
					Catch ess As Exception
					End Try
				End If
			Catch esss As Exception
			End Try
		End If
		Dim sFiles() As String = Nothing
		Try
			sFiles = Directory.GetFiles(sDirectory)
			If sFiles IsNot Nothing Then
				For Each sFile As String In sFiles
					Try
						' Resetting the attributes to Normal clears ReadOnly, which would
						' otherwise make File.Delete fail.
						File.SetAttributes(sFile, FileAttributes.Normal)
						File.Delete(sFile)
					Catch eFile As Exception
					End Try
				Next
			End If
		Catch eFiles As Exception
		End Try
		Try
			' The folder is deleted non-recursively, so any file or subfolder that survived above
			' leaves it in place without an error.
			System.IO.Directory.Delete(sDirectory, False)
		Catch eDirectory As Exception
		End Try
		' The wrapper is disposed only after all children and the folder itself have been
		' processed.
		If oSecurityWrapper IsNot Nothing Then
			Try
				oSecurityWrapper.Dispose()
			Catch
			End Try
			oSecurityWrapper = Nothing
		End If
	End Sub

	Private Overloads Shared Sub DirectoryDeleteForCDUser(ByVal sDirectory As String, ByVal recursive As Boolean)
		Dim eReturn As Exception = Nothing
		Dim oSecurityWrapper As ImpersonationClass = Nothing
		' This first wrapper is consulted only for MustImpersonate and never starts impersonation.
		oSecurityWrapper = New ImpersonationClass(sDirectory)
		' This deletes only when the path does not call for impersonation on its own. In that case
		' it runs under the explicit client documents account; otherwise it throws.
		If oSecurityWrapper.MustImpersonate = True Then
			Try
				oSecurityWrapper.Dispose()
			Catch
			End Try
			Throw New Exception("Directory cannot be accessed as the client documents user")
		Else
			Try
				oSecurityWrapper.Dispose()
			Catch
			End Try
			' A wrapper with an empty path serves only to carry the explicit client documents
			' credentials taken from the shared properties.
			oSecurityWrapper = New ImpersonationClass(String.Empty)
			oSecurityWrapper.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
			Try
				System.IO.Directory.Delete(sDirectory, recursive)
			Catch e As Exception
				eReturn = e
			End Try
			If oSecurityWrapper IsNot Nothing Then
				Try
					oSecurityWrapper.Dispose()
				Catch
				End Try
				oSecurityWrapper = Nothing
			End If
			If eReturn IsNot Nothing Then
				Throw eReturn
			End If
		End If
	End Sub

	Public Shared Function DirectoryGetFiles(ByVal sPath As String) As String()
		Dim eReturn As Exception = Nothing
		Dim oSecurityWrapper As ImpersonationClass = New ImpersonationClass(sPath)
		' Impersonation starts before the empty-path test, so the early-exit branch must dispose
		' the wrapper as well.
		oSecurityWrapper.StartImpersonation()
		' A null or empty path is logged through LogError and then thrown to the caller as a plain
		' Exception.
		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim eNoPath As Exception = New Exception("No path specified")
				Try
					LogError(eNoPath, String.Empty)
				Catch
				End Try
				eReturn = eNoPath
			Catch
			End Try
			If oSecurityWrapper IsNot Nothing Then
				Try
					oSecurityWrapper.Dispose()
				Catch
				End Try
				oSecurityWrapper = Nothing
			End If
			If eReturn IsNot Nothing Then
				Throw eReturn
			End If
			Return Nothing
		End If
		' Declares a zero-length array, which is replaced by the GetFiles result on success.
		Dim sFiles(-1) As String
		Try
			sFiles = Directory.GetFiles(sPath)
		Catch e As Exception
			eReturn = e
		End Try
		If oSecurityWrapper IsNot Nothing Then
			Try
				oSecurityWrapper.Dispose()
			Catch
			End Try
			oSecurityWrapper = Nothing
		End If
		If eReturn IsNot Nothing Then
			Throw eReturn
		End If
		Return sFiles
	End Function

	Public Shared Function DirectoryGetFiles(ByVal sPath As String, ByVal searchPattern As String) As String()
		Dim eReturn As Exception = Nothing
		Dim oSecurityWrapper As ImpersonationClass = New ImpersonationClass(sPath)
		oSecurityWrapper.StartImpersonation()
		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim eNoPath As Exception = New Exception("No path specified")
				Try
					LogError(eNoPath, String.Empty)
				Catch
				End Try
				eReturn = eNoPath
			Catch
			End Try
			If oSecurityWrapper IsNot Nothing Then
				Try
					oSecurityWrapper.Dispose()
				Catch
				End Try
				oSecurityWrapper = Nothing
			End If
			If eReturn IsNot Nothing Then
				Throw eReturn
			End If
			Return Nothing
		End If
		Dim sFiles(-1) As String
		Try
			' The pattern uses GetFiles wildcard rules. For example, *.docx returns only files
			' with that extension, from the top folder only.
			sFiles = Directory.GetFiles(sPath, searchPattern)
		Catch e As Exception
			eReturn = e
		End Try
		If oSecurityWrapper IsNot Nothing Then
			Try
				oSecurityWrapper.Dispose()
			Catch
			End Try
			oSecurityWrapper = Nothing
		End If
		If eReturn IsNot Nothing Then
			Throw eReturn
		End If
		Return sFiles
	End Function

	Public Shared Function DirectoryGetFiles(ByVal sPath As String, ByVal searchPattern As String, ByVal searchOption As SearchOption) As String()
		Dim eReturn As Exception = Nothing
		Dim oSecurityWrapper As ImpersonationClass = New ImpersonationClass(sPath)
		oSecurityWrapper.StartImpersonation()
		If String.IsNullOrEmpty(sPath) Then
			Try
				Dim eNoPath As Exception = New Exception("No path specified")
				Try
					LogError(eNoPath, String.Empty)
				Catch
				End Try
				eReturn = eNoPath
			Catch
			End Try
			If oSecurityWrapper IsNot Nothing Then
				Try
					oSecurityWrapper.Dispose()
				Catch
				End Try
				oSecurityWrapper = Nothing
			End If
			If eReturn IsNot Nothing Then
				Throw eReturn
			End If
			Return Nothing
		End If
		Dim sFiles(-1) As String
		Try
			' With SearchOption.AllDirectories, the whole tree is walked while impersonation is
			' active. An error in any subfolder aborts the call and is rethrown.
			sFiles = Directory.GetFiles(sPath, searchPattern, searchOption)
		Catch e As Exception
			eReturn = e
		End Try
		If oSecurityWrapper IsNot Nothing Then
			Try
				oSecurityWrapper.Dispose()
			Catch
			End Try
			oSecurityWrapper = Nothing
		End If
		If eReturn IsNot Nothing Then
			Throw eReturn
		End If
		Return sFiles
	End Function

    ''' <summary>
    ''' The files are read into a list while impersonation is active, so the caller iterates a
    ''' completed sequence after impersonation has ended.
    ''' </summary>
    Public Shared Function DirectoryEnumerateFiles(ByVal sPath As String) As IEnumerable(Of String)
        Dim eReturn As Exception = Nothing
        Dim oSecurityWrapper As ImpersonationClass = New ImpersonationClass(sPath)
        oSecurityWrapper.StartImpersonation()
        ' An empty path is handled as in DirectoryGetFiles: it is logged, the wrapper is disposed,
        ' and the error is thrown.
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim eNoPath As Exception = New Exception("No path specified")
                Try
                    LogError(eNoPath, String.Empty)
                Catch
                End Try
                eReturn = eNoPath
            Catch
            End Try
            If oSecurityWrapper IsNot Nothing Then
                Try
                    oSecurityWrapper.Dispose()
                Catch
                End Try
                oSecurityWrapper = Nothing
            End If
            If eReturn IsNot Nothing Then
                Throw eReturn
            End If
            Return Nothing
        End If
        Dim sFiles As IEnumerable(Of String) = Nothing
        Try
            sFiles = New List(Of String)(Directory.EnumerateFiles(sPath))
        Catch e As Exception
            eReturn = e
        End Try
        If oSecurityWrapper IsNot Nothing Then
            Try
                oSecurityWrapper.Dispose()
            Catch
            End Try
            oSecurityWrapper = Nothing
        End If
        If eReturn IsNot Nothing Then
            Throw eReturn
        End If
        Return sFiles
    End Function

#End Region

End Class
