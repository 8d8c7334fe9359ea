' Saves a modified copy of a tracked document as a new version, either on the file system or in
' Azure Blob Storage depending on Globals.UseAzureBlobStorage. The main FileSaveNewVersion first
' reads the attachment record to work out target names. It then asks a stored procedure for a new
' version row, stores the previous file under that version, writes the modified file as the
' current one and updates the DiaryAttachments row. If the file step fails, it removes the version
' row again. FileSaveRecoveredFile skips all of this when the recovered file matches the stored
' one by length and CRC-64, and the shorter overloads supply default flags to the main routine.
Imports System.IO
Imports GalvoNix
Imports KHCommonControls.KHCommonControls
Imports Aspose.Zip
Imports Aspose.Zip.SevenZip
Imports System.IO.Hashing
Imports LanneVan.Tools
Imports System.Net.Mail
Imports LanneVan
Imports CalvoTo
Imports KHAzureFunctions
Imports System.Data.SqlClient

Partial Public Class NetworkSecurity

    ''' <summary>
    ''' Runs in three phases: a lookup phase that derives names from the attachment record, a guard
    ''' phase that decides whether there is anything to save, and a save phase that creates the
    ''' version row and moves files. The lookup phase has its own KHData, disposed in its Finally,
    ''' and the save phase gets a fresh one from GetKHD. bSaveNewVersionSuccess is set to False
    ''' first, so every early Return reports failure.
    ''' </summary>
    Public Shared Sub FileSaveNewVersion(nTrackReference As Integer, sOriginalLocation As String, sModifiedLocation As String, bForAddin As Boolean, sCurrentHandler As String, sNewVersionComment As String, bAllowTrackReferenceChange As Boolean, ByRef bSaveNewVersionSuccess As Boolean)
        Dim aParams() As OleDb.OleDbParameter
        Dim aParam As OleDb.OleDbParameter
        Dim aParamTrackReference As OleDb.OleDbParameter
        Dim aParamVersion As OleDb.OleDbParameter
        Dim aParamComment As OleDb.OleDbParameter
        Dim aParamHandler As OleDb.OleDbParameter
        Dim aParamDateTimeIn As OleDb.OleDbParameter
        Dim aParamId As OleDb.OleDbParameter
        Dim dsFileDetails As DataSet = Nothing
        Dim dat As KHData = Nothing

        bSaveNewVersionSuccess = False

        ' Starts as the caller's path but is replaced by the database FilePath. For add-in saves,
        ' that value can later become the source of the previous version.
        Dim OriginalLocation As String = sOriginalLocation
        Dim DocumentFileLocation As String = String.Empty
        Dim DocumentFileType As String = String.Empty
        Dim DocumentFileVersion As String = String.Empty
        Dim nVersion As Integer = 0

        Try
            dat = GetKHD()
            If Not String.IsNullOrEmpty(sCurrentHandler) Then
                Try
                    dat.CurrentHandlerCode = sCurrentHandler
                Catch
                End Try
            End If

            aParamTrackReference = New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
            aParamTrackReference.Value = nTrackReference

            aParamVersion = New OleDb.OleDbParameter("Version", OleDb.OleDbType.Integer)
            aParamVersion.Value = 0

            aParams = {aParamTrackReference, aParamVersion}

            ' Version 0 is passed, which this code also uses elsewhere to address the current
            ' document. Row 0 of the first table is read without a count check, so an empty result
            ' throws into the Catch below.
            dsFileDetails = dat.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", aParams, False)

            With dsFileDetails.Tables(0).Rows(0)
                OriginalLocation = .Item("FilePath").ToString.Trim
                ' Example: MatterUniqueID "M1", TrackReference 42, modified file "Letter_42.DOCX",
                ' FilePath "\\srv\M1\42.doc", RetrievedVersion 3. This gives DocumentFileLocation
                ' "M1\42.docx", DocumentFileType "docx", DocumentFileVersion "M1\42_V3.doc" and
                ' nVersion 3.
                DocumentFileLocation = .Item("MatterUniqueID").ToString.Trim & "\" & .Item("TrackReference").ToString.Trim
                DocumentFileVersion = DocumentFileLocation
                ' The current name takes the modified file's lowercased extension, so a format
                ' change from .doc to .docx is carried into the stored name.
                DocumentFileLocation = DocumentFileLocation & Path.GetExtension(sModifiedLocation).ToLower
                DocumentFileType = Path.GetExtension(sModifiedLocation).ToLower
                If Not String.IsNullOrEmpty(DocumentFileType) Then
                    DocumentFileType = DocumentFileType.Substring(1)
                End If
                ' The version name keeps the extension of the stored FilePath, not of the modified
                ' file, because it names the previous content.
                DocumentFileVersion = DocumentFileVersion & "_V" & .Item("RetrievedVersion").ToString.Trim & Path.GetExtension(OriginalLocation)
                nVersion = CInt(.Item("RetrievedVersion"))
            End With

            ' When the flag is False, the modified file's own name may redirect the save to
            ' another track reference. This is the default used by every overload in this class.
            If Not bAllowTrackReferenceChange Then
                Dim originalFileName As String
                Dim nOriginalTrackReference As Integer = 0

                ' Only the digits after the last underscore are considered. "Letter_57" yields 57,
                ' while "Letter" or "Letter_v2" leave the reference unchanged.
                originalFileName = Path.GetFileNameWithoutExtension(sModifiedLocation)
                Try
                    If originalFileName.LastIndexOf("_") > -1 Then
                        originalFileName = originalFileName.Substring(originalFileName.LastIndexOf("_") + 1)
                        If Integer.TryParse(originalFileName, nOriginalTrackReference) Then
                            If nOriginalTrackReference > 0 Then
                                If nOriginalTrackReference <> nTrackReference Then
                                    aParamTrackReference = New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
                                    aParamTrackReference.Value = nOriginalTrackReference

                                    aParamVersion = New OleDb.OleDbParameter("Version", OleDb.OleDbType.Integer)
                                    aParamVersion.Value = 0

                                    aParams = {aParamTrackReference, aParamVersion}

                                    dsFileDetails = dat.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", aParams, False)

                                    With dsFileDetails.Tables(0).Rows(0)
                                        ' The switch is accepted only if the other record's stored
                                        ' file name matches the modified file name, ignoring case
                                        ' and extension. A number in the name that happens to be a
                                        ' different reference is therefore ignored. All derived
                                        ' names are then rebuilt exactly as above.
                                        If Path.GetFileNameWithoutExtension(.Item("FilePath").ToString).ToLower = Path.GetFileNameWithoutExtension(sModifiedLocation).ToLower Then
                                            nTrackReference = nOriginalTrackReference

                                            OriginalLocation = .Item("FilePath").ToString.Trim
                                            DocumentFileLocation = .Item("MatterUniqueID").ToString.Trim & "\" & .Item("TrackReference").ToString.Trim
                                            DocumentFileVersion = DocumentFileLocation
                                            DocumentFileLocation = DocumentFileLocation & Path.GetExtension(sModifiedLocation).ToLower
                                            DocumentFileType = Path.GetExtension(sModifiedLocation).ToLower
                                            If Not String.IsNullOrEmpty(DocumentFileType) Then
                                                DocumentFileType = DocumentFileType.Substring(1)
                                            End If
                                            DocumentFileVersion = DocumentFileVersion & "_V" & .Item("RetrievedVersion").ToString.Trim & Path.GetExtension(OriginalLocation)
                                            nVersion = CInt(.Item("RetrievedVersion"))
                                        End If
                                    End With
                                End If
                            End If
                        End If
                    End If
                Catch
                End Try
            End If

        Catch ex As Exception
            ' Returns only if no connection or no lookup data was obtained. Other lookup failures
            ' fall through with whatever names were already derived, or with the empty defaults.
            If dat Is Nothing Then
                bSaveNewVersionSuccess = False
                Return
            End If
            If dsFileDetails Is Nothing Then
                bSaveNewVersionSuccess = False
                Return
            End If
        Finally
            ' Releases the lookup phase's resources. dat keeps its reference but is not used again
            ' before being reassigned from GetKHD.
            If Not dsFileDetails Is Nothing Then
                Try
                    dsFileDetails.Dispose()
                Catch
                End Try
                dsFileDetails = Nothing
            End If
            If Not dat Is Nothing Then
                Try
                    dat.Dispose()
                Catch
                End Try
                dat.Dispose()
            End If
        End Try


        ' Without blob storage, the previous version is copied from sOriginalLocation, so that
        ' file must exist and differ from the modified one. With blob storage, the previous
        ' content is fetched from the store instead, and only the modified file is required.
        If Not Globals.UseAzureBlobStorage Then
            ' For add-in saves, the caller may pass the modified path, or nothing, as the
            ' original. In both cases the database FilePath is used instead. For other callers,
            ' such input ends at the guard below.
            If (Not String.IsNullOrEmpty(sOriginalLocation)) AndAlso sOriginalLocation.ToLower = sModifiedLocation.ToLower Then
                If bForAddin Then
                    If Not sOriginalLocation = OriginalLocation Then
                        sOriginalLocation = OriginalLocation
                    End If
                End If
            End If
            If String.IsNullOrEmpty(sOriginalLocation) Then
                If bForAddin Then
                    If Not sOriginalLocation = OriginalLocation Then
                        sOriginalLocation = OriginalLocation
                    End If
                End If
            End If
            If String.IsNullOrEmpty(sOriginalLocation) OrElse String.IsNullOrEmpty(sModifiedLocation) OrElse sOriginalLocation.ToLower = sModifiedLocation.ToLower OrElse Not FileExists(sOriginalLocation) Then
                Return
            End If
            If Not FileExists(sModifiedLocation) Then
                Return
            End If
        Else
            If String.IsNullOrEmpty(sModifiedLocation) OrElse Not FileExists(sModifiedLocation) Then
                Return
            End If
        End If

        ' A second KHData is needed because the lookup phase disposed its own. If none can be
        ' created, the method ends with failure before any version row exists.
        Try
            dat = GetKHD()
        Catch
        End Try
        If dat Is Nothing Then
            Return
        End If

        If Not String.IsNullOrEmpty(sCurrentHandler) Then
            Try
                dat.CurrentHandlerCode = sCurrentHandler
            Catch
            End Try
        End If

        Dim dsVersionId As DataSet = Nothing
        Dim bFileSaved As Boolean = False
        Dim nVersionId As Integer = 0

        Dim bFileExists As Boolean = False

        Try
            ' nTrackReference may already have been switched by the lookup phase, so the version
            ' row belongs to the redirected document.
            aParamTrackReference = New OleDb.OleDbParameter("@TrackReference", OleDb.OleDbType.Integer)
            aParamTrackReference.Value = nTrackReference
            aParamHandler = New OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarChar, 10)
            aParamHandler.Value = sCurrentHandler
            aParamComment = New OleDb.OleDbParameter("@Comment", OleDb.OleDbType.VarChar, -1)
            aParamComment.Value = sNewVersionComment
            aParams = {aParamTrackReference, aParamHandler, aParamComment}

            ' get the version number back from the new version stored procedure
            dsVersionId = dat.FillDataSet("[dbo].[ky_NETSPGetNextDocumentVersion2]", aParams, True)

        Catch
        End Try

        ' If the procedure failed or returned nothing, no version row was made. bFileSaved stays
        ' False and nothing needs deleting.
        If Not dsVersionId Is Nothing Then

            If Not dsVersionId.Tables Is Nothing AndAlso dsVersionId.Tables.Count > 0 Then
                If Not dsVersionId.Tables(0).Rows Is Nothing AndAlso dsVersionId.Tables(0).Rows.Count > 0 Then

                    Dim sFilePath As String = String.Empty
                    Try
                        ' id is needed later to delete this row if storing the file fails.
                        ' FilePath is where the previous version's file must be placed. If either
                        ' read fails, they stay 0 and empty.
                        nVersionId = dsVersionId.Tables(0).Rows(0).Item("id")
                        sFilePath = dsVersionId.Tables(0).Rows(0).Item("FilePath")
                    Catch
                    End Try

                    If Not Globals.UseAzureBlobStorage Then

                        ' Set optimistically; only the existence check below turns it off.
                        bFileSaved = True

                        Try

                            ' delete any existing copy and copy the newly created version into the dataset
                            If FileExists(sFilePath) Then
                                DeleteFileHard(sFilePath)
                            End If

                            ' The project's FileCopy is tried first, and File.Copy is used as a
                            ' fallback only if the target is still missing afterwards.
                            Try
                                FileCopy(sOriginalLocation, sFilePath, True)
                            Catch
                            End Try

                            Try
                                If Not FileExists(sFilePath) Then
                                    Try
                                        File.Copy(sOriginalLocation, sFilePath, True)
                                    Catch
                                    End Try
                                End If
                            Catch
                            End Try

                            Dim disregardFolderPath As String = String.Empty
                            Try
                                disregardFolderPath = Path.GetDirectoryName(sFilePath)
                                ' The thrown exceptions only serve to reach the Catch that marks
                                ' the save as failed. The message text is not used.
                                If Not File.Exists(sFilePath) Then
                                    If Not Directory.Exists(disregardFolderPath) Then
                                        Throw New DirectoryNotFoundException("Cannot find the folder """ & disregardFolderPath & """")
                                    End If
                                    Throw New FileNotFoundException("File """ & disregardFolderPath & """ was not copied successfully")
                                End If
                            Catch ex As Exception
                                bFileSaved = False
                            End Try

                            ' The current file is overwritten only after the previous content is
                            ' safely stored as the version, so a failed copy never loses the old
                            ' content.
                            If bFileSaved Then
                                If Not String.IsNullOrEmpty(sModifiedLocation) Then
                                    Dim sLimboExtension As String = String.Empty
                                    ' The old extension is kept so the database path can be
                                    ' rewritten from, for example, ".doc" to ".docx".
                                    sLimboExtension = Path.GetExtension(sOriginalLocation)
                                    If FileExists(sModifiedLocation) Then
                                        ' Example: original "C:\docs\42.doc" with modified
                                        ' "Edit.docx" becomes "C:\docs\42.docx". The old file
                                        ' under the new name is removed first so the copy replaces
                                        ' it.
                                        sOriginalLocation = Path.Combine(Path.GetDirectoryName(sOriginalLocation), Path.GetFileNameWithoutExtension(sOriginalLocation) & Path.GetExtension(sModifiedLocation))
                                        If FileExists(sOriginalLocation) Then
                                            DeleteFileHard(sOriginalLocation)
                                        End If
                                    End If
                                    FileCopy(sModifiedLocation, sOriginalLocation, True)
                                    ' Both timestamps take the modified file's last write time, so
                                    ' the stored file looks as if it were written when the user
                                    ' last saved it.
                                    FileSetCreationTime(sOriginalLocation, FileGetLastWriteTime(sModifiedLocation))
                                    FileSetLastWriteTime(sOriginalLocation, FileGetLastWriteTime(sModifiedLocation))


                                    Dim strUTCDateTimeIn As String = GetUTCTime(DateTime.Now).ToString("yyyyMMdd HH:mm:ss")

                                    ' The placeholders are filled in the order %03, %02, %01, each
                                    ' with quotes doubled. In the example above, TYPE becomes
                                    ' 'docx' and FILEPATH has '.doc' replaced by '.docx'. A
                                    ' failure of this update is ignored and does not undo the
                                    ' saved version.
                                    Dim sSQL As String = "DECLARE @UPDATETEST VARCHAR(100)
UPDATE [DAT]
   SET @UPDATETEST = 'FileSaveNewVersion 2',
       [DAT].[TYPE] = '%01',
       [DAT].[FILEPATH] = REPLACE([DAT].[FILEPATH], '%02', '.' + '%01'),
       [DAT].[DATEENTERED] = '" & strUTCDateTimeIn & "',
       [DAT].[ENTEREDBY] = '" & dat.CurrentHandlerCode.Replace("'", "''") & "',
       [DAT].[LASTACCESSDATE] = '" & strUTCDateTimeIn & "',
       [DAT].[LASTACCESSBY] = '" & dat.CurrentHandlerCode.Replace("'", "''") & "'
  FROM [dbo].[DiaryAttachments] [DAT]
 WHERE [DAT].[TrackReference] = %03"
                                    sSQL = sSQL.Replace("%03", nTrackReference.ToString)
                                    sSQL = sSQL.Replace("%02", sLimboExtension.Replace("'", "''"))
                                    sSQL = sSQL.Replace("%01", DocumentFileType.Replace("'", "''"))

                                    Try
                                        dat.ExecuteStatement(sSQL, True)
                                    Catch exCatch As Exception
                                    End Try

                                    bFileSaved = True
                                End If
                            End If
                        Catch
                        End Try

                    Else

                        ' Set optimistically; only a failed upload of the modified file or an
                        ' exception in this block clears it.
                        bFileSaved = True

                        If bFileSaved Then
                            ' The temporary name uses the modified file's base name with the
                            ' extension of the previous version, matching the content that
                            ' FileCopy puts there.
                            Dim sTempFileNameForUploading As String = Path.Combine(CreateATempFolder(False), Path.GetFileNameWithoutExtension(sModifiedLocation) & Path.GetExtension(DocumentFileVersion))
                            Try
                                If File.Exists(sTempFileNameForUploading) Then
                                    Try
                                        File.SetAttributes(sTempFileNameForUploading, FileAttributes.Normal)
                                        File.Delete(sTempFileNameForUploading)
                                    Catch ignore As Exception
                                    End Try
                                End If
                                ' This overload takes a track reference and version 0 and writes
                                ' the stored current document to the temporary path. The copy is
                                ' the previous content, which is about to be replaced.
                                FileCopy(nTrackReference, 0, sTempFileNameForUploading)

                                ' Stores the previous content under the versioned name, for
                                ' example "M1\42_V3.doc", in the versions folder.
                                Dim nError As Integer = AzureFunctions.UploadDocumentToAzure(sTempFileNameForUploading, DocumentFileVersion, Globals.AzureBlobStorageClientVersionsFolder).ErrorCode

                                If bFileSaved Then
                                    ' Existing metadata of the current blob is reused so that only
                                    ' TYPE changes. A new empty set is used when none is found.
                                    Dim oMetaData As AzureMetaData = GetAllFileMetadata(nTrackReference, 0)

                                    If oMetaData Is Nothing Then
                                        oMetaData = New AzureMetaData
                                    End If

                                    oMetaData.SetMetaData("TYPE", DocumentFileType)

                                    Dim sAzureFilePath As String = oMetaData.GetMetaData("FILEPATH", String.Empty)

                                    ' With no FILEPATH in the metadata, the path is taken from the
                                    ' attachment record again through the same lookup procedure,
                                    ' called as a statement.
                                    If String.IsNullOrEmpty(sAzureFilePath) Then
                                        Dim dsDiaryAttachmentZero As DataSet = Nothing
                                        Try
                                            Dim sSQL As String = "[dbo].[ky_NETSPGetAzureDATInfo] " & nTrackReference.ToString & ", 0"
                                            dsDiaryAttachmentZero = dat.FillDataSetFromStatementWithoutTransaction(sSQL)
                                            sAzureFilePath = dsDiaryAttachmentZero.Tables(0).Rows(0).Item("FilePath").ToString.Trim
                                        Catch
                                        Finally
                                            If Not dsDiaryAttachmentZero Is Nothing Then
                                                Try
                                                    dsDiaryAttachmentZero.Dispose()
                                                Catch
                                                End Try
                                                dsDiaryAttachmentZero = Nothing
                                            End If
                                        End Try
                                    End If

                                    Try
                                        ' Strips the extension so the new type can be appended.
                                        ' "\\srv\M1\42.doc" becomes "\\srv\M1\42", then
                                        ' "\\srv\M1\42.docx" below.
                                        sAzureFilePath = Path.Combine(Path.GetDirectoryName(sAzureFilePath), Path.GetFileNameWithoutExtension(sAzureFilePath))
                                    Catch
                                        ' If the Path methods reject the string, the name after
                                        ' the last backslash is replaced by the track reference,
                                        ' keeping any old extension. The new type is still
                                        ' appended after it.
                                        If sAzureFilePath.LastIndexOf(".") < 0 Then
                                            sAzureFilePath = sAzureFilePath.Substring(0, sAzureFilePath.LastIndexOf("\") + 1) & nTrackReference.ToString
                                        Else
                                            sAzureFilePath = sAzureFilePath.Substring(0, sAzureFilePath.LastIndexOf("\") + 1) & nTrackReference.ToString & sAzureFilePath.Substring(sAzureFilePath.LastIndexOf("."))
                                        End If
                                    End Try
                                    If Not String.IsNullOrEmpty(DocumentFileType) Then
                                        sAzureFilePath = sAzureFilePath & "." & DocumentFileType
                                    End If

                                    ' Overwrites the current blob at DocumentFileLocation with the
                                    ' modified file and its metadata. Only this upload's error
                                    ' code decides success.
                                    nError = AzureFunctions.UploadDocumentToAzure(sModifiedLocation, DocumentFileLocation, Globals.AzureBlobStorageClientFolder, oMetaData).ErrorCode
                                    If Not nError = 0 Then
                                        bFileSaved = False
                                    End If


                                    If bFileSaved Then
                                        Dim strUTCDateTimeIn As String = GetUTCTime(DateTime.Now).ToString("yyyyMMdd HH:mm:ss")

                                        ' Same update as the file-system branch, except FILEPATH
                                        ' is set outright to the path built above instead of being
                                        ' rewritten with REPLACE.
                                        Dim sSQL As String = "DECLARE @UPDATETEST VARCHAR(100)
UPDATE [DAT]
   SET @UPDATETEST = 'FileSaveNewVersion 3',
       [DAT].[TYPE] = '%01',
       [DAT].[FILEPATH] = '%02',
       [DAT].[DATEENTERED] = '" & strUTCDateTimeIn & "',
       [DAT].[ENTEREDBY] = '" & dat.CurrentHandlerCode.Replace("'", "''") & "',
       [DAT].[LASTACCESSDATE] = '" & strUTCDateTimeIn & "',
       [DAT].[LASTACCESSBY] = '" & dat.CurrentHandlerCode.Replace("'", "''") & "'
  FROM [dbo].[DiaryAttachments] [DAT]
 WHERE [DAT].[TrackReference] = %03"
                                        sSQL = sSQL.Replace("%03", nTrackReference.ToString)
                                        sSQL = sSQL.Replace("%02", sAzureFilePath.Replace("'", "''"))
                                        sSQL = sSQL.Replace("%01", DocumentFileType.Replace("'", "''"))

                                        Try
                                            dat.ExecuteStatement(sSQL, True)
                                        Catch exCatch As Exception
                                        End Try

                                    End If

                                End If

                            Catch
                                bFileSaved = False
                            End Try
                        End If
                    End If


                End If
            End If

            ' delete old version record if file not copied successfully or update the date/time variable if it has been save successfully
            If Not bFileSaved Then
                ' nVersionId is 0 if reading the id failed, and in that case no delete is
                ' attempted.
                If nVersionId > 0 Then
                    aParamId = New OleDb.OleDbParameter("id", OleDb.OleDbType.Integer)
                    aParamId.Value = nVersionId
                    aParamHandler = New OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarChar, 10)
                    aParamHandler.Value = sCurrentHandler
                    aParams = {aParamId, aParamHandler}
                    Try
                        dat.ExecuteNonQuery("[dbo].[ky_NETSPDeleteDocumentVersion2]", aParams, True)
                    Catch
                    End Try
                End If
            Else
                ' The versioning date is the modified file's last write time in UTC, not the time
                ' of saving. If the procedure fails, the connection is closed and the exception
                ' reaches the caller.
                aParamTrackReference = New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
                aParamTrackReference.Value = nTrackReference
                aParamHandler = New OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10)
                aParamHandler.Value = sCurrentHandler
                aParamDateTimeIn = New OleDb.OleDbParameter("DateTime", OleDb.OleDbType.VarChar, 20)
                Dim LastWriteTime As DateTime = FileGetLastWriteTime(sModifiedLocation)
                aParamDateTimeIn.Value = GetUTCTime(LastWriteTime).ToString("yyyyMMdd HH:mm:ss")
                aParams = {aParamTrackReference, aParamHandler, aParamDateTimeIn}
                Try
                    dat.ExecuteNonQuery("[dbo].[ky_NETSPSetDocVersioningDate]", aParams, True)
                Catch
                    Try
                        dat.CloseConnection()
                    Catch
                    End Try
                    Try
                        dat.Dispose()
                    Catch
                    End Try
                    Throw
                End Try
            End If

            ' Disposing here is guarded because dsVersionId is known to be non-null only inside
            ' this block.
            Try
                dsVersionId.Dispose()
            Catch
            End Try
            dsVersionId = Nothing
        End If

        ' Closes and disposes the save-phase connection on every path that gets here. The rethrow
        ' above does its own cleanup first.
        If Not dat Is Nothing Then
            Try
                dat.CloseConnection()
            Catch
            End Try
            Try
                dat.Dispose()
            Catch
            End Try
        End If


        ' True only if a version row was created, the file steps succeeded and the versioning date
        ' was set.
        bSaveNewVersionSuccess = bFileSaved
    End Sub

    ''' <summary>
    ''' Returns the file size in bytes. A missing or unreadable file gives 0, as does a file too
    ''' large for an Integer, because CInt throws into the Catch.
    ''' </summary>
    Public Shared Function GetLength(sPath As String) As Integer
        Dim sError As String = 0
        Try
            Dim fo As New FileInfo(sPath)
            Return CInt(fo.Length)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Computes a CRC-64 over the whole file, read into memory at once, and returns it as Base64 (8
    ''' bytes become 12 characters). Any read failure returns an empty string. Shadows hides any
    ''' inherited GetHash with this signature.
    ''' </summary>
    Public Shared Shadows Function GetHash(sPath As String) As String
        Dim sHash As String = String.Empty
        Try
            Dim digest As New Crc64()
            digest.Append(File.ReadAllBytes(sPath))
            Dim hashbuffer As Byte() = digest.GetCurrentHash()
            sHash = Convert.ToBase64String(hashbuffer)
        Catch
            Return String.Empty
        End Try

        Return sHash
    End Function

    ''' <summary>
    ''' Checks whether a recovered file only repeats the stored current document. It does this by
    ''' copying version 0 into a temporary folder and comparing. Identical files report success
    ''' without creating a version. Differing files, or any failure while comparing, lead to a
    ''' normal save with the comment "Recovered File".
    ''' </summary>
    Public Shared Sub FileSaveRecoveredFile(nTrackReference As Integer, sOriginalLocation As String, sModifiedLocation As String, sCurrentHandler As String, ByRef bSaveNewVersionSuccess As Boolean)
        Dim sComment As String = "Recovered File"

        Dim sLatestVersionInDiary As String = String.Empty
        Dim sTempFolder As String = String.Empty
        Try

            sTempFolder = System.IO.Path.GetTempPath
            ' A millisecond timestamp gives each call its own subfolder, so the copied file does
            ' not collide with other calls.
            sTempFolder = Path.Combine(sTempFolder, DateTime.Now.ToString("yyyyMMddHHmmssfff"))
            If Not Directory.Exists(sTempFolder) Then
                Directory.CreateDirectory(sTempFolder)
            End If

            sLatestVersionInDiary = FileCopyToFolder2(nTrackReference, 0, sTempFolder)

            ' The cheap length check runs first, and the hash is computed only when the lengths
            ' match.
            If Not GetLength(sLatestVersionInDiary) = GetLength(sModifiedLocation) Then
            Else
                If Not GetHash(sLatestVersionInDiary) = GetHash(sModifiedLocation) Then
                Else
                    ' The Finally block still runs after this Return and removes the temporary
                    ' copy and folder.
                    bSaveNewVersionSuccess = True
                    Return
                End If
            End If

        Catch
        Finally
            If Not String.IsNullOrEmpty(sLatestVersionInDiary) Then
                Try
                    DeleteFileHard(sLatestVersionInDiary)
                Catch
                End Try
            End If
            If Not String.IsNullOrEmpty(sTempFolder) Then
                Try
                    ' Guards against deleting the system temp folder itself. Directory.Delete
                    ' without recursion succeeds only once the copy has been removed above, and
                    ' otherwise fails silently.
                    If Not sTempFolder = System.IO.Path.GetTempPath Then
                        If Directory.Exists(sTempFolder) Then
                            Directory.Delete(sTempFolder)
                        End If
                    End If
                Catch
                End Try
            End If
        End Try

        ' bForAddin and bAllowTrackReferenceChange are both False, so the original path must exist
        ' on disk when blob storage is off, and the file name may redirect the track reference.
        FileSaveNewVersion(nTrackReference, sOriginalLocation, sModifiedLocation, False, sCurrentHandler, sComment, False, bSaveNewVersionSuccess)

    End Sub

    ''' <summary>
    ''' Convenience overload for callers that are not the add-in. It also lets the modified file
    ''' name redirect the track reference.
    ''' </summary>
    Public Shared Sub FileSaveNewVersion(nTrackReference As Integer, sOriginalLocation As String, sModifiedLocation As String, sCurrentHandler As String, sNewVersionComment As String, ByRef bSaveNewVersionSuccess As Boolean)
        FileSaveNewVersion(nTrackReference, sOriginalLocation, sModifiedLocation, False, sCurrentHandler, sNewVersionComment, False, bSaveNewVersionSuccess)
    End Sub

    ''' <summary>
    ''' Fire-and-forget overload: the outcome is discarded, and only exceptions from setting the
    ''' versioning date reach the caller.
    ''' </summary>
    Public Shared Sub FileSaveNewVersion(nTrackReference As Integer, sOriginalLocation As String, sModifiedLocation As String, sCurrentHandler As String, sNewVersionComment As String)
        Dim bSaveNewVersionSuccess As Boolean = False
        FileSaveNewVersion(nTrackReference, sOriginalLocation, sModifiedLocation, sCurrentHandler, sNewVersionComment, bSaveNewVersionSuccess)
    End Sub

End Class
