' Stand-in for DevExpress.Xpf.PdfViewer: PdfViewerControl (loads the PDF it is given, through PdfPig), ZoomMode, CommandBarStyle, MissingOrInvalidPdfPasswordException.
Imports System.Windows.Controls
Imports UglyToad.PdfPig

<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/pdf", "DevExpress.Xpf.PdfViewer")>

Namespace DevExpress.Xpf.PdfViewer

    Public Enum ZoomMode
        Custom
        ActualSize
    End Enum

    Public Enum CommandBarStyle
        Bars
        Ribbon
    End Enum

    ''' <summary>Thrown when the document asks for a password that was not given or is wrong.</summary>
    Public Class MissingOrInvalidPdfPasswordException
        Inherits Exception
        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' WPF control that holds one PDF document. Setting DocumentSource to a file path opens the
    ''' file: an encrypted file that needs a password throws MissingOrInvalidPdfPasswordException,
    ''' a file that is no readable PDF throws. Pages are not drawn.
    ''' </summary>
    Public Class PdfViewerControl
        Inherits Control

        Private moDocumentSource As Object
        Public Property ZoomMode As ZoomMode = ZoomMode.Custom
        Public Property CommandBarStyle As CommandBarStyle = CommandBarStyle.Bars

        Public Property DocumentSource As Object
            Get
                Return moDocumentSource
            End Get
            Set(ByVal value As Object)
                If TypeOf value Is String Then
                    Try
                        Using oDocument As PdfDocument = PdfDocument.Open(CStr(value))
                        End Using
                    Catch ex As UglyToad.PdfPig.Exceptions.PdfDocumentEncryptedException
                        Throw New MissingOrInvalidPdfPasswordException(ex.Message, ex)
                    End Try
                End If
                moDocumentSource = value
            End Set
        End Property
    End Class

End Namespace
