' Stands in for Aspose.Words (Document, DocumentBuilder, load and save options, callbacks): new documents are written as .docx with DocumentFormat.OpenXml; conversions go through LibreOffice.
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Packaging

Namespace Aspose.Words

    Public Enum SaveFormat
        Unknown = 0
        Doc = 10
        Dot = 11
        Docx = 20
        Docm = 21
        Rtf = 30
        Odt = 60
        Text = 70
        Pdf = 40
        Xps = 41
        Html = 50
        Mhtml = 51
    End Enum

    Public Enum LoadFormat
        Auto = 0
        Doc = 10
        Docx = 20
        Rtf = 30
        Html = 50
        Mhtml = 51
        Odt = 60
        Text = 62
    End Enum

    Public Enum ParagraphAlignment
        Left = 0
        Center = 1
        Right = 2
        Justify = 3
    End Enum

    Public Enum PaperSize
        A4 = 0
        Letter = 1
        Legal = 2
    End Enum

    Public Class PageSetup
        Public Property PaperSize As PaperSize = PaperSize.A4
        Public Property LeftMargin As Double = 72
        Public Property RightMargin As Double = 72
        Public Property TopMargin As Double = 72
        Public Property BottomMargin As Double = 72
    End Class

    Public Class Font
        Public Property Name As String = "Times New Roman"
        Public Property Size As Double = 12
        Public Property Bold As Boolean
        Public Property Color As System.Drawing.Color = System.Drawing.Color.Empty
        Friend Function Clone() As Font
            Return DirectCast(MemberwiseClone(), Font)
        End Function
    End Class

    Public Class ParagraphFormat
        Public Property Alignment As ParagraphAlignment
    End Class

    ''' <summary>
    ''' None of these options is read when saving.
    ''' </summary>
    Public Class RevisionOptions
        Public Property ShowRevisionBars As Boolean = True
        Public Property ShowRevisionMarks As Boolean = True
        Public Property ShowOriginalRevision As Boolean
    End Class

    Public Class LayoutOptions
        Public Property Callback As Layout.IPageLayoutCallback
        Public Property RevisionOptions As New RevisionOptions
    End Class

    ''' <summary>A Word processing document: one read from a file or stream (converted by LibreOffice when saved), or one built with DocumentBuilder (written with OpenXml).</summary>
    Public Class Document
        Private ReadOnly mSource As String
        Private ReadOnly mSourceIsTemp As Boolean
        Friend ReadOnly Blocks As New List(Of Object)
        Friend PageSetup As New PageSetup
        Private mPageCount As Integer = -1

        Public Property LayoutOptions As New LayoutOptions
        Public Property CompatibilityOptions As New Settings.CompatibilityOptions

        Public Sub New()
        End Sub

        Public Sub New(fileName As String)
            Me.New(fileName, New Loading.LoadOptions)
        End Sub

        ''' <summary>
        ''' The file is only kept as a path for LibreOffice, so an unreadable or corrupt file fails
        ''' at save time here, whereas Aspose.Words fails while loading.
        ''' </summary>
        Public Sub New(fileName As String, loadOptions As Loading.LoadOptions)
            If Not IO.File.Exists(fileName) Then Throw New IO.FileNotFoundException("File not found", fileName)
            mSource = fileName
            If loadOptions IsNot Nothing AndAlso loadOptions.ResourceLoadingCallback IsNot Nothing AndAlso IsHtml(fileName, loadOptions) Then
                mSource = Aspose.Office.TempName("html")
                mSourceIsTemp = True
                IO.File.WriteAllText(mSource, Loading.LoadOptions.FilterResources(IO.File.ReadAllText(fileName), loadOptions.ResourceLoadingCallback))
            End If
        End Sub

        Public Sub New(stream As IO.Stream)
            Me.New(stream, New Loading.LoadOptions)
        End Sub

        Public Sub New(stream As IO.Stream, loadOptions As Loading.LoadOptions)
            ' With LoadFormat.Auto the stream is taken as .docx, whereas Aspose.Words detects the
            ' format from the content.
            Dim sExt As String = "docx"
            If loadOptions IsNot Nothing Then
                Select Case loadOptions.LoadFormat
                    Case LoadFormat.Html : sExt = "html"
                    Case LoadFormat.Mhtml : sExt = "mht"
                    Case LoadFormat.Doc : sExt = "doc"
                    Case LoadFormat.Rtf : sExt = "rtf"
                    Case LoadFormat.Odt : sExt = "odt"
                    Case LoadFormat.Text : sExt = "txt"
                End Select
            End If
            mSource = Aspose.Office.TempFile(stream, sExt)
            mSourceIsTemp = True
            If sExt = "html" AndAlso loadOptions.ResourceLoadingCallback IsNot Nothing Then
                IO.File.WriteAllText(mSource, Loading.LoadOptions.FilterResources(IO.File.ReadAllText(mSource), loadOptions.ResourceLoadingCallback))
            End If
        End Sub

        Protected Overrides Sub Finalize()
            If mSourceIsTemp Then Aspose.Office.DeleteQuietly(mSource)
            MyBase.Finalize()
        End Sub

        Private Shared Function IsHtml(sFile As String, o As Loading.LoadOptions) As Boolean
            If o.LoadFormat = LoadFormat.Html Then Return True
            Dim sExt As String = IO.Path.GetExtension(sFile).ToLower
            Return sExt = ".html" OrElse sExt = ".htm" OrElse sExt = ".xhtml"
        End Function

        ''' <summary>The file that LibreOffice converts: the source, or the built document written as .docx.</summary>
        Private Function SourceFile(ByRef bTemp As Boolean) As String
            ' Once a document has a source file, paragraphs and tables added with DocumentBuilder
            ' are never written, unlike Aspose.Words, which inserts them into the loaded document.
            If mSource IsNot Nothing Then
                bTemp = False
                Return mSource
            End If
            bTemp = True
            Dim sTmp As String = Aspose.Office.TempName("docx")
            DocxWriter.Write(Me, sTmp)
            Return sTmp
        End Function

        Private Shared Function Filter(format As SaveFormat) As String
            Select Case format
                Case SaveFormat.Pdf : Return "pdf:writer_pdf_Export"
                Case SaveFormat.Docx, SaveFormat.Docm : Return "docx:MS Word 2007 XML"
                Case SaveFormat.Doc, SaveFormat.Dot : Return "doc:MS Word 97"
                Case SaveFormat.Rtf : Return "rtf:Rich Text Format"
                Case SaveFormat.Odt : Return "odt:writer8"
                Case SaveFormat.Html : Return "html:HTML (StarWriter)"
                Case SaveFormat.Text : Return "txt:Text (encoded):UTF8"
            End Select
            ' Xps and Unknown throw here, while Aspose.Words can save XPS.
            Throw New NotSupportedException("Saving a Word document as " & format.ToString & " is not available.")
        End Function

        Private Function ToBytes(format As SaveFormat) As Byte()
            Dim dStarted As DateTime = DateTime.Now
            Dim bTemp As Boolean
            Dim sFile As String = SourceFile(bTemp)
            Try
                ' A loaded .docx saved as Docx is returned byte for byte, where Aspose.Words
                ' writes the document out anew.
                If format = SaveFormat.Docx AndAlso (bTemp OrElse IO.Path.GetExtension(sFile).ToLower = ".docx") Then Return IO.File.ReadAllBytes(sFile)
                If format = SaveFormat.Mhtml Then Return Aspose.Office.ConvertToMhtml(sFile, Filter(SaveFormat.Html))
                Dim ab As Byte() = Aspose.Office.ConvertToBytes(sFile, Filter(format))
                If format = SaveFormat.Text AndAlso ab.Length >= 3 AndAlso ab(0) = &HEF AndAlso ab(1) = &HBB AndAlso ab(2) = &HBF Then ab = ab.Skip(3).ToArray
                If format = SaveFormat.Pdf Then mPageCount = Aspose.Office.PdfPageCount(ab)
                ' The callback gets one PartReflowFinished event per save, not the series of
                ' layout events Aspose.Words raises.
                If LayoutOptions.Callback IsNot Nothing Then
                    LayoutOptions.Callback.Notify(New Layout.PageLayoutCallbackArgs(Layout.PageLayoutEvent.PartReflowFinished, DateTime.Now - dStarted))
                End If
                Return ab
            Finally
                If bTemp Then Aspose.Office.DeleteQuietly(sFile)
            End Try
        End Function

        Public Sub Save(fileName As String)
            Dim fmt As SaveFormat = SaveFormat.Docx
            ' Extensions not listed, such as .xps, .dot or .docm, get Docx content here, whereas
            ' Aspose.Words saves in the format the extension names.
            Select Case IO.Path.GetExtension(fileName).ToLower
                Case ".pdf" : fmt = SaveFormat.Pdf
                Case ".doc" : fmt = SaveFormat.Doc
                Case ".rtf" : fmt = SaveFormat.Rtf
                Case ".txt" : fmt = SaveFormat.Text
                Case ".html", ".htm" : fmt = SaveFormat.Html
                Case ".mht", ".mhtml" : fmt = SaveFormat.Mhtml
                Case ".odt" : fmt = SaveFormat.Odt
            End Select
            Save(fileName, fmt)
        End Sub

        Public Sub Save(fileName As String, format As SaveFormat)
            IO.File.WriteAllBytes(fileName, ToBytes(format))
        End Sub

        Public Sub Save(stream As IO.Stream, format As SaveFormat)
            Dim ab As Byte() = ToBytes(format)
            stream.Write(ab, 0, ab.Length)
        End Sub

        ''' <summary>
        ''' Only the format is taken from the options, so settings such as EmbedFullFonts and
        ''' Compliance have no effect.
        ''' </summary>
        Public Sub Save(fileName As String, options As Saving.SaveOptions)
            Save(fileName, options.SaveFormat)
        End Sub

        ''' <summary>The number of pages once laid out (as PDF).</summary>
        Public ReadOnly Property PageCount As Integer
            Get
                ' The count comes from LibreOffice's PDF layout, so it can differ from the page
                ' count Aspose.Words gets from its own layout.
                If mPageCount < 0 Then ToBytes(SaveFormat.Pdf)
                Return mPageCount
            End Get
        End Property
    End Class

    ''' <summary>Writes text, paragraphs and simple tables into a new document.</summary>
    Public Class DocumentBuilder
        Private ReadOnly mDoc As Document
        Private mParagraph As BuiltParagraph
        Private mTable As BuiltTable
        Private mRow As List(Of BuiltCell)
        Private mCell As BuiltCell

        Public Property Font As New Font
        Public Property ParagraphFormat As New ParagraphFormat

        Public Sub New(doc As Document)
            mDoc = doc
        End Sub

        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return mDoc.PageSetup
            End Get
        End Property

        Private Function CurrentParagraph() As BuiltParagraph
            If mParagraph Is Nothing Then
                mParagraph = New BuiltParagraph
                If mCell IsNot Nothing Then mCell.Paragraphs.Add(mParagraph) Else mDoc.Blocks.Add(mParagraph)
            End If
            mParagraph.Alignment = ParagraphFormat.Alignment
            Return mParagraph
        End Function

        ''' <summary>Writes text in the current font; a line feed starts a new paragraph.</summary>
        Public Sub Write(text As String)
            Dim asParts As String() = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
            For i As Integer = 0 To asParts.Length - 1
                If i > 0 Then InsertParagraph()
                If asParts(i).Length > 0 Then CurrentParagraph().Runs.Add(New BuiltRun With {.Text = asParts(i), .Font = Font.Clone})
            Next
        End Sub

        Public Sub InsertParagraph()
            CurrentParagraph()
            mParagraph = Nothing
        End Sub

        ''' <summary>
        ''' The returned Table is a new empty object that is not tied to the table being built,
        ''' unlike Aspose.Words, which returns that table.
        ''' </summary>
        Public Function StartTable() As Tables.Table
            mTable = New BuiltTable
            mDoc.Blocks.Add(mTable)
            mParagraph = Nothing
            Return New Tables.Table
        End Function

        Public Function InsertCell() As Tables.Cell
            If mTable Is Nothing Then StartTable()
            If mRow Is Nothing Then
                mRow = New List(Of BuiltCell)
                mTable.Rows.Add(mRow)
            End If
            mCell = New BuiltCell
            mRow.Add(mCell)
            mParagraph = Nothing
            Return mCell.Cell
        End Function

        Public Sub EndRow()
            mRow = Nothing
            mCell = Nothing
            mParagraph = Nothing
        End Sub

        ''' <summary>
        ''' As with StartTable, the returned Table is a new empty object rather than the table just
        ''' built.
        ''' </summary>
        Public Function EndTable() As Tables.Table
            mRow = Nothing
            mCell = Nothing
            mTable = Nothing
            mParagraph = Nothing
            Return New Tables.Table
        End Function
    End Class

    Friend Class BuiltRun
        Friend Text As String
        Friend Font As Font
    End Class

    Friend Class BuiltParagraph
        Friend Alignment As ParagraphAlignment
        Friend ReadOnly Runs As New List(Of BuiltRun)
    End Class

    Friend Class BuiltCell
        Friend ReadOnly Cell As New Tables.Cell
        Friend ReadOnly Paragraphs As New List(Of BuiltParagraph)
    End Class

    Friend Class BuiltTable
        Friend ReadOnly Rows As New List(Of List(Of BuiltCell))
    End Class

    ''' <summary>Writes a built document as WordprocessingML.</summary>
    Friend NotInheritable Class DocxWriter
        Private Sub New()
        End Sub

        Friend Shared Sub Write(doc As Document, sFile As String)
            Using w As WordprocessingDocument = WordprocessingDocument.Create(sFile, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
                Dim oMain As MainDocumentPart = w.AddMainDocumentPart()
                Dim oBody As New W.Body
                For Each b As Object In doc.Blocks
                    If TypeOf b Is BuiltParagraph Then
                        oBody.Append(Para(DirectCast(b, BuiltParagraph)))
                    Else
                        oBody.Append(Table(DirectCast(b, BuiltTable)))
                        oBody.Append(New W.Paragraph)
                    End If
                Next
                Dim ps As PageSetup = doc.PageSetup
                Dim iW As UInteger = If(ps.PaperSize = PaperSize.A4, 11906UI, 12240UI)
                Dim iH As UInteger = If(ps.PaperSize = PaperSize.A4, 16838UI, If(ps.PaperSize = PaperSize.Legal, 20160UI, 15840UI))
                oBody.Append(New W.SectionProperties(New W.PageSize With {.Width = iW, .Height = iH},
                    New W.PageMargin With {.Left = CUInt(ps.LeftMargin * 20), .Right = CUInt(ps.RightMargin * 20), .Top = CInt(ps.TopMargin * 20), .Bottom = CInt(ps.BottomMargin * 20)}))
                oMain.Document = New W.Document(oBody)
                oMain.Document.Save()
            End Using
        End Sub

        Private Shared Function Para(p As BuiltParagraph) As W.Paragraph
            Dim j As W.JustificationValues = W.JustificationValues.Left
            Select Case p.Alignment
                Case ParagraphAlignment.Center : j = W.JustificationValues.Center
                Case ParagraphAlignment.Right : j = W.JustificationValues.Right
                Case ParagraphAlignment.Justify : j = W.JustificationValues.Both
            End Select
            Dim oPara As New W.Paragraph(New W.ParagraphProperties(New W.Justification With {.Val = j}))
            For Each r As BuiltRun In p.Runs
                Dim rp As New W.RunProperties(New W.RunFonts With {.Ascii = r.Font.Name, .HighAnsi = r.Font.Name, .ComplexScript = r.Font.Name})
                If r.Font.Bold Then rp.Append(New W.Bold)
                If Not r.Font.Color.IsEmpty Then rp.Append(New W.Color With {.Val = String.Format("{0:X2}{1:X2}{2:X2}", r.Font.Color.R, r.Font.Color.G, r.Font.Color.B)})
                rp.Append(New W.FontSize With {.Val = CInt(r.Font.Size * 2).ToString})
                oPara.Append(New W.Run(rp, New W.Text(r.Text) With {.Space = DocumentFormat.OpenXml.SpaceProcessingModeValues.Preserve}))
            Next
            Return oPara
        End Function

        Private Shared Function Table(t As BuiltTable) As W.Table
            Dim oTable As New W.Table(New W.TableProperties(New W.TableLayout With {.Type = W.TableLayoutValues.Fixed}))
            For Each oRow As List(Of BuiltCell) In t.Rows
                Dim tr As New W.TableRow
                For Each c As BuiltCell In oRow
                    Dim tc As New W.TableCell(New W.TableCellProperties(New W.TableCellWidth With {.Type = W.TableWidthUnitValues.Dxa, .Width = CInt(c.Cell.CellFormat.Width * 20).ToString}))
                    If c.Paragraphs.Count = 0 Then tc.Append(New W.Paragraph)
                    For Each p As BuiltParagraph In c.Paragraphs
                        tc.Append(Para(p))
                    Next
                    tr.Append(tc)
                Next
                oTable.Append(tr)
            Next
            Return oTable
        End Function
    End Class

End Namespace

Namespace Aspose.Words.Tables
    Public Class CellFormat
        Public Property Width As Double = 72
    End Class
    Public Class Cell
        Public ReadOnly Property CellFormat As New CellFormat
    End Class
    Public Class Table
    End Class
End Namespace

Namespace Aspose.Words.Settings
    Public Enum MsWordVersion
        Word2003
        Word2007
        Word2010
        Word2013
        Word2016
        Word2019
    End Enum
    Public Class CompatibilityOptions
        Public ReadOnly Property OptimizedFor As MsWordVersion
        ''' <summary>Records the Word version the document is meant for.</summary>
        Public Sub OptimizeFor(version As MsWordVersion)
            _OptimizedFor = version
        End Sub
    End Class
End Namespace

Namespace Aspose.Words.Saving
    Public Enum OoxmlCompliance
        Ecma376_2006
        Iso29500_2008_Transitional
        Iso29500_2008_Strict
    End Enum
    Public MustInherit Class SaveOptions
        Public MustOverride ReadOnly Property SaveFormat As SaveFormat
    End Class
    Public Class PdfSaveOptions
        Inherits SaveOptions
        Public Property EmbedFullFonts As Boolean
        Public Overrides ReadOnly Property SaveFormat As SaveFormat
            Get
                Return SaveFormat.Pdf
            End Get
        End Property
    End Class
    Public Class OoxmlSaveOptions
        Inherits SaveOptions
        Public Property Compliance As OoxmlCompliance
        Public Overrides ReadOnly Property SaveFormat As SaveFormat
            Get
                Return SaveFormat.Docx
            End Get
        End Property
    End Class
End Namespace

Namespace Aspose.Words.Layout
    Public Enum PageLayoutEvent
        None
        WatchDog
        PartReflowStarted
        PartReflowFinished
        ConversionFinished
    End Enum
    Public Class PageLayoutCallbackArgs
        Public ReadOnly Property [Event] As PageLayoutEvent
        Public ReadOnly Property Elapsed As TimeSpan
        Friend Sub New(e As PageLayoutEvent, elapsed As TimeSpan)
            _Event = e
            _Elapsed = elapsed
        End Sub
    End Class
    Public Interface IPageLayoutCallback
        Sub Notify(args As PageLayoutCallbackArgs)
    End Interface
End Namespace

Namespace Aspose.Words.Loading
    Public Enum ResourceLoadingAction
        [Default]
        Skip
        UserProvided
    End Enum
    Public Enum ResourceType
        Image
        CssStyleSheet
        Document
    End Enum
    Public Class ResourceLoadingArgs
        Public ReadOnly Property OriginalUri As String
        Public ReadOnly Property ResourceType As ResourceType
        Friend Sub New(uri As String, type As ResourceType)
            _OriginalUri = uri
            _ResourceType = type
        End Sub
    End Class
    Public Interface IResourceLoadingCallback
        Function ResourceLoading(args As ResourceLoadingArgs) As ResourceLoadingAction
    End Interface

    Public Class LoadOptions
        Public Property LoadFormat As LoadFormat
        Public Property ResourceLoadingCallback As IResourceLoadingCallback
        Public Property ConvertMetafilesToPng As Boolean
        ''' <summary>
        ''' Never read in this stub, so encrypted documents are not opened with it as Aspose.Words
        ''' does.
        ''' </summary>
        Public Property Password As String

        ''' <summary>Asks the callback about each image and style sheet of an HTML text and drops those it skips.</summary>
        Friend Shared Function FilterResources(sHtml As String, cb As IResourceLoadingCallback) As String
            Dim oImg As New Text.RegularExpressions.Regex("<img\b[^>]*?src\s*=\s*[""']?([^""'\s>]+)[^>]*>", Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Only Skip has an effect here and UserProvided acts like Default, whereas
            ' Aspose.Words lets the callback supply the resource data; resources other than img
            ' and link tags are never passed to the callback.
            sHtml = oImg.Replace(sHtml, Function(m) If(cb.ResourceLoading(New ResourceLoadingArgs(m.Groups(1).Value, ResourceType.Image)) = ResourceLoadingAction.Skip, String.Empty, m.Value))
            Dim oCss As New Text.RegularExpressions.Regex("<link\b[^>]*?href\s*=\s*[""']?([^""'\s>]+)[^>]*>", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return oCss.Replace(sHtml, Function(m) If(cb.ResourceLoading(New ResourceLoadingArgs(m.Groups(1).Value, ResourceType.CssStyleSheet)) = ResourceLoadingAction.Skip, String.Empty, m.Value))
        End Function
    End Class
End Namespace
