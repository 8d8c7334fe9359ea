' Stands in for Aspose.Html (HTMLDocument, XpsSaveOptions, Converter): HTML documents; XPS output is not available here.

Namespace Aspose.Html

    Public Class HTMLDocument
        Implements IDisposable
        Friend ReadOnly File As String
        Public Sub New(address As String)
            If Not IO.File.Exists(address) Then Throw New IO.FileNotFoundException("File not found", address)
            File = address
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Aspose.Html.Saving
    Public Class XpsSaveOptions
    End Class
End Namespace

Namespace Aspose.Html.Converters
    Public NotInheritable Class Converter
        Private Sub New()
        End Sub
        ''' <summary>No XPS writer exists on this platform: the conversion fails with NotSupportedException.</summary>
        Public Shared Sub ConvertHTML(document As HTMLDocument, options As Saving.XpsSaveOptions, outputPath As String)
            Throw New NotSupportedException("HTML to XPS is not available: " & IO.Path.GetFileName(document.File))
        End Sub
    End Class
End Namespace
