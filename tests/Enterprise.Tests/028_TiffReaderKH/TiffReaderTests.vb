Imports System.Drawing
Imports System.IO
Imports TiffReaderKH
Imports Xunit

Public Class TiffReaderTests
    Implements IDisposable
    ''' <summary>
    ''' Each test gets a fresh instance, because xUnit creates one per test, so each test writes its
    ''' own uniquely named temporary file.
    ''' </summary>
    Private ReadOnly msFile As String = Path.Combine(Path.GetTempPath, "TiffReaderTests_" & Guid.NewGuid.ToString("N") & ".tif")

    Public Sub New()
        ' Two pages, written as a plain uncompressed RGB TIFF (libgdiplus cannot save multi-page
        ' files): 30x20 red, then 10x40 blue.
        Dim oPages = {(W:=30, H:=20, C:=Color.Red), (W:=10, H:=40, C:=Color.Blue)}
        Using w As New BinaryWriter(File.Create(msFile))
            ' The header is "II" for little-endian byte order, then the TIFF magic number 42, then
            ' offset 8 to the first IFD, which starts right after these eight bytes.
            w.Write(New Byte() {&H49, &H49, 42, 0}) : w.Write(8UI)
            For i As Integer = 0 To oPages.Length - 1
                Dim p = oPages(i)
                ' The bits-per-sample array sits just past the IFD: 2 bytes for the entry count, 9
                ' entries of 12 bytes, and 4 bytes for the next-IFD offset. For page 0 at offset 8
                ' that gives 8+2+108+4 = 122, pixel data at 128, and 30*20*3 = 1800 bytes.
                Dim nBps As UInteger = CUInt(w.BaseStream.Position) + 2 + 9 * 12 + 4
                Dim nData As UInteger = nBps + 6
                Dim nLen As UInteger = CUInt(p.W * p.H * 3)
                w.Write(9US)
                ' The entries are in ascending tag order, as TIFF requires. Compression 1 is none,
                ' photometric 2 is RGB, samples per pixel is 3, and rows per strip equals the
                ' height, so each page is one strip.
                For Each e In {(256, 3, 1, CUInt(p.W)), (257, 3, 1, CUInt(p.H)), (258, 3, 3, nBps), (259, 3, 1, 1UI), (262, 3, 1, 2UI),
                               (273, 4, 1, nData), (277, 3, 1, 3UI), (278, 3, 1, CUInt(p.H)), (279, 4, 1, nLen)}
                    w.Write(CUShort(e.Item1)) : w.Write(CUShort(e.Item2)) : w.Write(CUInt(e.Item3)) : w.Write(e.Item4)
                Next
                ' The next page's IFD starts straight after this page's pixels (128+1800 = 1928
                ' for page 0), and 0 ends the chain.
                w.Write(If(i = oPages.Length - 1, 0UI, nData + nLen))
                ' These six bytes fill the slot at nBps, so the pixel data lands exactly at nData.
                w.Write(New UShort() {8, 8, 8}.SelectMany(Function(n) BitConverter.GetBytes(n)).ToArray())
                For n As Integer = 1 To p.W * p.H
                    w.Write(New Byte() {p.C.R, p.C.G, p.C.B})
                Next
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' File.Delete does not throw when the file is already gone, so a test may delete the file
        ' itself.
        File.Delete(msFile)
    End Sub

    <Fact>
    Public Sub ReadsEveryPageAtItsOwnSize()
        Assert.Equal(2, TiffReader.PageCount(msFile))
        Using oPage As Bitmap = TiffReader.GetPage(msFile, 1)
            Assert.Equal(New Size(10, 40), oPage.Size)
            ' The point (5, 20) lies inside the 10x40 page, so it checks the second page's colour.
            Assert.Equal(Color.Blue.ToArgb, oPage.GetPixel(5, 20).ToArgb)
        End Using
        Using oPage As Bitmap = TiffReader.GetPage(msFile, 0)
            Assert.Equal(Color.Red.ToArgb, oPage.GetPixel(15, 10).ToArgb)
        End Using
        ' The file is not kept locked.
        File.Delete(msFile)
    End Sub

    <Fact>
    Public Sub PageOutsideTheFileThrows()
        ' Pages are numbered from zero, so index 2 is past the second and last page.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() TiffReader.GetPage(msFile, 2))
    End Sub
End Class
