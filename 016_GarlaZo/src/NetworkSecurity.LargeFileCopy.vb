' Copies files between locations under separate impersonations and brings a tracked document into
' a folder, either from blob storage or from its file path. LargeFileCopy starts an impersonation
' for the source and another for the target before checking its arguments, so every exit path
' disposes both before it throws or returns. FileCopyToFolder2 looks up the document's record
' through a stored procedure and builds both the local target path and the blob name from it. It
' then downloads from Azure or copies the file locally, skipping the copy when the target is
' already at least as new. FileCopyToFolder calls it and discards the returned path.
Imports System.IO
Imports GalvoNix

Partial Public Class NetworkSecurity

#Region "Functions"


    ''' <summary>
    ''' Copies sSource to sTarget in chunks of 20,000,000 bytes, each side under its own
    ''' impersonation. A true AsCDUser flag uses the client documents account; false uses the server
    ''' impersonation. Bad arguments and failures while checking or deleting the target are thrown,
    ''' and logged first when bLogError is set. Open, read and write failures during the copy
    ''' remove the partial target and are thrown once both impersonations end.
    ''' </summary>
    Friend Shared Sub LargeFileCopy(ByVal sSource As String, ByVal bSourceAsCDUser As Boolean, ByVal sTarget As String, ByVal bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean, ByVal bLogError As Boolean)
        ' exCaught holds the single exception the method rethrows; it is thrown only after both
        ' impersonation objects are disposed, so the caller never sees an error while an
        ' impersonation is still active.
        Dim exCaught As Exception = Nothing

        ' Buffer reused for each chunk read in the copy loop below.
        Dim baRead(-1) As Byte

        ' Each path gets its own ImpersonationClass, so MustImpersonate is judged separately for
        ' the source and the target.
        Dim isSource As New ImpersonationClass(sSource)
        Dim isTarget As New ImpersonationClass(sTarget)
        ' A path that needs its own user impersonation can't also be reached as the client
        ' documents account, so that combination is refused here, before any impersonation has
        ' started and before there is anything to dispose.
        If bSourceAsCDUser Then
            If isSource.MustImpersonate = True Then
                'found user impersonation - can't update security - too complicated 
                Throw New System.Exception("Source path cannot be accessed as the client documents user")
            End If
        End If
        If bTargetAsCDUser Then
            If isTarget.MustImpersonate = True Then
                'found user impersonation - can't update security - too complicated 
                Throw New System.Exception("Target path cannot be accessed as the client documents user")
            End If
        End If

        ' From here on the impersonations are active, so even the empty-path branches below must
        ' dispose them. For the client documents account, the path-based object is swapped for one
        ' built from an empty string and started with the stored credentials; otherwise the
        ' path-based object starts its own impersonation.
        If bSourceAsCDUser Then
            'do clientdocuments security impersonation 
            'End the previous impersonation (application's base impersonation) 
            isSource = New ImpersonationClass(String.Empty)
            isSource.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
        Else
            'do full server security impersonation 
            isSource.StartImpersonation()
        End If
        ' The target follows the same choice as the source, independently of it, so the source may
        ' run under one account and the target under the other.
        If bTargetAsCDUser Then
            'do clientdocuments security impersonation 
            'End the previous impersonation (application's base impersonation) 
            isTarget = New ImpersonationClass(String.Empty)
            isTarget.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
        Else
            'do full server security impersonation 
            isTarget.StartImpersonation()
        End If


        ' An empty source is an argument error: it is built, logged if asked, and thrown only
        ' after cleanup. The Try around LogError keeps a logging failure from replacing the
        ' original exception.
        If String.IsNullOrEmpty(sSource) Then
            Try
                Dim e As New System.Exception("No Source specified")
                exCaught = e
                If bLogError = True Then
                    LogError(e, String.Empty)
                End If
            Catch
            End Try

            ' Each Dispose is wrapped separately so a failure ending one impersonation still lets
            ' the other end and the recorded exception be thrown.
            If isSource IsNot Nothing Then
                Try
                    isSource.Dispose()
                Catch
                End Try
                isSource = Nothing
            End If
            If isTarget IsNot Nothing Then
                Try
                    isTarget.Dispose()
                Catch
                End Try
                isTarget = Nothing
            End If

            If exCaught IsNot Nothing Then
                Throw exCaught
            End If
        ElseIf String.IsNullOrEmpty(sTarget) Then
            ' Same build, log, dispose and throw sequence as for an empty source.
            Try
                Dim e As New System.Exception("No Target specified")
                exCaught = e
                If bLogError = True Then
                    LogError(e, String.Empty)
                End If
            Catch
            End Try

            If isSource IsNot Nothing Then
                Try
                    isSource.Dispose()
                Catch
                End Try
                isSource = Nothing
            End If
            If isTarget IsNot Nothing Then
                Try
                    isTarget.Dispose()
                Catch
                End Try
                isTarget = Nothing
            End If

            If exCaught IsNot Nothing Then
                Throw exCaught
            End If
        Else
            'good source and target specified 
            'if overwrite false then 
            'check if target present 
            Dim bExists As Boolean = False
            ' With overwrite off, an existing target makes the whole copy a no-op. A failure of
            ' the existence check itself is logged if asked and rethrown once both impersonations
            ' are disposed.
            If bOverwrite = False Then
                Try
                    bExists = File.Exists(sTarget)
                Catch ex As Exception
                    Try
                        exCaught = ex
                        If bLogError = True Then
                            LogError(ex, String.Empty)
                        End If
                    Catch
                    End Try

                    If isSource IsNot Nothing Then
                        Try
                            isSource.Dispose()
                        Catch
                        End Try
                        isSource = Nothing
                    End If
                    If isTarget IsNot Nothing Then
                        Try
                            isTarget.Dispose()
                        Catch
                        End Try
                        isTarget = Nothing
                    End If

                    If exCaught IsNot Nothing Then
                        Throw exCaught
                    End If
                    Exit Sub
                End Try
            End If
            ' The target exists and overwrite is off: control drops to the final cleanup with
            ' exCaught still Nothing, so the method returns normally.
            If bExists = True Then
                'target present and overwrite not allowed - nothing to copy
            Else
                ' With overwrite on, an existing target is deleted first. The later File.Open with
                ' OpenOrCreate does not truncate, so without this a shorter source would leave old
                ' bytes past its end.
                If bOverwrite = True Then
                    'ok to overwrite target if present 
                    'delete target if exists 
                    Try
                        If File.Exists(sTarget) Then DeleteFileHard(sTarget)
                    Catch ex As Exception
                        Try
                            exCaught = ex
                            If bLogError = True Then
                                LogError(ex, String.Empty)
                            End If
                        Catch
                        End Try

                        If isSource IsNot Nothing Then
                            Try
                                isSource.Dispose()
                            Catch
                            End Try
                            isSource = Nothing
                        End If
                        If isTarget IsNot Nothing Then
                            Try
                                isTarget.Dispose()
                            Catch
                            End Try
                            isTarget = Nothing
                        End If

                        If exCaught IsNot Nothing Then
                            Throw exCaught
                        End If
                        Exit Sub
                    End Try
                End If


                'open files as streams 
                Try

                    Dim fsSource As FileStream = Nothing
                    Dim brSource As BinaryReader = Nothing
                    Dim finSourceR As FileInfo = Nothing
                    Dim nSourceLengthR As Long = 0
                    ' A FileInfo construction failure is ignored and leaves the length at zero.
                    Try
                        finSourceR = New FileInfo(sSource)
                    Catch
                    End Try
                    ' Length is read outside the inner Try, so a missing source throws here and
                    ' goes to the outer Catch, which logs it with the "trying to read source file"
                    ' note.
                    If finSourceR IsNot Nothing Then
                        nSourceLengthR = finSourceR.Length
                    End If

                    ' A zero length skips both streams, so no target file is created. With
                    ' overwrite on, any earlier target has already been deleted at this point.
                    If nSourceLengthR = 0 Then
                        'no length - fo nothing 
                        baRead = New Byte() {}
                    Else
                        'length present - do stream etc 
                        Try
                            ' Open failures on either side are recorded rather than thrown. This
                            ' lets the code below still close whatever did open and remove the
                            ' target before the exception is rethrown.
                            fsSource = New FileStream(sSource, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Catch exSource As Exception
                            exCaught = exSource
                        End Try

                        ' bTargetFinished becomes true only once the target opens. A source that
                        ' can't be read, or a failed read or write, sets it back to false, and a
                        ' false value after the loop deletes the target.
                        Dim bTargetFinished As Boolean = False
                        Dim fsTarget As FileStream = Nothing
                        Try
                            fsTarget = File.Open(sTarget, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
                            bTargetFinished = True
                        Catch exTarget As Exception
                            exCaught = exTarget
                        End Try


                        Try
                            ' When the source stream failed to open, this constructor throws on
                            ' the Nothing stream and brSource stays Nothing. The first check
                            ' inside the loop turns that into a deleted target.
                            brSource = New BinaryReader(fsSource)
                        Catch
                        End Try

                        If bTargetFinished = True Then

                            'loop program 
                            While nSourceLengthR > 0

                                If fsSource Is Nothing OrElse brSource Is Nothing Then
                                    'source not readable - stop and drop the partial target 
                                    bTargetFinished = False
                                    Exit While
                                End If

                                If fsSource IsNot Nothing Then
                                    If brSource IsNot Nothing Then

                                        'if 20000000 left then do loop 

                                        Try
                                            If nSourceLengthR > 20000000 Then
                                                'get all bytes 
                                                baRead = brSource.ReadBytes(20000000)
                                                nSourceLengthR = nSourceLengthR - 20000000
                                            Else
                                                ' Here at most 20,000,000 bytes remain, so the Long
                                                ' count fits the Integer that ReadBytes takes.
                                                baRead = brSource.ReadBytes(nSourceLengthR)
                                                nSourceLengthR = 0
                                            End If
                                        Catch exRead As Exception
                                            ' A read failure stops the loop at once, clears the
                                            ' buffer and marks the partial target for deletion.
                                            exCaught = exRead
                                            baRead = {}
                                            bTargetFinished = False
                                            Exit While
                                        End Try

                                        If fsTarget IsNot Nothing Then
                                            Try
                                                ' Only the bytes ReadBytes actually returned are
                                                ' written. A write failure records the exception and
                                                ' marks the target for deletion, but the loop keeps
                                                ' going until the remaining count reaches zero.
                                                fsTarget.Write(baRead, 0, baRead.Length)

                                            Catch ex As Exception
                                                exCaught = ex
                                                bTargetFinished = False
                                            End Try
                                        End If
                                    End If
                                End If
                            End While
                        End If


                        Try
                            ' The target is closed before the delete below, since it was opened
                            ' without delete sharing and an open handle would block removal.
                            If fsTarget IsNot Nothing Then fsTarget.Close()
                        Catch
                        End Try
                        Try
                            If fsTarget IsNot Nothing Then fsTarget.Dispose()
                        Catch
                        End Try
                        fsTarget = Nothing

                        ' Delete failures here are swallowed, so the exception rethrown later is
                        ' still the one from opening, reading or writing.
                        If bTargetFinished = False Then
                            'try to delete target file 
                            Try
                                If File.Exists(sTarget) Then DeleteFileHard(sTarget)
                            Catch
                            End Try
                        End If

                        'finished read loop

                    End If

                    ' The source reader and stream are released after the target is handled, and
                    ' this also runs on the zero-length path.
                    If brSource IsNot Nothing Then
                        Try
                            brSource.Close()
                        Catch
                        End Try
                        Try
                            brSource.Dispose()
                        Catch
                        End Try
                        brSource = Nothing
                    End If


                    If fsSource IsNot Nothing Then
                        Try
                            fsSource.Close()
                        Catch
                        End Try
                        Try
                            fsSource.Dispose()
                        Catch
                        End Try
                        fsSource = Nothing
                    End If


                    finSourceR = Nothing

                Catch ex As Exception
                    Try
                        exCaught = ex
                        If bLogError = True Then
                            LogError(ex, "trying to read source file")
                        End If
                    Catch
                    End Try

                    If isSource IsNot Nothing Then
                        Try
                            isSource.Dispose()
                        Catch
                        End Try
                        isSource = Nothing
                    End If
                    If isTarget IsNot Nothing Then
                        Try
                            isTarget.Dispose()
                        Catch
                        End Try
                        isTarget = Nothing
                    End If

                    If exCaught IsNot Nothing Then
                        Throw exCaught
                    End If
                End Try
            End If

            ' Normal finish: both impersonations end, then any exception recorded during the copy
            ' is raised.
            If isSource IsNot Nothing Then
                Try
                    isSource.Dispose()
                Catch
                End Try
                isSource = Nothing
            End If
            If isTarget IsNot Nothing Then
                Try
                    isTarget.Dispose()
                Catch
                End Try
                isTarget = Nothing
            End If

            If exCaught IsNot Nothing Then
                Throw exCaught
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the local path of the document copy, or an empty string when the document can't be
    ''' found, fetched or copied.
    ''' </summary>
    Public Shared Function FileCopyToFolder2(ByVal nSourceTrackReference As Integer, ByVal nSourceVersion As Integer, ByVal sTargetFolder As String) As String

        Dim bIsVersion As Boolean = False

        ' An Integer compared with Nothing is compared with 0, so a track reference of 0 returns
        ' an empty string at once.
        If nSourceTrackReference = Nothing Then Return String.Empty
        Dim sDATTrackReference As String = String.Empty
        Dim sFilePath As String = String.Empty
        Dim sSourceType As String = String.Empty
        Dim sTargetFilePath As String = String.Empty

        'do same process as modWorkFunctions.GetDATViaTrackReference 

        Dim paFD(1) As System.Data.OleDb.OleDbParameter
        ' OleDb binds parameters by position, so TrackReference must stay ahead of Version to
        ' match the procedure.
        paFD(0) = New System.Data.OleDb.OleDbParameter("TrackReference", Data.OleDb.OleDbType.Integer)
        paFD(0).Value = nSourceTrackReference
        paFD(1) = New System.Data.OleDb.OleDbParameter("Version", Data.OleDb.OleDbType.Integer)
        paFD(1).Value = nSourceVersion

        Dim kData As KHData = Nothing
        ' A failure to get the data object ends the lookup with an empty result.
        Try
            kData = GetKHD()
        Catch
        End Try
        If kData Is Nothing Then
            Return String.Empty
        End If

        Dim rsDATData As DataSet = Nothing
        Try
            ' Lookup failures are swallowed. With no row, sSourceType stays empty and both paths
            ' stay empty, so processing skips the type checks and falls through to the copy logic.
            rsDATData = kData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", paFD, False)
        Catch
        End Try

        If rsDATData IsNot Nothing Then
            If rsDATData.Tables IsNot Nothing AndAlso rsDATData.Tables.Count > 0 AndAlso rsDATData.Tables(0).Rows IsNot Nothing AndAlso rsDATData.Tables(0).Rows.Count > 0 Then

                Dim drFD As DataRow = rsDATData.Tables(0).Rows(0)

                sFilePath = drFD("FilePath").ToString.Trim

                ' The target keeps the source's file name inside sTargetFolder; for example,
                ' FilePath "D:\docs\a.docx" with folder "C:\tmp" gives "C:\tmp\a.docx".
                sTargetFilePath = Path.Combine(sTargetFolder, System.IO.Path.GetFileName(sFilePath))

                ' The blob name is MatterUniqueID\TrackReference; for example, "M1\42".
                sDATTrackReference = drFD("MatterUniqueID").ToString.Trim + "\" + drFD("TrackReference").ToString.Trim

                sSourceType = drFD("Type").ToString.Trim.ToLower

                'check for version 
                Dim bIsCurrent As Boolean = True
                ' A null IsCurrent counts as current.
                If Not IsDBNull(drFD("IsCurrent")) Then
                    bIsCurrent = CBool(drFD("IsCurrent"))
                End If
                ' A current document gets the source extension, for example "M1\42.docx". A
                ' retrieved version 3 gives "M1\42_V3.docx" and is later looked up in the versions
                ' folder.
                If bIsCurrent = True Then

                    sDATTrackReference += IO.Path.GetExtension(sFilePath)

                Else
                    'is version 
                    sDATTrackReference += "_V" + drFD("RetrievedVersion").ToString.Trim + IO.Path.GetExtension(sFilePath)

                    bIsVersion = True

                End If

                drFD = Nothing
            End If
            Try
                rsDATData.Dispose()
            Catch
            End Try
            rsDATData = Nothing
        End If
        ' kData can't be Nothing here, because the method already returned when GetKHD gave
        ' nothing.
        Try
            kData.Dispose()
        Catch
        End Try
        kData = Nothing


        If String.IsNullOrEmpty(sSourceType) = False Then
            If sSourceType <> "fol" Then
                ' With Azure enabled, a typed non-folder item comes only from blob storage,
                ' downloaded when the blob is newer. Success returns the target path, and any
                ' other result code returns an empty string.
                If Globals.UseAzureBlobStorage = True Then

                    If String.IsNullOrEmpty(sDATTrackReference) Then
                        Return String.Empty
                    End If

                    Dim aR As KHAzureFunctions.AzureResult
                    If bIsVersion = True Then
                        aR = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzureIfNewer(sDATTrackReference, Globals.AzureBlobStorageClientVersionsFolder, Path.GetDirectoryName(sTargetFilePath), Path.GetFileName(sTargetFilePath))
                    Else
                        aR = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzureIfNewer(sDATTrackReference, Globals.AzureBlobStorageClientFolder, Path.GetDirectoryName(sTargetFilePath), Path.GetFileName(sTargetFilePath))
                    End If
                    If aR.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then

                        Return sTargetFilePath
                    Else
                        Return String.Empty
                    End If

                Else
                    ' Without Azure, a missing source file returns an empty string; otherwise the
                    ' local copy below runs.
                    If FileExists(sFilePath) = False Then Return String.Empty
                End If
            Else
                'folder 
                If File.Exists(sTargetFilePath) Then
                    ' For a folder record, an existing target file is returned as is.
                    Return sTargetFilePath
                End If

                ' A placeholder page stands in for the folder, but the call still returns an empty
                ' string after writing it.
                Dim sText As String = "<html><body>(folder)</body></html>"
                File.WriteAllText(sTargetFilePath, sText)

                Return String.Empty

            End If
        End If


        ' With Azure on, control reaches this point only when the lookup gave no Type, since every
        ' typed case above has already returned. Upload, download and any exception are all
        ' swallowed by the Catch, and control then falls through to the local copy.
        If Globals.UseAzureBlobStorage = True Then

            Try

                Dim aR As KHAzureFunctions.AzureResult
                If bIsVersion = True Then
                    aR = KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(sFilePath, sDATTrackReference, Globals.AzureBlobStorageClientVersionsFolder)
                Else
                    ' Metadata is attached only to uploads of current documents, not to versions.
                    Dim amd As KHAzureFunctions.AzureMetaData = GetAllFileMetadata(nSourceTrackReference, 0)

                    aR = KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(sFilePath, sDATTrackReference, Globals.AzureBlobStorageClientFolder, amd)
                End If


                'no need to check result as if file did not exist (first time) will return error 

                If String.IsNullOrEmpty(sSourceType) = False Then
                    If sSourceType <> "fol" Then

                        If String.IsNullOrEmpty(sDATTrackReference) Then
                            Return String.Empty
                        End If

                        If bIsVersion = True Then
                            aR = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzureIfNewer(sDATTrackReference, Globals.AzureBlobStorageClientVersionsFolder, Path.GetDirectoryName(sTargetFilePath), Path.GetFileName(sTargetFilePath))
                        Else
                            aR = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzureIfNewer(sDATTrackReference, Globals.AzureBlobStorageClientFolder, Path.GetDirectoryName(sTargetFilePath), Path.GetFileName(sTargetFilePath))
                        End If
                        If aR.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                            'if already exists then it will not do the download 
                            'return that it exists 

                            Return sTargetFilePath
                        End If
                    End If
                End If

            Catch
            End Try

        End If


        ' A target whose last write time is at least the source's counts as current and is
        ' returned without copying.
        If File.Exists(sTargetFilePath) Then
            'add a check to see if the file is the same 

            If File.GetLastWriteTime(sTargetFilePath) >= FileGetLastWriteTime(sFilePath) Then
                'OK 
                Return sTargetFilePath
            Else
                'Bad version number 
                Try
                    ' A stale target is deleted before copying; if it can't be deleted, the call
                    ' returns an empty string rather than copying over it.
                    DeleteFileHard(sTargetFilePath)
                Catch
                    Return String.Empty
                End Try
            End If
        End If

        Try
            ' Any copy failure gives an empty result.
            FileCopy(sFilePath, sTargetFilePath, False)
        Catch
            Return String.Empty
        End Try
        Try
            ' Carrying the source's times over makes the later write-time check at the top of this
            ' block treat this copy as up to date, so a repeat call returns it without copying
            ' again.
            FileSetLastAccessTime(sTargetFilePath, FileGetLastAccessTime(sFilePath))
        Catch
        End Try
        Try
            FileSetLastWriteTime(sTargetFilePath, FileGetLastWriteTime(sFilePath))
        Catch
        End Try
        ' The result is set through the function name, so the target path is returned when the
        ' function ends.
        FileCopyToFolder2 = sTargetFilePath


    End Function

    ''' <summary>
    ''' Same work as FileCopyToFolder2, for callers that don't need the resulting path.
    ''' </summary>
    Public Shared Sub FileCopyToFolder(ByVal nSourceTrackReference As Integer, ByVal nSourceVersion As Integer, ByVal sTargetFolder As String)
        FileCopyToFolder2(nSourceTrackReference, nSourceVersion, sTargetFolder)
    End Sub

#End Region

End Class
