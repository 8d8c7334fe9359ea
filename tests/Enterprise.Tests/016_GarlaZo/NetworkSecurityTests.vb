Imports System.IO
Imports GarlaZo
Imports Xunit

Namespace GarlaZoTests
    ' Path-only NetworkSecurity calls and NSDocItem's file checks. Folder security is switched off
    ' first (as the settings screen does), so no call looks up settings through a KHData connection,
    ' which Mono cannot open.
    Public Class NetworkSecurityTests
        Implements IDisposable
        Private ReadOnly msDir As String

        ''' <summary>
        ''' The folder security switches are set through the class name, so they are shared state.
        ''' They are switched off before any call that could read them. Dispose does not switch them
        ''' back on, so later tests in the same process also see them off.
        ''' </summary>
        Public Sub New()
            NetworkSecurity.UseClientDocumentFolderSecurity = False
            NetworkSecurity.UsePrecedentsFolderSecurity = False
            ' Each test gets its own instance and therefore its own folder. The "N" format gives
            ' 32 hex digits with no hyphens, so parallel runs never share a folder.
            msDir = Path.Combine(Path.GetTempPath(), "GarlaZoTests", Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(msDir)
        End Sub

        ''' <summary>
        ''' The hard delete is needed because a test can leave a read-only file behind. For example,
        ''' IsReadOnly_ByTypeFileAndAttribute ends with letter.docx marked read-only, which a plain
        ''' recursive delete could refuse.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            NetworkSecurity.DirectoryDelete(msDir, True, True)
        End Sub

        ''' <summary>
        ''' File.WriteAllText writes UTF-8 without a byte-order mark, so the byte counts below match
        ''' the character counts. For example, "same content" is 12 bytes.
        ''' </summary>
        Private Function MakeFile(sName As String, sText As String) As String
            Dim sPath As String = Path.Combine(msDir, sName)
            File.WriteAllText(sPath, sText)
            Return sPath
        End Function

        <Fact>
        Public Sub FileCopy_CopiesIntoNewFolderAndRefusesExistingTarget()
            Dim sSrc As String = MakeFile("a.txt", "hello")
            Dim sDst As String = Path.Combine(msDir, "sub", "b.txt")
            ' The "sub" folder does not exist yet, so this call must create the target's folder
            ' before it copies.
            NetworkSecurity.FileCopy(sSrc, sDst)
            Assert.Equal("hello", File.ReadAllText(sDst))
            ' Assert.Throws(Of Exception) requires exactly System.Exception, not a subclass. Both
            ' the type and the message text are part of what callers see.
            Dim ex As Exception = Assert.Throws(Of Exception)(Sub() NetworkSecurity.FileCopy(sSrc, sDst))
            Assert.Equal("Target File Already Exists", ex.Message)
        End Sub

        ' The target is deleted before the write, so no trailing bytes of a longer old file remain.
        <Fact>
        Public Sub FileCopy_OverwriteLeavesNoOldTail()
            Dim sDst As String = MakeFile("b.txt", "a much longer old text")
            ' The third argument asks for overwrite. The old text is 22 bytes and the new one is
            ' 3, so any leftover tail would show in the read.
            NetworkSecurity.FileCopy(MakeFile("a.txt", "new"), sDst, True)
            Assert.Equal("new", File.ReadAllText(sDst))
        End Sub

        <Fact>
        Public Sub FileCopy_EmptyOrMissingSourceThrowsAndWritesNothing()
            Dim sDst As String = Path.Combine(msDir, "b.txt")
            ' A zero-length source is refused with a message of its own, rather than being copied
            ' as an empty file.
            Dim ex As Exception = Assert.Throws(Of Exception)(Sub() NetworkSecurity.FileCopy(MakeFile("empty.txt", ""), sDst))
            Assert.Equal("Unable to read from Source file", ex.Message)
            ' A missing source surfaces as FileNotFoundException. The File.Exists check that
            ' follows requires that neither failure leaves a partial target behind.
            Assert.Throws(Of FileNotFoundException)(Sub() NetworkSecurity.FileCopy(Path.Combine(msDir, "none.txt"), sDst))
            Assert.False(File.Exists(sDst))
        End Sub

        <Fact>
        Public Sub FileMove_OverwritesTargetAndRemovesSource()
            Dim sSrc As String = MakeFile("a.txt", "moved")
            Dim sDst As String = MakeFile("b.txt", "old")
            ' No overwrite flag is passed, yet the existing "old" target is replaced. Unlike
            ' FileCopy's default, a move over an existing file succeeds.
            NetworkSecurity.FileMove(sSrc, sDst)
            Assert.False(File.Exists(sSrc))
            Assert.Equal("moved", File.ReadAllText(sDst))
        End Sub

        <Fact>
        Public Sub FileText_WriteAppendReadAndMissingFileThrows()
            Dim sPath As String = Path.Combine(msDir, "t.txt")
            NetworkSecurity.FileWriteAllText(sPath, "one")
            NetworkSecurity.FileAppendAllText(sPath, "+two")
            Assert.Equal("one+two", NetworkSecurity.FileReadAllText(sPath))
            ' "one+two" is 7 characters. A length of 7 bytes means neither the write nor the
            ' append added a byte-order mark.
            Assert.Equal(7, NetworkSecurity.FileReadAllBytes(sPath).Length)
            ' A Function lambda is used because FileReadAllText returns a value.
            Assert.Throws(Of FileNotFoundException)(Function() NetworkSecurity.FileReadAllText(Path.Combine(msDir, "none.txt")))
        End Sub

        ' The plain delete refuses a folder with content; the hard delete clears read-only files
        ' in subfolders first.
        <Fact>
        Public Sub Directory_CreateListAndDeleteHard()
            Dim sRoot As String = Path.Combine(msDir, "top")
            NetworkSecurity.DirectoryCreate(Path.Combine(sRoot, "inner"))
            Assert.True(NetworkSecurity.DirectoryExists(sRoot))
            File.WriteAllText(Path.Combine(sRoot, "x.doc"), "x")
            File.WriteAllText(Path.Combine(sRoot, "y.txt"), "y")
            Dim sLocked As String = Path.Combine(sRoot, "inner", "z.txt")
            File.WriteAllText(sLocked, "z")
            ' The read-only file sits in a subfolder, so the hard delete has to clear attributes
            ' at every depth, not just at the top.
            NetworkSecurity.FileSetAttributes(sLocked, FileAttributes.ReadOnly)
            Assert.Single(NetworkSecurity.DirectoryGetFiles(sRoot, "*.doc"))
            ' The count of 3 is x.doc, y.txt and inner\z.txt. The "*.doc" call above, without
            ' AllDirectories, sees only x.doc.
            Assert.Equal(3, NetworkSecurity.DirectoryGetFiles(sRoot, "*", SearchOption.AllDirectories).Length)
            ' ThrowsAny accepts any IOException subtype, whichever one the platform raises for a
            ' non-empty folder.
            Assert.ThrowsAny(Of IOException)(Sub() NetworkSecurity.DirectoryDelete(sRoot, False))
            ' The second argument asks for recursion and the third for the hard delete.
            NetworkSecurity.DirectoryDelete(sRoot, True, True)
            Assert.False(NetworkSecurity.DirectoryExists(sRoot))
        End Sub

        <Fact>
        Public Sub DeleteFileHard_RemovesReadOnlyFileAndIgnoresMissingOne()
            Dim sPath As String = MakeFile("r.txt", "r")
            File.SetAttributes(sPath, FileAttributes.ReadOnly)
            NetworkSecurity.DeleteFileHard(sPath)
            Assert.False(File.Exists(sPath))
            ' The file is already gone, so this second call passes only if a missing path is
            ' ignored rather than thrown on.
            NetworkSecurity.DeleteFileHard(sPath, False)
        End Sub

        ' The recovered-file check compares length, then CRC-64; unreadable files give 0 and "".
        <Fact>
        Public Sub GetHash_EqualForSameContentOnly()
            Dim sA As String = MakeFile("a.bin", "same content")
            Dim sHash As String = NetworkSecurity.GetHash(sA)
            Assert.NotEqual("", sHash)
            Assert.Equal(sHash, NetworkSecurity.GetHash(MakeFile("b.bin", "same content")))
            ' "same c0ntent" has the same 12-byte length and differs by one character. The hash
            ' alone has to tell the two files apart.
            Assert.NotEqual(sHash, NetworkSecurity.GetHash(MakeFile("c.bin", "same c0ntent")))
            Assert.Equal(12, NetworkSecurity.GetLength(sA))
            Assert.Equal("", NetworkSecurity.GetHash(Path.Combine(msDir, "none.bin")))
            Assert.Equal(0, NetworkSecurity.GetLength(Path.Combine(msDir, "none.bin")))
        End Sub

        <Fact>
        Public Sub FileIsInUse_TrueWhileOpenOrMissing()
            Dim sPath As String = MakeFile("u.txt", "u")
            Assert.False(NetworkSecurity.FileIsInUse(sPath))
            ' While this handle is held, sharing only reading, the check must answer True.
            Using oStream As New FileStream(sPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Assert.True(NetworkSecurity.FileIsInUse(sPath))
            End Using
            ' A missing file also counts as in use, so False can be read as "present and free".
            Assert.True(NetworkSecurity.FileIsInUse(Path.Combine(msDir, "none.txt")))
        End Sub

        <Fact>
        Public Sub FileTimes_SetReadAndMissingFileGivesMinValue()
            Dim sPath As String = MakeFile("d.txt", "d")
            ' The time has no fractional seconds, so the round trip through the file system
            ' compares exactly.
            Dim dWhen As New Date(2020, 5, 17, 10, 30, 0)
            NetworkSecurity.FileSetLastWriteTime(sPath, dWhen)
            Assert.Equal(dWhen, NetworkSecurity.FileGetLastWriteTime(sPath))
            ' Both getters turn a missing path into Date.MinValue instead of the placeholder time
            ' File.GetLastWriteTime returns for missing files.
            Assert.Equal(Date.MinValue, NetworkSecurity.FileGetCreationTime(Path.Combine(msDir, "none.txt")))
            Assert.Equal(Date.MinValue, NetworkSecurity.FileGetLastWriteTime(Path.Combine(msDir, "none.txt")))
        End Sub

        ' Viewer-only types are read-only by extension; others by a missing file or the attribute.
        <Fact>
        Public Sub IsReadOnly_ByTypeFileAndAttribute()
            Dim sDocx As String = Path.Combine(msDir, "letter.docx")
            ' The .pdf file does not exist. This shows that a viewer-only extension alone makes
            ' the item read-only.
            Assert.True(New NSDocItem With {.FilePath = Path.Combine(msDir, "scan.pdf")}.IsReadOnly)
            Assert.True(New NSDocItem With {.FilePath = sDocx}.IsReadOnly)
            File.WriteAllText(sDocx, "x")
            Assert.False(New NSDocItem With {.FilePath = sDocx}.IsReadOnly)
            File.SetAttributes(sDocx, FileAttributes.ReadOnly)
            Assert.True(New NSDocItem With {.FilePath = sDocx}.IsReadOnly)
            ' An item with no path at all is read-only.
            Assert.True(New NSDocItem().IsReadOnly)
            ' With an IMDocID set there is no file to look at, so Type alone decides. DOCX can be
            ' edited and MSG cannot.
            Assert.False(New NSDocItem With {.IMDocID = "42", .Type = "DOCX"}.IsReadOnly)
            Assert.True(New NSDocItem With {.IMDocID = "42", .Type = "MSG"}.IsReadOnly)
        End Sub

        <Fact>
        Public Sub DocumentText_ReadsTextWithoutNulsAndSkipsPictures()
            Dim sTxt As String = Path.Combine(msDir, "note.txt")
            ' The NUL character sits between "b" and "c", and the expected "abc" shows it is
            ' removed rather than ending the text.
            File.WriteAllText(sTxt, "ab" & ChrW(0) & "c")
            Assert.Equal("abc", New NSDocItem With {.FilePath = sTxt}.DocumentText)
            Dim sPng As String = Path.Combine(msDir, "pic.png")
            File.WriteAllText(sPng, "not text")
            ' The .png content is plain text, yet the answer is "", so the extension decides
            ' before any reading.
            Assert.Equal("", New NSDocItem With {.FilePath = sPng}.DocumentText)
        End Sub

        ' The listing is read while the call runs, not later when the caller iterates it.
        <Fact>
        Public Sub DirectoryEnumerateFiles_ListsFilesAsAtCall()
            MakeFile("a.txt", "a")
            Dim oFiles As IEnumerable(Of String) = NetworkSecurity.DirectoryEnumerateFiles(msDir)
            MakeFile("b.txt", "b")
            ' Exactly one entry is expected, in the full-path form Path.Combine gives, even though
            ' b.txt exists by now.
            Assert.Equal({Path.Combine(msDir, "a.txt")}, oFiles.ToArray())
        End Sub

        ' Without overwrite an existing target is refused and kept whole.
        <Fact>
        Public Sub FileCopyWithTimeout_KeepsExistingTargetWithoutOverwrite()
            Dim sDst As String = MakeFile("b.txt", "a much longer old text")
            ' FastCopyThread is shared state. It points at this test's own thread only for the
            ' call, and the Finally block clears it even when the assertion fails.
            NetworkSecurity.FastCopyThread = Threading.Thread.CurrentThread
            Try
                ' The fourth argument gives a one-minute timeout; the overwrite flag is False.
                Assert.ThrowsAny(Of IOException)(Sub() NetworkSecurity.FileCopy(MakeFile("a.txt", "new"), sDst, False, TimeSpan.FromMinutes(1), False))
            Finally
                NetworkSecurity.FastCopyThread = Nothing
            End Try
            Assert.Equal("a much longer old text", File.ReadAllText(sDst))
        End Sub

        ' The streaming copy of a source over 100,000,000 bytes does the same.
        <Fact>
        Public Sub LargeFileCopy_KeepsExistingTargetWithoutOverwrite()
            Dim sSrc As String = Path.Combine(msDir, "big.bin")
            Using oStream As New FileStream(sSrc, FileMode.CreateNew)
                ' SetLength makes a file of 100,000,001 bytes without writing them, one byte more
                ' than 100,000,000.
                oStream.SetLength(100000001)
            End Using
            Dim sDst As String = MakeFile("b.txt", "keep me")
            Dim oEx As Exception = Nothing
            ' This overload does not throw. It hands the failure back through the ByRef exception
            ' argument, which the test then checks.
            NetworkSecurity.FileCopy(sSrc, sDst, False, oEx)
            Assert.IsAssignableFrom(Of IOException)(oEx)
            Assert.Equal("keep me", File.ReadAllText(sDst))
        End Sub
    End Class
End Namespace
