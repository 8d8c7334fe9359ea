Imports System.Drawing
Imports System.IO
Imports System.Windows.Threading
Imports GarlaZo
Imports TiffReaderKH

Partial Public Class PreviewControl

    ''' <summary>
    ''' Turns the temp copy sPreviewFile (or, when that is missing, the local file sSourceDoc) into
    ''' something the browser or the XPS viewer can show, and returns its URI; oDefault when there
    ''' is nothing to show. HTML gets the search hits marked, a PDF gets the search terms as a
    ''' "#search=" fragment, a TIFF becomes PrepareDocForPreview.png (all pages, one below the
    ''' other) in the system temp folder, and any other type is converted to PDF.
    ''' </summary>
    Private Function GetPreviewDoc(ByVal sPreviewFile As String, ByVal sSourceDoc As String, ByVal oDefault As Uri) As Uri
        If Not File.Exists(sPreviewFile) Then
            If String.IsNullOrEmpty(sSourceDoc) OrElse Not File.Exists(sSourceDoc) Then Return oDefault
            sPreviewFile = sSourceDoc
        End If
        Select Case Path.GetExtension(sPreviewFile).ToLower()
            Case ".htm", ".html"
                GetFileHits(sPreviewFile)
                Return New Uri(sPreviewFile)
            Case ".pdf"
                If SearchText IsNot Nothing AndAlso SearchText.Count > 0 Then
                    Return New Uri(sPreviewFile & "#search=" & String.Join(" ", SearchText))
                End If
                Return New Uri(sPreviewFile)
            Case ".xps", ".txt", ".xml", ".jpg", ".jpeg", ".png", ".bmp", ".gif"
                Return New Uri(sPreviewFile)
            Case ".tif", ".tiff"
                Dim sImage As String = Path.Combine(Path.GetTempPath(), "PrepareDocForPreview.png")
                Dim oPages As New List(Of Bitmap)
                Try
                    For nPage As Integer = 0 To TiffReader.PageCount(sPreviewFile) - 1
                        oPages.Add(TiffReader.GetPage(sPreviewFile, nPage))
                    Next
                    Using oSheet As New Bitmap(oPages.Max(Function(p) p.Width), oPages.Sum(Function(p) p.Height))
                        Using oGraphics As Graphics = Graphics.FromImage(oSheet)
                            Dim nTop As Integer = 0
                            For Each oPage As Bitmap In oPages
                                oGraphics.DrawImage(oPage, 0, nTop, oPage.Width, oPage.Height)
                                nTop += oPage.Height
                            Next
                        End Using
                        oSheet.Save(sImage, Imaging.ImageFormat.Png)
                    End Using
                    Return New Uri(sImage)
                Catch
                    Return oDefault
                Finally
                    For Each oPage As Bitmap In oPages
                        oPage.Dispose()
                    Next
                End Try
            Case Else
                Dim oResult As LanneVan.ConverterResult = LanneVan.Pose.ConvertToPDF(sPreviewFile, Path.GetDirectoryName(sPreviewFile))
                If oResult IsNot Nothing AndAlso oResult.Response = LanneVan.Pose.ConverterResponse.ok AndAlso File.Exists(oResult.ConvertedFile) Then
                    Return New Uri(oResult.ConvertedFile)
                End If
                Return oDefault
        End Select
    End Function

    ''' <summary>
    ''' Runs on its own thread: builds the PDF mirror of the stored document. With the dispatcher
    ''' given, NetworkSecurity raises MirrorCreated on it, and MirrorCreated replays the pending
    ''' preview.
    ''' </summary>
    Private Sub GetPreview(ByVal nTrackReference As Integer, ByVal oDispatcher As Dispatcher)
        NetworkSecurity.FileCreateAzureMirror(nTrackReference, oDispatcher)
    End Sub

End Class
