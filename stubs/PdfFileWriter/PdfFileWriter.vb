' Stands in for PdfFileWriter (PdfDocument, PdfPage, PdfContents, PdfImage): writes image pages to a new PDF through PDFsharp.
Imports PdfSharp.Drawing

Namespace PdfFileWriter

    Public Enum PaperType
        A4
        Letter
    End Enum

    Public Enum UnitOfMeasure
        Point
        Inch
        cm
        mm
    End Enum

    Public Enum PaintOp
        NoOperator
        Fill
        Stroke
        CloseFillStroke
        ClipPathWnr
        ClipPathEor
    End Enum

    Public Class SizeD
        Public Property Width As Double
        Public Property Height As Double
    End Class

    Public Class PdfRectangle
        Public Property Left As Double
        Public Property Bottom As Double
        Public Property Right As Double
        Public Property Top As Double
        Public ReadOnly Property Width As Double
            Get
                Return Right - Left
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Return Top - Bottom
            End Get
        End Property
    End Class

    ''' <summary>A PDF file in the making: pages are added by PdfPage and written by CreateFile.</summary>
    Public Class PdfDocument
        Implements IDisposable

        Friend ReadOnly Doc As New PdfSharp.Pdf.PdfDocument()
        Friend ReadOnly ScaleFactor As Double
        Friend ReadOnly FileName As String
        Friend ReadOnly Pages As New List(Of PdfPage)

        ''' <summary>
        ''' Paper and Landscape are ignored here, and each PdfPage takes its size from its own
        ''' arguments, whereas the library keeps them as the document's default page size.
        ''' </summary>
        Public Sub New(Paper As PaperType, Landscape As Boolean, Unit As UnitOfMeasure, FileName As String)
            Me.FileName = FileName
            Select Case Unit
                Case UnitOfMeasure.Inch : ScaleFactor = 72
                Case UnitOfMeasure.cm : ScaleFactor = 72 / 2.54
                Case UnitOfMeasure.mm : ScaleFactor = 72 / 25.4
                Case Else : ScaleFactor = 1
            End Select
        End Sub

        Friend Shared Function PaperSize(Paper As PaperType, Landscape As Boolean) As SizeD
            Dim s As New SizeD
            If Paper = PaperType.Letter Then
                s.Width = 612 : s.Height = 792
            Else
                s.Width = 595 : s.Height = 842
            End If
            If Landscape Then
                Dim w As Double = s.Width : s.Width = s.Height : s.Height = w
            End If
            Return s
        End Function

        Public Sub CreateFile()
            For Each p As PdfPage In Pages
                p.Render()
            Next
            Doc.Save(FileName)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Doc.Dispose()
        End Sub
    End Class

    ''' <summary>A page; its PageSize is in points, whatever the document's unit of measure.</summary>
    Public Class PdfPage
        Friend ReadOnly Owner As PdfDocument
        Friend ReadOnly Contents As New List(Of PdfContents)
        Public ReadOnly Property PageSize As SizeD

        Public Sub New(Document As PdfDocument, Paper As PaperType, Landscape As Boolean)
            Owner = Document
            PageSize = PdfDocument.PaperSize(Paper, Landscape)
            Document.Pages.Add(Me)
        End Sub

        Friend Sub Render()
            Dim p As PdfSharp.Pdf.PdfPage = Owner.Doc.AddPage()
            p.Width = XUnit.FromPoint(PageSize.Width)
            p.Height = XUnit.FromPoint(PageSize.Height)
            Using g As XGraphics = XGraphics.FromPdfPage(p)
                For Each c As PdfContents In Contents
                    For Each op As Action(Of XGraphics, Double, Double) In c.Ops
                        op(g, Owner.ScaleFactor, p.Height.Point)
                    Next
                Next
            End Using
        End Sub
    End Class

    ''' <summary>Drawing operations on a page, kept until the file is written. Coordinates are from the bottom left.</summary>
    Public Class PdfContents
        Friend ReadOnly Ops As New List(Of Action(Of XGraphics, Double, Double))
        Private ReadOnly mStates As New Stack(Of XGraphicsState)

        Public Sub New(Page As PdfPage)
            Page.Contents.Add(Me)
        End Sub

        Public Sub SaveGraphicsState()
            Ops.Add(Sub(g, k, h) mStates.Push(g.Save()))
        End Sub

        Public Sub RestoreGraphicsState()
            Ops.Add(Sub(g, k, h) g.Restore(mStates.Pop()))
        End Sub

        Public Sub DrawRectangle(OriginX As Double, OriginY As Double, Width As Double, Height As Double, PP As PaintOp)
            Ops.Add(Sub(g, k, h)
                        Dim r As New XRect(OriginX * k, h - (OriginY + Height) * k, Width * k, Height * k)
                        Select Case PP
                            Case PaintOp.ClipPathEor, PaintOp.ClipPathWnr : g.IntersectClip(r)
                            ' This always fills in black, whereas the library fills with the
                            ' colour set earlier on the contents.
                            Case PaintOp.Fill : g.DrawRectangle(XBrushes.Black, r)
                            Case PaintOp.NoOperator
                            ' Stroke and CloseFillStroke both only outline the rectangle with a
                            ' thin black pen here, whereas in PDF CloseFillStroke also fills it,
                            ' and the library strokes with the set colour and line width.
                            Case Else : g.DrawRectangle(XPens.Black, r)
                        End Select
                    End Sub)
        End Sub

        Public Sub DrawImage(Image As PdfImage, OriginX As Double, OriginY As Double, Width As Double, Height As Double)
            Dim bytes As Byte() = Image.Bytes
            Ops.Add(Sub(g, k, h)
                        Using img As XImage = XImage.FromStream(New IO.MemoryStream(bytes))
                            g.DrawImage(img, OriginX * k, h - (OriginY + Height) * k, Width * k, Height * k)
                        End Using
                    End Sub)
        End Sub
    End Class

    ''' <summary>An image file read for drawing on pages.</summary>
    Public Class PdfImage
        Implements IDisposable

        Friend Bytes As Byte()
        Private ReadOnly mWidthPx As Integer
        Private ReadOnly mHeightPx As Integer

        Public Sub New(Document As PdfDocument, ImageFileName As String, Options As Object)
            Bytes = IO.File.ReadAllBytes(ImageFileName)
            Using img As XImage = XImage.FromStream(New IO.MemoryStream(Bytes))
                mWidthPx = img.PixelWidth
                mHeightPx = img.PixelHeight
            End Using
        End Sub

        ''' <summary>Largest rectangle of the image's aspect ratio inside Width x Height, placed by Alignment.</summary>
        Public Function ImageSizePosition(Width As Double, Height As Double, Alignment As System.Drawing.ContentAlignment) As PdfRectangle
            Dim w As Double = Width, hgt As Double = Height
            If mWidthPx * Height > mHeightPx * Width Then
                hgt = Width * mHeightPx / mWidthPx
            Else
                w = Height * mWidthPx / mHeightPx
            End If
            Dim x As Double = 0, y As Double = 0
            Select Case Alignment
                Case Drawing.ContentAlignment.TopLeft, Drawing.ContentAlignment.TopCenter, Drawing.ContentAlignment.TopRight : y = Height - hgt
                Case Drawing.ContentAlignment.MiddleLeft, Drawing.ContentAlignment.MiddleCenter, Drawing.ContentAlignment.MiddleRight : y = (Height - hgt) / 2
            End Select
            Select Case Alignment
                Case Drawing.ContentAlignment.TopRight, Drawing.ContentAlignment.MiddleRight, Drawing.ContentAlignment.BottomRight : x = Width - w
                Case Drawing.ContentAlignment.TopCenter, Drawing.ContentAlignment.MiddleCenter, Drawing.ContentAlignment.BottomCenter : x = (Width - w) / 2
            End Select
            Return New PdfRectangle With {.Left = x, .Bottom = y, .Right = x + w, .Top = y + hgt}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Bytes = Nothing
        End Sub
    End Class

End Namespace
