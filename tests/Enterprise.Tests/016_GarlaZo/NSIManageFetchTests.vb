Imports System.IO
Imports GarlaZo
Imports Xunit

Namespace GarlaZoTests
    ''' <summary>
    ''' NSIManageHandler's fetches through IMHandler32 (built into the 32Bit folder beside GarlaZo) from
    ''' the iManage stand-in, which holds a document in workspace "Clients", folder "Fetch".
    ''' </summary>
    Public Class NSIManageFetchTests
        Implements IClassFixture(Of IManageRestFixture), IDisposable
        Private ReadOnly F As IManageRestFixture
        Private ReadOnly msTo As String
        Private ReadOnly mbContent As Byte() = New Byte(6000) {}
        Private ReadOnly msDocId As String

        Public Sub New(oFixture As IManageRestFixture)
            F = oFixture
            Call New Random(11).NextBytes(mbContent)
            Dim sFolder As String = F.Server.Store.FindContainer(F.Server.Store.AddFolder(F.WorkspaceId, "Fetch"))
            Dim oProfile As New Dictionary(Of String, Object) From {{"name", "Lease " & Guid.NewGuid.ToString("N").Substring(0, 6)}, {"extension", "pdf"}}
            msDocId = CStr(F.Server.Store.AddDocument(sFolder, oProfile, mbContent)("id"))
            msTo = Directory.CreateDirectory(Path.Combine(F.Folder, "to", Guid.NewGuid.ToString("N"))).FullName
            ' Through its public properties, as a caller sets them (010's IManageHandler reads the same
            ' values from the iManage configuration and the handler's settings).
            NSIManageHandler.IManageServer = F.Server.Address
            NSIManageHandler.IManageUser = "jdoe"
            NSIManageHandler.IManagePassword = "s3cret"
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Globals.S32BitPath makes a KHData, which leaves a connection string that later tests
            ' would try to open (Mono's OleDbConnection then fails in its finalizer).
            GalvoNix.KHData.FullReset(False)
            NSIManageHandler.IManageServer = String.Empty
            NSIManageHandler.IManageUser = Nothing
            NSIManageHandler.IManagePassword = Nothing
        End Sub

        ' The answer is the fetched file's path, which GetDocument then opens; a refused logon
        ' answers "" (GetDocument's "no file") and fetches nothing.
        <Fact>
        Public Sub GetIMDocument_FetchesSameBytes_WrongPasswordGivesEmpty()
            Dim sFile As String = NSIManageHandler.GetIMDocument(msDocId, msTo)
            Assert.Equal(msTo, Path.GetDirectoryName(sFile))
            Assert.Equal(mbContent, File.ReadAllBytes(sFile))
            File.Delete(sFile)
            NSIManageHandler.IManagePassword = "wrong"
            Assert.Equal("", NSIManageHandler.GetIMDocument(msDocId, msTo))
            Assert.Empty(Directory.GetFiles(msTo))
        End Sub

        ' The request file carries the user's password, so it is removed once the handler has run.
        <Fact>
        Public Sub GetIMDocument_LeavesNoRequestFile()
            NSIManageHandler.GetIMDocument(msDocId, msTo)
            Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "IMHandler32", "Request.xml")))
        End Sub

        <Fact>
        Public Sub CheckoutDocument_FetchesSameBytesAndChecksOut()
            Dim sFile As String = NSIManageHandler.CheckoutDocument(msDocId, msTo)
            Assert.Equal(mbContent, File.ReadAllBytes(sFile))
            Dim oDoc As Dictionary(Of String, Object) = Nothing
            F.Server.Store.FindDocument(msDocId, oDoc)
            Assert.True(CBool(oDoc("is_checked_out")))
        End Sub
    End Class
End Namespace
