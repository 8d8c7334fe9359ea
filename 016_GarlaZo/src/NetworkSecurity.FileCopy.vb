' Copies a single file from a source path to a target path, reading the source and writing the
' target under separate impersonation contexts: either the client documents account or one built
' from each path. Files up to 100,000,000 bytes are read whole into memory while only the source
' impersonation is active. That impersonation is then released, the target impersonation starts,
' and the bytes are written with up to three attempts and checked afterwards. Larger files skip
' the buffered path and go to LargeFileCopy once both impersonation objects are disposed, and
' every exit disposes both before rethrowing the error held in errX.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading
Imports GalvoNix.Data
Imports GalvoNix.Infrastructure

Partial Public Class NetworkSecurity

    ''' <summary>
    ''' bOverwrite decides between failing on an existing target and deleting it first, while
    ''' bLogError only controls whether caught errors reach LogError; they are still thrown either
    ''' way.
    ''' </summary>
    Friend Shared Sub FileCopy(ByVal sSource As String, bSourceAsCDUser As Boolean, ByVal sTarget As String, bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean, bLogError As Boolean)
        ' Copy a file with impersonaton support
        ' the Source can be read as CDUser - i.e. some client file that has not yet been vetted -ClientDocumentsSecurityUser
        ' Source is local Target and can be copied as App user i.e. a library document etc.

        ' The source impersonation for client documents is supplied by ClientDocumentsSecurityUser
        ' The target can similarly be written as CDUser if it impersonates at that point
        ' This routine will buffer the file copy using a binary reader and a file stream
        ' The source file is read with sharing enabling the reading of source already open for input

        ' added bLogError to allow some errors to be ignored - specifically where errors are being used 
        ' to avoid duplicate file names

        Dim bMustLargeCopy As Boolean = False
        ' Holds the error to be rethrown once both impersonation objects are disposed, so each
        ' failure path can clean up before the exception leaves the method.
        Dim errX As System.Exception = Nothing
        ' Starts as an empty array so that the later length checks treat "nothing read" the same
        ' as a zero-length result.
        Dim bFile() As Byte = New Byte() {}
        ' Both impersonation objects are built from their paths up front so MustImpersonate can be
        ' checked before any file access is attempted.
        Dim impSource As New ImpersonationClass(sSource)
        Dim impTarget As New ImpersonationClass(sTarget)
        If bSourceAsCDUser = True Then
            ' A path that needs its own impersonation cannot also be read as the client documents
            ' user, so the copy stops before anything is opened.
            If impSource.MustImpersonate = True Then
                Throw New System.Exception("Source path cannot be accessed as the client documents user")
            Else
                ' An instance built on an empty path carries no path-specific identity and is used
                ' purely to impersonate with the client documents credentials.
                impSource = New ImpersonationClass("")
                impSource.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
            End If
        Else
            ' Otherwise impersonation is started from the instance built for the source path, with
            ' no explicit credentials.
            impSource.StartImpersonation()
        End If


        ' The empty-source check runs after impersonation has started, so both objects must be
        ' disposed before the error is thrown.
        If String.IsNullOrEmpty(sSource) = True Then
            Try
                Dim errSource As New System.Exception("No Source specified")
                errX = errSource
                If bLogError = True Then LogError(errSource, String.Empty)
            Catch
            End Try
            If impSource Is Nothing = False Then
                Try
                    impSource.Dispose()
                Catch
                End Try
                impSource = Nothing
            End If
            If impTarget Is Nothing = False Then
                Try
                    impTarget.Dispose()
                Catch
                End Try
                impTarget = Nothing
            End If
            If errX Is Nothing = False Then
                Throw errX
            End If
            Exit Sub
        End If

        ' try and read the file as a binary file and see how big it is 
        ' only buffer files up to 100 mb
        Dim fiThis As FileInfo = Nothing
        Dim iLength As Long = 0
        Dim iTargetLength As Integer = 0
        Try
            If sSource.IndexOf("file://", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                sSource = New Uri(sSource).LocalPath
            End If
            ' If the path is invalid, the failure is swallowed and fiThis stays Nothing, leaving
            ' iLength at zero.
            fiThis = New FileInfo(sSource)
        Catch
        End Try
        If fiThis Is Nothing = False Then
            iLength = fiThis.Length
        End If
        ' The limit is 100,000,000 bytes: a 150,000,000 byte file goes to LargeFileCopy, while one
        ' of exactly 100,000,000 bytes is still buffered.
        If iLength > 100000000 Then
            ' do a large copy
            bMustLargeCopy = True
        End If
        If bMustLargeCopy = False Then
            Dim rdSource As System.IO.FileStream = Nothing
            Dim brReader As System.IO.BinaryReader = Nothing
            Dim bRead As Boolean = False
            Try
                ' Read the file into a byte array
                ' INC0045829
                If iLength = 0 Then
                    ' A zero or unknown length reads nothing here, so the File.ReadAllBytes
                    ' fallback further down gets a chance to read the file.
                    bFile = New Byte() {}
                Else
                    Try
                        ' FileShare.ReadWrite lets the source be opened even when another process
                        ' already has it open for reading or writing.
                        rdSource = New System.IO.FileStream(sSource, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                    Catch
                    End Try
                    If rdSource Is Nothing = False Then
                        Try
                            brReader = New BinaryReader(rdSource)
                        Catch
                        End Try
                        If brReader Is Nothing = False Then
                            Try
                                ' CInt cannot overflow here because this branch only runs for
                                ' lengths of at most 100,000,000.
                                bFile = brReader.ReadBytes(CInt(iLength))
                            Catch
                                bFile = New Byte() {}
                            End Try
                        End If
                    End If
                End If

                ' The reader and the stream are closed and disposed separately, each in its own
                ' Try, so a failure in one does not stop the other from being released.
                If brReader Is Nothing = False Then
                    Try
                        brReader.Close()
                    Catch
                    End Try
                    Try
                        brReader.Dispose()
                    Catch
                    End Try
                End If
                brReader = Nothing
                If rdSource Is Nothing = False Then
                    Try
                        rdSource.Close()
                    Catch
                    End Try
                    Try
                        rdSource.Dispose()
                    Catch
                    End Try
                End If
                rdSource = Nothing
            Catch exSource As System.Exception
                ' Only failures outside the inner Try blocks land here; the error is logged if
                ' requested, both impersonations are disposed and the error is rethrown.
                Try
                    errX = exSource
                    If bLogError = True Then LogError(exSource, "trying to read source file")
                Catch
                End Try
                If impSource Is Nothing = False Then
                    Try
                        impSource.Dispose()
                    Catch
                    End Try
                    impSource = Nothing
                End If
                If impTarget Is Nothing = False Then
                    Try
                        impTarget.Dispose()
                    Catch
                    End Try
                    impTarget = Nothing
                End If
                If errX Is Nothing = False Then
                    Throw errX
                End If
            End Try

            ' Any path that left bFile empty, such as a failed open, a failed reader or a zero
            ' length, gets a second attempt with File.ReadAllBytes under the same source
            ' impersonation.
            If bFile.Length = 0 Then
                Try
                    bFile = File.ReadAllBytes(sSource)
                Catch exRead As System.Exception
                    bFile = New Byte() {}
                    If impSource Is Nothing = False Then
                        Try
                            impSource.Dispose()
                        Catch
                        End Try
                        impSource = Nothing
                    End If
                    If impTarget Is Nothing = False Then
                        Try
                            impTarget.Dispose()
                        Catch
                        End Try
                        impTarget = Nothing
                    End If
                    ' A read failure here is always rethrown and never logged, whatever bLogError
                    ' says.
                    Throw exRead
                End Try
            End If

            ' Source impersonation is ended before target impersonation begins, so only one
            ' identity is active at a time.
            If impSource Is Nothing = False Then
                Try
                    impSource.Dispose()
                Catch
                End Try
                impSource = Nothing
            End If

            ' The target follows the same rule as the source: a path that needs its own
            ' impersonation cannot be written as the client documents user.
            If bTargetAsCDUser = True Then
                If impTarget.MustImpersonate = True Then
                    Throw New System.Exception("Target path cannot be accessed as the client documents user")
                Else
                    impTarget = New ImpersonationClass("")
                    impTarget.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
                End If
            Else
                impTarget.StartImpersonation()
            End If

            ' The target is only validated after the source has been read, so an empty target
            ' still costs a full read of the source.
            If String.IsNullOrEmpty(sTarget) = True Then
                Try
                    Dim errTarget As New System.Exception("No Target specified")
                    errX = errTarget
                    If bLogError = True Then LogError(errTarget, String.Empty)
                Catch
                End Try
                If impSource Is Nothing = False Then
                    Try
                        impSource.Dispose()
                    Catch
                    End Try
                    impSource = Nothing
                End If
                If impTarget Is Nothing = False Then
                    Try
                        impTarget.Dispose()
                    Catch
                    End Try
                    impTarget = Nothing
                End If
                If errX Is Nothing = False Then
                    Throw errX
                End If
                Exit Sub
            End If

            ' Delete the target file if it exists
            Dim bTargetExists As Boolean = False
            Dim bCopied As Boolean = False
            ' A source that is still empty after both reads is treated as unreadable, so
            ' zero-length files cannot be copied through this path.
            If bFile.Length = 0 Then
                If impSource Is Nothing = False Then
                    Try
                        impSource.Dispose()
                    Catch
                    End Try
                    impSource = Nothing
                End If
                If impTarget Is Nothing = False Then
                    Try
                        impTarget.Dispose()
                    Catch
                    End Try
                    impTarget = Nothing
                End If
                Throw New Exception("Unable to read from Source file")
            End If

            Try
                ' A failure to check whether the target exists is logged if requested and rethrown
                ' after cleanup.
                bTargetExists = File.Exists(sTarget)
            Catch ex As System.Exception
                Try
                    errX = ex
                    If bLogError = True Then LogError(ex, String.Empty)
                Catch
                End Try

                If impSource Is Nothing = False Then
                    Try
                        impSource.Dispose()
                    Catch
                    End Try
                    impSource = Nothing
                End If
                If impTarget Is Nothing = False Then
                    Try
                        impTarget.Dispose()
                    Catch
                    End Try
                    impTarget = Nothing
                End If
                If errX Is Nothing = False Then
                    Throw errX
                End If
                Exit Sub
            End Try

            If bTargetExists = True Then
                ' An existing target with overwrite disabled is rejected without logging; with
                ' overwrite enabled it is removed through DeleteFileHard before writing.
                If bOverwrite = False Then
                    If impSource Is Nothing = False Then
                        Try
                            impSource.Dispose()
                        Catch
                        End Try
                        impSource = Nothing
                    End If
                    If impTarget Is Nothing = False Then
                        Try
                            impTarget.Dispose()
                        Catch
                        End Try
                        impTarget = Nothing
                    End If
                    Throw New System.Exception("Target File Already Exists")
                Else
                    If bOverwrite = True Then
                        Try
                            NetworkSecurity.DeleteFileHard(sTarget)
                        Catch ex2 As System.Exception
                            Try
                                errX = ex2
                                If bLogError = True Then LogError(ex2, String.Empty)
                            Catch

                            End Try
                            If impSource Is Nothing = False Then
                                Try
                                    impSource.Dispose()
                                Catch
                                End Try
                                impSource = Nothing
                            End If
                            If impTarget Is Nothing = False Then
                                Try
                                    impTarget.Dispose()
                                Catch
                                End Try
                                impTarget = Nothing
                            End If
                            If errX Is Nothing = False Then
                                Throw errX
                            End If
                            Exit Sub
                        End Try
                    End If
                End If
            End If


            Try

                ' if the directory for the target file does not exist create it and the parents
                Try
                    ' Missing parent folders are created, and a failure is swallowed so that
                    ' File.Open below reports the real problem.
                    Dim sTargetFolder As String = System.IO.Path.GetDirectoryName(sTarget)
                    If System.IO.Directory.Exists(sTargetFolder) = False Then
                        System.IO.Directory.CreateDirectory(sTargetFolder)
                    End If
                Catch

                End Try

                ' The open and write are tried up to three times, with a 50 ms pause after each
                ' failed attempt, giving at most about 150 ms of waiting.
                Dim iCount As Integer = 3
                While iCount > 0
                    Dim bWriteComplete As Boolean = False
                    ' Write the File to its new location
                    Dim wtTarget As System.IO.FileStream = Nothing
                    Try
                        ' OpenOrCreate does not truncate, so the earlier deletion or rejection of
                        ' an existing target is what keeps old bytes from remaining after the new
                        ' data.
                        wtTarget = File.Open(sTarget, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
                        ' Success is set as soon as the open succeeds and cleared only if Write
                        ' throws, so errors during Close or Dispose do not count as failures.
                        bWriteComplete = True
                    Catch
                    End Try
                    If wtTarget Is Nothing = False Then
                        Try
                            wtTarget.Write(bFile, 0, bFile.Length)
                        Catch exWrite As System.Exception
                            bWriteComplete = False
                        End Try
                        Try
                            wtTarget.Close()
                        Catch
                        End Try
                        Try
                            wtTarget.Dispose()
                        Catch
                        End Try
                        wtTarget = Nothing
                    End If
                    If bWriteComplete = True Then
                        bCopied = True
                        Try
                            ' The target length is recorded right after the write for the check
                            ' below; a failure here leaves it at zero, and the check then retries.
                            iTargetLength = FileLength(sTarget, False)
                        Catch
                        End Try
                        ' If all three attempts fail, the loop ends without an exception and
                        ' bCopied stays False, leaving the verification step below to report the
                        ' failure.
                        Exit While
                    End If
                    iCount -= 1
                    Thread.Sleep(50)
                End While
            Catch ex3 As System.Exception
                ' Only errors escaping the retry loop reach here; the log call with source and
                ' target paths is tried first, and if it fails, logging without a message is tried
                ' instead.
                errX = ex3
                Try
                    If bLogError = True Then LogError(ex3, "File Copy Error: - " & sSource & " to " & sTarget)
                Catch
                    Try
                        If bLogError = True Then LogError(ex3, String.Empty)
                    Catch

                    End Try
                End Try
                If impSource Is Nothing = False Then
                    Try
                        impSource.Dispose()
                    Catch
                    End Try
                    impSource = Nothing
                End If
                If impTarget Is Nothing = False Then
                    Try
                        impTarget.Dispose()
                    Catch
                    End Try
                    impTarget = Nothing
                End If
                If errX Is Nothing = False Then
                    Throw errX
                End If

                Exit Sub
            End Try

            ' check that the file is indeed copied and can be read from the target location
            Try
                If File.Exists(sTarget) = False Then
                    Throw New System.Exception("File was not copied successfully")
                End If
                ' test iLength of file as file emptieo after copy completes
                If iTargetLength = 0 Then
                    Try
                        ' The length is read again only when the earlier attempt gave zero or
                        ' failed, in case the first reading came too early.
                        iTargetLength = FileLength(sTarget, False)
                    Catch

                    End Try
                End If
                ' A missing, zero-length or partly written target counts as a failed copy. Such a
                ' file is deleted so no empty or partial document is left behind.
                If iTargetLength = 0 OrElse bCopied = False Then
                    Try
                        DeleteFileHard(sTarget)
                    Catch

                    End Try
                    Throw New System.Exception("File was not copied successfully")
                End If

            Catch ex4 As Exception
                ' A verification failure is stored rather than thrown directly, so the shared
                ' cleanup below disposes both impersonations before it is rethrown; it is not
                ' logged.
                errX = ex4
            End Try

            ' release the memory
            fiThis = Nothing
        End If

        ' This cleanup is shared by the buffered path and the large-file path; in the large-file
        ' path neither impersonation was started, but both are still disposed.
        If impSource Is Nothing = False Then
            Try
                impSource.Dispose()
            Catch
            End Try
            impSource = Nothing
        End If
        If impTarget Is Nothing = False Then
            Try
                impTarget.Dispose()
            Catch
            End Try
            impTarget = Nothing
        End If
        ' The stored error is thrown only after both impersonation objects are released.
        If errX Is Nothing = False Then
            Throw errX
        End If
        ' The large copy runs only after the buffered branch has been skipped entirely and both
        ' impersonation objects here are already disposed.
        If bMustLargeCopy = True Then
            ' LargeFileCopy is called with the caller's impersonation flags and logging choice.
            LargeFileCopy(sSource, bSourceAsCDUser, sTarget, bTargetAsCDUser, bOverwrite, bLogError)
        End If
        Exit Sub
    End Sub

End Class
