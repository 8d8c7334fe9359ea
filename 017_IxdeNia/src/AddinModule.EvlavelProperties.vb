' Ribbon and backstage click handlers that check login and connection, then open or find a
' document from a case. The two ribbon handlers only run the checks when Globals.MustReset is
' true. In that case they clear cached logon and security state, check blob storage and Azure
' authentication, get an Evlavel handler code, and check the connection before acting.
' GetEvlavelProperties reads the custom properties that link a document to a tracked attachment.
' When a value is missing it queries the database, through a stored procedure or an inline batch,
' and writes the results back into the properties. SetCaseDocProps writes the site, version and
' track reference properties. OpenWordDocumentFromCase shows a document selector, owned by this
' Word window, on oDH's dispatcher.
Imports System.IO
Imports AddinExpress.MSO
Imports KHCaseDocs
Imports TelleVia
Imports LanneVan

Partial Public Class AddinModule
	Inherits AddinExpress.MSO.ADXAddinModule





#Region " AddInExpress generated code"

	''' <summary>
	''' When MustReset is false, none of the checks below run and FindInCase is called at once.
	''' </summary>
	Private Sub btnExcelFindInCase_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)
		If Globals.MustReset() = True Then
			' Clears the cached Azure address and the shared state in KHData, LogonHandler,
			' SharedProc and NetworkSecurity before the checks, so the checks cannot reuse values
			' from before the reset.
			AzureEmailAddress = String.Empty
			GalvoNix.KHData.FullReset(True)
			ComponentLogon.LogonHandler.Reset()
			KHCommonControls.SharedProc.ResetSettings()
			GarlaZo.NetworkSecurity.ResetSettings()

			If Globals.CheckAzureBlobStorage() = False Then Return

			Dim bAuthenticationChecked As Boolean = False
			' bAuthenticationChecked starts False, so the click stops here unless
			' CheckAzureAuthentication sets it to True.
			CheckAzureAuthentication(moCaseDoc, HostApplication, bAuthenticationChecked)

			If bAuthenticationChecked = False Then Return

			' The handler code is taken from GalvoNix if it has one. Otherwise a logon is
			' attempted; its exceptions are swallowed and success is judged only by sHandler being
			' non-empty afterwards.
			If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) = True Then
				Dim oKHData As GalvoNix.KHData = Nothing
				Dim bHandlerReady As Boolean = False
				Try
					' An exception here, including one from GetGalvoNixObject, is caught by the
					' empty outer Catch and leaves bHandlerReady False, so the user gets the login
					' message.
					oKHData = Globals.GetGalvoNixObject()

					If String.IsNullOrEmpty(oKHData.CurrentHandlerCode) = False Then
						ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
						bHandlerReady = True
					Else
						Try
							ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
						Catch
						End Try
						If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) = False Then bHandlerReady = True
					End If

				Catch
				Finally
					' Disposes the KHData object whether or not a handler code was found; errors
					' from Dispose are ignored.
					If oKHData Is Nothing = False Then
						Try
							oKHData.Dispose()
						Catch
						End Try
						oKHData = Nothing
					End If
				End Try
				If bHandlerReady = False Then
					MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
					Return
				End If
			End If

			' The connection check is reached only inside the reset branch, after a handler code
			' is known.
			If CheckConnectionValid(moCaseDoc, HostApplication) = False Then Return
		End If

		FindInCase()

	End Sub

	''' <summary>
	''' Follows the same reset and check sequence as btnExcelFindInCase_OnClick; a change to one
	''' handler's checks needs the same change in the other.
	''' </summary>
	Private Sub btnWordOpenFromCase_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)
		If Globals.MustReset() = True Then
			AzureEmailAddress = String.Empty
			GalvoNix.KHData.FullReset(True)
			ComponentLogon.LogonHandler.Reset()
			KHCommonControls.SharedProc.ResetSettings()
			GarlaZo.NetworkSecurity.ResetSettings()

			If Globals.CheckAzureBlobStorage() = False Then Return

			Dim bAuthenticationChecked As Boolean = False
			CheckAzureAuthentication(moCaseDoc, HostApplication, bAuthenticationChecked)

			If bAuthenticationChecked = False Then Return

			If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) = True Then
				Dim oKHData As GalvoNix.KHData = Nothing
				Dim bHandlerReady As Boolean = False
				Try
					oKHData = Globals.GetGalvoNixObject()

					If String.IsNullOrEmpty(oKHData.CurrentHandlerCode) = False Then
						ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
						bHandlerReady = True
					Else
						Try
							ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
						Catch
						End Try
						If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) = False Then bHandlerReady = True
					End If

				Catch
				Finally
					If oKHData Is Nothing = False Then
						Try
							oKHData.Dispose()
						Catch
						End Try
						oKHData = Nothing
					End If
				End Try
				If bHandlerReady = False Then
					MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
					Return
				End If
			End If

			If CheckConnectionValid(moCaseDoc, HostApplication) = False Then Return
		End If
		OpenWordDocumentFromCase(HostApplication)
	End Sub

	''' <summary>
	''' Unlike the ribbon handlers, this button always checks authentication and connection,
	''' whatever MustReset returns, and it calls the parameterless CheckConnectionValid overload.
	''' </summary>
	Private Sub AdxBackstageFastCommandButton1_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl)
		Dim bAuthenticationChecked As Boolean = False
		CheckAzureAuthentication(moCaseDoc, HostApplication, bAuthenticationChecked)
		If bAuthenticationChecked = False Then Return

		If CheckConnectionValid() = False Then Return

		' Chooses the open routine by the interop type of the host; any other host does nothing.
		' Exceptions from each routine are swallowed, so a failed open ends the click silently.
		If TypeOf HostApplication Is Microsoft.Office.Interop.Word.Application Then
			Try
				OpenWordDocumentFromCase(HostApplication)
			Catch ex As Exception

			End Try
		ElseIf TypeOf HostApplication Is Microsoft.Office.Interop.Excel.Application Then
			Try
				OpenExcelDocumentFromCase(HostApplication)
			Catch ex As Exception

			End Try
		ElseIf TypeOf HostApplication Is Microsoft.Office.Interop.PowerPoint.Application Then
			Try
				OpenPowerpointDocumentFromCase(HostApplication)
			Catch ex As Exception

			End Try
		End If

	End Sub

	''' <summary>
	''' Reads the EvlavelSiteID, EvlavelTrackReference and EvlavelVersionNumber custom properties
	''' from hostObj. If the track reference or version is still 0 after that, it looks the document
	''' up in the database and rewrites the properties. Every failure is swallowed, so callers get
	''' whatever values were reached.
	''' </summary>
	Private Shared Sub GetEvlavelProperties(ByVal hostObj As Object, ByRef SiteId As String, ByRef TrackReference As Integer, ByRef VersionNumber As Integer, ByVal sFullName As String)
		' The {filepath} and {trackreference} placeholders are replaced before the batch runs.
		' With track reference 0, the number after the last underscore in the file name is used:
		' "Letter_1234.docx" reversed, cut after the first '.' and before the first '_', then
		' reversed back, gives 1234. Text that is not numeric, or contains '.', ',' or 'E', gives
		' 0, and the fallback is a DiaryAttachments row whose path ends with '\' plus the file
		' path. The version is MAX+1, or 1 with no rows. CurrentVersion is the version recorded
		' for this exact path, or else that next version. A drive mapped in UNCAlias replaces the
		' leading "X:", or "X:\" when the alias ends in a backslash.
		Dim sCommand As String = "DECLARE @FILEPATH       VARCHAR(255)
DECLARE @TrackReference INT

SET @FILEPATH = '{filepath}'
SET @TrackReference = {trackreference}

DECLARE @WORK VARCHAR(255)
IF @TrackReference = 0
  BEGIN
    SET @WORK = REVERSE(@FILEPATH)

    IF CHARINDEX('.', @WORK) > 0
      BEGIN
        SET @WORK = SUBSTRING(@WORK, CHARINDEX('.', @WORK) + 1, LEN(@WORK) - CHARINDEX('.', @WORK))
      ENd

    IF CHARINDEX('_', @Work) > 0
      BEGIN
        SET @WORK = SUBSTRING(@WORK, 1, CHARINDEX('_', @Work) - 1)
      END

    SET @WORK = REVERSE(@WORK)

    IF ISNUMERIC(@WORK) = 0
      BEGIN
        SET @WORK = '0'
      END
    ELSE IF (CHARINDEX('.', @WORK) > 0) OR (CHARINDEX(',', @WORK) > 0) OR (CHARINDEX('E', @WORK) > 0)
      BEGIN
        SET @WORK = '0'
      END

    SET @TrackReference = CONVERT(INT, @WORK)
  END

IF @TrackReference = 0
  BEGIN
    SELECT TOP 1
           @TrackReference = [DAT].[TrackReference]
      FROM [dbo].[DiaryAttachments] [DAT]
     WHERE [DAT].[FILEPATH] LIKE '%\' + @FILEPATH
  END

SET @TrackReference = ISNULL(@TrackReference, 0)

SELECT TOP 1
       CASE WHEN RTRIM(ISNULL([UNC].[Drive], '')) = ''
                 THEN RTRIM(ISNULL([DAT].[FILEPATH], ''))
            WHEN SUBSTRING([UNC].[UNC], LEN(RTRIM([UNC].[UNC])), 1) = '\'
                 THEN RTRIM([UNC].[UNC]) + SUBSTRING(RTRIM(ISNULL([DAT].[FILEPATH], '')), 4, LEN(RTRIM(ISNULL([DAT].[FILEPATH], ''))) - 3)
            ELSE RTRIM([UNC].[UNC]) + SUBSTRING(RTRIM(ISNULL([DAT].[FILEPATH], '')), 3, LEN(RTRIM(ISNULL([DAT].[FILEPATH], ''))) - 2) END         AS [EvlavelFileLocation],
       [DAT].[TrackReference]                                                                                                                     AS [EvlavelTrackReference],
       [MAV].[Version]                                                                                                                            AS [EvlavelVersionNumber],
       [DAT].[CASECODE]                                                                                                                           AS [EvlavelMatterReference],
       CASE WHEN ISNULL([CUV].[Version], 0) = 0
                 THEN [MAV].[Version]
            ELSE [CUV].[Version] END                                                                                                              AS [CurrentVersion]
  FROM [dbo].[DiaryAttachments] [DAT]
       CROSS APPLY (SELECT ISNULL(MAX([DAV].[Version]), 0) + 1 AS [Version]
                      FROM [dbo].[DiaryAttachmentVersioning] [DAV]
                     WHERE [DAV].[TrackReference] = [DAT].[TrackReference]) [MAV]
       OUTER APPLY (SELECT [DAV2].[Version]
                      FROM [dbo].[DiaryAttachmentVersioning] [DAV2]
                     WHERE [DAV2].[TrackReference] = [DAT].[TrackReference]
                       AND [DAV2].[Filepath] = @FILEPATH) [CUV]
       LEFT OUTER JOIN [dbo].[UNCAlias] [UNC]
                    ON CASE WHEN RTRIM(ISNULL([DAT].[FILEPATH], '')) = ''
                                 THEN 0
                            WHEN LEN([DAT].[FILEPATH]) < 2
                                 THEN 0
                            WHEN SUBSTRING([DAT].[FILEPATH], 2, 1) <> ':'
                                 THEN 0
                            WHEN SUBSTRING([DAT].[FILEPATH], 1, 1) <> [UNC].[Drive]
                                 THEN 0
                            ELSE 1 END = 1
 WHERE [DAT].[TrackReference] = @TrackReference"
		Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
		Try
			Dim oDocProp As Microsoft.Office.Core.DocumentProperty = Nothing
			' hostObj is typed Object, so this property is resolved by late binding on whatever
			' Office document object is passed.
			oDocProps = hostObj.CustomDocumentProperties
			Try
				Try
					' Item throws when the property is absent; the current site GUID is then used
					' but is not written back at this point.
					oDocProp = oDocProps.Item("EvlavelSiteID")
					SiteId = oDocProp.Value
				Catch
					SiteId = GarlaZo.NetworkSecurity.SiteGuid
				End Try
			Finally
				If oDocProp Is Nothing = False Then
					Try
						System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
					Catch
					End Try
					oDocProp = Nothing
				End If
			End Try

			Try
				Try
					oDocProp = oDocProps.Item("EvlavelTrackReference")
					' An absent property gives 0, which sends the method to the database lookup
					' below.
					TrackReference = oDocProp.Value
				Catch
					TrackReference = 0
				End Try
			Finally
				If oDocProp Is Nothing = False Then
					Try
						System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
					Catch
					End Try
					oDocProp = Nothing
				End If
			End Try

			Try
				Try
					oDocProp = oDocProps.Item("EvlavelVersionNumber")
					VersionNumber = oDocProp.Value
				Catch
					VersionNumber = 0
				End Try
			Finally
				If oDocProp Is Nothing = False Then
					Try
						System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
					Catch
					End Try
					oDocProp = Nothing
				End If
			End Try

			' When only the version is missing, it is taken from a "_V" suffix in the file name:
			' "Report_V3" gives 3. A suffix that is not numeric makes the conversion throw, which
			' leaves VersionNumber 0.
			If TrackReference <> 0 And VersionNumber = 0 Then
				Dim nPos As Integer = -1
				Try
					Dim sFileBaseName = System.IO.Path.GetFileNameWithoutExtension(sFullName)
					nPos = sFileBaseName.LastIndexOf("_V")
					If nPos > -1 Then
						VersionNumber = sFileBaseName.Substring(nPos + 2)
					End If
				Catch ex As Exception

				End Try
			End If

			If TrackReference = 0 Or VersionNumber = 0 Then
				Dim oKHData As GalvoNix.KHData = Nothing
				Dim ds As DataSet = Nothing
				Try
					Try
						' The logon is tried before KHData is created; its exceptions are ignored,
						' so a failed logon shows up only as a failure of the query.
						ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
					Catch ex As Exception

					End Try

					oKHData = New GalvoNix.KHData(True, True)
					oKHData.ApplicationName("KHDesktop_OfficeAddin")

					' The stored procedure is used when HasSPGetDocumentFileData reports it.
					' Otherwise the inline batch is filled in, with single quotes doubled so that
					' the path stays inside its SQL string literal.
					If HasSPGetDocumentFileData() = True Then
						Dim oFilePathParameter As System.Data.OleDb.OleDbParameter
						oFilePathParameter = New System.Data.OleDb.OleDbParameter("FilePath", System.Data.OleDb.OleDbType.VarChar, 500)
						oFilePathParameter.Value = sFullName

						Dim oTrackReferenceParameter As System.Data.OleDb.OleDbParameter
						oTrackReferenceParameter = New System.Data.OleDb.OleDbParameter("TrackReference", System.Data.OleDb.OleDbType.Integer)
						oTrackReferenceParameter.Value = TrackReference

						Dim oParameters() As System.Data.OleDb.OleDbParameter = {oFilePathParameter, oTrackReferenceParameter}

						ds = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetDocumentFileData]", oParameters)
					Else
						sCommand = sCommand.Replace("{trackreference}", TrackReference.ToString)
						sCommand = sCommand.Replace("{filepath}", sFullName.Replace("'", "''"))
						ds = oKHData.FillDataSetFromStatementWithoutTransaction(sCommand)
					End If

					' Only the first row is read. An empty result throws here, the outer Catch
					' swallows it, and the caller keeps the values it has already read.
					With ds.Tables(0).Rows(0)
						If TrackReference <> 0 Then
							' When the document already has a track reference that differs from
							' the row's, nothing is written. This Return still runs the Finally
							' blocks, which dispose the dataset and KHData and release oDocProps.
							If .Item("EvlavelTrackReference") <> TrackReference Then
								Return
							End If
						End If

						' Each property block uses the same pattern. A failed Item leaves oDocProp
						' Nothing, so Add creates the property; otherwise its Value is
						' overwritten. Every block releases its COM object in its own Finally, so
						' one failed write does not stop the later writes.
						Try
							Try
								oDocProp = oDocProps.Item("EvlavelSiteID")
							Catch
							End Try
							If oDocProp Is Nothing = True Then
								oDocProp = oDocProps.Add("EvlavelSiteID",
														 False,
														 Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
														 GarlaZo.NetworkSecurity.SiteGuid,
														 System.Reflection.Missing.Value)
							Else
								oDocProp.Value = GarlaZo.NetworkSecurity.SiteGuid
							End If
						Catch
						Finally
							If oDocProp Is Nothing = False Then
								Try
									System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
								Catch
								End Try
								oDocProp = Nothing
							End If
						End Try

						Try
							Try
								oDocProp = oDocProps.Item("EvlavelTrackReference")
							Catch
							End Try
							If oDocProp Is Nothing = True Then
								' The track reference is stored as a string property. Reading it
								' back into an Integer above depends on that text being numeric.
								oDocProp = oDocProps.Add("EvlavelTrackReference",
														 False,
														 Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
														 .Item("EvlavelTrackReference").ToString,
														 System.Reflection.Missing.Value)
							Else
								oDocProp.Value = .Item("EvlavelTrackReference").ToString
							End If
						Catch
						Finally
							If oDocProp Is Nothing = False Then
								Try
									System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
								Catch
								End Try
								oDocProp = Nothing
							End If
						End Try

						Try
							' The caller's VersionNumber is updated before the property is
							' written, so the caller sees CurrentVersion even if the write fails.
							' TrackReference and the other values go only into the document
							' properties.
							VersionNumber = .Item("CurrentVersion")
							Try
								oDocProp = oDocProps.Item("EvlavelVersionNumber")
							Catch
							End Try
							If oDocProp Is Nothing = True Then
								oDocProp = oDocProps.Add("EvlavelVersionNumber",
														 False,
														 Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
														 VersionNumber.ToString,
														 System.Reflection.Missing.Value)
							Else
								oDocProp.Value = VersionNumber.ToString()
							End If
						Catch
						Finally
							If oDocProp Is Nothing = False Then
								Try
									System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
								Catch
								End Try
								oDocProp = Nothing
							End If
						End Try

						Try
							Try
								oDocProp = oDocProps.Item("EvlavelMatterReference")
							Catch
							End Try
							If oDocProp Is Nothing = True Then
								oDocProp = oDocProps.Add("EvlavelMatterReference",
														 False,
														 Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
														 .Item("EvlavelMatterReference"),
														 System.Reflection.Missing.Value)
							Else
								oDocProp.Value = .Item("EvlavelMatterReference").ToString
							End If
						Catch
						Finally
							If oDocProp Is Nothing = False Then
								Try
									System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
								Catch
								End Try
								oDocProp = Nothing
							End If
						End Try

						Try
							Try
								' Holds the path that the query mapped through UNCAlias, not
								' sFullName.
								oDocProp = oDocProps.Item("EvlavelFileLocation")
							Catch
							End Try
							If oDocProp Is Nothing = True Then
								oDocProp = oDocProps.Add("EvlavelFileLocation",
														 False,
														 Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
														 .Item("EvlavelFileLocation"),
														 System.Reflection.Missing.Value)
							Else
								oDocProp.Value = .Item("EvlavelFileLocation").ToString
							End If
						Catch
						Finally
							If oDocProp Is Nothing = False Then
								Try
									System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
								Catch
								End Try
								oDocProp = Nothing
							End If
						End Try
					End With

				Catch
				Finally
					If ds Is Nothing = False Then
						Try
							ds.Dispose()
						Catch
						End Try
						ds = Nothing
					End If

					If oKHData Is Nothing = False Then
						Try
							oKHData.Dispose()
						Catch
						End Try
						oKHData = Nothing
					End If
				End Try
			End If

		Catch
		Finally
			' Releases the properties collection on every path, including the early Return and any
			' swallowed exception.
			If oDocProps Is Nothing = False Then
				Try
					System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
				Catch
				End Try
				oDocProps = Nothing
			End If
		End Try


	End Sub

	''' <summary>
	''' Unlike GetEvlavelProperties, this method does not catch exceptions from Add or from Value
	''' assignment, so they reach the caller. All three values are stored as strings.
	''' </summary>
	Private Sub SetCaseDocProps(ByVal oDocProps As Microsoft.Office.Core.DocumentProperties, ByVal nTrackReference As Integer, ByVal nVersion As Integer)
		' An empty collection cannot contain any of the three names, so the Else branch adds them
		' without looking them up.
		If oDocProps.Count > 0 Then
			Dim objProp As Microsoft.Office.Core.DocumentProperty = Nothing

			Try
				' Item throws for a name that is not present; the exception is caught so that
				' objProp stays Nothing and the Add branch runs.
				objProp = oDocProps.Item("EvlavelSiteID")
			Catch
			End Try
			If objProp Is Nothing = True Then
				oDocProps.Add("EvlavelSiteID",
							  False,
							  Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
							  GarlaZo.NetworkSecurity.SiteGuid,
							  System.Reflection.Missing.Value)
			Else
				objProp.Value = GarlaZo.NetworkSecurity.SiteGuid
			End If
			' Resetting objProp is required: a failed Item leaves the variable unchanged, and the
			' previous property would then be overwritten with the next value.
			objProp = Nothing

			Try
				objProp = oDocProps.Item("EvlavelVersionNumber")
			Catch
			End Try
			If objProp Is Nothing = True Then
				oDocProps.Add("EvlavelVersionNumber",
							  False,
							  Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
							  nVersion.ToString,
							  System.Reflection.Missing.Value)
			Else
				objProp.Value = nVersion.ToString
			End If
			objProp = Nothing

			Try
				objProp = oDocProps.Item("EvlavelTrackReference")
			Catch
			End Try
			If objProp Is Nothing = True Then
				oDocProps.Add("EvlavelTrackReference",
							  False,
							  Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
							  nTrackReference.ToString,
							  System.Reflection.Missing.Value)
			Else
				objProp.Value = nTrackReference.ToString
			End If

			If objProp Is Nothing = False Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(objProp)
				objProp = Nothing
			End If
		Else
			oDocProps.Add("EvlavelSiteID",
						  False,
						  Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
						  GarlaZo.NetworkSecurity.SiteGuid,
						  System.Reflection.Missing.Value)
			oDocProps.Add("EvlavelTrackReference",
						  False,
						  Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
						  nTrackReference.ToString,
						  System.Reflection.Missing.Value)
			oDocProps.Add("EvlavelVersionNumber",
						  False,
						  Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString,
						  nVersion.ToString,
						  System.Reflection.Missing.Value)
		End If
	End Sub

	''' <summary>
	''' Finds this process among the "winword" processes and keeps its main window handle as the
	''' owner for the selector. If the current process is not named winword, the handle stays
	''' IntPtr.Zero.
	''' </summary>
	Private Sub OpenWordDocumentFromCase(ByVal HostApplication As Object)
		Dim oProcesses() As Process = Process.GetProcessesByName("winword")
		Dim oProcess As Process = Nothing
		Dim nWordHandle As IntPtr = IntPtr.Zero
		For Each oProcess In oProcesses
			If oProcess.SessionId = Process.GetCurrentProcess.SessionId Then
				If oProcess.Id = Process.GetCurrentProcess().Id Then
					nWordHandle = oProcess.MainWindowHandle
				End If
			End If
		Next

		Dim sResult As KHDocumentSelector.DSDocumentListItem = Nothing

		Try
			' Dispatcher.Invoke runs the selector on oDH's dispatcher and waits for it to finish,
			' so sResult is set before it is passed on. Any exception, from the selector or from
			' opening the chosen item, is swallowed.
			oDH.Dispatcher.Invoke(Sub() sResult = KHDocumentSelector.DocumentSelector.SelectDocument(nWordHandle, KHDocumentSelector.DocumentSelector.DocumentType.Word))
			OpenWordDocumentFromListItem(sResult)
		Catch ex As Exception

		End Try

	End Sub

#End Region

End Class
