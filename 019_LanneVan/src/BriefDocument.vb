' Describes the documents of a brief and the options for assembling them, and adds helpers for the
' Aspose.Words loading and layout steps. BriefDocument holds one file's path, date, page range and
' section, and can swap its PDF for an image-compressed copy. ListOfBriefDocuments carries the
' list of documents plus the brief-wide footer, table-of-contents, compression and tracking
' settings. It turns itself into UTF-8 XML text through UTF8StringWriter and is rebuilt from that
' text by Deserialise. The two callback classes plug into Aspose.Words: one aborts page layout
' after 15 seconds, the other stops external resources from loading.
Imports Aspose.Words
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports Aspose.Words.Layout
Imports System.Windows.Forms
Imports System.Text
Imports Aspose.Pdf
Imports Aspose.Pdf.Operators
Imports System.Xml.Serialization


Public Class BriefDocument

    Public Property sPath As String
    Public Property sDocument As String
    Public Property dDocumentDate As DateTime
    Public Property nFirstPage As Integer
    Public Property nLastPage As Integer
    Public Property sSection As String
    Public Property nSection As Integer


    Public Sub CompressImages(nMaximumCompressedImageResolution As Integer)

        'Need to compress pdf images before running numbering process
        Try
            Dim oP As ConverterResult = Nothing

            ' The compressed copy goes in the source file's own folder under its base name with
            ' "CI" appended, so "C:\b\doc.pdf" gives folder "C:\b" and name "docCI"; the
            ' resolution passed in is the caller's limit.
            oP = Pose.CompressPDF(sPath, Path.GetDirectoryName(sPath), Path.GetFileNameWithoutExtension(sPath) & "CI", True, False, nMaximumCompressedImageResolution)
            ' sPath is repointed only when the converter reports ok; on any other response, or on
            ' an exception swallowed below, the document keeps its original path and later steps
            ' use the uncompressed file.
            If oP.Response = Pose.ConverterResponse.ok Then
                sPath = oP.ConvertedFile
            End If

        Catch
        End Try

    End Sub


End Class

<Serializable>
Public Class ListOfBriefDocuments

    Public Property BriefXML As String
    Public Property AddToDiary As Boolean = False
    Public Property nBriefActionID As Integer = 0
    Public Property nDOCTrackReference As Integer = 0
    Public Property nXMLTrackReference As Integer = 0
    Public Property nPDFTrackReference As Integer = 0
    Public Property MyList As List(Of BriefDocument)
    Public Property bWord As Boolean = False
    Public Property bPDF As Boolean = False
    Public Property BespokeFooter As String = String.Empty
    Public Property BespokeTOCPage As String = String.Empty
    Public Property BespokeTOCSectionNaming As String = String.Empty
    Public Property NoFooter As Boolean = False
    Public Property PageNumberingIndex As Integer
    Public Property PageNumberingFromTheTop As Boolean
    Public Property PageTotals As Boolean = False
    Public Property FooterFontName As String = "Arial"
    Public Property FooterFontSize As Single = 8
    Public Property FooterBold As Boolean = False
    Public Property TOCFontName As String = "Arial"
    Public Property TOCFontSize As Single = 10
    Public Property TOCBold As Boolean = False
    Public Property FooterHighContrast As Boolean = False
    Public Property LeftAlignTOCPageNumbers As Boolean = False
    Public Property TOCDates As Boolean = True
    Public Property MatterCode As String = String.Empty
    Public Property MatterUniqueID As Integer = 0
    Public Property BriefID As Integer = 0
    Public Property BriefTitle As String = String.Empty
    Public Property BriefAuthor As String = String.Empty
    Public Property BriefDescription As String = String.Empty
    Public Property SubmittedBy As String = String.Empty
    Public Property SubmittedByTeam As String = String.Empty
    Public Property CreateBookmarks As Boolean = True
    Public Property BriefTempFolder As String = String.Empty
    Public Property CompressImages As Boolean = False
    Private mnMaximumCompressedImageResolution As Integer = 200
    Public Property MaximumCompressedImageResolution As Integer
        Get
            Return mnMaximumCompressedImageResolution
        End Get
        Set(value As Integer)
            ' Clamps the stored value to 50 to 600, so 30 becomes 50, 1000 becomes 600 and 300
            ' stays 300; the default is 200.
            If value < 50 Then
                mnMaximumCompressedImageResolution = 50
            ElseIf value > 600 Then
                mnMaximumCompressedImageResolution = 600
            Else
                mnMaximumCompressedImageResolution = value
            End If
        End Set
    End Property
    Public Property UnembedFonts As Boolean = False
    Public Property AddHyperlinksToTOC As Boolean = True

    Public Property BriefActionCode As String = Nothing
    Public Property BriefDocumentClass As String = Nothing
    Public Property BriefActionComplete As Boolean = True

    ''' <summary>
    ''' Returns the whole object, including MyList, as XML text, or an empty string if serialisation
    ''' throws.
    ''' </summary>
    Public Function SerializeMe() As String

        Dim oSerializer As XmlSerializer = Nothing
        Dim oStringWriter As UTF8StringWriter = Nothing

        SerializeMe = String.Empty

        Try


            oSerializer = New XmlSerializer(Me.GetType())
            ' A plain StringWriter reports UTF-16, which the serializer would write into the XML
            ' declaration; this writer reports UTF-8 so the declaration matches the bytes
            ' Deserialise builds.
            oStringWriter = New UTF8StringWriter
            oSerializer.Serialize(oStringWriter, Me)

            SerializeMe = oStringWriter.ToString

        Catch ex As Exception
        Finally
            If Not (oStringWriter Is Nothing) Then
                Try
                    oStringWriter.Dispose()
                Catch
                End Try
                oStringWriter = Nothing
            End If
            If Not (oSerializer Is Nothing) Then oSerializer = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Resolved once by name from this string; if no type by that name is found, Type.GetType
    ''' returns Nothing, the serializer constructor throws, and every Deserialise call returns
    ''' Nothing.
    ''' </summary>
    Private Shared moType As Type = Type.GetType("LanneVan.ListOfBriefDocuments")
    Public Shared Function Deserialise(sSerialized As String) As ListOfBriefDocuments

        ' Encodes the text as UTF-8 so the byte stream agrees with the utf-8 declaration that
        ' SerializeMe writes.
        Dim a() As Byte = System.Text.Encoding.UTF8.GetBytes(sSerialized)

        Dim oStream As MemoryStream = Nothing
        Dim oSerialise As XmlSerializer = Nothing
        Deserialise = Nothing

        Try

            oStream = New MemoryStream(a)
            oSerialise = New XmlSerializer(moType)

            ' Any malformed or mismatched XML throws here and is caught, so callers get Nothing
            ' and must check for it.
            Deserialise = oSerialise.Deserialize(oStream)

        Catch ex As Exception
        Finally

            If Not (oSerialise Is Nothing) Then
                oSerialise = Nothing
            End If
            If Not (oStream Is Nothing) Then
                Try
                    oStream.Close()
                Catch
                End Try
                Try
                    oStream.Dispose()
                Catch
                End Try
                oStream = Nothing
            End If
        End Try
    End Function

End Class

Friend Class UTF8StringWriter
    Inherits StringWriter

    Public Overrides ReadOnly Property Encoding() As Encoding
        Get
            Return System.Text.Encoding.UTF8
        End Get
    End Property
End Class

Friend Class AsposeWordsRenderPageLayoutCallback
    Implements Aspose.Words.Layout.IPageLayoutCallback

    ' Used to terminate page layout if the rendering does not finish in the specified time.
    Private dStarted As DateTime = DateTime.Now

    Public Sub Notify(ByVal args As PageLayoutCallbackArgs) Implements IPageLayoutCallback.Notify
        ' The clock starts when the instance is created, not at the first callback, so each
        ' conversion needs a fresh instance; created at 10:00:00, a Notify at 10:00:16 gives 16,
        ' which is over 15, and the thrown exception ends the layout.
        If DateDiff(DateInterval.Second, dStarted, DateTime.Now) > 15 Then
            Throw New Exception("Conversion is taking too long")
        End If
    End Sub
End Class

' Used to optimize the performance when documents contain a lot of inline images.
Friend Class SkipImagesCallback
    Implements Aspose.Words.Loading.IResourceLoadingCallback
    Public Function ResourceLoading(args As Aspose.Words.Loading.ResourceLoadingArgs) As Aspose.Words.Loading.ResourceLoadingAction Implements Aspose.Words.Loading.IResourceLoadingCallback.ResourceLoading
        ' Skip is returned for every resource request of any kind, so nothing external is ever
        ' loaded into the document.
        Return Aspose.Words.Loading.ResourceLoadingAction.Skip
    End Function
End Class
