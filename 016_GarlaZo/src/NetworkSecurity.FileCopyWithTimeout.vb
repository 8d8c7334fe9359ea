' Copies one file to another path, with each side opened under its own impersonation object. That
' object is either built from the path and started with its own settings, or built from an empty
' string and started with the client documents service credentials. Both methods follow the same
' steps: empty paths are rejected, an existing target is removed with DeleteFileHard when
' overwriting, and the target is opened with FileMode.Create or CreateNew. FileCopy loads the
' whole source into one array before writing. Between 1,000,000-byte chunks it can be stopped by a
' timeout, by the shared FastCopyThread no longer being the running thread, or by the stopwatch
' event; it throws errors and can log them. LargeFileCopy streams 20,000,000-byte chunks from
' reader to writer with no stop checks and returns errors through its ByRef argument instead of
' throwing.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports KHCommonControls.KHCommonControls
Imports GalvoNix.GalvoNix
Imports System.Threading
Imports Aspose.Zip
Imports System.IO.Compression
Imports System.Threading.Timer

Partial Public Class NetworkSecurity

    ''' <summary>
    ''' Copies sSource to sTarget and throws on failure, logging first when bLogError is True. The
    ''' source is read completely under the source impersonation object, which is disposed before
    ''' the target object is started. oTimeOut is measured from the start of the call and covers
    ''' both reading and writing. A copy stopped during the write leaves an empty target and throws.
    ''' </summary>
    Friend Shared Sub FileCopy(ByVal sSource As String, ByVal bSourceAsCDUser As Boolean, ByVal sTarget As String, ByVal bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean, ByVal oTimeOut As TimeSpan, ByVal bLogError As Boolean)
        Dim lStartTicks As Long
        Dim oError As Exception
        Dim aBytes As Byte()
        Dim oSourceImpersonation, oTargetImpersonation As ImpersonationClass
        Dim bTargetExists As Boolean

        ' The stopwatch event is raised and lStartTicks is taken together at entry. Every later
        ' timeout check compares against lStartTicks, so one oTimeOut budget spans the read, the
        ' delete and the write.
        RaiseEvent StartStopwatch()
        lStartTicks = DateTime.Now.Ticks
        oError = Nothing
        aBytes = New Byte() {}
        ' Each path gets its own impersonation object up front. The branches below may replace it
        ' before it is started.
        oSourceImpersonation = New ImpersonationClass(sSource)
        oTargetImpersonation = New ImpersonationClass(sTarget)

        ' Asking for the client documents user on a path whose MustImpersonate is True is refused
        ' with an exception. Otherwise the path-based object is replaced by one built from an
        ' empty string and started with the service credentials.
        If bSourceAsCDUser Then
            If oSourceImpersonation.MustImpersonate Then
                Throw New Exception("Source path cannot be accessed as the client documents user")
            End If
            oSourceImpersonation = New ImpersonationClass(String.Empty)
            oSourceImpersonation.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
        Else
            oSourceImpersonation.StartImpersonation()
        End If

        ' The empty-path check comes after impersonation has started, so this branch must dispose
        ' both objects itself. oError is always set here, so the method always throws and never
        ' reaches Exit Sub.
        If String.IsNullOrEmpty(sSource) Then
            Try
                Dim oNoSource As New Exception("No Source specified")
                oError = oNoSource
                If bLogError Then
                    LogError(oNoSource, String.Empty)
                End If
            Catch
            End Try
            If oSourceImpersonation IsNot Nothing Then
                Try
                    oSourceImpersonation.Dispose()
                Catch
                End Try
                oSourceImpersonation = Nothing
            End If
            If oTargetImpersonation IsNot Nothing Then
                Try
                    oTargetImpersonation.Dispose()
                Catch
                End Try
                oTargetImpersonation = Nothing
            End If
            If oError IsNot Nothing Then
                Throw oError
            End If
            Exit Sub
        End If

        Try
            Dim oSourceStream As FileStream = Nothing
            Dim oReader As BinaryReader = Nothing
            Dim oInfo As FileInfo = Nothing
            Dim iRemaining As Integer = 0
            Try
                ' FileInfo failures are swallowed and leave iRemaining at 0.
                oInfo = New FileInfo(sSource)
            Catch
            End Try
            If oInfo IsNot Nothing Then
                ' CInt throws OverflowException for a file longer than Integer.MaxValue bytes. The
                ' outer catch then logs it as a read error and rethrows it.
                iRemaining = CInt(oInfo.Length)
            End If
            If iRemaining = 0 Then
                aBytes = New Byte() {}
            Else
                Try
                    oSourceStream = New FileStream(sSource, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Catch
                End Try
                If oSourceStream IsNot Nothing Then
                    Try
                        oReader = New BinaryReader(oSourceStream)
                    Catch
                    End Try
                    If oReader IsNot Nothing Then
                        aBytes = New Byte() {}
                        ' The buffer holds the whole file, so memory use equals the file length.
                        ' ReDim to iRemaining - 1 gives exactly iRemaining elements, because VB
                        ' takes the upper bound, not the count.
                        ReDim aBytes(iRemaining - 1)
                        Dim iOffset As Integer = 0
                        Try
                            ' Each pass checks four stop conditions before reading the next chunk.
                            ' Any of them empties aBytes and leaves the loop without setting
                            ' oError, and the method then goes on to the target.
                            While iRemaining > 0
                                ' Elapsed time is DateTime.Now ticks minus lStartTicks, so it
                                ' includes the impersonation setup before the read. With a zero
                                ' oTimeOut, the loop stops as soon as any elapsed time is
                                ' measured.
                                Dim oElapsed As TimeSpan = TimeSpan.FromTicks(DateTime.Now.Ticks - lStartTicks)
                                If oElapsed.TotalMilliseconds > oTimeOut.TotalMilliseconds Then
                                    aBytes = New Byte() {}
                                    Exit While
                                End If
                                ' Only the thread stored in the shared FastCopyThread may
                                ' continue. Clearing that field, or storing another thread in it,
                                ' stops this copy at its next chunk boundary.
                                If FastCopyThread Is Nothing Then
                                    aBytes = New Byte() {}
                                    Exit While
                                End If
                                If FastCopyThread IsNot Thread.CurrentThread Then
                                    aBytes = New Byte() {}
                                    Exit While
                                End If
                                Dim iStopwatchMilliseconds As Integer = 0
                                ' A handler reports stopwatch milliseconds through the argument.
                                ' With no handler the value stays 0, and this 5,000 ms limit never
                                ' applies.
                                RaiseEvent GetStopwatchMilliseconds(iStopwatchMilliseconds)
                                If iStopwatchMilliseconds >= 5000 Then
                                    aBytes = New Byte() {}
                                    Exit While
                                End If
                                ' Chunks are 1,000,000 bytes. For a 2,500,000-byte file the passes
                                ' copy 1,000,000 bytes to offset 0, 1,000,000 to offset 1,000,000,
                                ' and the last 500,000 to offset 2,000,000. The final branch
                                ' zeroes iRemaining without moving iOffset, because the loop ends
                                ' there.
                                If iRemaining > 1000000 Then
                                    oReader.ReadBytes(1000000).CopyTo(aBytes, iOffset)
                                    iOffset += 1000000
                                    iRemaining -= 1000000
                                Else
                                    oReader.ReadBytes(iRemaining).CopyTo(aBytes, iOffset)
                                    iRemaining = 0
                                End If
                            End While
                        Catch exBlock As Exception
                            ' A read error is raised once the reader and the source stream are
                            ' closed.
                            oError = exBlock
                            aBytes = New Byte() {}
                        End Try
                    End If
                End If
            End If
            ' The reader and stream are closed whether or not the read succeeded, before any
            ' stored error is rethrown into the catch below.
            If oReader IsNot Nothing Then
                Try
                    oReader.Close()
                Catch
                End Try
                Try
                    oReader.Dispose()
                Catch
                End Try
                oReader = Nothing
            End If
            If oSourceStream IsNot Nothing Then
                Try
                    oSourceStream.Close()
                Catch
                End Try
                Try
                    oSourceStream.Dispose()
                Catch
                End Try
                oSourceStream = Nothing
            End If
            oInfo = Nothing
            If oError IsNot Nothing Then Throw oError
        Catch exRead As Exception
            Try
                oError = exRead
                If bLogError Then
                    LogError(exRead, "trying to read source file")
                End If
            Catch
            End Try
            If oSourceImpersonation IsNot Nothing Then
                Try
                    oSourceImpersonation.Dispose()
                Catch
                End Try
                oSourceImpersonation = Nothing
            End If
            If oTargetImpersonation IsNot Nothing Then
                Try
                    oTargetImpersonation.Dispose()
                Catch
                End Try
                oTargetImpersonation = Nothing
            End If
            If oError IsNot Nothing Then
                Throw oError
            End If
        End Try

        ' The source impersonation ends here, after the read and before the target impersonation
        ' is started.
        If oSourceImpersonation IsNot Nothing Then
            Try
                oSourceImpersonation.Dispose()
            Catch
            End Try
            oSourceImpersonation = Nothing
        End If

        ' The same rule applies as for the source: the service account is refused when the target
        ' path's MustImpersonate is True, and otherwise the replacement object is built from an
        ' empty string.
        If bTargetAsCDUser Then
            If oTargetImpersonation.MustImpersonate Then
                Throw New Exception("Target path cannot be accessed as the client documents user")
            End If
            oTargetImpersonation = New ImpersonationClass(String.Empty)
            oTargetImpersonation.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
        Else
            oTargetImpersonation.StartImpersonation()
        End If

        ' The target path is only validated after the source has been read, so an empty sTarget
        ' still costs a full read. As with the source check, oError is always set and the method
        ' throws.
        If String.IsNullOrEmpty(sTarget) Then
            Try
                Dim oNoTarget As New Exception("No Target specified")
                oError = oNoTarget
                If bLogError Then
                    LogError(oNoTarget, String.Empty)
                End If
            Catch
            End Try
            If oSourceImpersonation IsNot Nothing Then
                Try
                    oSourceImpersonation.Dispose()
                Catch
                End Try
                oSourceImpersonation = Nothing
            End If
            If oTargetImpersonation IsNot Nothing Then
                Try
                    oTargetImpersonation.Dispose()
                Catch
                End Try
                oTargetImpersonation = Nothing
            End If
            If oError IsNot Nothing Then
                Throw oError
            End If
            Exit Sub
        End If

        bTargetExists = False
        ' File.Exists is only checked when bOverwrite is True. Otherwise an existing target is not
        ' deleted, and opening it below fails.
        If bOverwrite Then
            Try
                bTargetExists = File.Exists(sTarget)
            Catch exExists As Exception
                Try
                    oError = exExists
                    If bLogError Then
                        LogError(exExists, String.Empty)
                    End If
                Catch
                End Try
                If oSourceImpersonation IsNot Nothing Then
                    Try
                        oSourceImpersonation.Dispose()
                    Catch
                    End Try
                    oSourceImpersonation = Nothing
                End If
                If oTargetImpersonation IsNot Nothing Then
                    Try
                        oTargetImpersonation.Dispose()
                    Catch
                    End Try
                    oTargetImpersonation = Nothing
                End If
                If oError IsNot Nothing Then
                    Throw oError
                End If
                Exit Sub
            End Try
        End If

        ' With bOverwrite True, an existing target is deleted with DeleteFileHard before the open.
        ' A failed delete is logged, both impersonation objects are disposed and the error is
        ' thrown.
        If bTargetExists Then
            If bOverwrite Then
                Try
                    DeleteFileHard(sTarget)
                Catch exDelete As Exception
                    Try
                        oError = exDelete
                        If bLogError Then
                            LogError(exDelete, String.Empty)
                        End If
                    Catch
                    End Try
                    If oSourceImpersonation IsNot Nothing Then
                        Try
                            oSourceImpersonation.Dispose()
                        Catch
                        End Try
                        oSourceImpersonation = Nothing
                    End If
                    If oTargetImpersonation IsNot Nothing Then
                        Try
                            oTargetImpersonation.Dispose()
                        Catch
                        End Try
                        oTargetImpersonation = Nothing
                    End If
                    If oError IsNot Nothing Then
                        Throw oError
                    End If
                    Exit Sub
                End Try
            End If
        End If

        Try
            Try
                ' Missing parent folders are created. Failures here are ignored and surface
                ' instead when the target is opened.
                If Not Directory.Exists(Path.GetDirectoryName(sTarget)) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
                End If
            Catch
            End Try
            ' The retries apply only to opening the target: up to 3 tries, 50 ms apart. Once the
            ' stream is open, iAttempts is set to 0, so a write is never retried. If all 3 opens
            ' fail, the error of the last open is raised.
            Dim iAttempts As Integer = 3
            While iAttempts > 0
                Dim bSuccess As Boolean = False
                Dim oTargetStream As FileStream = Nothing
                Try
                    ' FileMode.Create truncates an existing file, while CreateNew fails if one
                    ' exists. With bOverwrite False, a file already at sTarget therefore fails all
                    ' three attempts, and the last failure is thrown.
                    oTargetStream = File.Open(sTarget, If(bOverwrite, FileMode.Create, FileMode.CreateNew), FileAccess.Write, FileShare.ReadWrite)
                    bSuccess = True
                Catch
                    If iAttempts <= 1 Then Throw
                End Try
                If oTargetStream IsNot Nothing Then
                    Try
                        iAttempts = 0
                        Dim iPosition As Integer = 0
                        ' Full 1,000,000-byte chunks are written while more than one chunk remains
                        ' past iPosition, and the tail is written after the loop. For 2,500,000
                        ' bytes the loop writes at 0 and 1,000,000, stops at 2,000,000 (not below
                        ' 1,500,000), and the tail writes 500,000. For exactly 2,000,000 bytes the
                        ' loop writes once and the tail writes the second chunk. For an empty
                        ' array nothing is written.
                        While iPosition < aBytes.Length - 1000000
                            ' The same four stop conditions as in the read loop are checked before
                            ' each chunk. Here they clear bSuccess, which leads to the truncation
                            ' and throw below.
                            Dim oElapsed As TimeSpan = TimeSpan.FromTicks(DateTime.Now.Ticks - lStartTicks)
                            If oElapsed.TotalMilliseconds > oTimeOut.TotalMilliseconds Then
                                bSuccess = False
                                Exit While
                            End If
                            If FastCopyThread Is Nothing Then
                                bSuccess = False
                                Exit While
                            End If
                            If FastCopyThread IsNot Thread.CurrentThread Then
                                bSuccess = False
                                Exit While
                            End If
                            Dim iStopwatchMilliseconds As Integer = 0
                            RaiseEvent GetStopwatchMilliseconds(iStopwatchMilliseconds)
                            If iStopwatchMilliseconds >= 5000 Then
                                bSuccess = False
                                Exit While
                            End If
                            oTargetStream.Write(aBytes, iPosition, 1000000)
                            iPosition += 1000000
                        End While
                        ' The tail gets one last check of the same conditions, so a stop request
                        ' between the final full chunk and the tail is still honoured.
                        If iPosition < aBytes.Length Then
                            If TimeSpan.FromTicks(DateTime.Now.Ticks - lStartTicks).TotalMilliseconds > oTimeOut.TotalMilliseconds Then
                                bSuccess = False
                            ElseIf FastCopyThread Is Nothing Then
                                bSuccess = False
                            ElseIf FastCopyThread IsNot Thread.CurrentThread Then
                                bSuccess = False
                            Else
                                Dim iLastStopwatchMilliseconds As Integer = 0
                                RaiseEvent GetStopwatchMilliseconds(iLastStopwatchMilliseconds)
                                If iLastStopwatchMilliseconds >= 5000 Then
                                    bSuccess = False
                                Else
                                    oTargetStream.Write(aBytes, iPosition, aBytes.Length - iPosition)
                                End If
                            End If
                        End If
                    Catch exWrite As Exception
                        ' Keeping the write error in oError makes the throw below raise it instead
                        ' of the generic IOException.
                        bSuccess = False
                        oError = exWrite
                    End Try
                    Try
                        ' The stream is closed before bSuccess is acted on, so the truncation
                        ' below works on a file this method no longer holds open.
                        oTargetStream.Close()
                    Catch
                    End Try
                    Try
                        oTargetStream.Dispose()
                    Catch
                    End Try
                    oTargetStream = Nothing
                    If bSuccess Then
                        iAttempts = 0
                    Else
                        ' A stopped or failed write truncates the target to an empty file and then
                        ' raises an error, which the outer catch logs and rethrows, as it does when
                        ' WriteAllText itself throws.
                        File.WriteAllText(sTarget, String.Empty)
                        Throw If(oError, New IOException("File Copy did not complete: " & sTarget))
                    End If
                End If
                ' This is reached with bSuccess False only when the open failed on an attempt
                ' other than the last. The loop then sleeps 50 ms and tries again.
                If bSuccess Then
                    Exit While
                End If
                iAttempts -= 1
                Thread.Sleep(50)
            End While
        Catch exCopy As Exception
            ' If logging with the path context throws, the error is logged once more with an empty
            ' context. Logging failures never replace the copy error, which is rethrown.
            oError = exCopy
            Try
                If bLogError Then
                    LogError(exCopy, "File Copy Error: - " & sSource & " to " & sTarget)
                End If
            Catch exLog As Exception
                Try
                    If bLogError Then
                        LogError(exCopy, String.Empty)
                    End If
                Catch
                End Try
            End Try
            If oSourceImpersonation IsNot Nothing Then
                Try
                    oSourceImpersonation.Dispose()
                Catch
                End Try
                oSourceImpersonation = Nothing
            End If
            If oTargetImpersonation IsNot Nothing Then
                Try
                    oTargetImpersonation.Dispose()
                Catch
                End Try
                oTargetImpersonation = Nothing
            End If
            If oError IsNot Nothing Then
                Throw oError
            End If
            Exit Sub
        End Try

        ' On normal completion both impersonation objects are disposed. oError is Nothing on this
        ' path, because every error stored earlier has already been thrown.
        If oSourceImpersonation IsNot Nothing Then
            Try
                oSourceImpersonation.Dispose()
            Catch
            End Try
            oSourceImpersonation = Nothing
        End If
        If oTargetImpersonation IsNot Nothing Then
            Try
                oTargetImpersonation.Dispose()
            Catch
            End Try
            oTargetImpersonation = Nothing
        End If
        If oError IsNot Nothing Then
            Throw oError
        End If
    End Sub

    ''' <summary>
    ''' Copies sSource to sTarget in chunks without holding the whole file in memory, and reports
    ''' any failure in oEx instead of throwing. It has no logging, timeout or thread checks. Both
    ''' impersonation objects are started before any path is checked or opened. oEx is only ever
    ''' assigned, never cleared, so it reads Nothing after a successful copy only if the caller
    ''' passed Nothing in.
    ''' </summary>
    Friend Shared Sub LargeFileCopy(ByVal sSource As String, ByVal bSourceAsCDUser As Boolean, ByVal sTarget As String, ByVal bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean, ByRef oEx As Exception)
        Dim aBytes As Byte() = New Byte() {}
        Dim oSourceImpersonation As New ImpersonationClass(sSource)
        Dim oTargetImpersonation As New ImpersonationClass(sTarget)

        ' If either side requests the service account while MustImpersonate is True, the method
        ' returns without copying and sets oEx.
        If Not bSourceAsCDUser OrElse Not oSourceImpersonation.MustImpersonate Then
            If Not bTargetAsCDUser OrElse Not oTargetImpersonation.MustImpersonate Then
                ' Unlike FileCopy, both sides are started here, one after the other, before either
                ' path is validated.
                If bSourceAsCDUser Then
                    oSourceImpersonation = New ImpersonationClass(String.Empty)
                    oSourceImpersonation.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
                Else
                    oSourceImpersonation.StartImpersonation()
                End If
                If bTargetAsCDUser Then
                    oTargetImpersonation = New ImpersonationClass(String.Empty)
                    oTargetImpersonation.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
                Else
                    oTargetImpersonation.StartImpersonation()
                End If

                Dim bTargetExists As Boolean
                ' An empty path is reported in oEx, and the method returns after disposing both
                ' objects without touching any file.
                If String.IsNullOrEmpty(sSource) Then
                    Try
                        Dim oNoSource As New Exception("No Source specified")
                        oEx = oNoSource
                    Catch
                    End Try
                    If oSourceImpersonation IsNot Nothing Then
                        Try
                            oSourceImpersonation.Dispose()
                        Catch
                        End Try
                        oSourceImpersonation = Nothing
                    End If
                    If oTargetImpersonation IsNot Nothing Then
                        Try
                            oTargetImpersonation.Dispose()
                        Catch
                        End Try
                        oTargetImpersonation = Nothing
                    End If
                    Exit Sub
                ElseIf String.IsNullOrEmpty(sTarget) Then
                    Try
                        Dim oNoTarget As New Exception("No Target specified")
                        oEx = oNoTarget
                    Catch
                    End Try
                    If oSourceImpersonation IsNot Nothing Then
                        Try
                            oSourceImpersonation.Dispose()
                        Catch
                        End Try
                        oSourceImpersonation = Nothing
                    End If
                    If oTargetImpersonation IsNot Nothing Then
                        Try
                            oTargetImpersonation.Dispose()
                        Catch
                        End Try
                        oTargetImpersonation = Nothing
                    End If
                    Exit Sub
                Else
                    bTargetExists = False
                    ' As in FileCopy, the existence check and DeleteFileHard run only when
                    ' overwriting. A failure of either is returned in oEx after both impersonation
                    ' objects are disposed.
                    If bOverwrite Then
                        Try
                            bTargetExists = File.Exists(sTarget)
                        Catch exExists As Exception
                            Try
                                oEx = exExists
                            Catch
                            End Try
                            If oSourceImpersonation IsNot Nothing Then
                                Try
                                    oSourceImpersonation.Dispose()
                                Catch
                                End Try
                                oSourceImpersonation = Nothing
                            End If
                            If oTargetImpersonation IsNot Nothing Then
                                Try
                                    oTargetImpersonation.Dispose()
                                Catch
                                End Try
                                oTargetImpersonation = Nothing
                            End If
                            Exit Sub
                        End Try
                    End If

                    If bTargetExists Then
                        If bOverwrite Then
                            Try
                                DeleteFileHard(sTarget)
                            Catch exDelete As Exception
                                Try
                                    oEx = exDelete
                                Catch
                                End Try
                                If oSourceImpersonation IsNot Nothing Then
                                    Try
                                        oSourceImpersonation.Dispose()
                                    Catch
                                    End Try
                                    oSourceImpersonation = Nothing
                                End If
                                If oTargetImpersonation IsNot Nothing Then
                                    Try
                                        oTargetImpersonation.Dispose()
                                    Catch
                                    End Try
                                    oTargetImpersonation = Nothing
                                End If
                                Exit Sub
                            End Try
                        End If
                    End If

                    Try
                        Dim oSourceStream As FileStream = Nothing
                        Dim oReader As BinaryReader = Nothing
                        Dim oInfo As FileInfo = Nothing
                        ' iRemaining is a Long, so files longer than Integer.MaxValue bytes are
                        ' handled here without the CInt conversion used in FileCopy.
                        Dim iRemaining As Long = 0
                        Try
                            oInfo = New FileInfo(sSource)
                        Catch
                        End Try
                        If oInfo IsNot Nothing Then
                            iRemaining = oInfo.Length
                        End If
                        ' For a zero-length source an empty target file is created; for a FileInfo
                        ' that could not be created, the target is never opened.
                        If iRemaining = 0 Then
                            aBytes = New Byte() {}
                            If oInfo IsNot Nothing Then
                                ' The stream is opened and disposed at once, only to create or
                                ' truncate the file. An exception from this open goes to the outer
                                ' catch and into oEx. Neither open in this method creates a
                                ' missing target folder, so a missing folder makes the open fail.
                                File.Open(sTarget, If(bOverwrite, FileMode.Create, FileMode.CreateNew), FileAccess.Write, FileShare.ReadWrite).Dispose()
                            End If
                        Else
                            Try
                                oSourceStream = New FileStream(sSource, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                            Catch exSource As Exception
                                ' A failed source open is only recorded, and the target is still
                                ' opened. When both opens fail, oEx holds the target error,
                                ' because it is assigned later.
                                oEx = exSource
                            End Try
                            Dim bSuccess As Boolean = False
                            Dim bTargetOpened As Boolean = False
                            Dim oTargetStream As FileStream = Nothing
                            Try
                                ' The target is opened before the reader is created. If this open
                                ' fails, bSuccess stays False, nothing is read, the error is kept
                                ' in oEx and the file at sTarget is left as it is.
                                oTargetStream = File.Open(sTarget, If(bOverwrite, FileMode.Create, FileMode.CreateNew), FileAccess.Write, FileShare.ReadWrite)
                                bSuccess = True
                                bTargetOpened = True
                            Catch exTarget As Exception
                                oEx = exTarget
                            End Try
                            Try
                                ' With a Nothing stream the constructor throws and the error is
                                ' ignored. oReader stays Nothing, which the loop treats as a
                                ' failure.
                                oReader = New BinaryReader(oSourceStream)
                            Catch
                            End Try
                            If bSuccess Then
                                While iRemaining > 0 AndAlso bSuccess
                                    ' A missing source stream or reader ends the loop as a
                                    ' failure; a failed source open is already kept in oEx, and
                                    ' the target is removed.
                                    If oSourceStream IsNot Nothing AndAlso oReader IsNot Nothing Then
                                        Try
                                            ' Each pass reads at most 20,000,000 bytes and writes
                                            ' exactly what ReadBytes returned, so only one chunk
                                            ' is in memory at a time. A 45,000,000-byte file takes
                                            ' passes of 20,000,000, 20,000,000 and 5,000,000
                                            ' bytes.
                                            If iRemaining > 20000000 Then
                                                aBytes = oReader.ReadBytes(20000000)
                                                iRemaining -= 20000000
                                            Else
                                                ' Here iRemaining is at most 20,000,000, so the
                                                ' implicit Long-to-Integer conversion that Option
                                                ' Strict Off allows cannot overflow.
                                                aBytes = oReader.ReadBytes(iRemaining)
                                                iRemaining = 0
                                            End If
                                        Catch exRead As Exception
                                            ' After a read error aBytes is emptied, so the write
                                            ' below adds nothing, and the cleared bSuccess ends
                                            ' the loop.
                                            oEx = exRead
                                            aBytes = New Byte() {}
                                            bSuccess = False
                                        End Try
                                        If oTargetStream IsNot Nothing Then
                                            Try
                                                oTargetStream.Write(aBytes, 0, aBytes.Length)
                                            Catch exWrite As Exception
                                                bSuccess = False
                                                oEx = exWrite
                                            End Try
                                        End If
                                    Else
                                        bSuccess = False
                                    End If
                                End While
                            End If
                            Try
                                ' The target is closed before bSuccess is acted on, so
                                ' DeleteFileHard below removes a file this method no longer holds
                                ' open.
                                If oTargetStream IsNot Nothing Then
                                    oTargetStream.Close()
                                End If
                            Catch
                            End Try
                            Try
                                If oTargetStream IsNot Nothing Then
                                    oTargetStream.Dispose()
                                End If
                            Catch
                            End Try
                            oTargetStream = Nothing
                            ' Any failure after the target was opened removes the file at sTarget.
                            ' Errors from the deletion are ignored.
                            If Not bSuccess AndAlso bTargetOpened Then
                                Try
                                    If File.Exists(sTarget) Then
                                        DeleteFileHard(sTarget)
                                    End If
                                Catch
                                End Try
                            End If
                        End If
                        ' Closing the BinaryReader also closes oSourceStream. The separate stream
                        ' close below covers the case where no reader was created.
                        If oReader IsNot Nothing Then
                            Try
                                oReader.Close()
                            Catch
                            End Try
                            Try
                                oReader.Dispose()
                            Catch
                            End Try
                            oReader = Nothing
                        End If
                        If oSourceStream IsNot Nothing Then
                            Try
                                oSourceStream.Close()
                            Catch
                            End Try
                            Try
                                oSourceStream.Dispose()
                            Catch
                            End Try
                            oSourceStream = Nothing
                        End If
                        oInfo = Nothing
                    Catch exCopy As Exception
                        Try
                            oEx = exCopy
                        Catch
                        End Try
                        If oSourceImpersonation IsNot Nothing Then
                            Try
                                oSourceImpersonation.Dispose()
                            Catch
                            End Try
                            oSourceImpersonation = Nothing
                        End If
                        If oTargetImpersonation IsNot Nothing Then
                            Try
                                oTargetImpersonation.Dispose()
                            Catch
                            End Try
                            oTargetImpersonation = Nothing
                        End If
                    End Try

                    If oSourceImpersonation IsNot Nothing Then
                        Try
                            oSourceImpersonation.Dispose()
                        Catch
                        End Try
                        oSourceImpersonation = Nothing
                    End If
                    If oTargetImpersonation IsNot Nothing Then
                        Try
                            oTargetImpersonation.Dispose()
                        Catch
                        End Try
                        oTargetImpersonation = Nothing
                    End If
                End If
            Else
                ' Reached when bTargetAsCDUser is True and the target object's MustImpersonate is
                ' True. Neither impersonation object has been started, and no file has been
                ' opened.
                oEx = New Exception("Target path cannot be accessed as the client documents user")
            End If
        Else
            oEx = New Exception("Source path cannot be accessed as the client documents user")
        End If
    End Sub

End Class
