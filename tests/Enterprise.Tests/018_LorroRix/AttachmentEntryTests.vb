Imports System.IO
Imports System.Threading
Imports LorroRix
Imports Xunit

Namespace LorroRixTests
    ''' <summary>
    ''' AttachmentEntry, as the add-in's save thread uses it after copying each entry into the case:
    ''' DeletedAddedEmail (run on its own STA thread) after a successful copy, the status subs after a
    ''' failed one.
    ''' </summary>
    Public Class AttachmentEntryTests
        <Fact>
        Public Sub DeletedAddedEmail_DeletesOnlyTheEmailsLocalCopy()
            Dim sDir As String = Path.Combine(Path.GetTempPath, "LorroRixAE_" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(sDir)
            Try
                Dim oMail As New AttachmentEntry With {.FilePath = Path.Combine(sDir, "mail.msg"), .IsMainMailFile = True}
                Dim oFwd As New AttachmentEntry With {.FilePath = Path.Combine(sDir, "fwd.EML")}
                Dim oPdf As New AttachmentEntry With {.FilePath = Path.Combine(sDir, "report.pdf")}
                For Each o In {oMail, oFwd, oPdf}
                    File.WriteAllText(o.FilePath, "x")
                    File.SetAttributes(o.FilePath, FileAttributes.ReadOnly)
                    Dim t As New Thread(AddressOf o.DeletedAddedEmail)
                    t.SetApartmentState(ApartmentState.STA)
                    t.Start()
                    t.Join()
                Next
                oMail.DeletedAddedEmail() ' already gone: no error
                Assert.False(File.Exists(oMail.FilePath))
                Assert.False(File.Exists(oFwd.FilePath))
                Assert.True(File.Exists(oPdf.FilePath))
                File.SetAttributes(oPdf.FilePath, FileAttributes.Normal)
            Finally
                Directory.Delete(sDir, True)
            End Try
        End Sub
    End Class
End Namespace
