' Stands in for Aspose.Slides (Presentation and its save formats): presentations are converted by LibreOffice.

Namespace Aspose.Slides

    ''' <summary>A presentation file, saved in another format through LibreOffice.</summary>
    Public Class Presentation
        Implements IDisposable

        Private ReadOnly mFile As String

        Public Sub New(file As String)
            If Not IO.File.Exists(file) Then Throw New IO.FileNotFoundException("File not found", file)
            mFile = file
        End Sub

        Public Sub Save(fileName As String, format As Export.SaveFormat)
            Select Case format
                Case Export.SaveFormat.Pdf : Aspose.Office.Convert(mFile, "pdf:impress_pdf_Export", fileName)
                Case Export.SaveFormat.Html : Aspose.Office.Convert(mFile, "html:impress_html_Export", fileName)
                Case Export.SaveFormat.Pptx : Aspose.Office.Convert(mFile, "pptx:Impress MS PowerPoint 2007 XML", fileName)
                ' Ppt and Xps throw here, while Aspose.Slides can save a presentation in both
                ' formats.
                Case Else : Throw New NotSupportedException("Saving a presentation as " & format.ToString & " is not available.")
            End Select
        End Sub

        ''' <summary>
        ''' Does nothing in this stub.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Aspose.Slides.Export
    Public Enum SaveFormat
        Ppt = 0
        Pdf = 1
        Xps = 2
        Pptx = 3
        Html = 13
    End Enum
End Namespace
