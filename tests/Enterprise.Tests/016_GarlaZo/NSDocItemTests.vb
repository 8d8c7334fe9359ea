Imports System.IO
Imports GarlaZo
Imports Xunit

Namespace GarlaZoTests
    Public Class NSDocItemTests
        Implements IDisposable
        Private ReadOnly msDir As String

        Public Sub New()
            NetworkSecurity.UseClientDocumentFolderSecurity = False
            NetworkSecurity.UsePrecedentsFolderSecurity = False
            msDir = Path.Combine(Path.GetTempPath(), "GarlaZoTests", Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(msDir)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            NetworkSecurity.DirectoryDelete(msDir, True, True)
        End Sub

        ' Viewer-only types are read-only by extension; others by a missing file or the attribute.
        <Fact>
        Public Sub IsReadOnly_ByTypeFileAndAttribute()
            Dim sDocx As String = Path.Combine(msDir, "letter.docx")
            Assert.True(New NSDocItem With {.FilePath = Path.Combine(msDir, "scan.pdf")}.IsReadOnly)
            Assert.True(New NSDocItem With {.FilePath = sDocx}.IsReadOnly)
            File.WriteAllText(sDocx, "x")
            Assert.False(New NSDocItem With {.FilePath = sDocx}.IsReadOnly)
            File.SetAttributes(sDocx, FileAttributes.ReadOnly)
            Assert.True(New NSDocItem With {.FilePath = sDocx}.IsReadOnly)
            Assert.True(New NSDocItem().IsReadOnly)
            Assert.False(New NSDocItem With {.IMDocID = "42", .Type = "DOCX"}.IsReadOnly)
            Assert.True(New NSDocItem With {.IMDocID = "42", .Type = "MSG"}.IsReadOnly)
        End Sub

        <Fact>
        Public Sub DocumentText_ReadsTextWithoutNulsAndSkipsPictures()
            Dim sTxt As String = Path.Combine(msDir, "note.txt")
            File.WriteAllText(sTxt, "ab" & ChrW(0) & "c")
            Assert.Equal("abc", New NSDocItem With {.FilePath = sTxt}.DocumentText)
            Dim sPng As String = Path.Combine(msDir, "pic.png")
            File.WriteAllText(sPng, "not text")
            Assert.Equal("", New NSDocItem With {.FilePath = sPng}.DocumentText)
        End Sub
    End Class

    Public Class NSIManageHandlerTests
        ' The REST decision is cached until ResetAPI; a non-REST setup always counts as connected,
        ' and with the integration off a matter check passes without any lookup.
        <Fact>
        Public Sub IsRestAPI_CachedUntilReset()
            Try
                NSIManageHandler.bImanageActive = True
                NSIManageHandler.IManageServer = "https://dms.example"
                NSIManageHandler.ResetAPI()
                Assert.True(NSIManageHandler.IsRestAPI)
                NSIManageHandler.IManageServer = "dmsserver"
                Assert.True(NSIManageHandler.IsRestAPI)
                NSIManageHandler.ResetAPI()
                Assert.False(NSIManageHandler.IsRestAPI)
                Assert.True(NSIManageHandler.IManageConnected)
                NSIManageHandler.bImanageActive = False
                Assert.True(NSIManageHandler.CheckImanageMatter("M1", ""))
            Finally
                NSIManageHandler.bImanageActive = False
                NSIManageHandler.IManageServer = String.Empty
                NSIManageHandler.ResetAPI()
            End Try
        End Sub
    End Class
End Namespace
