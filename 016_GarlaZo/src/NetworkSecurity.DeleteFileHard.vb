Imports System.IO
Imports System.Data.OleDb
Imports GalvoNix

Partial Public Class NetworkSecurity

#Region "Public Shared Methods"
    ''' <summary>
    ''' Deletes one document. With a nonzero track reference and Azure enabled, it looks the
    ''' document up and deletes its blob or blobs, then returns. Otherwise it deletes the file at
    ''' sPath under impersonation. Network errors are rethrown, and logged only when bLogError is
    ''' set.
    ''' </summary>
    Public Overloads Shared Sub DeleteFileHard(nOriginalMatterID As Integer, nTrackReference As Integer, nVersion As Integer, sPath As String, bLogError As Boolean)
        Dim bWasAzure As Boolean = False
        Dim sAzureFile As String = String.Empty
        Dim sOriginalAzureFile As String = String.Empty
        Dim sFileExtension As String = String.Empty

        If nTrackReference <> 0 AndAlso Globals.UseAzureBlobStorage Then

            REM our file has a TR, so it might be on Azure
            REM if so: 
            REM (1) find its details using the usual stored procedure (which will decrypt the path for us even from encrypted DB)
            REM (2) calculate the Azure filepath (including adding the file extension)
            REM (3) delete from Azure, and then exit sub (as we don't need to do anything further)

            Dim oParams(1) As OleDbParameter
            ' OLE DB binds parameters by position, not name, so TrackReference must stay ahead of
            ' Version.
            oParams(0) = New OleDbParameter("TrackReference", OleDbType.Integer) : oParams(0).Value = nTrackReference
            oParams(1) = New OleDbParameter("Version", OleDbType.Integer) : oParams(1).Value = nVersion

            Dim oKHD As KHData = Nothing

            Try
                oKHD = GetKHD()
            Catch
            End Try

            ' If no data connection can be had, the method returns silently and deletes nothing,
            ' not even the network file.
            If oKHD Is Nothing Then
                Exit Sub
            End If

            Dim oDR As DataRow
            Dim oDS As DataSet = Nothing
            Try
                ' A failed lookup leaves oDS as Nothing, which ends in the network-share path with
                ' the type still empty.
                oDS = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", oParams, False)
            Catch
            End Try

            If Not oDS Is Nothing Then
                If Not oDS.Tables Is Nothing AndAlso oDS.Tables.Count > 0 Then
                    If Not oDS.Tables(0).Rows Is Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then

                        oDR = oDS.Tables(0).Rows(0)
                        sOriginalAzureFile = oDR("FilePath").ToString().Trim()
                        If nOriginalMatterID = 0 Then
                            ' The blob key is matter\trackreference, and a nonzero
                            ' nOriginalMatterID replaces the matter from the row. E.g. matter
                            ' 1234, TR 567 and a FilePath ending .docx give "1234\567.docx". A
                            ' non-current version 3 gives "1234\567_V3.docx".
                            sAzureFile = oDR("MatterUniqueID").ToString().Trim() + "\" + oDR("TrackReference").ToString().Trim()
                        Else
                            sAzureFile = nOriginalMatterID.ToString().Trim() + "\" + oDR("TrackReference").ToString().Trim()
                        End If
                        sFileExtension = oDR("Type").ToString().Trim().ToLower()

                        Dim bIsCurrent As Boolean = True
                        ' A null IsCurrent counts as current.
                        If Not IsDBNull(oDR("IsCurrent")) Then
                            bIsCurrent = oDR("IsCurrent")
                        End If

                        ' Only the current document, asked for as version 0, also clears its older
                        ' versions, page mirrors and PDF companion. Every other request deletes
                        ' just the one blob.
                        If bIsCurrent And nVersion = 0 Then

                            REM need to remove the brief mirrors aspects too

                            sAzureFile += Path.GetExtension(sOriginalAzureFile)

                            REM need to delete previous revisions generating previous copies in this mirror set
                            REM useful to tidy but also vital to ensure that the file activities data represents the reality of the first several generations of the matter log

                            Dim nVersionToTry As Integer = oDR("RetrievedVersion")
                            ' This visits versions RetrievedVersion-1 down to 1. Each nested call
                            ' passes a nonzero version, so it takes the non-current branch and
                            ' never recurses further. An error from an older version is swallowed
                            ' so the rest still get deleted.
                            While (nVersionToTry > 1)
                                nVersionToTry -= 1
                                REM calls recursively itself until we reach version 1
                                REM single page firm files get deleted in the same call too
                                Try
                                    DeleteFileHard(nOriginalMatterID, nTrackReference, nVersionToTry, sPath, bLogError)
                                Catch
                                End Try
                            End While


                            Dim sFullBriefMirrorPath As String
                            If nOriginalMatterID = 0 Then
                                sFullBriefMirrorPath = oDR("MatterUniqueID").ToString().Trim() + "\"
                            Else
                                sFullBriefMirrorPath = nOriginalMatterID.ToString().Trim() + "\"
                            End If

                            ' Mirror blobs sit under matter\trackreference\, e.g.
                            ' "1234\567\Page_0001.png" and "1234\567\Document.pdf".
                            sFullBriefMirrorPath += (nTrackReference.ToString().Trim() + "\")

                            Dim nPageNumber As Integer = 1
                            ' The page name is zero-padded to four digits by taking the last four
                            ' of 10000 plus the page number, e.g. page 1 gives 10001, then "0001",
                            ' so "Page_0001.png". The padding holds only for pages 1 to 9999.
                            Dim sBriefMirrorPath As String = sFullBriefMirrorPath + "Page_" + (10000 + nPageNumber).ToString().Substring(1) + ".png"

                            ' Pages are probed in order and the loop stops at the first page that
                            ' does not exist, so any page after a gap in the numbering is left in
                            ' the mirror container.
                            While KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(sBriefMirrorPath, Globals.AzureBlobStorageBriefMirrors).ErrorCode() = 0
                                REM blob DOES exist; we are allowed to delete it

                                Dim nAttempts As Integer = 10
                                Dim oAzureResult As KHAzureFunctions.AzureResult = Nothing
                                REM "returns ERROR_SUCCESS (0) if blob was successfully deleted or NOERROR (1) if the blob was not found"
                                oAzureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(sBriefMirrorPath, Globals.AzureBlobStorageBriefMirrors)
                                ' This retries up to 10 more times, 200 ms apart, so one page can
                                ' add about two seconds. A delete that still fails is neither
                                ' logged nor thrown, and the page number still advances, so the
                                ' outer loop cannot spin on one page.
                                While nAttempts > 0 And oAzureResult.ErrorCode() <> 0
                                    Threading.Thread.Sleep(200) : nAttempts -= 1
                                    oAzureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(sBriefMirrorPath, Globals.AzureBlobStorageBriefMirrors)
                                End While

                                REM if all attempts to write to Azure failed, then we have a problem writing to Azure
                                If nAttempts < 10 Then
                                    If oAzureResult.ErrorCode() = 0 Then
                                        REM all good
                                    Else
                                        REM all attempts failed; failures of clouds shd be minimal but they do occur
                                    End If
                                End If
                                nPageNumber += 1 : sBriefMirrorPath = sFullBriefMirrorPath + "Page_" + (10000 + nPageNumber).ToString().Substring(1) + ".png"
                            End While

                            REM may also have a pdf companion document:

                            sBriefMirrorPath = sFullBriefMirrorPath + "Document.pdf"
                            ' The PDF companion gets the same retry rule as the pages: it is
                            ' checked once and its delete is retried up to 10 times.
                            If KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(sBriefMirrorPath, Globals.AzureBlobStorageBriefMirrors).ErrorCode() = 0 Then
                                REM blob DOES exist; we are allowed to delete it

                                Dim nAttempts As Integer = 10
                                Dim oAzureResult As KHAzureFunctions.AzureResult = Nothing
                                REM "returns ERROR_SUCCESS (0) if blob was successfully deleted or NOERROR (1) if the blob was not found"
                                oAzureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(sBriefMirrorPath, Globals.AzureBlobStorageBriefMirrors)
                                While nAttempts > 0 And oAzureResult.ErrorCode() <> 0
                                    Threading.Thread.Sleep(200) : nAttempts -= 1
                                    oAzureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(sBriefMirrorPath, Globals.AzureBlobStorageBriefMirrors)
                                End While

                                REM if all attempts to write to Azure failed, then we have a problem writing to Azure
                                If nAttempts < 10 Then
                                    If oAzureResult.ErrorCode() = 0 Then
                                        REM all good
                                    Else
                                        REM all attempts failed; failures of clouds shd be minimal but they do occur
                                    End If
                                End If
                            End If

                        Else

                            If bIsCurrent Then
                                sAzureFile += Path.GetExtension(sOriginalAzureFile)
                            Else
                                ' Only a non-current version sets bWasAzure, which sends the
                                ' delete to the versions container instead of the client
                                ' container.
                                sAzureFile = sAzureFile + "_V" + oDR("RetrievedVersion").ToString().Trim() + Path.GetExtension(sOriginalAzureFile)
                                bWasAzure = True
                            End If

                        End If

                    End If
                    ' The row reference is dropped before the dataset is disposed.
                    oDR = Nothing
                End If
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
            End If
            Try
                ' The connection is released before any Azure call, so the retries below never
                ' hold it open, and the nested calls for older versions open their own.
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing

            ' A row typed as a folder ("fol") falls through to the network-share deletion of sPath
            ' below. So does a row with no type, or a failed or empty lookup.
            If Not (String.IsNullOrEmpty(sFileExtension) OrElse sFileExtension = "fol") Then

                If String.IsNullOrEmpty(sAzureFile) Then
                    Exit Sub
                End If

                REM from the file type, e.g., PDF, MSG, etc.,
                REM find the extension, e.g., .pdf, .msg, etc.
                REM and add this extension to both the start version, BV1.pdf, and BV2.pdf, etc.,
                REM and the brief mirror filespec

                REM then and only then will the full Azure file path including filextension be available
                REM not sure whether we're sure to know the extension from the file type used by the DMS, but best guess is given from the above extract from existing SP

                Dim oAzureResult As KHAzureFunctions.AzureResult

                If bWasAzure Then

                    REM simply a version file so no need to delete from the brief file zip files

                    REM notify Azure: delete the full file (including delete from previous versions too)
                    oAzureResult = KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(sAzureFile, Globals.AzureBlobStorageClientVersionsFolder)

                    ' A version blob that is missing ends the call without error, and sPath on the
                    ' network is never touched.
                    If (oAzureResult.ErrorCode() <> 0) Then Exit Sub
                    REM blob DOES exist; we are allowed to delete it

                    Dim nAttempts As Integer = 10
                    REM "returns ERROR_SUCCESS (0) if blob was successfully deleted or NOERROR (1) if the blob was not found"
                    oAzureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(sAzureFile, Globals.AzureBlobStorageClientVersionsFolder)
                    While nAttempts > 0 And oAzureResult.ErrorCode() <> 0
                        Threading.Thread.Sleep(200) : nAttempts -= 1
                        oAzureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(sAzureFile, Globals.AzureBlobStorageClientVersionsFolder)
                    End While

                    REM if all attempts to write to Azure failed, then we have a problem writing to Azure

                    If nAttempts < 10 Then
                        If oAzureResult.ErrorCode() = 0 Then
                        Else

                            REM all attempts failed; failures of clouds shd be minimal but they do occur
                        End If
                    End If

                Else

                    REM notify Azure: delete the full file (including delete from previous versions too)
                    Dim nAttempts As Integer = 10
                    oAzureResult = KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(sAzureFile, Globals.AzureBlobStorageClientFolder, True)

                    ' A missing current blob ends the call without error and without deleting
                    ' sPath.
                    If (oAzureResult.ErrorCode() <> 0) Then Exit Sub
                    REM blob DOES exist; we are allowed to delete it

                    REM "returns ERROR_SUCCESS (0) if blob was successfully deleted or NOERROR (1) if the blob was not found"
                    oAzureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(sAzureFile, Globals.AzureBlobStorageClientFolder)
                    While nAttempts > 0 And oAzureResult.ErrorCode() <> 0
                        Threading.Thread.Sleep(200) : nAttempts -= 1
                        oAzureResult = KHAzureFunctions.AzureFunctions.DeleteAzureDocument(sAzureFile, Globals.AzureBlobStorageClientFolder)
                    End While

                    REM if all attempts to write to Azure failed, then we have a problem writing to Azure

                    If nAttempts < 10 Then
                        If oAzureResult.ErrorCode() = 0 Then
                            REM all good
                        Else

                            REM all attempts failed; failures of clouds shd be minimal but they do occur
                        End If
                    End If

                    REM we have finished with clean up on Azure, but no need to clean up in the local brief file mirrors as don't create them, so exit sub

                End If

                ' A document found in Azure never reaches the network-share code. sPath is ignored
                ' for it.
                Exit Sub

            End If
        End If

        Dim oEx As Exception = Nothing

        REM on CL network

        Dim impClass As ImpersonationClass = New ImpersonationClass(sPath)
        ' Impersonation starts before the path is checked, and every exit path below disposes
        ' impClass before throwing. A new early exit must do the same, or the thread keeps the
        ' impersonated identity.
        impClass.StartImpersonation()
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oNoPathEx As Exception = New Exception("No path specified")
                oEx = oNoPathEx
                If bLogError Then LogError(oNoPathEx, String.Empty)
            Catch
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
        Else
            Dim oInfo As System.IO.FileInfo
            Try
                oInfo = New System.IO.FileInfo(sPath)
            Catch ex As Exception
                Try
                    oEx = ex
                    ' If logging with the path text fails, logging is tried once more with no
                    ' text. The original exception is the one thrown.
                    If bLogError Then LogError(ex, "FileExists, New FileInfo: " & sPath)
                Catch
                    Try
                        If bLogError Then LogError(ex, String.Empty)
                    Catch
                    End Try
                End Try
                If Not impClass Is Nothing Then
                    Try
                        impClass.Dispose()
                    Catch
                    End Try
                    impClass = Nothing
                End If
                If Not oEx Is Nothing Then Throw oEx
                Exit Sub
            End Try
            Try
                oInfo.Refresh()
            Catch ex As Exception
                Try
                    oEx = ex
                    If bLogError Then LogError(ex, "FileExists, oInfo.Refresh: " & sPath)
                Catch
                    Try
                        If bLogError Then LogError(ex, String.Empty)
                    Catch
                    End Try
                End Try
                If Not impClass Is Nothing Then
                    Try
                        impClass.Dispose()
                    Catch
                    End Try
                    impClass = Nothing
                End If
                If Not oEx Is Nothing Then Throw oEx
                Exit Sub
            End Try
            Dim bExists As Boolean = False
            Try
                bExists = oInfo.Exists
            Catch ex As Exception
                Try
                    oEx = ex
                    If bLogError Then LogError(ex, "FileExists: oInfo.Exists - " & sPath)
                Catch
                    Try
                        If bLogError Then LogError(ex, String.Empty)
                    Catch
                    End Try
                End Try
                If Not impClass Is Nothing Then
                    Try
                        impClass.Dispose()
                    Catch
                    End Try
                    impClass = Nothing
                End If
                If Not oEx Is Nothing Then Throw oEx
                Exit Sub
            End Try
            oInfo = Nothing
            If bExists Then
                Try
                    ' Clearing attributes first lets File.Delete remove a read-only file, which it
                    ' would otherwise refuse. A failure here is ignored and left to surface from
                    ' the delete.
                    System.IO.File.SetAttributes(sPath, FileAttributes.Normal)
                Catch
                End Try
                Try

                    ' A file that is in use is skipped silently, with no exception, yet its mirror
                    ' folder below is still removed.
                    If Not FileIsInUse(sPath) Then System.IO.File.Delete(sPath)

                    REM ensure that any brief file mirror in the WIP area is deleted

                    Try
                        ' The WIP mirror is a folder named after the file plus "_mirrorpath". It
                        ' is deleted with its contents.
                        If Directory.Exists(sPath + "_mirrorpath") Then
                            DirectoryDelete(sPath + "_mirrorpath", True)
                        End If
                    Catch
                        REM just ignore as doesn't matter so much to our processes
                    End Try

                Catch ex As Exception
                    ' Only a failure of the in-use check or the delete reaches the caller, and it
                    ' is thrown after impersonation has ended.
                    oEx = ex
                End Try
            End If
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
        End If

    End Sub
    ''' <summary>
    ''' Deletes sPath under the client-documents service account. If ImpersonationClass reports that
    ''' the path itself needs impersonation, nothing is deleted and an exception is raised. Unlike
    ''' DeleteFileHard, this always logs, skips the in-use check and leaves any mirror folder.
    ''' </summary>
    Private Shared Sub DeleteFileHardForCDUser(sPath As String)
        Dim oEx As Exception = Nothing
        Dim impClass As ImpersonationClass = Nothing

        impClass = New ImpersonationClass(sPath)
        If impClass.MustImpersonate Then
            Try
                impClass.Dispose()
            Catch
            End Try
            Throw New Exception("Path cannot be accessed as the client documents user")
        Else
            Try
                impClass.Dispose()
            Catch
            End Try
            ' Built with an empty path so that the explicit credentials below decide the identity.
            impClass = New ImpersonationClass(String.Empty)
            impClass.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
            If String.IsNullOrEmpty(sPath) Then
                Try
                    oEx = New Exception("No path specified")
                    LogError(oEx, String.Empty)
                Catch
                End Try
                If Not impClass Is Nothing Then
                    Try
                        impClass.Dispose()
                    Catch
                    End Try
                    impClass = Nothing
                End If
                If Not oEx Is Nothing Then Throw oEx
            Else
                Dim oInfo As System.IO.FileInfo
                Try
                    oInfo = New System.IO.FileInfo(sPath)
                Catch ex As Exception
                    Try
                        oEx = ex
                        LogError(ex, "FileExists, New FileInfo: " & sPath)
                    Catch
                        Try
                            LogError(ex, String.Empty)
                        Catch
                        End Try
                    End Try
                    If Not impClass Is Nothing Then
                        Try
                            impClass.Dispose()
                        Catch
                        End Try
                        impClass = Nothing
                    End If
                    If Not oEx Is Nothing Then Throw oEx
                    Exit Sub
                End Try
                Try
                    oInfo.Refresh()
                Catch ex As Exception
                    Try
                        oEx = ex
                        LogError(ex, "FileExists, oInfo.Refresh: " & sPath)
                    Catch
                        Try
                            LogError(ex, String.Empty)
                        Catch
                        End Try
                    End Try
                    If Not impClass Is Nothing Then
                        Try
                            impClass.Dispose()
                        Catch
                        End Try
                        impClass = Nothing
                    End If
                    If Not oEx Is Nothing Then Throw oEx
                    Exit Sub
                End Try
                Dim bExists As Boolean = False
                Try
                    bExists = oInfo.Exists
                Catch ex As Exception
                    Try
                        oEx = ex
                        LogError(ex, "FileExists: oInfo.Exists - " & sPath)
                    Catch
                        Try
                            LogError(ex, String.Empty)
                        Catch
                        End Try
                    End Try
                    If Not impClass Is Nothing Then
                        Try
                            impClass.Dispose()
                        Catch
                        End Try
                        impClass = Nothing
                    End If
                    If Not oEx Is Nothing Then Throw oEx
                    Exit Sub
                End Try
                oInfo = Nothing
                If bExists Then
                    Try
                        File.SetAttributes(sPath, FileAttributes.Normal)
                    Catch
                    End Try
                    Try
                        File.Delete(sPath)
                    Catch ex As Exception
                        oEx = ex
                    End Try
                End If
                If Not impClass Is Nothing Then
                    Try
                        impClass.Dispose()
                    Catch
                    End Try
                    impClass = Nothing
                End If
                If Not oEx Is Nothing Then Throw oEx
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads the whole file under impersonation. An empty path is logged and thrown. A read error
    ''' is thrown unlogged, after impersonation has ended.
    ''' </summary>
    Public Shared Function FileReadAllBytes(sPath As String) As Byte()
        Dim oEx As Exception = Nothing
        Dim impClass As ImpersonationClass = New ImpersonationClass(sPath)
        impClass.StartImpersonation()
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oNoPathEx As Exception = New Exception("No path specified")
                Try
                    LogError(oNoPathEx, String.Empty)
                Catch
                End Try
                oEx = oNoPathEx
            Catch
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
            Return Nothing
        Else
            Dim result As Byte() = Nothing
            Try
                result = System.IO.File.ReadAllBytes(sPath)
            Catch ex As Exception
                oEx = ex
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
            Return result
        End If
    End Function
    Public Shared Function FileReadAllText(sPath As String) As String
        Dim oEx As Exception = Nothing
        Dim impClass As ImpersonationClass = New ImpersonationClass(sPath)
        impClass.StartImpersonation()
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oNoPathEx As Exception = New Exception("No path specified")
                Try
                    LogError(oNoPathEx, String.Empty)
                Catch
                End Try
                oEx = oNoPathEx
            Catch
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
            Return Nothing
        Else
            Dim result As String = Nothing
            Try
                ' Without an encoding, ReadAllText detects a byte order mark and otherwise reads
                ' as UTF-8.
                result = System.IO.File.ReadAllText(sPath)
            Catch ex As Exception
                oEx = ex
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
            Return result
        End If
    End Function
    Public Shared Function FileReadAllText(sPath As String, oEncoding As System.Text.Encoding) As String
        Dim oEx As Exception = Nothing
        Dim impClass As ImpersonationClass = New ImpersonationClass(sPath)
        impClass.StartImpersonation()
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oNoPathEx As Exception = New Exception("No path specified")
                Try
                    LogError(oNoPathEx, String.Empty)
                Catch
                End Try
                oEx = oNoPathEx
            Catch
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
            Return Nothing
        Else
            Dim result As String = Nothing
            Try
                ' The given encoding is used unless the file starts with a byte order mark, which
                ' takes precedence.
                result = System.IO.File.ReadAllText(sPath, oEncoding)
            Catch ex As Exception
                oEx = ex
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
            Return result
        End If
    End Function
    ''' <summary>
    ''' An empty path is logged and thrown. Write errors are thrown unlogged, after impersonation
    ''' has ended.
    ''' </summary>
    Public Shared Sub FileWriteAllText(sPath As String, sText As String)
        Dim oEx As Exception = Nothing
        Dim impClass As ImpersonationClass = New ImpersonationClass(sPath)
        impClass.StartImpersonation()
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oNoPathEx As Exception = New Exception("No path specified")
                Try
                    LogError(oNoPathEx, String.Empty)
                Catch
                End Try
                oEx = oNoPathEx
            Catch
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
        Else
            Try
                ' WriteAllText creates or overwrites the whole file, as UTF-8 without a byte order
                ' mark. The folder must already exist.
                System.IO.File.WriteAllText(sPath, sText)
            Catch ex As Exception
                oEx = ex
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
        End If
    End Sub
    Public Shared Sub FileWriteAllText(sPath As String, sText As String, oEncoding As System.Text.Encoding)
        Dim oEx As Exception = Nothing
        Dim impClass As ImpersonationClass = New ImpersonationClass(sPath)
        impClass.StartImpersonation()
        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oNoPathEx As Exception = New Exception("No path specified")
                Try
                    LogError(oNoPathEx, String.Empty)
                Catch
                End Try
                oEx = oNoPathEx
            Catch
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
        Else
            Try
                ' Any byte order mark written is the one the given encoding supplies.
                System.IO.File.WriteAllText(sPath, sText, oEncoding)
            Catch ex As Exception
                oEx = ex
            End Try
            If Not impClass Is Nothing Then
                Try
                    impClass.Dispose()
                Catch
                End Try
                impClass = Nothing
            End If
            If Not oEx Is Nothing Then Throw oEx
        End If
    End Sub
#End Region

    REM end of NetworkSecurity
End Class
