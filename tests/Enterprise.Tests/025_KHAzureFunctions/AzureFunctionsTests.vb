Imports System.IO
Imports KHAzureFunctions
Imports Xunit
Imports Code = KHAzureFunctions.AzureResult.AzureResultCode

''' <summary>
''' Azurite (the Azure Storage emulator) blob service on a free 127.0.0.1 port, started from
''' $AZURITE_BLOB (else azurite-blob on PATH), with AzureFunctions pointed at it.
''' </summary>
Public Class AzuriteFixture
    Implements IDisposable
    ''' <summary>
    ''' The account key is set on AzureFunctions by the fixture and restored by the wrong-key test
    ''' after it swaps in another key.
    ''' </summary>
    Public Const Key As String = "Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw=="
    ''' <summary>
    ''' The emulator keeps its storage in a "data" subfolder here, and tests write their source
    ''' files beside it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "azurite_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' This is the emulator process, which Dispose kills.
    ''' </summary>
    Private ReadOnly moProcess As Process

    Public Sub New()
        Dim sExe As String = Environment.GetEnvironmentVariable("AZURITE_BLOB")
        If String.IsNullOrEmpty(sExe) Then sExe = "azurite-blob"
        ' Binding port 0 lets the OS choose a free port. Its number is read and the listener
        ' stopped, so the emulator can bind that port.
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oListener.Start()
        Dim nPort As Integer = CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
        oListener.Stop()
        Directory.CreateDirectory(Folder)
        ' UseShellExecute must be False for standard output to be redirected.
        moProcess = Process.Start(New ProcessStartInfo(sExe, $"--blobHost 127.0.0.1 --blobPort {nPort} --location ""{Path.Combine(Folder, "data")}"" --skipApiVersionCheck --loose --silent") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' This is the deadline for the emulator to start accepting connections.
        Dim dEnd As Date = Now.AddSeconds(30)
        Do
            Try
                ' A successful connection means the emulator is listening, so the loop ends.
                Using oClient As New Net.Sockets.TcpClient("127.0.0.1", nPort)
                End Using
                Exit Do
            Catch When Now < dEnd AndAlso Not moProcess.HasExited
                Threading.Thread.Sleep(200)
            End Try
        Loop
        ' These settings are shared statics, so every test in the class talks to this emulator
        ' unless it changes and restores them.
        AzureFunctions.BlobEndpoint = $"http://127.0.0.1:{nPort}/devstoreaccount1"
        AzureFunctions.AccountName = "devstoreaccount1"
        AzureFunctions.AccountKey = Key
    End Sub

    Public Function MakeFile(sName As String, sText As String) As String
        Dim sFile As String = Path.Combine(Folder, sName)
        File.WriteAllText(sFile, sText)
        Return sFile
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each cleanup step sits in its own Try, so a process that already exited or a locked
        ' folder never makes Dispose throw.
        Try : moProcess.Kill() : moProcess.WaitForExit(5000) : Catch : End Try
        Try : Directory.Delete(Folder, True) : Catch : End Try
    End Sub
End Class

''' <summary>
''' IClassFixture gives every test in the class one shared emulator. Tests therefore share
''' containers and keep their blob names distinct.
''' </summary>
Public Class AzureFunctionsTests
    Implements IClassFixture(Of AzuriteFixture)
    Private ReadOnly F As AzuriteFixture

    Public Sub New(oFixture As AzuriteFixture)
        F = oFixture
    End Sub

    <Fact>
    Public Sub Upload_ThenExistsAndDownloadIfNewer_OnlyReplacesAnOlderLocalCopy()
        Dim oMeta As New AzureMetaData
        oMeta.SetMetaData("MatterUniqueID", "12")
        ' The blob name uses a backslash separator, goes into the "clients" container, and carries
        ' the MatterUniqueID metadata.
        Assert.Equal(Code.Success, AzureFunctions.UploadDocumentToAzure(F.MakeFile("src.txt", "version one"), "12\34.txt", "clients", oMeta).ErrorCode)
        Assert.Equal(Code.Success, AzureFunctions.DocumentExistsInAzure("12\34.txt", "clients").ErrorCode)

        Dim sDir As String = Path.Combine(F.Folder, "local")
        ' The local folder does not exist yet, so the first download must create both the folder
        ' and the file.
        Assert.Equal(Code.Success, AzureFunctions.DownloadDocumentFromAzureIfNewer("12\34.txt", "clients", sDir, "34.txt").ErrorCode)
        Assert.Equal("version one", File.ReadAllText(Path.Combine(sDir, "34.txt")))

        ' A local copy newer than the blob is kept; one older than the blob is replaced.
        File.WriteAllText(Path.Combine(sDir, "34.txt"), "edited locally")
        ' This overload adds a timeout. The file was just rewritten, so the local copy is newer
        ' than the blob and is kept.
        Assert.Equal(Code.Success, AzureFunctions.DownloadDocumentFromAzureIfNewer("12\34.txt", "clients", 30, sDir, "34.txt").ErrorCode)
        Assert.Equal("edited locally", File.ReadAllText(Path.Combine(sDir, "34.txt")))
        ' Back-dating the local file by an hour makes it older than the blob, so the next call
        ' replaces it with the blob's content.
        File.SetLastWriteTimeUtc(Path.Combine(sDir, "34.txt"), Date.UtcNow.AddHours(-1))
        Assert.Equal(Code.Success, AzureFunctions.DownloadDocumentFromAzureIfNewer("12\34.txt", "clients", 30, sDir, "34.txt").ErrorCode)
        Assert.Equal("version one", File.ReadAllText(Path.Combine(sDir, "34.txt")))
    End Sub

    <Fact>
    Public Sub MissingBlob_AnswersBlobNotFound_AndMinDate()
        ' With the container present, every call below can only miss on the blob itself.
        AzureFunctions.UploadDocumentToAzure(F.MakeFile("x.txt", "x"), "x.txt", "clients")
        Dim oRes As AzureResult = Nothing
        ' A miss returns Date.MinValue, and the reason comes back through the ByRef result.
        Assert.Equal(Date.MinValue, AzureFunctions.GetDocumentFileTime("no\such.txt", "clients", AzureFunctions.FileTimeValue.LastWriteTime, oRes))
        Assert.Equal(Code.BlobNotFound, oRes.ErrorCode)
        Assert.Equal(Code.BlobNotFound, AzureFunctions.DocumentExistsInAzure("no\such.txt", "clients").ErrorCode)
        Assert.Equal(Code.BlobNotFound, AzureFunctions.DownloadDocumentFromAzure("no\such.txt", "clients", F.Folder, "such.txt").ErrorCode)
        ' A failed download must not leave an empty local file.
        Assert.False(File.Exists(Path.Combine(F.Folder, "such.txt")))
        Dim oUri As Uri = Nothing
        Assert.Equal(Code.BlobNotFound, AzureFunctions.GetAzureDocumentURI("no\such.txt", "clients", 5, oUri).ErrorCode)
        ' The URI stays Nothing when no link can be made.
        Assert.Null(oUri)
    End Sub

    <Fact>
    Public Sub GetDocumentFileTime_GivesLocalAndUtcTimes()
        ' The five-second margin on each side absorbs timestamp rounding and clock skew between
        ' the emulator and the test.
        Dim dBefore As Date = Date.UtcNow.AddSeconds(-5)
        AzureFunctions.UploadDocumentToAzure(F.MakeFile("t.txt", "t"), "t\t.txt", "clients")
        Dim oRes As AzureResult = Nothing
        Dim dUtc As Date = AzureFunctions.GetDocumentFileTime("t\t.txt", "clients", AzureFunctions.FileTimeValue.LastWriteTimeUTC, oRes)
        Assert.Equal(Code.Success, oRes.ErrorCode)
        Assert.Equal(DateTimeKind.Utc, dUtc.Kind)
        Assert.InRange(dUtc, dBefore, Date.UtcNow.AddSeconds(5))
        ' LastWriteTime is the same instant as LastWriteTimeUTC, converted to local time.
        Assert.Equal(dUtc.ToLocalTime(), AzureFunctions.GetDocumentFileTime("t\t.txt", "clients", AzureFunctions.FileTimeValue.LastWriteTime, oRes))
        Dim dCreated As Date = AzureFunctions.GetDocumentFileTime("t\t.txt", "clients", AzureFunctions.FileTimeValue.CreationTime, oRes)
        Assert.Equal(Code.Success, oRes.ErrorCode)
        ' CreationTime is returned as local time, so it is converted before the UTC range check.
        Assert.InRange(dCreated.ToUniversalTime(), dBefore, Date.UtcNow.AddSeconds(5))
    End Sub

    <Fact>
    Public Sub UpdateMetadata_ReplacesTheBlobsMetadata_AndContentTypeFollowsExtension()
        Dim oMeta As New AzureMetaData
        oMeta.SetMetaData("TYPE", "txt")
        AzureFunctions.UploadDocumentToAzure(F.MakeFile("m.txt", "m"), "5\6.txt", "clients", oMeta)
        oMeta.SetMetaData("TYPE", "pdf")
        oMeta.SetMetaData("FILEPATH", "a.pdf")
        ' The update must replace both the changed TYPE value and the new FILEPATH key on the
        ' stored blob.
        Assert.Equal(Code.Success, AzureFunctions.UpdateDocumentMetadataToAzure("5\6.txt", "clients", oMeta).ErrorCode)

        ' Reading through the SDK directly shows that the backslash name "5\6.txt" is stored at
        ' the path 5/6.txt.
        Dim oBlob As New Azure.Storage.Blobs.BlobClient(New Uri(AzureFunctions.BlobEndpoint & "/clients/5/6.txt"), New Azure.Storage.StorageSharedKeyCredential(AzureFunctions.AccountName, AzureFunctions.AccountKey))
        Dim oStored As IDictionary(Of String, String) = oBlob.GetProperties().Value.Metadata
        Assert.Equal("pdf", oStored("TYPE"))
        Assert.Equal("a.pdf", oStored("FILEPATH"))
        Dim sType As String = Nothing
        Assert.Equal(Code.Success, AzureFunctions.GetAzureDocumentContentType("5\6.txt", "clients", sType).ErrorCode)
        ' The content type follows the .txt extension of the blob name, not the TYPE metadata
        ' value.
        Assert.Equal("text/plain", sType)
    End Sub

    <Fact>
    Public Sub GetAzureDocumentURI_GivesAReadLinkToTheBlob()
        AzureFunctions.UploadDocumentToAzure(F.MakeFile("u.txt", "shared text"), "7\u.txt", "mirrors")
        Dim oUri As Uri = Nothing
        Assert.Equal(Code.Success, AzureFunctions.GetAzureDocumentURI("7\u.txt", "mirrors", 5, oUri).ErrorCode)
        Using oWeb As New Net.WebClient()
            ' A plain web request without credentials can read the blob through the returned URI,
            ' so the URI carries its own access.
            Assert.Equal("shared text", oWeb.DownloadString(oUri))
        End Using
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheBlob_SecondDeleteIsNotFound()
        AzureFunctions.UploadDocumentToAzure(F.MakeFile("d.txt", "d"), "8\9.PDF", "clients")
        ' The blob was uploaded as "8\9.PDF", so a lookup in lower case misses by default. Passing
        ' True makes the same lookup succeed.
        Assert.Equal(Code.BlobNotFound, AzureFunctions.DocumentExistsInAzure("8\9.pdf", "clients").ErrorCode)
        Assert.Equal(Code.Success, AzureFunctions.DocumentExistsInAzure("8\9.pdf", "clients", True).ErrorCode)
        Assert.Equal(Code.Success, AzureFunctions.DeleteAzureDocument("8\9.PDF", "clients").ErrorCode)
        Assert.Equal(Code.BlobNotFound, AzureFunctions.DocumentExistsInAzure("8\9.PDF", "clients", True).ErrorCode)
        ' Deleting an already removed blob answers BlobNotFound instead of Success.
        Assert.Equal(Code.BlobNotFound, AzureFunctions.DeleteAzureDocument("8\9.PDF", "clients").ErrorCode)
    End Sub

    <Fact>
    Public Sub DownloadIfNewer_WithTimeout_GivesUpOnAServerThatNeverAnswers()
        ' This listener accepts connections but never sends a reply, so only the timeout can end
        ' the request.
        Dim oSilent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oSilent.Start()
        Dim sEndpoint As String = AzureFunctions.BlobEndpoint
        Try
            AzureFunctions.BlobEndpoint = $"http://127.0.0.1:{CType(oSilent.LocalEndpoint, Net.IPEndPoint).Port}/devstoreaccount1"
            ' With a timeout of 1 the call must give up and report Failure, with "timeout" in the
            ' exception message.
            Dim oRes As AzureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer("1.txt", "clients", 1, F.Folder, "2.txt")
            Assert.Equal(Code.Failure, oRes.ErrorCode)
            Assert.Contains("timeout", oRes.Ex.Message)
        Finally
            ' The shared endpoint is restored even if an assertion fails, so later tests still
            ' reach the emulator.
            AzureFunctions.BlobEndpoint = sEndpoint
            oSilent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub WrongAccountKey_AnswersFailureWithTheException()
        Try
            ' Any key other than the fixture's makes the request signature fail the emulator's
            ' check.
            AzureFunctions.AccountKey = Convert.ToBase64String(New Byte(63) {})
            Dim oRes As AzureResult = AzureFunctions.DocumentExistsInAzure("x.txt", "clients")
            Assert.Equal(Code.Failure, oRes.ErrorCode)
            ' The result carries the underlying RequestFailedException, whose status is 403.
            Assert.Equal(403, CType(oRes.Ex, Azure.RequestFailedException).Status)
        Finally
            ' The fixture's key is restored so the remaining tests can authenticate.
            AzureFunctions.AccountKey = AzuriteFixture.Key
        End Try
    End Sub
End Class
