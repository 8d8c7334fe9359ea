' Stands in for Aspose.Pdf (Document, Page, collections, stamps, text absorbers, load options): PDF reading and writing through PDFsharp, text and images through PdfPig, HTML and XPS loading through LibreOffice.
Imports PdfSharp.Drawing
Imports PS = PdfSharp.Pdf
Imports Pig = UglyToad.PdfPig

Namespace Aspose.Pdf

    Public Enum SaveFormat
        Pdf = 0
        Doc = 1
        Xps = 2
        Html = 3
        DocX = 6
    End Enum

    Public Enum CryptoAlgorithm
        RC4x40
        RC4x128
        AESx128
        AESx256
    End Enum

    Public Enum Rotation
        None = 0
        on90 = 1
        on180 = 2
        on270 = 3
    End Enum

    Public Enum HorizontalAlignment
        None
        Left
        Center
        Right
        Justify
        FullJustify
    End Enum

    Public Class MarginInfo
        Public Property Left As Double
        Public Property Right As Double
        Public Property Top As Double
        Public Property Bottom As Double
        Public Sub New()
        End Sub
        Public Sub New(left As Double, bottom As Double, right As Double, top As Double)
            Me.Left = left : Me.Bottom = bottom : Me.Right = right : Me.Top = top
        End Sub
    End Class

    Public Class PageInfo
        Public Property Width As Double = 595
        Public Property Height As Double = 842
        Public Property Margin As New MarginInfo(72, 72, 72, 72)
    End Class

    ''' <summary>An RGB colour; two colours are equal when their RGB values are.</summary>
    Public Class Color
        Private ReadOnly mColor As System.Drawing.Color
        Private Sub New(c As System.Drawing.Color)
            mColor = System.Drawing.Color.FromArgb(255, c.R, c.G, c.B)
        End Sub
        Public Shared Function FromRgb(c As System.Drawing.Color) As Color
            Return New Color(c)
        End Function
        Public Shared Function FromRgb(r As Double, g As Double, b As Double) As Color
            Return New Color(System.Drawing.Color.FromArgb(CInt(r * 255), CInt(g * 255), CInt(b * 255)))
        End Function
        Public Function ToRgb() As System.Drawing.Color
            Return mColor
        End Function
        Public Shared ReadOnly Property White As Color
            Get
                Return New Color(System.Drawing.Color.White)
            End Get
        End Property
        Public Shared ReadOnly Property Black As Color
            Get
                Return New Color(System.Drawing.Color.Black)
            End Get
        End Property
        Public Shared Operator =(a As Color, b As Color) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.mColor.ToArgb = b.mColor.ToArgb
        End Operator
        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Color AndAlso Me = DirectCast(obj, Color)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return mColor.ToArgb
        End Function
        Friend ReadOnly Property XColor As XColor
            Get
                Return XColor.FromArgb(mColor.R, mColor.G, mColor.B)
            End Get
        End Property
    End Class

    Public Class LoadOptions
    End Class

    ''' <summary>HTML is laid out into PDF pages by LibreOffice; BasePath resolves relative links.</summary>
    Public Class HtmlLoadOptions
        Inherits LoadOptions
        ''' <summary>
        ''' BasePath and PageInfo are never read in this stub. Converted hands the file to
        ''' LibreOffice without them, unlike Aspose.Pdf, which lays the HTML out on the given page
        ''' size and finds linked resources from BasePath.
        ''' </summary>
        Public Property BasePath As String
        Public Property PageInfo As New PageInfo
        Public Sub New()
        End Sub
        Public Sub New(basePath As String)
            Me.BasePath = basePath
        End Sub
    End Class

    ''' <summary>XPS is read by LibreOffice's import filter.</summary>
    Public Class XpsLoadOptions
        Inherits LoadOptions
    End Class

    ''' <summary>A PDF document held by PDFsharp; its saved bytes are read by PdfPig for text and images.</summary>
    Public Class Document
        Implements IDisposable

        Friend Pdf As PS.PdfDocument
        Friend Source As Byte()
        Friend Password As String
        Friend StructureChanged As Boolean
        Private mPages As PageCollection

        Public Sub New()
            Pdf = New PS.PdfDocument()
            StructureChanged = True
            mPages = New PageCollection(Me)
        End Sub

        Public Sub New(filename As String)
            Me.New(IO.File.ReadAllBytes(filename), Nothing)
        End Sub

        Public Sub New(filename As String, password As String)
            Me.New(IO.File.ReadAllBytes(filename), password)
        End Sub

        Public Sub New(input As IO.Stream)
            Me.New(ReadAll(input), Nothing)
        End Sub

        Public Sub New(filename As String, options As LoadOptions)
            Me.New(Converted(filename, options), Nothing)
        End Sub

        Public Sub New(input As IO.Stream, options As LoadOptions)
            Me.New(ConvertedStream(input, options), Nothing)
        End Sub

        Private Sub New(bytes As Byte(), password As String)
            Me.Password = password
            Load(bytes)
            mPages = New PageCollection(Me)
        End Sub

        Private Shared Function ReadAll(input As IO.Stream) As Byte()
            Using m As New IO.MemoryStream
                If input.CanSeek Then input.Position = 0
                input.CopyTo(m)
                Return m.ToArray
            End Using
        End Function

        Private Shared Function ConvertedStream(input As IO.Stream, options As LoadOptions) As Byte()
            Dim sTmp As String = Aspose.Office.TempFile(input, If(TypeOf options Is XpsLoadOptions, "xps", "html"))
            Try
                Return Converted(sTmp, options)
            Finally
                Aspose.Office.DeleteQuietly(sTmp)
            End Try
        End Function

        Private Shared Function Converted(filename As String, options As LoadOptions) As Byte()
            If TypeOf options Is HtmlLoadOptions Then
                Return Aspose.Office.ConvertToBytes(filename, "pdf:writer_pdf_Export", "HTML (StarWriter)")
            ElseIf TypeOf options Is XpsLoadOptions Then
                Return Aspose.Office.ConvertToBytes(filename, "pdf:draw_pdf_Export")
            End If
            Return IO.File.ReadAllBytes(filename)
        End Function

        Private Sub Load(bytes As Byte())
            Source = bytes
            If String.IsNullOrEmpty(Password) Then
                Pdf = PS.IO.PdfReader.Open(New IO.MemoryStream(bytes), PS.IO.PdfDocumentOpenMode.Modify)
            Else
                Pdf = PS.IO.PdfReader.Open(New IO.MemoryStream(bytes), Password, PS.IO.PdfDocumentOpenMode.Modify)
            End If
            StructureChanged = False
        End Sub

        Public ReadOnly Property Pages As PageCollection
            Get
                Return mPages
            End Get
        End Property

        Public ReadOnly Property Form As Form
            Get
                Return New Form(If(Pdf.AcroForm Is Nothing, 0, Pdf.AcroForm.Fields.Count))
            End Get
        End Property

        ''' <summary>Draws what is waiting on the pages, writes the document and reloads it from the written bytes.</summary>
        Friend Function CurrentBytes() As Byte()
            If Not StructureChanged AndAlso Not mPages.HasPending AndAlso Source IsNot Nothing Then Return Source
            Aspose.SystemFontResolver.Install()
            mPages.Flush()
            Dim ab As Byte()
            Using m As New IO.MemoryStream
                Pdf.Save(m, False)
                ab = m.ToArray
            End Using
            Load(ab)
            mPages.Rebind()
            Return ab
        End Function

        ''' <summary>Bytes fit for PdfPig (which reads no encrypted files): the current document without its encryption.</summary>
        Friend Function ReadableBytes() As Byte()
            Dim ab As Byte() = CurrentBytes()
            If String.IsNullOrEmpty(Password) Then Return ab
            Using d As PS.PdfDocument = PS.IO.PdfReader.Open(New IO.MemoryStream(ab), Password, PS.IO.PdfDocumentOpenMode.Modify)
                d.SecurityHandler.SetEncryptionToNoneAndResetPasswords()
                Using m As New IO.MemoryStream
                    d.Save(m, False)
                    Return m.ToArray
                End Using
            End Using
        End Function

        Public Sub Save(outputFileName As String)
            IO.File.WriteAllBytes(outputFileName, CurrentBytes())
        End Sub

        Public Sub Save(output As IO.Stream)
            Dim ab As Byte() = CurrentBytes()
            output.Write(ab, 0, ab.Length)
        End Sub

        Public Sub Save(outputFileName As String, format As SaveFormat)
            Select Case format
                Case SaveFormat.Pdf
                    Save(outputFileName)
                Case SaveFormat.DocX, SaveFormat.Doc
                    Dim sTmp As String = Aspose.Office.TempName("pdf")
                    Try
                        IO.File.WriteAllBytes(sTmp, ReadableBytes())
                        Aspose.Office.Convert(sTmp, If(format = SaveFormat.DocX, "docx:MS Word 2007 XML", "doc:MS Word 97"), outputFileName, "writer_pdf_import")
                    Finally
                        Aspose.Office.DeleteQuietly(sTmp)
                    End Try
                Case SaveFormat.Html
                    Dim sTmp As String = Aspose.Office.TempName("pdf")
                    Try
                        IO.File.WriteAllBytes(sTmp, ReadableBytes())
                        Aspose.Office.Convert(sTmp, "html", outputFileName, "writer_pdf_import")
                    Finally
                        Aspose.Office.DeleteQuietly(sTmp)
                    End Try
                ' Only Pdf, Doc, DocX and Html are written here. Xps and any other format throw,
                ' whereas Aspose.Pdf saves to them.
                Case Else
                    Throw New NotSupportedException("Saving a PDF as " & format.ToString & " is not available.")
            End Select
        End Sub

        ''' <summary>Encrypts the document with the two passwords; permissions 0 permits nothing.</summary>
        Public Sub Encrypt(userPassword As String, ownerPassword As String, permissions As Integer, cryptoAlgorithm As CryptoAlgorithm)
            ' Permissions is taken here as a plain PDF bit mask. Bit 512, content extraction for
            ' accessibility, is not mapped to any setting, so only the seven listed bits have an
            ' effect.
            CurrentBytes()
            With Pdf.SecuritySettings
                .UserPassword = userPassword
                .OwnerPassword = ownerPassword
                .PermitPrint = (permissions And 4) <> 0
                .PermitModifyDocument = (permissions And 8) <> 0
                .PermitExtractContent = (permissions And 16) <> 0
                .PermitAnnotations = (permissions And 32) <> 0
                .PermitFormsFill = (permissions And 256) <> 0
                .PermitAssembleDocument = (permissions And 1024) <> 0
                .PermitFullQualityPrint = (permissions And 2048) <> 0
            End With
            Select Case cryptoAlgorithm
                Case CryptoAlgorithm.RC4x40 : Pdf.SecurityHandler.SetEncryptionToV1()
                Case CryptoAlgorithm.RC4x128 : Pdf.SecurityHandler.SetEncryptionToV2With128Bits()
                Case CryptoAlgorithm.AESx128 : Pdf.SecurityHandler.SetEncryptionToV4UsingAES()
                Case Else : Pdf.SecurityHandler.SetEncryptionToV5()
            End Select
            StructureChanged = True
            Dim ab As Byte() = CurrentBytesEncrypted(ownerPassword)
        End Sub

        Private Function CurrentBytesEncrypted(sPassword As String) As Byte()
            Dim ab As Byte()
            Using m As New IO.MemoryStream
                Pdf.Save(m, False)
                ab = m.ToArray
            End Using
            Password = sPassword
            Load(ab)
            mPages.Rebind()
            Return ab
        End Function

        ''' <summary>Compresses content streams and re-encodes JPEG images at the chosen quality and resolution.</summary>
        Public Sub OptimizeResources(options As Optimization.OptimizationOptions)
            ' Only content-stream compression and JPEG re-encoding happen here. UnembedFonts and
            ' ImageCompressionOptions.Version are never read, unlike Aspose.Pdf, which also drops
            ' unused objects and can unembed fonts.
            CurrentBytes()
            Pdf.Options.CompressContentStreams = True
            Pdf.Options.FlateEncodeMode = PS.PdfFlateEncodeMode.BestCompression
            Pdf.Options.NoCompression = False
            If options IsNot Nothing AndAlso options.ImageCompressionOptions.CompressImages Then
                For Each oPage As PS.PdfPage In Pdf.Pages
                    Optimization.ImageRecoder.Recode(oPage, options.ImageCompressionOptions)
                Next
            End If
            StructureChanged = True
        End Sub

        Public Sub OptimizeResources()
            OptimizeResources(New Optimization.OptimizationOptions)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Pdf IsNot Nothing Then Pdf.Dispose()
            Pdf = Nothing
        End Sub
    End Class

    Public Class Form
        Private ReadOnly mCount As Integer
        Friend Sub New(count As Integer)
            mCount = count
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mCount
            End Get
        End Property
    End Class

    ''' <summary>The pages of a document, numbered from 1.</summary>
    Public Class PageCollection
        Implements IEnumerable(Of Page)

        Private ReadOnly mOwner As Document
        Private ReadOnly mPages As New List(Of Page)

        Friend Sub New(owner As Document)
            mOwner = owner
            Rebind()
        End Sub

        Friend Sub Rebind()
            For i As Integer = 0 To mOwner.Pdf.PageCount - 1
                If i < mPages.Count Then
                    mPages(i).PdfPage = mOwner.Pdf.Pages(i)
                Else
                    mPages.Add(New Page(mOwner, mOwner.Pdf.Pages(i), False))
                End If
            Next
            While mPages.Count > mOwner.Pdf.PageCount
                mPages.RemoveAt(mPages.Count - 1)
            End While
        End Sub

        Friend ReadOnly Property HasPending As Boolean
            Get
                Return mPages.Any(Function(p) p.HasPending)
            End Get
        End Property

        Friend Sub Flush()
            For i As Integer = 0 To mPages.Count - 1
                mPages(i).Flush(i + 1)
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mPages.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Page
            Get
                Return mPages(index - 1)
            End Get
        End Property

        ''' <summary>Adds a blank A4 page.</summary>
        Public Function Add() As Page
            Dim p As PS.PdfPage = mOwner.Pdf.AddPage()
            p.Width = XUnit.FromPoint(595)
            p.Height = XUnit.FromPoint(842)
            Dim oPage As New Page(mOwner, p, True)
            mPages.Add(oPage)
            mOwner.StructureChanged = True
            Return oPage
        End Function

        ''' <summary>Appends copies of all pages of another document.</summary>
        Public Sub Add(pages As PageCollection)
            Dim ab As Byte() = pages.mOwner.ReadableBytes()
            Using oImport As PS.PdfDocument = PS.IO.PdfReader.Open(New IO.MemoryStream(ab), PS.IO.PdfDocumentOpenMode.Import)
                For Each p As PS.PdfPage In oImport.Pages
                    mPages.Add(New Page(mOwner, mOwner.Pdf.AddPage(p), False))
                Next
            End Using
            mOwner.StructureChanged = True
        End Sub

        Public Sub Add(page As Page)
            Dim ab As Byte() = page.Owner.ReadableBytes()
            Using oImport As PS.PdfDocument = PS.IO.PdfReader.Open(New IO.MemoryStream(ab), PS.IO.PdfDocumentOpenMode.Import)
                mPages.Add(New Page(mOwner, mOwner.Pdf.AddPage(oImport.Pages(page.Number - 1)), False))
            End Using
            mOwner.StructureChanged = True
        End Sub

        Public Sub Delete(index As Integer)
            mOwner.Pdf.Pages.RemoveAt(index - 1)
            mPages.RemoveAt(index - 1)
            mOwner.StructureChanged = True
        End Sub

        Public Sub Accept(absorber As Text.TextAbsorber)
            For Each p As Page In mPages
                p.Accept(absorber)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Page) Implements IEnumerable(Of Page).GetEnumerator
            Return mPages.GetEnumerator
        End Function

        Private Function NonGenericGetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mPages.GetEnumerator
        End Function
    End Class

    ''' <summary>One page. Paragraphs and stamps added to it are drawn when the document is written.</summary>
    Public Class Page
        Implements IDisposable

        Friend ReadOnly Owner As Document
        Friend PdfPage As PS.PdfPage
        Private ReadOnly mIsNew As Boolean
        Private ReadOnly mInfo As New PageInfo
        Private ReadOnly mParagraphs As New Paragraphs
        Friend ReadOnly Stamps As New List(Of PageNumberStamp)
        Friend ReadOnly Fragments As New List(Of Text.TextFragment)
        Private mDrawnParagraphs As Integer

        Friend Sub New(owner As Document, page As PS.PdfPage, isNew As Boolean)
            Me.Owner = owner
            PdfPage = page
            mIsNew = isNew
            If Not isNew Then
                mInfo.Width = page.MediaBox.Width
                mInfo.Height = page.MediaBox.Height
                mInfo.Margin = New MarginInfo(0, 0, 0, 0)
            End If
        End Sub

        Public ReadOnly Property Number As Integer
            Get
                Return Owner.Pages.ToList.IndexOf(Me) + 1
            End Get
        End Property

        ''' <summary>
        ''' Rotate is read-only in this stub, while Aspose.Pdf lets a caller set it to turn the
        ''' page.
        ''' </summary>
        Public ReadOnly Property Rotate As Rotation
            Get
                Select Case ((PdfPage.Rotate Mod 360) + 360) Mod 360
                    Case 90 : Return Rotation.on90
                    Case 180 : Return Rotation.on180
                    Case 270 : Return Rotation.on270
                    Case Else : Return Rotation.None
                End Select
            End Get
        End Property

        Public Property PageInfo As PageInfo
            Get
                Return mInfo
            End Get
            Set(value As PageInfo)
                mInfo.Width = value.Width : mInfo.Height = value.Height : mInfo.Margin = value.Margin
            End Set
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return mParagraphs
            End Get
        End Property

        Public ReadOnly Property Resources As Resources
            Get
                Return New Resources(Me)
            End Get
        End Property

        Friend ReadOnly Property HasPending As Boolean
            Get
                Return mParagraphs.Count > mDrawnParagraphs OrElse Stamps.Count > 0 OrElse Fragments.Count > 0 OrElse
                    (mIsNew AndAlso (Math.Abs(PdfPage.Width.Point - mInfo.Width) > 0.01 OrElse Math.Abs(PdfPage.Height.Point - mInfo.Height) > 0.01))
            End Get
        End Property

        ''' <summary>The PdfPig view of this page in the document as last written.</summary>
        Friend Function ReadPage(Of T)(reader As Func(Of Pig.Content.Page, T)) As T
            Dim iNumber As Integer = Number
            Using d = Pig.PdfDocument.Open(Owner.ReadableBytes())
                Return reader(d.GetPage(iNumber))
            End Using
        End Function

        Public Sub Accept(absorber As Text.TextAbsorber)
            absorber.Visit(Me)
        End Sub

        Public Sub Accept(absorber As Text.TextFragmentAbsorber)
            absorber.Visit(Me)
        End Sub

        ''' <summary>True when the page shows no text, no image and no drawing.</summary>
        Public Function IsBlank(fillThresholdFactor As Double) As Boolean
            ' fillThresholdFactor is ignored. A page counts as blank only with no letters, no
            ' images and no paths at all, so even a single white rectangle makes it non-blank.
            ' Aspose.Pdf instead treats the factor as the share of the page that may be filled and
            ' still count as blank.
            Return ReadPage(Function(p) p.Letters.Count = 0 AndAlso Not p.GetImages().Any() AndAlso p.ExperimentalAccess.Paths.Count = 0)
        End Function

        ''' <summary>The stamp is taken as it stands now; later changes to it do not reach this page.</summary>
        Public Sub AddStamp(stamp As PageNumberStamp)
            Stamps.Add(stamp.Clone)
        End Sub

        Friend Sub Flush(iNumber As Integer)
            If mIsNew Then
                PdfPage.Width = XUnit.FromPoint(mInfo.Width)
                PdfPage.Height = XUnit.FromPoint(mInfo.Height)
            End If
            If mParagraphs.Count = mDrawnParagraphs AndAlso Stamps.Count = 0 AndAlso Fragments.Count = 0 Then Return
            Dim dHeight As Double = PdfPage.Height.Point
            Using g As XGraphics = XGraphics.FromPdfPage(PdfPage, XGraphicsPdfPageOptions.Append)
                Dim dTop As Double = mInfo.Margin.Top
                Dim dBoxW As Double = mInfo.Width - mInfo.Margin.Left - mInfo.Margin.Right
                For i As Integer = mDrawnParagraphs To mParagraphs.Count - 1
                    Dim oImage As Image = TryCast(mParagraphs.List(i), Image)
                    If oImage Is Nothing Then Continue For
                    Using x As PdfSharp.Drawing.XImage = oImage.ToXImage
                        Dim w As Double = x.PixelWidth * oImage.ImageScale
                        Dim h As Double = x.PixelHeight * oImage.ImageScale
                        Dim dBoxH As Double = mInfo.Height - mInfo.Margin.Bottom - dTop
                        Dim k As Double = 1
                        If w > dBoxW AndAlso dBoxW > 0 Then k = dBoxW / w
                        If h * k > dBoxH AndAlso dBoxH > 0 Then k = dBoxH / h
                        g.DrawImage(x, mInfo.Margin.Left, dTop, w * k, h * k)
                        dTop += h * k
                    End Using
                Next
                mDrawnParagraphs = mParagraphs.Count
                For Each f As Text.TextFragment In Fragments
                    f.Draw(g, Me, dHeight)
                Next
                Fragments.Clear()
                For Each s As PageNumberStamp In Stamps
                    s.Draw(g, PdfPage, iNumber)
                Next
                Stamps.Clear()
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class BaseParagraph
    End Class

    Public Class Paragraphs
        Friend ReadOnly List As New List(Of BaseParagraph)
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As BaseParagraph
            Get
                Return List(index - 1)
            End Get
        End Property
        Public Sub Add(paragraph As BaseParagraph)
            List.Add(paragraph)
        End Sub
    End Class

    ''' <summary>An image paragraph: drawn from its stream at 1 point per pixel times ImageScale, shrunk to fit the page's margins.</summary>
    Public Class Image
        Inherits BaseParagraph
        Public Property ImageStream As IO.Stream
        Public Property File As String
        Public Property ImageScale As Double = 1

        Friend Function ToXImage() As PdfSharp.Drawing.XImage
            Dim ab As Byte()
            If ImageStream IsNot Nothing Then
                ImageStream.Position = 0
                Using m As New IO.MemoryStream
                    ImageStream.CopyTo(m)
                    ab = m.ToArray
                End Using
            Else
                ab = IO.File.ReadAllBytes(File)
            End If
            Return PdfSharp.Drawing.XImage.FromStream(New IO.MemoryStream(Imaging.ImageBytes.ForPdf(ab)))
        End Function
    End Class

    Public Class Resources
        Private ReadOnly mPage As Page
        Friend Sub New(page As Page)
            mPage = page
        End Sub
        Public ReadOnly Property Images As XImageCollection
            Get
                Return New XImageCollection(mPage.ReadPage(Function(p) p.GetImages().ToList))
            End Get
        End Property
    End Class

    Public Class XImageCollection
        Private ReadOnly mImages As List(Of Pig.Content.IPdfImage)
        Friend Sub New(images As List(Of Pig.Content.IPdfImage))
            mImages = images
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mImages.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As XImage
            Get
                Return New XImage(mImages(index - 1))
            End Get
        End Property
    End Class

    ''' <summary>An image found on a page; saved by decoding it through System.Drawing.</summary>
    Public Class XImage
        Private ReadOnly mImage As Pig.Content.IPdfImage
        Friend Sub New(image As Pig.Content.IPdfImage)
            mImage = image
        End Sub
        Public Sub Save(output As IO.Stream, format As System.Drawing.Imaging.ImageFormat)
            Dim ab As Byte() = Nothing
            If Not mImage.TryGetPng(ab) Then ab = mImage.RawBytes.ToArray
            Using b As New System.Drawing.Bitmap(New IO.MemoryStream(ab))
                b.Save(output, format)
            End Using
        End Sub
        Public Sub Save(output As IO.Stream)
            Save(output, System.Drawing.Imaging.ImageFormat.Jpeg)
        End Sub
    End Class

    ''' <summary>A footer of page numbers: '#' in Format becomes the page number counted from StartingNumber.</summary>
    Public Class PageNumberStamp
        Public Property Format As String = "#"
        Public Property StartingNumber As Integer = 1
        Public Property TopMargin As Double
        Public Property BottomMargin As Double = 20
        Public Property LeftMargin As Double
        Public Property RightMargin As Double
        Public Property HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Center
        Public Property TextAlignment As HorizontalAlignment = HorizontalAlignment.None
        Public Property WordWrapMode As Text.TextFormattingOptions.WordWrapMode
        Public Property MaxRowWidth As Double
        Public Property TextState As New Text.TextState

        Public Sub New()
        End Sub
        Public Sub New(format As String)
            Me.Format = format
        End Sub

        Friend Function Clone() As PageNumberStamp
            Dim o As PageNumberStamp = DirectCast(MemberwiseClone(), PageNumberStamp)
            o.TextState = TextState.Clone
            Return o
        End Function

        Friend Sub Draw(g As XGraphics, page As PS.PdfPage, iNumber As Integer)
            ' TopMargin, TextAlignment, WordWrapMode and MaxRowWidth are ignored here, unlike
            ' Aspose.Pdf, which uses them. The text is always drawn on one line, BottomMargin
            ' above the bottom edge. Every '#' becomes StartingNumber + iNumber - 1, so "Page #"
            ' on the third page with StartingNumber 1 reads "Page 3".
            Dim sText As String = Format.Replace("#", (StartingNumber + iNumber - 1).ToString)
            Dim oFont As XFont = TextState.ToXFont
            Dim w As Double = page.Width.Point, h As Double = page.Height.Point
            Dim sz As XSize = g.MeasureString(sText, oFont)
            Dim y As Double = h - BottomMargin - sz.Height
            Dim x As Double
            Select Case HorizontalAlignment
                Case HorizontalAlignment.Right : x = w - RightMargin - sz.Width
                Case HorizontalAlignment.Left : x = LeftMargin
                Case Else : x = (w - sz.Width) / 2
            End Select
            If TextState.BackgroundColor IsNot Nothing Then g.DrawRectangle(New XSolidBrush(TextState.BackgroundColor.XColor), x, y, sz.Width, sz.Height)
            g.DrawString(sText, oFont, New XSolidBrush(If(TextState.ForegroundColor, Color.Black).XColor), New XRect(x, y, sz.Width, sz.Height), XStringFormats.TopLeft)
        End Sub
    End Class

    ''' <summary>A link to a page of the same document, by number or by the page holding Target.</summary>
    Public Class LocalHyperlink
        Public Property TargetPageNumber As Integer
        Public Property Target As BaseParagraph
    End Class

End Namespace

Namespace Aspose.Pdf.Text

    Public Enum FontStyles
        Regular = 0
        Bold = 1
        Italic = 2
    End Enum

    Public Class Font
        Friend ReadOnly Name As String
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property FontName As String
            Get
                Return Name
            End Get
        End Property
    End Class

    Public NotInheritable Class FontRepository
        Private Sub New()
        End Sub
        Public Shared Function FindFont(fontName As String) As Font
            ' Any name gives a Font here and nothing is looked up, whereas Aspose.Pdf throws when
            ' the font cannot be found.
            Return New Font(fontName)
        End Function
    End Class

    Public Class TextState
        Public Property ForegroundColor As Color
        Public Property BackgroundColor As Color
        Public Property Font As Font
        Public Property FontSize As Single = 10
        Public Property FontStyle As FontStyles

        Friend Function Clone() As TextState
            Return DirectCast(MemberwiseClone(), TextState)
        End Function

        Friend Function ToXFont() As XFont
            Aspose.SystemFontResolver.Install()
            Dim st As XFontStyleEx = XFontStyleEx.Regular
            If (FontStyle And FontStyles.Bold) <> 0 Then st = st Or XFontStyleEx.Bold
            If (FontStyle And FontStyles.Italic) <> 0 Then st = st Or XFontStyleEx.Italic
            Return New XFont(If(Font Is Nothing, "Arial", Font.Name), If(FontSize > 0, FontSize, 10), st)
        End Function
    End Class

    Public Class TextFormattingOptions
        Public Enum WordWrapMode
            [Default]
            NoWrap
            DiscretionaryHyphenation
            ByWords
        End Enum
    End Class

    Public Class TextExtractionOptions
        Public Enum TextFormattingMode
            Pure
            Raw
            Flatten
        End Enum
        Public Property FormattingMode As TextFormattingMode
    End Class

    Public Class TextSearchOptions
        Public Property IgnoreShadowText As Boolean
    End Class

    ''' <summary>Collects the text of the pages it visits (PdfPig, in content order).</summary>
    Public Class TextAbsorber
        Private ReadOnly mText As New System.Text.StringBuilder
        Public Property ExtractionOptions As New TextExtractionOptions
        Public Property TextSearchOptions As New TextSearchOptions
        Public ReadOnly Property Text As String
            Get
                Return mText.ToString
            End Get
        End Property
        Friend Sub Visit(page As Page)
            ' ExtractionOptions and TextSearchOptions are not read. The text always comes in
            ' PdfPig's content order whatever FormattingMode is set, unlike Aspose.Pdf, where
            ' Pure, Raw and Flatten give different layouts.
            Dim s As String = page.ReadPage(Function(p) UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor.ContentOrderTextExtractor.GetText(p))
            If mText.Length > 0 Then mText.Append(vbCrLf)
            mText.Append(s)
        End Sub
    End Class

    ''' <summary>One word on a page with its colour and place; a changed colour or a link is drawn over it when the document is written.</summary>
    Public Class TextFragment
        Friend Page As Page
        Friend Box As UglyToad.PdfPig.Core.PdfRectangle
        Private ReadOnly mOriginalColor As Color
        Public Property Text As String
        Public Property TextState As New TextState
        Public Property Hyperlink As LocalHyperlink

        Friend Sub New(page As Page, word As UglyToad.PdfPig.Content.Word)
            Me.Page = page
            Box = word.BoundingBox
            Text = word.Text
            Dim l = word.Letters(0)
            If l.Color IsNot Nothing Then
                Dim rgb = l.Color.ToRGBValues()
                TextState.ForegroundColor = Color.FromRgb(rgb.r, rgb.g, rgb.b)
            End If
            TextState.FontSize = CSng(If(l.PointSize > 0, l.PointSize, 10))
            TextState.Font = New Font(If(l.FontName, "Arial"))
            mOriginalColor = TextState.ForegroundColor
            page.Fragments.Add(Me)
        End Sub

        Friend Sub Draw(g As XGraphics, oPage As Page, dPageHeight As Double)
            Dim r As New XRect(Box.Left, dPageHeight - Box.Top, Box.Width, Box.Height)
            ' Only a changed colour reaches the page. The old word is covered by a white box and
            ' redrawn in Arial at its own size, so any coloured background shows the box, and
            ' setting Text alone changes nothing. Aspose.Pdf instead edits the text in the page
            ' content and keeps its font.
            If TextState.ForegroundColor IsNot Nothing AndAlso TextState.ForegroundColor <> mOriginalColor Then
                g.DrawRectangle(XBrushes.White, r)
                Dim oState As TextState = TextState.Clone
                oState.Font = New Font("Arial")
                g.DrawString(Text, oState.ToXFont, New XSolidBrush(TextState.ForegroundColor.XColor), r, XStringFormats.BottomLeft)
            End If
            If Hyperlink IsNot Nothing Then
                Dim iTarget As Integer = Hyperlink.TargetPageNumber
                If Hyperlink.Target IsNot Nothing Then
                    For Each p As Page In oPage.Owner.Pages
                        If p.Paragraphs.List.Contains(Hyperlink.Target) Then iTarget = p.Number
                    Next
                End If
                If iTarget > 0 Then oPage.PdfPage.AddDocumentLink(New PdfSharp.Pdf.PdfRectangle(New XRect(Box.Left, Box.Bottom, Box.Width, Box.Height)), iTarget)
            End If
        End Sub
    End Class

    Public Class TextFragmentCollection
        Friend ReadOnly List As New List(Of TextFragment)
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As TextFragment
            Get
                Return List(index - 1)
            End Get
        End Property
    End Class

    ''' <summary>Collects the words of the pages it visits as fragments, numbered from 1.</summary>
    Public Class TextFragmentAbsorber
        Public ReadOnly Property TextFragments As New TextFragmentCollection
        Public ReadOnly Property Text As String
            Get
                Return String.Join(" ", TextFragments.List.Select(Function(f) f.Text))
            End Get
        End Property
        Friend Sub Visit(page As Page)
            For Each w In page.ReadPage(Function(p) p.GetWords().ToList)
                TextFragments.List.Add(New TextFragment(page, w))
            Next
        End Sub
    End Class

End Namespace

Namespace Aspose.Pdf.Devices

    Public Class Resolution
        Public Property X As Integer
        Public Property Y As Integer
        Public Sub New(value As Integer)
            X = value : Y = value
        End Sub
        Public Sub New(x As Integer, y As Integer)
            Me.X = x : Me.Y = y
        End Sub
    End Class

    ''' <summary>Renders pages to images: the page alone goes to a one-page PDF, which LibreOffice draws at the given resolution.</summary>
    Public MustInherit Class ImageDevice
        Public Property Resolution As Resolution
        Protected Sub New(resolution As Resolution)
            Me.Resolution = If(resolution, New Resolution(150))
        End Sub

        Friend Function RenderPage(page As Page) As System.Drawing.Bitmap
            Dim sTmp As String = Aspose.Office.TempName("pdf")
            Try
                Using oOut As New PS.PdfDocument
                    Using oIn As PS.PdfDocument = PS.IO.PdfReader.Open(New IO.MemoryStream(page.Owner.ReadableBytes), PS.IO.PdfDocumentOpenMode.Import)
                        oOut.AddPage(oIn.Pages(page.Number - 1))
                    End Using
                    oOut.Save(sTmp)
                End Using
                Dim ab As Byte() = Aspose.Office.ConvertToBytes(sTmp, "png", "draw_pdf_import")
                Using b As New System.Drawing.Bitmap(New IO.MemoryStream(ab))
                    Dim w As Integer = CInt(page.PdfPage.Width.Point * Resolution.X / 72)
                    Dim h As Integer = CInt(page.PdfPage.Height.Point * Resolution.Y / 72)
                    Dim oResult As New System.Drawing.Bitmap(b, Math.Max(1, w), Math.Max(1, h))
                    oResult.SetResolution(Resolution.X, Resolution.Y)
                    Return oResult
                End Using
            Finally
                Aspose.Office.DeleteQuietly(sTmp)
            End Try
        End Function
    End Class

    Public Class JpegDevice
        Inherits ImageDevice
        Public Sub New()
            MyBase.New(New Resolution(150))
        End Sub
        Public Sub New(resolution As Resolution)
            MyBase.New(resolution)
        End Sub
        Public Sub Process(page As Page, output As IO.Stream)
            Using b As System.Drawing.Bitmap = RenderPage(page)
                b.Save(output, System.Drawing.Imaging.ImageFormat.Jpeg)
            End Using
        End Sub
        Public Sub Process(page As Page, outputFileName As String)
            Using f As IO.FileStream = IO.File.Create(outputFileName)
                Process(page, f)
            End Using
        End Sub
    End Class

    ''' <summary>Writes all pages of a document as one multi-page TIFF.</summary>
    Public Class TiffDevice
        Inherits ImageDevice
        Public Sub New(resolution As Resolution)
            MyBase.New(resolution)
        End Sub
        Public Sub Process(document As Document, outputFileName As String)
            Dim oCodec = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders().First(Function(c) c.MimeType = "image/tiff")
            Dim oFirst As System.Drawing.Bitmap = Nothing
            Try
                For Each p As Page In document.Pages
                    Dim b As System.Drawing.Bitmap = RenderPage(p)
                    Dim oParams As New System.Drawing.Imaging.EncoderParameters(1)
                    If oFirst Is Nothing Then
                        oFirst = b
                        oParams.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(System.Drawing.Imaging.EncoderValue.MultiFrame))
                        oFirst.Save(outputFileName, oCodec, oParams)
                    Else
                        oParams.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(System.Drawing.Imaging.EncoderValue.FrameDimensionPage))
                        oFirst.SaveAdd(b, oParams)
                        b.Dispose()
                    End If
                Next
                If oFirst IsNot Nothing Then
                    Dim oParams As New System.Drawing.Imaging.EncoderParameters(1)
                    oParams.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(System.Drawing.Imaging.EncoderValue.Flush))
                    oFirst.SaveAdd(oParams)
                End If
            Finally
                If oFirst IsNot Nothing Then oFirst.Dispose()
            End Try
        End Sub
    End Class

End Namespace

Namespace Aspose.Pdf.Optimization

    Public Enum ImageCompressionVersion
        Standard
        Fast
        Mixed
    End Enum

    Public Class ImageCompressionOptions
        Public Property CompressImages As Boolean
        Public Property ImageQuality As Integer = 100
        Public Property Version As ImageCompressionVersion
        Public Property MaxResolution As Integer = 300
        Public Property ResizeImages As Boolean
    End Class

    Public Class OptimizationOptions
        Public Property ImageCompressionOptions As New ImageCompressionOptions
        Public Property UnembedFonts As Boolean
    End Class

    ''' <summary>Re-encodes the JPEG images of a page at a given quality, downsized so the longer side fits MaxResolution over an A4 page (11.7 in).</summary>
    Friend NotInheritable Class ImageRecoder
        Private Sub New()
        End Sub

        Friend Shared Sub Recode(page As PS.PdfPage, options As ImageCompressionOptions)
            Dim oRes = page.Elements.GetDictionary("/Resources")
            If oRes Is Nothing Then Return
            Dim oXObjects = oRes.Elements.GetDictionary("/XObject")
            If oXObjects Is Nothing Then Return
            Dim oJpeg = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders().First(Function(c) c.MimeType = "image/jpeg")
            For Each sKey As String In oXObjects.Elements.Keys.ToList
                Dim oRef = TryCast(oXObjects.Elements(sKey), PS.Advanced.PdfReference)
                Dim oImg = If(oRef Is Nothing, Nothing, TryCast(oRef.Value, PS.PdfDictionary))
                If oImg Is Nothing OrElse oImg.Elements.GetName("/Subtype") <> "/Image" Then Continue For
                If oImg.Elements.GetName("/Filter") <> "/DCTDecode" OrElse oImg.Stream Is Nothing Then Continue For
                Try
                    Using b As New System.Drawing.Bitmap(New IO.MemoryStream(oImg.Stream.Value))
                        Dim iMax As Integer = CInt(options.MaxResolution * 11.7)
                        Dim k As Double = 1
                        If options.ResizeImages AndAlso Math.Max(b.Width, b.Height) > iMax Then k = iMax / Math.Max(b.Width, b.Height)
                        Using oScaled As New System.Drawing.Bitmap(b, Math.Max(1, CInt(b.Width * k)), Math.Max(1, CInt(b.Height * k)))
                            Dim oParams As New System.Drawing.Imaging.EncoderParameters(1)
                            oParams.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(options.ImageQuality))
                            Using m As New IO.MemoryStream
                                oScaled.Save(m, oJpeg, oParams)
                                If m.Length < oImg.Stream.Length OrElse k < 1 Then
                                    oImg.Stream.Value = m.ToArray
                                    oImg.Elements.SetInteger("/Width", oScaled.Width)
                                    oImg.Elements.SetInteger("/Height", oScaled.Height)
                                    oImg.Elements.SetInteger("/Length", CInt(m.Length))
                                End If
                            End Using
                        End Using
                    End Using
                Catch
                End Try
            Next
        End Sub
    End Class

End Namespace

Namespace Aspose.Pdf.Facades

    Public Class Bookmark
        Public Property Title As String
        Public Property Action As String
        Public Property PageNumber As Integer
        Public Property ChildItems As Bookmarks
    End Class

    Public Class Bookmarks
        Inherits List(Of Bookmark)
    End Class

    ''' <summary>Adds outline entries (bookmarks) to a bound PDF.</summary>
    Public Class PdfBookmarkEditor
        Implements IDisposable

        Private mDocument As Document

        Public Sub BindPdf(inputFile As String)
            mDocument = New Document(inputFile)
        End Sub

        Public Sub BindPdf(document As Document)
            mDocument = document
        End Sub

        Public Sub CreateBookmarks(bookmark As Bookmark)
            mDocument.CurrentBytes()
            AddTo(mDocument.Pdf.Outlines, bookmark)
            mDocument.StructureChanged = True
        End Sub

        ''' <summary>
        ''' Action is never read in this stub. Each entry points at its PageNumber, and a number
        ''' outside 1 to the page count leaves the entry with no destination. Every entry is also
        ''' written opened.
        ''' </summary>
        Private Sub AddTo(oOutlines As PS.PdfOutlineCollection, bookmark As Bookmark)
            Dim oOutline As New PS.PdfOutline With {.Title = If(bookmark.Title, String.Empty), .Opened = True}
            Dim iPage As Integer = bookmark.PageNumber
            If iPage >= 1 AndAlso iPage <= mDocument.Pdf.PageCount Then oOutline.DestinationPage = mDocument.Pdf.Pages(iPage - 1)
            oOutlines.Add(oOutline)
            If bookmark.ChildItems IsNot Nothing Then
                For Each b As Bookmark In bookmark.ChildItems
                    AddTo(oOutline.Outlines, b)
                Next
            End If
        End Sub

        Public Sub Save(outputFile As String)
            mDocument.Save(outputFile)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If mDocument IsNot Nothing Then mDocument.Dispose()
            mDocument = Nothing
        End Sub
    End Class

End Namespace
