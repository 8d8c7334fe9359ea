Imports System.IO
Imports System.Text
Imports SelvoVan
Imports Xunit

Namespace SelvoVanTests
    Public Class MUPDFWrapperTests
        ' Writes a 200x100 pt PDF whose first page has its left half filled black; a second page is
        ' blank. With bEncrypt the trailer names a Standard security handler the empty password fails.
        Private Shared Function MakePdf(bEncrypt As Boolean) As String
            Dim asObjects As New List(Of String) From {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R 5 0 R] /Count 2 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 200 100] /Contents 4 0 R >>",
                "<< /Length 16 >>" & vbLf & "stream" & vbLf & "0 0 100 100 re f" & vbLf & "endstream",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 200 100] >>"}
            Dim sTrailer As String = "/Size " & (asObjects.Count + 1) & " /Root 1 0 R"
            If bEncrypt Then
                asObjects.Add("<< /Filter /Standard /V 1 /R 2 /O <" & New String("A"c, 64) & "> /U <" & New String("B"c, 64) & "> /P -4 >>")
                sTrailer = "/Size " & (asObjects.Count + 1) & " /Root 1 0 R /Encrypt 6 0 R /ID [<0123456789ABCDEF0123456789ABCDEF> <0123456789ABCDEF0123456789ABCDEF>]"
            End If
            Dim oPdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim oXref As New StringBuilder("xref" & vbLf & "0 " & (asObjects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For i As Integer = 0 To asObjects.Count - 1
                oXref.Append(oPdf.Length.ToString("0000000000") & " 00000 n " & vbLf)
                oPdf.Append((i + 1) & " 0 obj" & vbLf & asObjects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim nXref As Integer = oPdf.Length
            oPdf.Append(oXref).Append("trailer" & vbLf & "<< " & sTrailer & " >>" & vbLf & "startxref" & vbLf & nXref & vbLf & "%%EOF" & vbLf)
            Dim sPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
            File.WriteAllText(sPath, oPdf.ToString(), Encoding.ASCII)
            Return sPath
        End Function

        ' The viewer's path: open, count, render page 0 at 144 dpi (black left half, white right), close.
        <Fact>
        Public Sub OpensCountsRendersAndCloses()
            Dim sPdf As String = MakePdf(False)
            Try
                Assert.Equal(MUPDFWrapper.openfileresult.open_success, MUPDFWrapper.openfile(sPdf))
                Assert.Equal(2, MUPDFWrapper.PageCount())
                Using oBitmap As System.Drawing.Bitmap = MUPDFWrapper.PageBitmap(0)
                    Assert.Equal(400, oBitmap.Width)
                    Assert.Equal(200, oBitmap.Height)
                    Assert.True(oBitmap.GetPixel(50, 100).R < 64)
                    Assert.True(oBitmap.GetPixel(350, 100).R > 192)
                End Using
                ' A page past the end cannot be loaded and gives Nothing.
                Assert.Null(MUPDFWrapper.PageBitmap(2))
                MUPDFWrapper.closefile()
                Assert.Equal(0, MUPDFWrapper.PageCount())
            Finally
                File.Delete(sPdf)
            End Try
        End Sub

        ' A file without the %PDF signature, and one with it whose body is no PDF, both fail and leave nothing open.
        <Theory>
        <InlineData("plain text, not a document")>
        <InlineData("%PDF-1.4 then nothing a reader can parse")>
        Public Sub NonPdfFails(sContent As String)
            Dim sFile As String = Path.GetTempFileName()
            Try
                File.WriteAllText(sFile, sContent)
                Assert.Equal(MUPDFWrapper.openfileresult.failure, MUPDFWrapper.openfile(sFile))
                Assert.Equal(0, MUPDFWrapper.PageCount())
            Finally
                File.Delete(sFile)
            End Try
        End Sub

        ' A file the empty password cannot open is reported as password-protected and closed: the
        ' result the viewer reads as open_failure and answers with its password notice.
        <Fact>
        Public Sub EncryptedPdfIsPasswordProtected()
            Dim sPdf As String = MakePdf(True)
            Try
                Assert.Equal(MUPDFWrapper.openfileresult.open_failure, MUPDFWrapper.openfile(sPdf))
                Assert.Equal(0, MUPDFWrapper.PageCount())
            Finally
                File.Delete(sPdf)
            End Try
        End Sub
    End Class
End Namespace
