Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Reads the pages of a TIFF file (one image frame per page) through System.Drawing. Pages count
''' from 0. The file is read into memory, so it is not kept locked.
''' </summary>
Public Class TiffReader

    ''' <summary>Number of pages in the file; a single-image file has 1.</summary>
    Public Shared Function PageCount(ByVal sFile As String) As Integer
        Using oStream As New MemoryStream(File.ReadAllBytes(sFile))
            Using oImage As Image = Image.FromStream(oStream)
                Return oImage.GetFrameCount(FrameDimension.Page)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A copy of page nPage as a 32-bit bitmap, at the page's own size. A page number outside the
    ''' file throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function GetPage(ByVal sFile As String, ByVal nPage As Integer) As Bitmap
        Using oStream As New MemoryStream(File.ReadAllBytes(sFile))
            Using oImage As Image = Image.FromStream(oStream)
                Dim nPages As Integer = oImage.GetFrameCount(FrameDimension.Page)
                If nPage < 0 OrElse nPage >= nPages Then
                    Throw New ArgumentOutOfRangeException(NameOf(nPage), "The file has " & nPages & " page(s)")
                End If
                oImage.SelectActiveFrame(FrameDimension.Page, nPage)
                Dim oPage As New Bitmap(oImage.Width, oImage.Height, PixelFormat.Format32bppArgb)
                Using oGraphics As Graphics = Graphics.FromImage(oPage)
                    oGraphics.Clear(Color.White)
                    oGraphics.DrawImage(oImage, 0, 0, oImage.Width, oImage.Height)
                End Using
                Return oPage
            End Using
        End Using
    End Function

End Class
