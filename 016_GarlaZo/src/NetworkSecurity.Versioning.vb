' Saves an edited document as a new version of a tracked attachment. It resolves the attachment's
' stored and blob-storage paths, asks the database for a new version record, and keeps the prior
' content as that version. It then replaces the current document with the edited file and updates
' the DiaryAttachments row. The single method runs in three phases: a lookup that may switch to a
' track reference embedded in the edited file's name, validation of the original and modified
' locations, and versioning on a fresh data object. Storage is a file share or Azure blob storage,
' chosen from the version record with the global setting as fallback. If copying or uploading
' fails after the version record exists, the record is deleted again, and the outcome is reported
' through the ByRef success flag and exception.
Imports System.IO
Imports System.Data.SqlClient

Imports System.Runtime.InteropServices
Imports KHAzureFunctions

Partial Public Class NetworkSecurity

#Region "Versioning"

    ''' <summary>
    ''' bSaveNewVersionSuccess ends True only when the version copy or upload succeeded, while oEx
    ''' can hold an error even on success. nTrackReference is ByVal, so switching to a reference
    ''' found in the modified file name stays local. sOriginalLocation is the current document path
    ''' that receives the modified file's contents.
    ''' </summary>
    Public Shared Sub FileSaveNewVersion(ByVal nTrackReference As Integer, ByVal sOriginalLocation As String, ByVal sModifiedLocation As String, ByVal bForAddin As Boolean, ByVal sCurrentHandler As String, ByVal sNewVersionComment As String, ByRef bSaveNewVersionSuccess As Boolean, ByRef oEx As Exception)

        Dim oKHD As GalvoNix.KHData = Nothing
        Dim oDataSet As DataSet = Nothing

        ' Cleared up front so every early Exit Sub reports failure; only the final assignment from
        ' bCopied can set it True.
        bSaveNewVersionSuccess = False

        Dim oParameters() As System.Data.OleDb.OleDbParameter
        Dim oParameterTrackReference As System.Data.OleDb.OleDbParameter
        Dim oParameterVersion As System.Data.OleDb.OleDbParameter

        ' Defaults to the caller's original path. If the lookup fails after the data object and
        ' dataset exist, the later checks compare against the caller's path rather than the stored
        ' FilePath.
        Dim sOldOriginalFileLocation As String = sOriginalLocation
        Dim sAzureOriginalLocation As String = String.Empty
        Dim sExtensionOnly As String = String.Empty
        Dim sNewVersionRelativeLocation As String = String.Empty

        Try

            ' Setting the handler code is best effort; a rejected code is ignored and the lookup
            ' still runs.
            oKHD = GetKHD()
            If (Not String.IsNullOrEmpty(sCurrentHandler)) Then
                Try
                    oKHD.CurrentHandlerCode = sCurrentHandler
                Catch
                End Try
            End If

            ' Version 0 is passed to the attachment lookup. The first row supplies FilePath,
            ' MatterUniqueID, TrackReference and RetrievedVersion, which build every path below.
            oParameterTrackReference = New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
            oParameterTrackReference.Value = nTrackReference
            oParameterVersion = New OleDb.OleDbParameter("Version", OleDb.OleDbType.Integer)
            oParameterVersion.Value = 0
            oParameters = New OleDb.OleDbParameter() {oParameterTrackReference, oParameterVersion}
            oDataSet = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", oParameters, False)

            With oDataSet.Tables(0).Rows(0)

                sOldOriginalFileLocation = .Item("FilePath").ToString.Trim
                ' Blob name of the current document is MatterUniqueID\TrackReference plus the
                ' modified file's lowercase extension. For example, matter M1, reference 42 and
                ' modified C:\temp\letter_42.DOCX give M1\42.docx.
                sAzureOriginalLocation = .Item("MatterUniqueID").ToString.Trim & "\" & .Item("TrackReference").ToString.Trim
                sNewVersionRelativeLocation = sAzureOriginalLocation
                sAzureOriginalLocation = sAzureOriginalLocation & Path.GetExtension(sModifiedLocation).ToLower

                ' Extension without its dot and in lowercase, e.g. docx. It is written to the TYPE
                ' column and stays empty when the modified file has no extension.
                sExtensionOnly = Path.GetExtension(sModifiedLocation).ToLower
                If (Not String.IsNullOrEmpty(sExtensionOnly)) Then
                    sExtensionOnly = sExtensionOnly.Substring(1)
                End If

                ' The archived version's blob name uses the stored file's extension, not the
                ' modified one: RetrievedVersion 3 and FilePath C:\docs\letter.doc give
                ' M1\42_V3.doc.
                sNewVersionRelativeLocation = sNewVersionRelativeLocation & "_V" & .Item("RetrievedVersion").ToString.Trim & Path.GetExtension(sOldOriginalFileLocation)
                Dim nRetrievedVersion As Integer = 0
                nRetrievedVersion = CInt(.Item("RetrievedVersion"))

            End With

            Dim nNewReference As Integer = 0
            ' Edited files may carry a track reference after their last underscore. If that number
            ' is positive and differs from the passed reference, its record is looked up. Any
            ' error here is ignored, and the first lookup's values stand.
            Dim sSubstring As String = Path.GetFileNameWithoutExtension(sModifiedLocation)

            Try
                If (sSubstring.LastIndexOf("_") > -1) Then
                    sSubstring = sSubstring.Substring(sSubstring.LastIndexOf("_") + 1)
                    If Integer.TryParse(sSubstring, nNewReference) Then
                        If (nNewReference > 0) Then
                            If (nNewReference <> nTrackReference) Then
                                oParameterTrackReference = New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
                                oParameterTrackReference.Value = nNewReference
                                oParameterVersion = New OleDb.OleDbParameter("Version", OleDb.OleDbType.Integer)
                                oParameterVersion.Value = 0
                                oParameters = New OleDb.OleDbParameter() {oParameterTrackReference, oParameterVersion}
                                oDataSet = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", oParameters, False)

                                With oDataSet.Tables(0).Rows(0)

                                    ' Switch only when the stored file name without extension
                                    ' matches the modified file name, ignoring case.
                                    ' Report_57.docx matches a record whose FilePath is
                                    ' X:\docs\report_57.doc, so reference 57 replaces the passed
                                    ' one and all paths are rebuilt from its row.
                                    If (Path.GetFileNameWithoutExtension(.Item("FilePath").ToString).ToLower = Path.GetFileNameWithoutExtension(sModifiedLocation).ToLower) Then
                                        nTrackReference = nNewReference
                                        sOldOriginalFileLocation = .Item("FilePath").ToString.Trim
                                        sAzureOriginalLocation = .Item("MatterUniqueID").ToString.Trim & "\" & .Item("TrackReference").ToString.Trim
                                        sNewVersionRelativeLocation = sAzureOriginalLocation
                                        sAzureOriginalLocation = sAzureOriginalLocation & Path.GetExtension(sModifiedLocation).ToLower

                                        sExtensionOnly = Path.GetExtension(sModifiedLocation).ToLower
                                        If (Not String.IsNullOrEmpty(sExtensionOnly)) Then
                                            sExtensionOnly = sExtensionOnly.Substring(1)
                                        End If

                                        sNewVersionRelativeLocation = sNewVersionRelativeLocation & "_V" & .Item("RetrievedVersion").ToString.Trim & Path.GetExtension(sOldOriginalFileLocation)
                                        Dim nRetrievedVersion As Integer = 0
                                        nRetrievedVersion = CInt(.Item("RetrievedVersion"))
                                    End If

                                End With
                            End If
                        End If
                    End If
                End If
            Catch
            End Try

        Catch ex As Exception
            ' Only failures that left no data object or no dataset end the call. Any other error,
            ' such as an empty result, falls through with the caller's path still in
            ' sOldOriginalFileLocation. The Finally block runs before either Exit Sub.
            If (oKHD Is Nothing) Then
                bSaveNewVersionSuccess = False
                oEx = New Exception("No Evlavel Data Object")
                Exit Sub
            ElseIf (oDataSet Is Nothing) Then
                bSaveNewVersionSuccess = False
                oEx = New Exception("Unable to read document information")
                Exit Sub
            End If
        Finally
            ' The lookup's dataset and data object are released here; the versioning phase gets a
            ' new data object.
            If (oDataSet IsNot Nothing) Then
                Try : oDataSet.Dispose() : Catch : End Try
                oDataSet = Nothing
            End If

            If (oKHD IsNot Nothing) Then
                Try : oKHD.Dispose() : Catch : End Try : oKHD.Dispose()
            End If
        End Try

        Dim sMyTempFileLocation As String = String.Empty

        ' On the file-share path the original must be a non-empty path different from the modified
        ' one, because the original's content is copied into the version file before the modified
        ' file overwrites it.
        If Not Globals.UseAzureBlobStorage Then
            ' When an add-in passes the same path for both, the stored FilePath becomes the
            ' original. The caller's path is kept in sMyTempFileLocation as a second copy source
            ' for the version file.
            If (Not String.IsNullOrEmpty(sOriginalLocation)) AndAlso (sOriginalLocation.ToLower = sModifiedLocation.ToLower) Then
                'IF ORIGINAL AND MODIFIED ARE THE SAME THEN CHANGE IT TO THE AZURE SERVER VERSION - (MUST HAVE BEEN UPLOADED OF WORKING WITH AZUREFILES)
                If (bForAddin) AndAlso (sOriginalLocation <> sOldOriginalFileLocation) Then
                    sMyTempFileLocation = sOriginalLocation
                    sOriginalLocation = sOldOriginalFileLocation
                End If
            End If

            ' An empty original from an add-in also falls back to the stored FilePath, unless the
            ' stored path is empty too.
            If String.IsNullOrEmpty(sOriginalLocation) Then
                'IF ORIGINAL NULL CHANGE IT TO THE AZURE SERVER VERSION
                If (bForAddin) AndAlso (sOriginalLocation <> sOldOriginalFileLocation) Then
                    sOriginalLocation = sOldOriginalFileLocation
                End If
            End If

            ' Each failed check sets oEx and leaves with success False, before any version record
            ' is requested.
            If (Not String.IsNullOrEmpty(sOriginalLocation)) AndAlso sOriginalLocation.ToLower = sModifiedLocation.ToLower Then
                ' IF ARE THE SAME THEN GET OUT (This is so we don't lose the modified version

                oEx = New Exception("Original and Modified location are the same")
                Exit Sub
            ElseIf String.IsNullOrEmpty(sOriginalLocation) Then
                oEx = New Exception("Original location is blank")
                Exit Sub
            ElseIf String.IsNullOrEmpty(sModifiedLocation) Then
                oEx = New Exception("Modified location is blank")
                Exit Sub
            End If
        Else
            ' The blob path never reads sOriginalLocation, so only the modified file is checked.
            If String.IsNullOrEmpty(sModifiedLocation) Then
                oEx = New Exception("Modified location is blank (Trying to save to Azure")
                Exit Sub
            ElseIf Not FileExists(sModifiedLocation) Then
                oEx = New Exception("Modified location not found (Trying to save to Azure")
                Exit Sub
            End If
        End If

        ' The first data object was disposed in the Finally above, so a new one is fetched.
        ' Without it nothing has been written yet, and the call only reports the error.
        Try
            oKHD = GetKHD()
        Catch
        End Try
        If (oKHD Is Nothing) Then
            oEx = New Exception("No Evlavel Data Object (2)")
            Exit Sub
        End If

        If (Not String.IsNullOrEmpty(sCurrentHandler)) Then
            Try
                oKHD.CurrentHandlerCode = sCurrentHandler
            Catch
            End Try
        End If

        oDataSet = Nothing
        'Try that other stored procedure - this returns an ID
        Dim bCopied As Boolean = False
        ' Holds the id of the version record returned below; only a positive value allows the
        ' rollback.
        Dim nOldDatVersions As Integer = 0
        Try
            oParameterTrackReference = New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
            oParameterTrackReference.Value = nTrackReference

            Dim oParameterHandler As New OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarChar, 10)
            oParameterHandler.Value = sCurrentHandler
            Dim oParameterComment As New OleDb.OleDbParameter("Comment", OleDb.OleDbType.VarChar, -1)
            oParameterComment.Value = sNewVersionComment
            oParameters = New OleDb.OleDbParameter() {oParameterTrackReference, oParameterHandler, oParameterComment}
            ' Requests the next version record for the reference, handler and comment. Its row
            ' supplies id, FilePath and optionally UseAzureBlobStorage. If the call fails,
            ' oDataSet stays Nothing, the whole versioning block is skipped and success stays
            ' False.
            oDataSet = oKHD.FillDataSet("[dbo].[ky_NETSPGetNextDocumentVersion2]", oParameters, True)

        Catch e As Exception
            oEx = New Exception("Unable to get Document Version", e)
        End Try

        If (oDataSet IsNot Nothing) Then
            ' An empty result leaves bCopied False, so no files are touched; with no id read,
            ' nothing is rolled back.
            If (oDataSet.Tables IsNot Nothing) AndAlso (oDataSet.Tables.Count > 0) AndAlso (oDataSet.Tables(0).Rows IsNot Nothing) AndAlso (oDataSet.Tables(0).Rows.Count > 0) Then
                Dim sFilePath As String = String.Empty

                Dim bUseAzureBlobStorageNew As Boolean
                ' The storage choice comes from the version row when it has the column. If the
                ' column is absent, the flag keeps its Boolean default of False and the file-share
                ' path is taken.
                If oDataSet.Tables(0).Columns.Contains("UseAzureBlobStorage") Then
                    Try
                        bUseAzureBlobStorageNew = CBool(oDataSet.Tables(0).Rows(0).Item("UseAzureBlobStorage"))
                    Catch
                        ' When the column value cannot be read as a Boolean, the global setting is
                        ' used. If that says file share, any UNC alias starting with \\OnAzure
                        ' reloads the settings, and the reloaded global decides.
                        bUseAzureBlobStorageNew = Globals.UseAzureBlobStorage
                        If Not bUseAzureBlobStorageNew Then
                            Dim oAzureDS As DataSet = Nothing
                            Try
                                oAzureDS = oKHD.FillDataSetFromStatementWithoutTransaction("SELECT COUNT(1) AS [TOTAL] FROM [dbo].[UNCAlias] WHERE [UNC] LIKE '\\OnAzure%'")
                                If oAzureDS.Tables(0).Rows(0).Item("TOTAL") > 0 Then
                                    bUseAzureBlobStorageNew = True
                                    ResetSettings()
                                    bUseAzureBlobStorageNew = Globals.UseAzureBlobStorage
                                End If
                            Catch ex As Exception
                                oEx = New Exception("Unable to Fetch Azure Storage Settings", ex)
                                bCopied = False
                                bSaveNewVersionSuccess = False
                                'Roll Back
                                Try
                                    ' Failing to read the alias count removes the just-created
                                    ' version record, releases the dataset and data object, and
                                    ' leaves. Errors during this rollback are ignored, and the
                                    ' Finally still disposes the alias dataset.
                                    nOldDatVersions = CInt(oDataSet.Tables(0).Rows(0).Item("id"))
                                    If (nOldDatVersions > 0) Then
                                        Dim oParameterID As OleDb.OleDbParameter = New OleDb.OleDbParameter("@id", OleDb.OleDbType.Integer)
                                        oParameterID.Value = nOldDatVersions
                                        Dim oParameterRollbackHandler As New OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarChar, 10)
                                        oParameterRollbackHandler.Value = sCurrentHandler
                                        oParameters = New OleDb.OleDbParameter() {oParameterID, oParameterRollbackHandler}
                                        oKHD.ExecuteNonQuery("[dbo].[ky_NETSPDeleteDocumentVersion2]", oParameters, True)
                                    End If
                                Catch
                                End Try
                                Try : oDataSet.Dispose() : Catch : End Try
                                oDataSet = Nothing
                                Try : oKHD.CloseConnection() : Catch : End Try
                                Try : oKHD.Dispose() : Catch : End Try
                                Exit Sub
                            Finally
                                If (oAzureDS IsNot Nothing) Then
                                    Try : oAzureDS.Dispose() : Catch : End Try
                                    oAzureDS = Nothing
                                End If
                            End Try
                        End If
                    End Try
                End If

                Try
                    ' If either value cannot be read, id stays 0, so no rollback is possible.
                    ' FilePath stays empty, which makes the file-share copy check below fail.
                    nOldDatVersions = CInt(oDataSet.Tables(0).Rows(0).Item("id"))
                    sFilePath = CStr(oDataSet.Tables(0).Rows(0).Item("FilePath"))
                Catch
                End Try

                ' File-share versioning copies the current original to the version FilePath from
                ' the record. The modified file then replaces the original, and the attachment row
                ' is updated.
                If Not bUseAzureBlobStorageNew Then
                    bCopied = True
                    Try
                        ' Any file already at the version path is removed first, so older content
                        ' cannot survive a failed copy.
                        If (FileExists(sFilePath)) Then
                            DeleteFileHard(sFilePath)
                        End If
                        ' Copy sources are tried in order: the original location, then the
                        ' caller's path saved in sMyTempFileLocation. System.IO.File.Copy retries
                        ' both if the helper left no file.
                        Try
                            FileCopy(sOriginalLocation, sFilePath, True)
                        Catch
                            'COPY TO UPLOADED FILE NAME
                            Try
                                FileCopy(sMyTempFileLocation, sFilePath, True)
                            Catch
                            End Try
                        End Try

                        Try
                            If Not (FileExists(sFilePath)) Then
                                Try
                                    System.IO.File.Copy(sOriginalLocation, sFilePath, True)
                                Catch
                                End Try
                            End If
                            If Not (FileExists(sFilePath)) Then
                                Try
                                    System.IO.File.Copy(sMyTempFileLocation, sFilePath, True)
                                Catch
                                End Try
                            End If
                        Catch
                        End Try

                        ' The copy counts only if the version file now exists. A missing folder
                        ' and a missing file raise distinct exception types into oEx, and bCopied
                        ' False later triggers the rollback.
                        Dim sShortPath As String = String.Empty
                        Try
                            sShortPath = Path.GetDirectoryName(sFilePath)
                            If (File.Exists(sFilePath) = False) Then
                                If (Directory.Exists(sShortPath) = False) Then
                                    Throw New IO.DirectoryNotFoundException("Cannot find the folder """ & sShortPath & """")
                                Else
                                    Throw New IO.FileNotFoundException("File """ & sFilePath & """ was not copied successfully")
                                End If
                            End If
                        Catch ex As Exception
                            bCopied = False
                            oEx = ex
                        End Try

                        ' The current document is replaced only after the version copy succeeded,
                        ' so the old content is kept first.
                        If (bCopied) AndAlso (Not String.IsNullOrEmpty(sModifiedLocation)) Then

                            Dim sPreferedExtension As String = String.Empty
                            sPreferedExtension = Path.GetExtension(sOriginalLocation)

                            ' The replaced document takes the modified file's extension. Original
                            ' C:\docs\letter.doc with modified C:\temp\letter_42.docx becomes
                            ' C:\docs\letter.docx, and any file already at that path is deleted
                            ' first.
                            If (FileExists(sModifiedLocation)) Then
                                sOriginalLocation = Path.Combine(Path.GetDirectoryName(sOriginalLocation), Path.GetFileNameWithoutExtension(sOriginalLocation) & Path.GetExtension(sModifiedLocation))
                                If (FileExists(sOriginalLocation)) Then
                                    DeleteFileHard(sOriginalLocation)
                                End If
                            End If

                            FileCopy(sModifiedLocation, sOriginalLocation, True)

                            ' Creation and last write times both come from the modified file, so
                            ' the replaced document carries the edit time.
                            FileSetCreationTime(sOriginalLocation, FileGetLastWriteTime(sModifiedLocation))
                            FileSetLastWriteTime(sOriginalLocation, FileGetLastWriteTime(sModifiedLocation))

                            ' The timestamp is UTC in yyyyMMdd HH:mm:ss form. The handler code has
                            ' single quotes doubled because it is embedded in the SQL text.
                            Dim sDateUpdated As String = GetUTCTime(Date.Now).ToString("yyyyMMdd HH:mm:ss")
                            Dim sUpdateStatement As String = "DECLARE @UPDATETEST VARCHAR(100)" & vbCrLf &
                                                      "UPDATE [DAT]" & vbCrLf &
                                                      "   SET @UPDATETEST = 'FileSaveNewVersion 0'," & vbCrLf &
                                                      "       [DAT].[TYPE] = '%01'," & vbCrLf &
                                                      "       [DAT].[FILEPATH] = '%02'," & vbCrLf &
                                                      "       [DAT].[DATEENTERED] = '" & sDateUpdated & "'," & vbCrLf &
                                                      "       [DAT].[ENTEREDBY] = '" & oKHD.CurrentHandlerCode.Replace("'", "''") & "'," & vbCrLf &
                                                      "       [DAT].[LASTACCESSDATE] = '" & sDateUpdated & "'," & vbCrLf &
                                                      "       [DAT].[LASTACCESSBY] = '" & oKHD.CurrentHandlerCode.Replace("'", "''") & "'" & vbCrLf &
                                                      "  FROM [dbo].[DiaryAttachments] [DAT]" & vbCrLf &
                                                      " WHERE [DAT].[TrackReference] = %03"

                            ' Placeholders are filled in the order %03, %02, %01 with the track
                            ' reference, the new original path and the extension, with quotes
                            ' doubled in the strings. A failed update is ignored and does not undo
                            ' the copy.
                            sUpdateStatement = sUpdateStatement.Replace("%03", nTrackReference.ToString)
                            sUpdateStatement = sUpdateStatement.Replace("%02", sOriginalLocation.Replace("'", "''"))
                            sUpdateStatement = sUpdateStatement.Replace("%01", sExtensionOnly.Replace("'", "''"))
                            Try
                                oKHD.ExecuteStatement(sUpdateStatement, True)
                            Catch ex As Exception

                            End Try

                        End If
                    Catch ex As Exception
                        ' Any unexpected error in the copy phase marks the save as failed, so the
                        ' version record is rolled back. The message lists source, target, the
                        ' HRESULT as hex and any inner exception.
                        bCopied = False
                        Dim sErrorMessage As String = "Unable to perform FileCopy" & vbCrLf
                        If Not String.IsNullOrEmpty(sModifiedLocation) Then
                            sErrorMessage = sErrorMessage & vbCrLf &
                                            "Source: " & sModifiedLocation
                        End If
                        If Not String.IsNullOrEmpty(sOriginalLocation) Then
                            sErrorMessage = sErrorMessage & vbCrLf &
                                               "Target: " & sOriginalLocation
                        End If
                        If Not String.IsNullOrEmpty(sModifiedLocation) Or Not String.IsNullOrEmpty(sOriginalLocation) Then
                            sErrorMessage = sErrorMessage & vbCrLf
                        End If
                        sErrorMessage = sErrorMessage & vbCrLf & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message
                        If ex.InnerException IsNot Nothing Then
                            sErrorMessage = sErrorMessage & vbCrLf
                            sErrorMessage = sErrorMessage & "Inner Exception: " & ConvertHResultToHexString(ex.InnerException.HResult) & " - " & ex.InnerException.Message
                        End If
                        oEx = New Exception(sErrorMessage)
                    End Try
                Else
                    ' Blob versioning copies version 0 of the track reference to a temp file and
                    ' uploads it to the versions folder under the _V name. The modified file then
                    ' replaces the current blob with updated metadata, and the attachment row is
                    ' repointed.
                    bCopied = True
                    If (bCopied) Then

                        ' The temp name is the modified file name with the version blob's
                        ' extension: letter_42 plus .doc gives letter_42.doc inside the folder
                        ' from CreateATempFolder. A leftover file there is cleared first.
                        Dim sLocalStoreTmp As String = IO.Path.Combine(CreateATempFolder(False),
                                                                       IO.Path.GetFileNameWithoutExtension(sModifiedLocation) & IO.Path.GetExtension(sNewVersionRelativeLocation))

                        Try
                            If (IO.File.Exists(sLocalStoreTmp)) Then
                                Try
                                    IO.File.SetAttributes(sLocalStoreTmp, IO.FileAttributes.Normal)
                                    IO.File.Delete(sLocalStoreTmp)
                                Catch
                                End Try
                            End If

                            ' An exception here or in either upload goes to the catch below and
                            ' fails the save.
                            FileCopy(nTrackReference, 0, sLocalStoreTmp)

                            ' If this upload fails, the current blob is not replaced and the save
                            ' is marked failed, so the version record is rolled back.
                            If Not (AzureFunctions.UploadDocumentToAzure(sLocalStoreTmp, sNewVersionRelativeLocation,
                                                                         Globals.AzureBlobStorageClientVersionsFolder).ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success) Then
                                bCopied = False
                                oEx = New Exception("Unable to upload File to Azure")
                            End If

                            If (bCopied) Then
                                ' Existing metadata for the current document is reused, or a new
                                ' set is created, with TYPE set to the new extension. Its FILEPATH
                                ' supplies the folder for the new path.
                                Dim oAzureData As AzureMetaData = GetAllFileMetadata(nTrackReference, 0)

                                'Use the to get the New File Path
                                If (oAzureData Is Nothing) Then oAzureData = New AzureMetaData
                                oAzureData.SetMetaData("TYPE", sExtensionOnly)
                                Dim sNewLocation As String = oAzureData.GetMetaData("FILEPATH", String.Empty)
                                ' When metadata has a path, the file name comes from the temp
                                ' file: the folder of X:\M1\letter.doc plus letter_42.doc.
                                ' Otherwise the stored FilePath is read from the database.
                                If Not String.IsNullOrEmpty(sNewLocation) Then
                                    sNewLocation = IO.Path.Combine(IO.Path.GetDirectoryName(sNewLocation),
                                                               IO.Path.GetFileName(sLocalStoreTmp))
                                End If

                                Dim sNewLocationNoExtension As String = String.Empty
                                If String.IsNullOrEmpty(sNewLocation) Then
                                    Dim oDS As DataSet = Nothing
                                    Try
                                        Dim sSQL As String = "[dbo].[ky_NETSPGetAzureDATInfo] " & nTrackReference.ToString & ", 0"
                                        oDS = oKHD.FillDataSetFromStatementWithoutTransaction(sSQL)
                                        sNewLocation = oDS.Tables(0).Rows(0).Item("FilePath").ToString.Trim
                                    Catch
                                    Finally
                                        If (oDS IsNot Nothing) Then
                                            Try : oDS.Dispose() : Catch : End Try
                                            oDS = Nothing
                                        End If
                                    End Try
                                End If

                                ' A trailing _V<n> with n above 0 is removed and the new extension
                                ' appended, so X:\M1\letter_V3.doc with extension docx becomes
                                ' X:\M1\letter.docx. A name like draft_Vx keeps its suffix because
                                ' it does not parse.
                                sNewLocationNoExtension = IO.Path.GetFileNameWithoutExtension(sNewLocation)
                                If (sNewLocationNoExtension.LastIndexOf("_V") > -1) Then
                                    Dim nVersion As Integer = 0
                                    If Integer.TryParse(sNewLocationNoExtension.Substring(sNewLocationNoExtension.LastIndexOf("_V") + 2), nVersion) Then
                                        If (nVersion > 0) Then
                                            sNewLocationNoExtension = sNewLocationNoExtension.Substring(0, sNewLocationNoExtension.LastIndexOf("_V"))
                                        End If
                                    End If
                                End If
                                sNewLocation = IO.Path.Combine(IO.Path.GetDirectoryName(sNewLocation), sNewLocationNoExtension)
                                If Not String.IsNullOrEmpty(sExtensionOnly) Then
                                    sNewLocation = sNewLocation & "." & sExtensionOnly
                                End If

                                ' The modified file is uploaded over the current blob name with
                                ' the updated metadata. Only after that succeeds is the attachment
                                ' row pointed at sNewLocation.
                                If Not (AzureFunctions.UploadDocumentToAzure(sModifiedLocation, sAzureOriginalLocation,
                                                                             Globals.AzureBlobStorageClientFolder, oAzureData).ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success) Then
                                    bCopied = False
                                    oEx = New Exception("Unable to upload File to Azure")
                                End If

                                If (bCopied) Then
                                    Dim sDateUpdated As String = GetUTCTime(Date.Now).ToString("yyyyMMdd HH:mm:ss")
                                    Dim sUpdateStatement As String = "DECLARE @UPDATETEST VARCHAR(100)" & vbCrLf &
                                                              "UPDATE [DAT]" & vbCrLf &
                                                              "   SET @UPDATETEST = 'FileSaveNewVersion 1'," & vbCrLf &
                                                              "       [DAT].[TYPE] = '%01'," & vbCrLf &
                                                              "       [DAT].[FILEPATH] = '%02'," & vbCrLf &
                                                              "       [DAT].[DATEENTERED] = '" & sDateUpdated & "'," & vbCrLf &
                                                              "       [DAT].[ENTEREDBY] = '" & oKHD.CurrentHandlerCode.Replace("'", "''") & "'," & vbCrLf &
                                                              "       [DAT].[LASTACCESSDATE] = '" & sDateUpdated & "'," & vbCrLf &
                                                              "       [DAT].[LASTACCESSBY] = '" & oKHD.CurrentHandlerCode.Replace("'", "''") & "'" & vbCrLf &
                                                              "  FROM [dbo].[DiaryAttachments] [DAT]" & vbCrLf &
                                                              " WHERE [DAT].[TrackReference] = %03"

                                    ' This is the same row update as the file-share path, but it
                                    ' writes sNewLocation; update errors are ignored.
                                    sUpdateStatement = sUpdateStatement.Replace("%03", nTrackReference.ToString)
                                    sUpdateStatement = sUpdateStatement.Replace("%02", sNewLocation.Replace("'", "''"))
                                    sUpdateStatement = sUpdateStatement.Replace("%01", sExtensionOnly.Replace("'", "''"))
                                    Try
                                        oKHD.ExecuteStatement(sUpdateStatement, True)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If

                        Catch e As Exception
                            bCopied = False
                            oEx = New Exception("Unable to upload File to Azure", e)
                        End Try


                    End If
                End If

            End If

            ' A failure after a version record exists deletes that record by id. Errors from this
            ' delete are ignored, so a failed rollback leaves the record in place.
            If Not bCopied Then

                'Roll Back
                If (nOldDatVersions > 0) Then
                    Dim oParameterID As OleDb.OleDbParameter = New OleDb.OleDbParameter("@id", OleDb.OleDbType.Integer)
                    oParameterID.Value = nOldDatVersions

                    Dim oParameterHandler As New OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarChar, 10)
                    oParameterHandler.Value = sCurrentHandler
                    oParameters = New OleDb.OleDbParameter() {oParameterID, oParameterHandler}

                    Try
                        oKHD.ExecuteNonQuery("[dbo].[ky_NETSPDeleteDocumentVersion2]", oParameters, True)
                    Catch
                        'If it fails, it fails!
                    End Try

                End If

            Else

                'Update the Track Reference Date
                oParameterTrackReference = New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
                ' On success, the versioning date is recorded against the track reference, which
                ' may have been switched by the file-name match.
                oParameterTrackReference.Value = nTrackReference

                Dim oParameterHandler As New OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
                oParameterHandler.Value = sCurrentHandler

                Dim oParameterNewDateValue As New OleDb.OleDbParameter("DateTime", OleDb.OleDbType.VarChar, 20)
                ' The versioning date is the modified file's last write time in UTC. A failure here
                ' is returned through oEx, and the already replaced files still count as saved.
                Try
                    Dim dNewFileDateTime As Date = FileGetLastWriteTime(sModifiedLocation)
                    oParameterNewDateValue.Value = GetUTCTime(dNewFileDateTime).ToString("yyyyMMdd HH:mm:ss")

                    oParameters = New OleDb.OleDbParameter() {oParameterTrackReference, oParameterHandler, oParameterNewDateValue}
                    oKHD.ExecuteNonQuery("[dbo].[ky_NETSPSetDocVersioningDate]", oParameters, True)
                Catch ex As Exception
                    oEx = ex
                End Try
            End If

            ' The version dataset is released on every outcome that reaches this point.
            Try : oDataSet.Dispose() : Catch : End Try
            oDataSet = Nothing
        End If

        ' The data object is closed and disposed even when the version request failed, since it
        ' was created before that call.
        If (oKHD IsNot Nothing) Then
            Try
                oKHD.CloseConnection()
            Catch
            End Try
            Try
                oKHD.Dispose()
            Catch
            End Try
        End If

        ' Success mirrors bCopied alone; a failed row update or versioning-date call does not
        ' change it.
        bSaveNewVersionSuccess = bCopied

    End Sub

#End Region

End Class
