' Hosts a DevExpress PDF viewer that gets its document through DocumentSource, and a mouse handler
' later switches it to the ribbon layout.
Imports DevExpress.Xpf.PdfViewer

Public Class EvlavelPDFPreviewer
    Public WriteOnly Property DocumentSource As String
        Set(ByVal value As String)
            PDFPreviewer.DocumentSource = value
        End Set
    End Property

    Private Sub ShowRibbon(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' Collapsing the trigger element stops it from taking further mouse events once the ribbon
        ' is shown.
        gShowRibbon.Visibility = Windows.Visibility.Collapsed
        PDFPreviewer.ZoomMode = DevExpress.Xpf.PdfViewer.ZoomMode.ActualSize
        PDFPreviewer.CommandBarStyle = DevExpress.Xpf.PdfViewer.CommandBarStyle.Ribbon
    End Sub
End Class
