' Stands in for Aspose.Imaging (Image, image options, WebPImage): raster images loaded, turned and saved through System.Drawing.

Namespace Aspose.Imaging

    ''' <summary>
    ''' Loads, rotates and saves raster images through System.Drawing. Loading decodes the file into
    ''' a bitmap and copies it, so the file stream can close. Saving uses the option class's format
    ''' or the loaded format, falling back to PNG. The rotation enum holds only the four unflipped
    ''' rotations, with values matching System.Drawing's, unlike Aspose, which also offers flipped
    ''' variants.
    ''' </summary>
    Public Enum RotateFlipType
        RotateNoneFlipNone = 0
        Rotate90FlipNone = 1
        Rotate180FlipNone = 2
        Rotate270FlipNone = 3
    End Enum

    Public MustInherit Class ImageOptionsBase
        Friend MustOverride ReadOnly Property Format As System.Drawing.Imaging.ImageFormat
    End Class

    ''' <summary>A raster image held as a System.Drawing bitmap; Save without options keeps the format it was loaded in.</summary>
    Public Class Image
        Implements IDisposable

        Friend Bitmap As System.Drawing.Bitmap
        Friend ReadOnly LoadedFormat As System.Drawing.Imaging.ImageFormat

        Protected Sub New(file As String)
            Using f As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read)
                Using b As New System.Drawing.Bitmap(f)
                    LoadedFormat = b.RawFormat
                    Bitmap = New System.Drawing.Bitmap(b)
                End Using
            End Using
        End Sub

        Public Shared Function Load(file As String) As Image
            Return New Image(file)
        End Function

        Public ReadOnly Property Width As Integer
            Get
                Return Bitmap.Width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return Bitmap.Height
            End Get
        End Property

        Public Sub RotateFlip(rotateFlipType As RotateFlipType)
            Bitmap.RotateFlip(CType(CInt(rotateFlipType), System.Drawing.RotateFlipType))
        End Sub

        Private ReadOnly Property SaveFormat As System.Drawing.Imaging.ImageFormat
            Get
                If LoadedFormat.Guid = System.Drawing.Imaging.ImageFormat.Jpeg.Guid Then Return System.Drawing.Imaging.ImageFormat.Jpeg
                If LoadedFormat.Guid = System.Drawing.Imaging.ImageFormat.Bmp.Guid Then Return System.Drawing.Imaging.ImageFormat.Bmp
                If LoadedFormat.Guid = System.Drawing.Imaging.ImageFormat.Gif.Guid Then Return System.Drawing.Imaging.ImageFormat.Gif
                Return System.Drawing.Imaging.ImageFormat.Png
            End Get
        End Property

        Public Sub Save(stream As IO.Stream)
            Bitmap.Save(stream, SaveFormat)
        End Sub

        Public Sub Save(file As String)
            Bitmap.Save(file, SaveFormat)
        End Sub

        Public Sub Save(file As String, options As ImageOptionsBase)
            Bitmap.Save(file, options.Format)
        End Sub

        Public Sub Save(stream As IO.Stream, options As ImageOptionsBase)
            Bitmap.Save(stream, options.Format)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Bitmap IsNot Nothing Then Bitmap.Dispose()
            Bitmap = Nothing
        End Sub
    End Class

    ''' <summary>Prepares image bytes for PDFsharp: JPEG and PNG pass as they are, other formats are re-encoded as PNG.</summary>
    Friend NotInheritable Class ImageBytes
        Private Sub New()
        End Sub
        Friend Shared Function ForPdf(ab As Byte()) As Byte()
            If ab.Length > 3 AndAlso ab(0) = &HFF AndAlso ab(1) = &HD8 Then Return ab
            If ab.Length > 8 AndAlso ab(0) = &H89 AndAlso ab(1) = &H50 AndAlso ab(2) = &H4E AndAlso ab(3) = &H47 Then Return ab
            Using b As New System.Drawing.Bitmap(New IO.MemoryStream(ab))
                Using m As New IO.MemoryStream
                    b.Save(m, System.Drawing.Imaging.ImageFormat.Png)
                    Return m.ToArray
                End Using
            End Using
        End Function
    End Class

End Namespace

Namespace Aspose.Imaging.ImageOptions
    Public Class BmpOptions
        Inherits ImageOptionsBase
        Friend Overrides ReadOnly Property Format As System.Drawing.Imaging.ImageFormat
            Get
                Return System.Drawing.Imaging.ImageFormat.Bmp
            End Get
        End Property
    End Class
    Public Class JpegOptions
        Inherits ImageOptionsBase
        Friend Overrides ReadOnly Property Format As System.Drawing.Imaging.ImageFormat
            Get
                Return System.Drawing.Imaging.ImageFormat.Jpeg
            End Get
        End Property
    End Class
End Namespace

Namespace Aspose.Imaging.FileFormats.Webp
    ''' <summary>A WebP image, as far as the platform's image decoder reads it.</summary>
    Public Class WebPImage
        Inherits Image
        Public Sub New(file As String)
            MyBase.New(file)
        End Sub
    End Class
End Namespace
