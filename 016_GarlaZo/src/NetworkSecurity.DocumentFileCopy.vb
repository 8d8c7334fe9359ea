' Copies a diary attachment between a local path and its stored location, which is either a file
' path on disk or a blob in Azure storage, depending on a database setting. The first FileCopy
' overload pushes a local file into the stored location for a track reference and version and
' reports the outcome through ByRef arguments. The second overload pulls the stored attachment to
' a local target and reports nothing. Both overloads run the same steps: look up the attachment
' row with ky_NETSPGetAzureDATInfo, build the blob name from MatterUniqueID, TrackReference, an
' optional "_V" version suffix and the file extension, read the UseAzureBlobStorage setting,
' compare it with Globals, and close their KHData connection before any file or blob work starts.
Imports System.IO

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography

Imports Aspose
Imports GalvoNix
Imports LanneVan
Imports KHAzureFunctions
Imports CalvoTo.FileNumberIntegrationManager

Partial Public Class NetworkSecurity

    ''' <summary>
    ''' The result goes back through bSuccess and oEx rather than as a thrown exception. Several
    ''' exits, such as a zero track reference or a failed connection, leave bSuccess as the caller
    ''' passed it in.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal nTargetTrackReference As Integer, ByVal nTargetVersion As Integer, ByRef bSuccess As Boolean, ByRef oEx As Exception)


        ' Set when the row is not the current version. It selects the versions container, skips
        ' the upload metadata and decides which version ClearSuccessfulDiaryAttachment receives.
        Dim bIsNewVersion As Boolean = False
        ' Taken from the Settings table on this call, not from Globals. The two are compared
        ' further down.
        Dim bCloudEnabled As Boolean = False


        ' A zero track reference means there is no attachment, so the sub returns without setting
        ' oEx.
        If nTargetTrackReference = 0 Then Exit Sub
        '*** A Copy of a Word Document attachment Is passed To here from a Variety Of places (i.e. Linked files, Forms merges) with the target name already determined 
        '*** in the case of the linked file the target name will come back as a new name with a version suffix, and the target is also returned so the linked file record 
        '*** link in the Diary can be updated 
        Dim sTargetBlob As String = String.Empty
        ' Holds the stored FilePath. It is the copy target in the disk branch, and it is written
        ' back to the DAT row when an extension is forced onto the file.
        Dim sTargetFileOnDisk As String = String.Empty
        Dim sMimeType As String = String.Empty

        Dim oParams As OleDbParameter()
        Dim oParam1 = New OleDbParameter("TrackReference", OleDbType.Integer)
        oParam1.Value = nTargetTrackReference
        Dim oParam2 = New OleDbParameter("Version", OleDbType.Integer)
        oParam2.Value = nTargetVersion
        ' OleDb binds parameters by position, so TrackReference must stay ahead of Version.
        oParams = {oParam1, oParam2}

        Dim oKHD As GalvoNix.KHData = Nothing
        Try
            ' If GetKHD throws, the exception is kept in oEx. oKHD then stays Nothing and every
            ' later step is skipped.
            oKHD = GetKHD()
        Catch ex As Exception
            oEx = ex
        End Try
        If oKHD IsNot Nothing Then
            Try
                ' A nonzero KHErrorCode means the connection cannot be used. The message joins the
                ' code with whichever of KHError and AzureError are present, and the connection is
                ' disposed before returning.
                If oKHD.KHErrorCode <> 0 Then
                    Dim sMsg As String = "Error establishing Evlavel connection: " & oKHD.KHErrorCode.ToString
                    Try
                        If Not String.IsNullOrEmpty(oKHD.KHError) Then
                            sMsg &= vbCrLf & oKHD.KHError
                        End If
                        If Not String.IsNullOrEmpty(oKHD.AzureError) Then
                            sMsg &= vbCrLf & oKHD.AzureError
                        End If
                    Catch
                        '*** Potentially nothing wrong with the database or the evlavel.dat file setup 
                        '*** If this happens then something is amiss like the Azure instance 
                    End Try
                    Try
                        oKHD.Dispose()
                    Catch
                    End Try
                    oKHD = Nothing
                    oEx = New Exception(sMsg)
                    Exit Sub
                End If

                Try
                    ' An Azure error on its own also aborts, even when KHErrorCode is zero. The
                    ' outer Try ignores any failure while reading AzureError.
                    If Not String.IsNullOrEmpty(oKHD.AzureError) Then
                        Dim sMsg As String = "Error establishing Azure connection: " & oKHD.AzureError
                        Try
                            oKHD.Dispose()
                        Catch
                        End Try
                        oKHD = Nothing
                        oEx = New Exception(sMsg)
                        Exit Sub
                    End If
                Catch
                End Try

                Dim oDS As DataSet = Nothing
                Try
                    Try

                        ' If no row comes back, the blob name, disk path and type all stay empty.
                        ' That empty type then sends the code into the extension-detection step
                        ' below.
                        oDS = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", oParams, False)
                        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                            With oDS.Tables(0).Rows(0)
                                sTargetFileOnDisk = .Item("FilePath").ToString.Trim
                                ' For example, MatterUniqueID "M1", TrackReference 42 and FilePath
                                ' "C:\Docs\a.docx" give "M1\42.docx" when the row is current. The
                                ' same row gives "M1\42_V3.docx" when it is not current and
                                ' RetrievedVersion is 3.
                                sTargetBlob = .Item("MatterUniqueID").ToString.Trim & "\" & .Item("TrackReference").ToString.Trim
                                sMimeType = .Item("Type").ToString.Trim.ToLower   ' Hold onto the type to determine if we are passed a file or a folder 
                                Dim bIsCurrent As Boolean = True
                                ' A DBNull IsCurrent is treated as current.
                                If Not IsDBNull(.Item("IsCurrent")) Then
                                    bIsCurrent = CBool(.Item("IsCurrent"))
                                End If
                                If bIsCurrent Then
                                    sTargetBlob &= System.IO.Path.GetExtension(sTargetFileOnDisk)
                                Else
                                    sTargetBlob &= "_V" & .Item("RetrievedVersion").ToString.Trim & System.IO.Path.GetExtension(sTargetFileOnDisk)
                                    bIsNewVersion = True
                                End If
                            End With
                        End If

                    Catch ex As Exception
                        bSuccess = False
                        oEx = ex
                        Exit Sub
                    End Try
                Finally
                    ' The Finally block also runs after the Exit Sub in the Catch above, so the
                    ' dataset is disposed on both paths.
                    If oDS IsNot Nothing Then
                        Try
                            oDS.Dispose()
                        Catch
                        End Try
                        oDS = Nothing
                    End If
                End Try

                Try
                    ' If the setting row is missing, Rows(0) throws. That is caught and reported
                    ' as a failure. Only a value equal to "True" turns cloud storage on.
                    oDS = oKHD.FillDataSetFromStatementWithoutTransaction("select [SET].[KeyValue] FROM [dbo].[Settings] [SET] WHERE [SET].[KeyName] = 'UseAzureBlobStorage'")
                    If oDS.Tables(0).Rows(0).Item("KeyValue") = "True" Then
                        bCloudEnabled = True
                    End If
                Catch ex As Exception
                    bSuccess = False
                    oEx = ex
                    Exit Sub
                Finally
                    If oDS IsNot Nothing Then
                        Try
                            oDS.Dispose()
                        Catch
                        End Try
                        oDS = Nothing
                    End If
                End Try


            Catch ex As Exception
            Finally
                ' The connection is disposed here. The later DAT update opens a new one of its
                ' own.
                If oKHD IsNot Nothing Then
                    Try
                        oKHD.Dispose()
                    Catch

                    End Try
                End If
            End Try
            oKHD = Nothing

            ' If the database says cloud but Globals does not, the settings are reloaded once, and
            ' the call fails if they still disagree. If the database says no cloud but Globals
            ' says yes, the call fails without a reload.
            If bCloudEnabled Then
                If Globals.UseAzureBlobStorage = False Then
                    Globals.ResetSettings()
                    If Globals.UseAzureBlobStorage = False Then
                        bSuccess = False
                        oEx = New Exception("Database Connection lost. Please try again.")
                        Exit Sub
                    End If
                End If
            Else
                If Globals.UseAzureBlobStorage = True Then
                    bSuccess = False
                    oEx = New Exception("Database Connection lost. Please try again.")
                    Exit Sub
                End If
            End If

            Dim bNewlyCalculatedMimeType As Boolean = False
            ' This block runs only when the stored type is empty, which includes the case where no
            ' attachment row was found.
            If String.IsNullOrEmpty(sMimeType) AndAlso sMimeType <> "fol" Then
                Try
                    ' The extension is worked out from the file's content, and the result starts
                    ' with a dot. For example, ".pdf" renames "x" to "x.pdf", appends ".pdf" to
                    ' the blob name and the disk path, and keeps "pdf" as the type. Any failure
                    ' leaves the type empty, so neither branch below does anything.
                    Dim sForcedMimeType As String = NetworkSecurity.GetExtensionForMimeType(NetworkSecurity.GetMimeFromFile(sSource))
                    If Not String.IsNullOrEmpty(sForcedMimeType) Then
                        sMimeType = sForcedMimeType
                        sTargetBlob &= sMimeType
                        ' The source file is renamed on disk. sSource is passed ByVal, so the
                        ' caller still holds the old name.
                        File.Move(sSource, sSource & sMimeType)
                        sSource &= sMimeType
                        sMimeType = sMimeType.Substring(1)
                        sTargetFileOnDisk &= sForcedMimeType
                        bNewlyCalculatedMimeType = True
                    End If
                Catch
                    '*** Do Nothing 
                End Try
            End If

            ' The Azure branch runs only for a file with a known type while cloud storage is
            ' enabled.
            If Not String.IsNullOrEmpty(sMimeType) AndAlso sMimeType <> "fol" AndAlso bCloudEnabled Then
                If String.IsNullOrEmpty(sTargetBlob) Then
                    ' bSuccess is not assigned on this exit.
                    oEx = New Exception("No Azure Destination specified")
                    Exit Sub
                Else
                    Dim oRes As AzureResult
                    ' Older versions go to the versions container with no metadata. Current files
                    ' go to the main container with metadata from GetAllFileMetadata(track
                    ' reference, 0).
                    If bIsNewVersion Then
                        oRes = AzureFunctions.UploadDocumentToAzure(sSource, sTargetBlob, Globals.AzureBlobStorageClientVersionsFolder)
                    Else
                        Dim oMD As AzureMetaData = NetworkSecurity.GetAllFileMetadata(nTargetTrackReference, 0)
                        oRes = AzureFunctions.UploadDocumentToAzure(sSource, sTargetBlob, Globals.AzureBlobStorageClientFolder, oMD)
                    End If
                    If oRes.ErrorCode = AzureResult.AzureResultCode.Success Then
                        bSuccess = True
                        If bIsNewVersion Then
                            ' A version row is cleared under its own version number. A current
                            ' file is cleared under version 0.
                            ClearSuccessfulDiaryAttachment(nTargetTrackReference, nTargetVersion)
                        Else
                            ClearSuccessfulDiaryAttachment(nTargetTrackReference, 0)
                        End If

                        Dim sStatement As String = String.Empty

                        '*** If we generated a forced extension and the DAT record is updated then 
                        If bNewlyCalculatedMimeType Then
                            ' Placeholders %01 to %03 are replaced in turn. The two text values
                            ' have their single quotes doubled, and the track reference is
                            ' inserted as a plain integer.
                            sStatement = "UPDATE [DAT] SET [DAT].[FILEPATH] = '%01', [DAT].[TYPE] = '%02' FROM [dbo].[DiaryAttachments] [DAT] WHERE [DAT].[TrackReference] = %03"
                            sStatement = sStatement.Replace("%01", (sTargetFileOnDisk.Replace("'", "''")))
                            sStatement = sStatement.Replace("%02", (sMimeType.Replace("'", "''")))
                            sStatement = sStatement.Replace("%03", nTargetTrackReference.ToString)
                            ' The earlier connection was already disposed, so a fresh one is taken
                            ' for the update. A failed update is reported back as a failure.
                            oKHD = Nothing
                            ' If this update fails, bSuccess turns back to False even though the
                            ' upload itself worked.
                            Try
                                oKHD = GetKHD()
                                oKHD.ExecuteStatement(sStatement, True)
                            Catch ex As Exception
                                bSuccess = False
                                oEx = ex
                            Finally
                                If oKHD IsNot Nothing Then
                                    Try
                                        oKHD.Dispose()
                                    Catch

                                    End Try
                                End If
                            End Try
                        End If
                    Else
                        ' The message carries the Azure result code, plus the inner exception's
                        ' message when there is one.
                        Dim sError As String = "Upload to Azure failed: " & oRes.ErrorCode.ToString
                        If oRes.Ex IsNot Nothing Then
                            sError &= vbCrLf & oRes.Ex.Message
                        End If
                        oEx = New Exception(sError)
                        bSuccess = False
                        Exit Sub
                    End If
                End If
            Else

                ' Cloud storage is off, so the file is copied on disk. When cloud storage is on
                ' but the type is empty or a folder, nothing here runs.
                If bCloudEnabled = False AndAlso Not String.IsNullOrEmpty(sMimeType) Then
                    If sMimeType <> "fol" Then
                        If Not NetworkSecurity.FileExists(sSource) Then
                            bSuccess = False
                            oEx = New Exception("(Non Azure) Source File " & sSource & " not found")
                            Exit Sub
                        End If
                        ' The paths are compared without regard to case. When they are the same
                        ' file, no copy is made and the call still counts as a success.
                        If (sSource.ToLower) <> (sTargetFileOnDisk.ToLower) Then
                            Dim sPath As String = Path.GetDirectoryName(sTargetFileOnDisk)
                            Try
                                If Not NetworkSecurity.DirectoryExists(sPath) Then
                                    NetworkSecurity.DirectoryCreate(sPath)
                                End If
                            Catch ex As Exception
                                bSuccess = False
                                oEx = New Exception("(Non Azure) Target Folder " & sTargetFileOnDisk & " could not be created" & vbCrLf & vbCrLf & ex.Message)
                                Exit Sub
                            End Try
                            Try
                                ' An existing target has its attributes reset before it is
                                ' deleted, so read-only files can be removed too. Errors are
                                ' ignored, which leaves the copy below to report the problem.
                                If NetworkSecurity.FileExists(sTargetFileOnDisk) Then
                                    NetworkSecurity.FileSetAttributes(sTargetFileOnDisk, IO.FileAttributes.Normal)
                                    NetworkSecurity.DeleteFileHard(sTargetFileOnDisk)
                                End If
                            Catch
                            End Try

                            Try
                                NetworkSecurity.FileCopy(sSource, sTargetFileOnDisk)
                            Catch ex As Exception
                                bSuccess = False
                                oEx = New Exception("(Non Azure) Source file " & sSource & " could not be copied to Target Path " & sTargetFileOnDisk & vbCrLf & vbCrLf & ex.Message)
                                Exit Sub
                            End Try
                        End If
                        bSuccess = True
                    Else
                        ' For a folder entry, the only check is that sSource exists as a
                        ' directory. Nothing is copied.
                        If Directory.Exists(sSource) = False Then
                            bSuccess = False
                            oEx = New Exception("(Non Azure) target directory " & sSource & " does not exist")
                            Exit Sub
                        Else
                            bSuccess = True
                        End If
                    End If

                    ' Else do nothing
                End If

                ' This acts on whatever bSuccess holds at this point. That includes the caller's
                ' original value when the branch above did nothing.
                If bSuccess Then
                    ' Unlike the Azure branch, this always passes nTargetVersion, even for a
                    ' current file.
                    ClearSuccessfulDiaryAttachment(nTargetTrackReference, nTargetVersion)
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Brings the stored attachment to sTarget. It tries an Azure download first, then re-uploads
    ''' the disk copy and downloads again, and finally falls back to a plain disk copy. Every
    ''' failure ends silently.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal nSourceTrackReference As Integer, ByVal nSourceVersion As Integer, ByVal sTarget As String)


        Dim bIsOldVersion As Boolean = False
        Dim bCloudEnabled As Boolean = False


        ' A zero track reference means there is no attachment to fetch.
        If nSourceTrackReference = 0 Then Exit Sub
        '*** A Copy of a Word Document attachment Is passed To here from a Variety Of places (i.e. Linked files, Forms merges) with the target name already determined 
        '*** in the case of the linked file the target name will come back as a new name with a version suffix, and the target is also returned so the linked file record 
        '*** link in the Diary can be updated 

        Dim sSourceBlob As String = String.Empty
        Dim sSourceFileOnDisk As String = String.Empty
        Dim sMimeType As String = String.Empty

        Dim oParams As OleDbParameter()
        Dim oParam1 = New OleDbParameter("TrackReference", OleDbType.Integer)
        oParam1.Value = nSourceTrackReference
        Dim oParam2 = New OleDbParameter("Version", OleDbType.Integer)
        oParam2.Value = nSourceVersion
        oParams = {oParam1, oParam2}

        Dim oKHD As KHData = Nothing
        Try
            ' If the connection cannot be made, the error is swallowed. oKHD stays Nothing and the
            ' sub does nothing.
            oKHD = GetKHD()
        Catch
        End Try
        If oKHD IsNot Nothing Then
            Try
                Dim oDS As DataSet = Nothing

                Try

                    oDS = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", oParams, False)
                    If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                        With oDS.Tables(0).Rows(0)
                            sSourceFileOnDisk = .Item("FilePath").ToString.Trim()
                            sSourceBlob = .Item("MatterUniqueID").ToString.Trim() + "\" + .Item("TrackReference").ToString.Trim()
                            sMimeType = .Item("Type").ToString.Trim.ToLower
                            Dim sBlobExtension As String = String.Empty
                            Try
                                ' Path.GetExtension throws on paths with invalid characters under
                                ' .NET Framework. In that case the extension is taken from the
                                ' last dot in the stored path.
                                sBlobExtension = System.IO.Path.GetExtension(sSourceFileOnDisk)
                            Catch ex As Exception
                                ' If the stored path has no dot, the blob name gets no extension.
                                ' Otherwise everything from the last dot onward is used, for
                                ' example ".docx".
                                If sSourceFileOnDisk.LastIndexOf(".") < 0 Then
                                    sBlobExtension = String.Empty
                                Else
                                    sBlobExtension = sSourceFileOnDisk.Substring(sSourceFileOnDisk.LastIndexOf("."))
                                End If
                            End Try
                            Dim bIsCurrent As Boolean = True
                            If Not IsDBNull(.Item("IsCurrent")) Then
                                bIsCurrent = CBool(.Item("IsCurrent"))
                            End If
                            If bIsCurrent Then
                                sSourceBlob += sBlobExtension
                            Else
                                sSourceBlob = sSourceBlob + "_V" + .Item("RetrievedVersion").ToString.Trim() + System.IO.Path.GetExtension(sSourceFileOnDisk)
                                bIsOldVersion = True
                            End If
                        End With
                    End If

                Catch
                    ' Any failure in the lookup ends the sub silently.
                    Exit Sub
                Finally
                    If oDS IsNot Nothing Then
                        Try
                            oDS.Dispose()
                        Catch

                        End Try
                    End If
                    oDS = Nothing
                End Try

                Try
                    oDS = oKHD.FillDataSetFromStatementWithoutTransaction("select [SET].[KeyValue] FROM [dbo].[Settings] [SET] WHERE [SET].[KeyName] = 'UseAzureBlobStorage'")
                    If oDS.Tables(0).Rows(0).Item("KeyValue") = "True" Then
                        bCloudEnabled = True
                    End If
                Catch ex As Exception
                    ' If the setting cannot be read, the sub ends silently.
                    Exit Sub
                Finally
                    If oDS IsNot Nothing Then
                        Try
                            oDS.Dispose()
                        Catch
                        End Try
                        oDS = Nothing
                    End If
                End Try



            Catch
            Finally
                If oKHD IsNot Nothing Then
                    Try
                        oKHD.Dispose()
                    Catch

                    End Try
                End If
                ' From here on, only the values read from the row and the setting are used.
                oKHD = Nothing
            End Try

            ' A mismatch with Globals only triggers a reload here. Nothing fails, and the case
            ' where the database says no cloud is not checked.
            If bCloudEnabled = True Then
                If Globals.UseAzureBlobStorage = False Then
                    Globals.ResetSettings()
                End If
            End If

            ' First a direct download is tried, which only writes the target if the blob is newer.
            ' On success the sub ends; on failure the code falls through to the disk steps.
            If Not String.IsNullOrEmpty(sMimeType) AndAlso sMimeType <> "fol" Then
                If bCloudEnabled Then
                    If String.IsNullOrEmpty(sSourceBlob) Then
                        Exit Sub
                    Else
                        Dim oRes As AzureResult
                        If bIsOldVersion Then
                            ' The target is split into a folder and a file name for the download
                            ' call.
                            oRes = AzureFunctions.DownloadDocumentFromAzureIfNewer(sSourceBlob, Globals.AzureBlobStorageClientVersionsFolder, System.IO.Path.GetDirectoryName(sTarget), System.IO.Path.GetFileName(sTarget))
                        Else
                            oRes = AzureFunctions.DownloadDocumentFromAzureIfNewer(sSourceBlob, Globals.AzureBlobStorageClientFolder, System.IO.Path.GetDirectoryName(sTarget), System.IO.Path.GetFileName(sTarget))
                        End If
                        If oRes.ErrorCode = AzureResult.AzureResultCode.Success Then
                            Exit Sub
                        End If
                    End If
                End If
            End If

            If Not String.IsNullOrEmpty(sMimeType) Then
                If sMimeType <> "fol" Then
                    ' A non-folder entry whose disk file is missing stops here, because the
                    ' download above has already failed.
                    If Not NetworkSecurity.FileExists(sSourceFileOnDisk) Then
                        Exit Sub
                    End If
                Else
                    ' A folder entry becomes a small HTML placeholder file at the target. It is
                    ' written only once, with its folder created if needed, and any error is
                    ' ignored.
                    If System.IO.File.Exists(sTarget) = True Then
                        Exit Sub
                    Else
                        Dim sTest As String = "<html><body>(folder)</body></html>"
                        Try
                            If Directory.Exists(Path.GetDirectoryName(sTarget)) = False Then
                                Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
                            End If
                            System.IO.File.WriteAllText(sTarget, sTest)
                        Catch
                        End Try
                        Exit Sub
                    End If
                End If
            End If

            ' Cloud storage is on but the first download failed, so the disk copy is uploaded to
            ' the blob and the download is tried again. Errors from either step fall through to
            ' the local copy below.
            If bCloudEnabled Then
                Try
                    Dim oRes As AzureResult
                    If bIsOldVersion Then
                        oRes = AzureFunctions.UploadDocumentToAzure(sSourceFileOnDisk, sSourceBlob, Globals.AzureBlobStorageClientVersionsFolder)
                    Else
                        Dim oMD As AzureMetaData = NetworkSecurity.GetAllFileMetadata(nSourceTrackReference, 0)
                        oRes = AzureFunctions.UploadDocumentToAzure(sSourceFileOnDisk, sSourceBlob, Globals.AzureBlobStorageClientFolder, oMD)
                    End If
                    If Not String.IsNullOrEmpty(sMimeType) Then
                        If sMimeType <> "fol" Then
                            If String.IsNullOrEmpty(sSourceBlob) Then
                                Exit Sub
                            Else
                                If bIsOldVersion Then
                                    oRes = AzureFunctions.DownloadDocumentFromAzureIfNewer(sSourceBlob, Globals.AzureBlobStorageClientVersionsFolder, System.IO.Path.GetDirectoryName(sTarget), System.IO.Path.GetFileName(sTarget))
                                Else
                                    oRes = AzureFunctions.DownloadDocumentFromAzureIfNewer(sSourceBlob, Globals.AzureBlobStorageClientFolder, System.IO.Path.GetDirectoryName(sTarget), System.IO.Path.GetFileName(sTarget))
                                End If
                                If oRes.ErrorCode = AzureResult.AzureResultCode.Success Then
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If

                Catch
                End Try
            End If

            ' The local fallback skips the copy if the target is at least as new as the source. If
            ' an older target cannot be deleted, the sub stops.
            If System.IO.File.Exists(sTarget) Then

                If System.IO.File.GetLastWriteTime(sTarget) >= FileGetLastWriteTime(sSourceFileOnDisk) Then
                    Exit Sub
                Else
                    Try
                        NetworkSecurity.DeleteFileHard(sTarget)
                    Catch
                        Exit Sub
                    End Try
                End If
            End If

            Try
                If Directory.Exists(Path.GetDirectoryName(sTarget)) = False Then
                    Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
                End If
                ' The target folder is created first. Any copy failure is ignored.
                NetworkSecurity.FileCopy(sSourceFileOnDisk, sTarget, False)
            Catch
            End Try

            Try
                ' The source's access and write times are copied onto the target. Because the
                ' write times match, the check above will skip this copy on the next call until
                ' the source changes.
                NetworkSecurity.FileSetLastAccessTime(sTarget, NetworkSecurity.FileGetLastAccessTime(sSourceFileOnDisk))
            Catch
            End Try
            Try
                NetworkSecurity.FileSetLastWriteTime(sTarget, NetworkSecurity.FileGetLastWriteTime(sSourceFileOnDisk))
            Catch
            End Try

        End If

    End Sub

End Class
