' Holds one row of a matter's document list, builds lists of these rows from database results, and
' offers single-row lookup, clipboard export and access logging. GetDocumentList sends one XML
' request to a stored procedure. If that returns Nothing or throws, it runs a second procedure
' through an EXEC string and then sorts, searches and filters by type in code. GetDocument and
' GetDocumentList map each row into an item with the same steps, and each item's DocumentType
' comes from GetDocumentTypeFromFileType. Icons load lazily into Shared fields that every item
' reuses. The flag setters keep each "Y"/"N" string and its matching image in step.
Imports System.Windows.Media.Imaging
Imports GalvoNix.KHData
Imports System.Globalization
Imports System.Data.OleDb
Imports GalvoNix
Imports System.Xml
Imports ComponentLogon

Public Class DSDocumentListItem

#Region "Enumerations"
    ''' <summary>
    ''' Chooses the single type filter written into the request XML and, on the fallback path, the
    ''' only DocumentType string kept. Rows typed as PDF, E-Mail, Image and so on never pass the
    ''' fallback filter.
    ''' </summary>
    Enum ListDocumentType
        Document = 0
        Spreadsheet = 1
        Presentation = 2
    End Enum
#End Region

#Region "Private Auto Fields"
    ''' <summary>
    ''' DisplayType reads this field directly, not through the DocumentType getter, so an empty
    ''' value still yields the unknown icon there.
    ''' </summary>
    Private msDocumentType As String
    ''' <summary>
    ''' Cached result of DisplayType. Nothing resets it, so changing DocumentType after the first
    ''' DisplayType read leaves the old icon in place.
    ''' </summary>
    Private moDocumentIcon As BitmapImage
    ''' <summary>
    ''' Either the Shared attachment image or Nothing, as set by the HasAttachment setter. It is
    ''' read through AttachmentIcon.
    ''' </summary>
    Private moAttIcon As BitmapImage = Nothing
    ''' <summary>
    ''' Filled by the DocumentVersions getter on first read unless a list has been assigned first.
    ''' </summary>
    Private moDocumentVersions As List(Of DSDocumentVersioningItem)
    ''' <summary>
    ''' Each flag string starts as "N", and its setter only ever stores "Y" or "N".
    ''' </summary>
    Private msHasAttachment As String = "N"
    Private msIsInDocFolder As String = "N"
    ''' <summary>
    ''' Together with moIsSharedImage, this is combined by InDocFolderImage, where the shared image
    ''' wins.
    ''' </summary>
    Private moInDocFolderImage As BitmapImage = Nothing
    Private msIsShared As String = "N"
    Private moIsSharedImage As BitmapImage = Nothing

#End Region

#Region "Shared Icons"
    ''' <summary>
    ''' Each Shared icon is loaded once on the first read of its property, using the culture name
    ''' current at that moment. All items then reuse that one instance, and a later culture change
    ''' does not reload it.
    ''' </summary>
    Private Shared moUnknownIcon As BitmapImage = Nothing
    Private Shared moWordIcon As BitmapImage = Nothing
    Private Shared moXPSIcon As BitmapImage = Nothing
    Private Shared moImageIcon As BitmapImage = Nothing
    Private Shared moAudioIcon As BitmapImage = Nothing
    Private Shared moExcelIcon As BitmapImage = Nothing
    Private Shared moWebPageIcon As BitmapImage = Nothing
    Private Shared moMailIcon As BitmapImage = Nothing
    Private Shared moMovieIcon As BitmapImage = Nothing
    Private Shared moPDFIcon As BitmapImage = Nothing
    Private Shared moPowerpointIcon As BitmapImage = Nothing
    Private Shared moAttachment As BitmapImage = Nothing
    Private Shared moIsInDocFolderImage As BitmapImage = Nothing
    Private Shared moSharedImage As BitmapImage = Nothing
#End Region

#Region "Public Auto Properties"
    Public Property DocumentName As String
    Public Property DiaryDate As Date
    Public Property DocumentDate As Date
    Public Property DocumentClass As String
    Public Property Source As String
    Public Property EmailFrom As String
    Public Property EmailTo As String
    Public Property Subject As String
    Public Property DTSearchMatch As String = ""
    Public Property RowDocClass As String
    Public Property RowIMDocID As String
    ''' <summary>
    ''' Key used by GetDocument, by selection matching in GetDocumentList, by the clipboard export
    ''' and by LogAccess. The loaders store 0 when the column is null.
    ''' </summary>
    Public Property TrackReference As Integer
    Public Property FilePath As String
    Public Property RowFileType As String
    Public Property RowSubject As String
    Public Property RowDocument As String
    Public Property RowShortText As String
    Public Property ClientName As String
    Public Property MatterDescription As String
    Public Property MatterCode As String
    Public Property ActionID As Integer
    ''' <summary>
    ''' The loaders store 1 when the column is null.
    ''' </summary>
    Public Property CurrentVersion As Integer
    ''' <summary>
    ''' Holds the "HH:mm:ss" text of the timestamp, while DiaryDate keeps only its day. DocumentTime
    ''' pairs with DocumentDate the same way.
    ''' </summary>
    Public Property DiaryTime As String
    Public Property DocumentTime As String
    Public Property id As Integer
#End Region

#Region "Public Shared Properties"

    ''' <summary>
    ''' Gets the powerpoint icon.
    ''' </summary>
    ''' <value>
    ''' The powerpoint icon.
    ''' </value>
    Public Shared ReadOnly Property PowerpointIcon As BitmapImage
        Get
            ' Loaded on first read and then kept, so a list of thousands of rows shares one
            ' BitmapImage per type instead of one per row. The other icon properties below follow
            ' the same pattern.
            If moPowerpointIcon Is Nothing Then
                moPowerpointIcon = ResCode.GetPNGBitmapImage("LISTICONPowerpoint", CultureInfo.CurrentCulture.Name)
            End If
            Return moPowerpointIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets the PDF icon.
    ''' </summary>
    ''' <value>
    ''' The PDF icon.
    ''' </value>
    Public Shared ReadOnly Property PDFIcon As BitmapImage
        Get
            If moPDFIcon Is Nothing Then
                moPDFIcon = ResCode.GetPNGBitmapImage("LISTICONPDF", CultureInfo.CurrentCulture.Name)
            End If
            Return moPDFIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets the mail icon.
    ''' </summary>
    ''' <value>
    ''' The mail icon.
    ''' </value>
    Public Shared ReadOnly Property MailIcon As BitmapImage
        Get
            If moMailIcon Is Nothing Then
                moMailIcon = ResCode.GetPNGBitmapImage("LISTICONMail", CultureInfo.CurrentCulture.Name)
            End If
            Return moMailIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets the excel icon.
    ''' </summary>
    ''' <value>
    ''' The excel icon.
    ''' </value>
    Public Shared ReadOnly Property ExcelIcon As BitmapImage
        Get
            If moExcelIcon Is Nothing Then
                moExcelIcon = ResCode.GetPNGBitmapImage("LISTICONExcel", CultureInfo.CurrentCulture.Name)
            End If
            Return moExcelIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets the web page icon.
    ''' </summary>
    ''' <value>
    ''' The web page icon.
    ''' </value>
    Public Shared ReadOnly Property WebPageIcon As BitmapImage
        Get
            If moWebPageIcon Is Nothing Then
                moWebPageIcon = ResCode.GetPNGBitmapImage("LISTICONHTML", CultureInfo.CurrentCulture.Name)
            End If
            Return moWebPageIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets the audio icon.
    ''' </summary>
    ''' <value>
    ''' The audio icon.
    ''' </value>
    Public Shared ReadOnly Property AudioIcon As BitmapImage
        Get
            If moAudioIcon Is Nothing Then
                moAudioIcon = ResCode.GetPNGBitmapImage("LISTICONAudio", CultureInfo.CurrentCulture.Name)
            End If
            Return moAudioIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets the movie icon.
    ''' </summary>
    ''' <value>
    ''' The movie icon.
    ''' </value>
    Public Shared ReadOnly Property MovieIcon As BitmapImage
        Get
            If moMovieIcon Is Nothing Then
                moMovieIcon = ResCode.GetPNGBitmapImage("LISTICONMovie", CultureInfo.CurrentCulture.Name)
            End If
            Return moMovieIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets the image icon.
    ''' </summary>
    ''' <value>
    ''' The image icon.
    ''' </value>
    Public Shared ReadOnly Property ImageIcon As BitmapImage
        Get
            If moImageIcon Is Nothing Then
                moImageIcon = ResCode.GetPNGBitmapImage("LISTICONImage", CultureInfo.CurrentCulture.Name)
            End If
            Return moImageIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets the word icon.
    ''' </summary>
    ''' <value>
    ''' The word icon.
    ''' </value>
    Public Shared ReadOnly Property WordIcon As BitmapImage
        Get
            If moWordIcon Is Nothing Then
                moWordIcon = ResCode.GetPNGBitmapImage("LISTICONWord", CultureInfo.CurrentCulture.Name)
            End If
            Return moWordIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets the xps icon.
    ''' </summary>
    ''' <value>
    ''' The xps icon.
    ''' </value>
    Public Shared ReadOnly Property XPSIcon As BitmapImage
        Get
            If moXPSIcon Is Nothing Then
                moXPSIcon = ResCode.GetPNGBitmapImage("LISTICONXPS", CultureInfo.CurrentCulture.Name)
            End If
            Return moXPSIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets the attachment.
    ''' </summary>
    ''' <value>
    ''' The attachment.
    ''' </value>
    Public Shared ReadOnly Property Attachment As BitmapImage
        Get
            If moAttachment Is Nothing Then
                ' Used only through the HasAttachment setter, which hands it to AttachmentIcon.
                moAttachment = ResCode.GetPNGBitmapImage("Attachments", CultureInfo.CurrentCulture.Name)
            End If
            Return moAttachment
        End Get
    End Property

    ''' <summary>
    ''' Gets the is in document folder image.
    ''' </summary>
    ''' <value>
    ''' The is in document folder image.
    ''' </value>
    Public Shared ReadOnly Property IsInDocFolderImage As BitmapImage
        Get
            If moIsInDocFolderImage Is Nothing Then
                ' Used only through the InDocFolder setter.
                moIsInDocFolderImage = ResCode.GetPNGBitmapImage("OpenFolder40", CultureInfo.CurrentCulture.Name)
            End If
            Return moIsInDocFolderImage
        End Get
    End Property

    ''' <summary>
    ''' Gets the shared image.
    ''' </summary>
    ''' <value>
    ''' The shared image.
    ''' </value>
    Public Shared ReadOnly Property SharedImage As BitmapImage
        Get
            If moSharedImage Is Nothing Then
                ' Used only through the IsShared setter. It takes priority over the folder image
                ' in InDocFolderImage.
                moSharedImage = ResCode.GetPNGBitmapImage("SharedIcon16", CultureInfo.CurrentCulture.Name)
            End If
            Return moSharedImage
        End Get
    End Property

    ''' <summary>
    ''' Fallback for DisplayType when the type is empty or matches no case.
    ''' </summary>
    Public Shared ReadOnly Property UnknownIcon As BitmapImage
        Get
            If moUnknownIcon Is Nothing Then
                moUnknownIcon = ResCode.GetPNGBitmapImage("LISTICONUnknown", CultureInfo.CurrentCulture.Name)
            End If
            Return moUnknownIcon
        End Get
    End Property
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets the in document folder image.
    ''' </summary>
    ''' <value>
    ''' The in document folder image.
    ''' </value>
    Public ReadOnly Property InDocFolderImage As BitmapImage
        Get
            ' A document that is both shared and in the doc folder shows only the shared image.
            ' One that is neither returns Nothing.
            If moIsSharedImage IsNot Nothing Then
                Return moIsSharedImage
            End If

            Return moInDocFolderImage
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether the document is in the document folder.
    ''' </summary>
    ''' <value>
    ''' A value indicating whether the document is in the document folder.
    ''' </value>
    Public Property InDocFolder As String
        Get
            Return msIsInDocFolder
        End Get
        Set(value As String)
            ' Only "y" or "Y" sets the flag, since ToUpper makes the test case-insensitive.
            ' Anything else, such as "1" or "True", stores "N" and clears the image.
            If String.IsNullOrEmpty(value) Then
                msIsInDocFolder = "N"

                ' The image is cleared together with the flag so that InDocFolderImage always
                ' matches the stored state.
                moInDocFolderImage = Nothing
            ElseIf value.ToUpper = "Y" Then
                msIsInDocFolder = "Y"

                moInDocFolderImage = IsInDocFolderImage
            Else
                msIsInDocFolder = "N"

                moInDocFolderImage = Nothing
            End If

        End Set
    End Property


    ''' <summary>
    ''' Gets or sets a value indicating whether this document is shared.
    ''' </summary>
    ''' <value>
    ''' A value indicating whether the document is shared.
    ''' </value>
    Public Property IsShared As String
        Get
            Return msIsShared
        End Get
        Set(value As String)
            ' Same rule as InDocFolder: only "y" or "Y" counts. This setter's image is the one
            ' InDocFolderImage returns first.
            If String.IsNullOrEmpty(value) Then
                msIsShared = "N"

                moIsSharedImage = Nothing
            ElseIf value.ToUpper = "Y" Then
                msIsShared = "Y"

                moIsSharedImage = SharedImage
            Else
                msIsShared = "N"

                moIsSharedImage = Nothing
            End If

        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing unless HasAttachment was last set to "Y" in any case.
    ''' </summary>
    Public ReadOnly Property AttachmentIcon As BitmapImage
        Get
            Return moAttIcon
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether the document has an attachment.
    ''' </summary>
    ''' <value>
    ''' A value indicating whether the document has an attachment.
    ''' </value>
    Public Property HasAttachment As String
        Get
            Return msHasAttachment
        End Get
        Set(value As String)
            ' Nothing and empty both give "N". The loaders pass the Attachments column's text, so
            ' a "Y" shows the icon, while text such as "1" or "True" does not.
            If value Is Nothing Then
                msHasAttachment = "N"

                moAttIcon = Nothing
            ElseIf String.IsNullOrEmpty(value) Then
                msHasAttachment = "N"

                moAttIcon = Nothing
            ElseIf value.ToUpper = "Y" Then
                msHasAttachment = "Y"

                moAttIcon = Attachment
            Else
                msHasAttachment = "N"

                moAttIcon = Nothing
            End If

        End Set
    End Property

    ''' <summary>
    ''' The first read asks GetDocumentHistory for this item and caches the result. If that call
    ''' returns Nothing, the field stays Nothing and the next read asks again.
    ''' </summary>
    Public Property DocumentVersions() As List(Of DSDocumentVersioningItem)
        Get
            If moDocumentVersions Is Nothing Then
                moDocumentVersions = DSDocumentVersioningItem.GetDocumentHistory(Me)
            End If
            Return moDocumentVersions
        End Get
        Set(ByVal value As List(Of DSDocumentVersioningItem))
            ' Assigning Nothing clears the cache, so the next read reloads the history.
            moDocumentVersions = value
        End Set
    End Property

    Public Property DocumentType As String
        Get
            ' Writes "Unknown" back into the field. DisplayType then falls to Case Else and gives
            ' the same unknown icon it would give for an empty value.
            If String.IsNullOrEmpty(msDocumentType) Then
                msDocumentType = "Unknown"
            End If
            Return msDocumentType
        End Get
        Set(value As String)
            msDocumentType = value
        End Set
    End Property

    Public ReadOnly Property DisplayType As BitmapImage
        Get
            If moDocumentIcon IsNot Nothing Then
                Return moDocumentIcon
            End If
            If String.IsNullOrEmpty(msDocumentType) Then
                moDocumentIcon = UnknownIcon
                Return moDocumentIcon
            End If

            ' The labels must match the exact strings that GetDocumentTypeFromFileType returns.
            ' Its "Attachments" result has no case here and so shows the unknown icon.
            Select Case msDocumentType
                Case "Image"
                    moDocumentIcon = ImageIcon
                Case "Multimedia"
                    moDocumentIcon = MovieIcon
                Case "Audio"
                    moDocumentIcon = AudioIcon
                Case "Web Page"
                    moDocumentIcon = WebPageIcon
                Case "Spreadsheet"
                    moDocumentIcon = ExcelIcon
                Case "E-Mail"
                    moDocumentIcon = MailIcon
                Case "PDF"
                    moDocumentIcon = PDFIcon
                Case "Presentation"
                    moDocumentIcon = PowerpointIcon
                Case "Document"
                    moDocumentIcon = WordIcon
                Case "XPS Document"
                    moDocumentIcon = XPSIcon
                Case Else
                    moDocumentIcon = UnknownIcon
            End Select
            Return moDocumentIcon
        End Get
    End Property

    Public ReadOnly Property DiaryDisplayDate As String
        Get
            ' The month name follows the current culture. If the date was never set because the
            ' timestamp failed to convert, this shows the default Date value.
            Return DiaryDate.ToString("dd MMM yyyy")
        End Get
    End Property

    Public ReadOnly Property DocumentDisplayDate As String
        Get
            Return DocumentDate.ToString("dd MMM yyyy")
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Gets a list of DSDocumentListItem objects.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal oMatter As MatterItem, ByVal nDocFolderID As Integer, ByVal nListDocumentType As ListDocumentType, ByVal sSearch As String) As List(Of DSDocumentListItem)
        ' Passes 0 for the selected action and track reference, and Nothing for the selected item.
        ' As a result, no selectedactionid attribute is sent and no selection is reported.
        Return GetDocumentList(oMatter, nDocFolderID, 0, 0, Nothing, nListDocumentType, sSearch)
    End Function

    Public Shared Function GetDocument(ByVal nTrackReference As Integer) As DSDocumentListItem
        ' The query joins matter and client to get display names. Its aliases (TRACKREFERENCE,
        ' ShortText, DOCUMENTSOURCE, IsInDocFolder) are the names the mapping below reads, and
        ' DataRow column lookup also matches names that differ only in case.
        Dim sSQL As String = "SELECT [DAS].[DiaryDate],
       [DAS].[CASECODE],
       [DAS].[ACTIONID],
       [DAS].[DocumentDate],
       [DAS].[IMDocID],
       '' AS [IMClass],
       [DAS].[DocumentClassDescription],
       [DAS].[DocClass],
       [DAS].[Document],
       [DAS].[TrackReference] AS [TRACKREFERENCE],
       [DAS].[TYPE],
       [DAS].[ATTACHMENTS],
       [DAS].[EMAIL],
       [DAS].[EMAILADDRESS],
       [DAS].[ADDRESSTO],
       [DAS].[EMAILSENT],
       [DAS].[SUBJECT],
       [DAS].[DisplayText] AS [ShortText],
       [DAS].[NAME],
       [DAS].[FILEPATH],
       [DAS].[PROCESSTYPE],
       [DAS].[ACTIONTYPE],
       [DAS].[ActionTypeDescription],
       [DAS].[SOURCE] AS [DOCUMENTSOURCE],
       [DAS].[CurrentVersion],
       [DAS].[InDocFolder] AS [IsInDocFolder],
       [DAS].[IsShared],
       [DAS].[MatterUniqueID],
       RTRIM(ISNULL([CLT].[CLNAME], '')) AS [ClientName],
       RTRIM(ISNULL([MAT].[Description], '')) AS [MatterDescription]
  FROM [dbo].[DiaryAttachmentSelector] [DAS]
       INNER JOIN [dbo].[matters] [MAT]
                  INNER JOIN [dbo].[client] [CLT]
                          ON [CLT].[CLCODE] = [MAT].[ClientCode]
               ON [MAT].[Code] = [DAS].[CASECODE]
 WHERE [DAS].[TrackReference] = %01"
        ' The placeholder is replaced with the integer's text, for example 42 gives "WHERE
        ' [DAS].[TrackReference] = 42".
        sSQL = sSQL.Replace("%01", nTrackReference.ToString)

        Dim oResultData As DataSet = Nothing
        Dim oTable As DataTable = Nothing
        Dim oRow As DataRow = Nothing
        Dim oUtilityItem As DSDocumentListItem = Nothing

        Try
            ' A missing row (Rows(0) throws), a Nothing dataset or any failed conversion all land
            ' in the outer Catch, so callers get Nothing rather than an exception.
            oResultData = GetDataSet(sSQL)
            oTable = oResultData.Tables(0)
            oRow = oTable.Rows(0)

            oUtilityItem = New DSDocumentListItem

            ' Here client and matter names come from the joined row, whereas GetDocumentList
            ' copies them from the MatterItem it was given.
            oUtilityItem.ClientName = oRow("ClientName")
            oUtilityItem.MatterDescription = oRow("MatterDescription")
            oUtilityItem.MatterCode = oRow("CASECODE")

            oUtilityItem.RowDocClass = oRow("DocClass").ToString
            oUtilityItem.RowIMDocID = oRow("IMDocID").ToString

            If Not IsDBNull(oRow("TrackReference")) Then
                oUtilityItem.TrackReference = oRow("TrackReference")
            Else
                oUtilityItem.TrackReference = 0
            End If

            oUtilityItem.FilePath = oRow("FilePath").ToString


            oUtilityItem.Source = oRow("DocumentSource").ToString
            oUtilityItem.RowFileType = oRow("TYPE").ToString
            ' Only text that uppercases to "Y" turns on the attachment icon, as described at the
            ' HasAttachment setter.
            oUtilityItem.HasAttachment = oRow("Attachments").ToString
            oUtilityItem.RowSubject = oRow("Subject").ToString
            oUtilityItem.RowDocument = oRow("Document").ToString
            oUtilityItem.DocumentName = oUtilityItem.RowDocument

            oUtilityItem.RowShortText = oRow("ShortText").ToString

            If Not IsDBNull(oRow("ACTIONID")) Then
                oUtilityItem.ActionID = oRow("ACTIONID")
            Else
                oUtilityItem.ActionID = 0
            End If

            ' DocumentType is set before anything reads DisplayType, so the cached icon is
            ' computed from the correct type.
            oUtilityItem.DocumentType = GetDocumentTypeFromFileType(oUtilityItem.RowFileType)

            ' CBool accepts bit, numeric or "True"/"False" values. When the result is False the
            ' flag simply keeps its default "N".
            If CBool(oRow("IsInDocFolder")) Then
                oUtilityItem.InDocFolder = "Y"
            End If

            If CBool(oRow("IsShared")) Then
                oUtilityItem.IsShared = "Y"
            End If

            ' The timestamp is cut to its day with a yyyyMMdd round trip in the invariant culture,
            ' and the time of day is kept as text. For example, a value at 14:05:09 gives
            ' DiaryDate at midnight of that day and DiaryTime "14:05:09". A null date makes CType
            ' throw, and the empty Catch leaves both members at their defaults.
            Try
                Dim sDiaryDay As String = CType(oRow("DiaryDate"), DateTime).ToString("yyyyMMdd")
                oUtilityItem.DiaryDate = Date.ParseExact(sDiaryDay, "yyyyMMdd", CultureInfo.InvariantCulture)

                oUtilityItem.DiaryTime = CType(oRow("DiaryDate"), DateTime).ToString("HH:mm:ss")
            Catch ex As Exception

            End Try

            ' Same day-and-time split for the document timestamp, with the same silent default on
            ' a null value.
            Try
                Dim sDocumentDay As String = CType(oRow("DocumentDate"), DateTime).ToString("yyyyMMdd")
                oUtilityItem.DocumentDate = Date.ParseExact(sDocumentDay, "yyyyMMdd", CultureInfo.InvariantCulture)

                oUtilityItem.DocumentTime = CType(oRow("DocumentDate"), DateTime).ToString("HH:mm:ss")
            Catch ex As Exception

            End Try

            oUtilityItem.DocumentClass = oRow("DocumentClassDescription").ToString
            oUtilityItem.EmailFrom = oRow("EMAILADDRESS").ToString

            oUtilityItem.EmailTo = oRow("ADDRESSTO").ToString

            If Not IsDBNull(oRow("CurrentVersion")) Then
                oUtilityItem.CurrentVersion = oRow("CurrentVersion")
            Else
                oUtilityItem.CurrentVersion = 1
            End If

            ' Must run after RowSubject and RowShortText are assigned, because it derives Subject
            ' from them.
            oUtilityItem.SetSubject()

            GetDocument = oUtilityItem

        Catch
            GetDocument = Nothing
        Finally
            ' Runs on both success and failure. The item holds only values copied from the row, so
            ' disposing the table and dataset does not affect it.
            If Not (oTable Is Nothing) Then
                Try
                    oTable.Dispose()
                Catch
                End Try
            End If
            oTable = Nothing

            If Not (oResultData Is Nothing) Then
                Try
                    oResultData.Dispose()
                Catch
                End Try
            End If
            oResultData = Nothing
        End Try
    End Function

    ''' <summary>
    ''' When nSelectedTrackReference is non-zero, oSelectedItem is set to the last added row with
    ''' that track reference. If none matches, it is left exactly as the caller passed it.
    ''' </summary>
    Public Shared Function GetDocumentList(ByVal oMatter As MatterItem, ByVal nDocFolderID As Integer, ByVal nSelectedActionId As Integer,
                                           ByVal nSelectedTrackReference As Integer, ByRef oSelectedItem As DSDocumentListItem,
                                           ByVal nListDocumentType As ListDocumentType, ByVal sSearch As String) As List(Of DSDocumentListItem)

        Dim oMsg As XmlDocument = Nothing
        ' This always holds an empty IMDocs root. The request therefore carries an empty IMDocs
        ' element, and the fallback receives that same empty element as text.
        oMsg = New XmlDocument()
        oMsg.LoadXml("<IMDocs/>")

        Dim oResultData As DataSet = Nothing

        ' Builds the request. For a matter code ABC, search "lease", action 7 and the Document
        ' type it gives <Documents matter="ABC" pagenumber="1" pagesize="5000"
        ' sortby="DocumentDate" search="lease" selectedactionid="7"><IMDocs
        ' /><Filters><Types><Type Value="document" /></Types></Filters></Documents>. XmlDocument
        ' escapes attribute text on output.
        Dim oMessageDoc As XmlDocument = New XmlDocument
        Dim oMessageNode As XmlElement
        oMessageNode = oMessageDoc.CreateElement("Documents")
        oMessageDoc.AppendChild(oMessageNode)
        Dim oMessageAttr As XmlAttribute
        oMessageAttr = oMessageDoc.CreateAttribute("matter")
        oMessageAttr.Value = oMatter.Code
        oMessageNode.Attributes.SetNamedItem(oMessageAttr)
        oMessageAttr = oMessageDoc.CreateAttribute("pagenumber")
        oMessageAttr.Value = "1"
        oMessageNode.Attributes.SetNamedItem(oMessageAttr)
        oMessageAttr = oMessageDoc.CreateAttribute("pagesize")
        oMessageAttr.Value = "5000"
        oMessageNode.Attributes.SetNamedItem(oMessageAttr)
        oMessageAttr = oMessageDoc.CreateAttribute("sortby")
        oMessageAttr.Value = "DocumentDate"
        oMessageNode.Attributes.SetNamedItem(oMessageAttr)
        If Not String.IsNullOrEmpty(sSearch) Then
            oMessageAttr = oMessageDoc.CreateAttribute("search")
            oMessageAttr.Value = sSearch
            oMessageNode.Attributes.SetNamedItem(oMessageAttr)
        End If
        ' Zero means no selected action or no folder, so the attribute is left out instead of
        ' being sent as "0".
        If Not nSelectedActionId = 0 Then
            oMessageAttr = oMessageDoc.CreateAttribute("selectedactionid")
            oMessageAttr.Value = nSelectedActionId.ToString
            oMessageNode.Attributes.SetNamedItem(oMessageAttr)
        End If
        If Not nDocFolderID = 0 Then
            oMessageAttr = oMessageDoc.CreateAttribute("docfolderid")
            oMessageAttr.Value = nDocFolderID.ToString
            oMessageNode.Attributes.SetNamedItem(oMessageAttr)
        End If
        If oMsg IsNot Nothing AndAlso oMsg.SelectSingleNode("IMDocs") IsNot Nothing Then
            Dim oIMDocNode As XmlElement
            oIMDocNode = oMessageDoc.CreateElement("IMDocs")
            oIMDocNode.InnerXml = oMsg.SelectSingleNode("IMDocs").InnerXml
            oMessageNode.AppendChild(oIMDocNode)

        End If
        Dim oFiltersNode As XmlElement
        Dim oTypesNode As XmlElement
        Dim oTypeNode As XmlElement
        oFiltersNode = oMessageDoc.CreateElement("Filters")
        oMessageNode.AppendChild(oFiltersNode)
        oTypesNode = oMessageDoc.CreateElement("Types")
        oFiltersNode.AppendChild(oTypesNode)
        oTypeNode = oMessageDoc.CreateElement("Type")
        oTypesNode.AppendChild(oTypeNode)
        oMessageAttr = oMessageDoc.CreateAttribute("Value")
        ' Exactly one Type filter is sent. An enum value outside 0 to 2 leaves the attribute with
        ' an empty value.
        If nListDocumentType = ListDocumentType.Document Then
            oMessageAttr.Value = "document"
        ElseIf nListDocumentType = ListDocumentType.Spreadsheet Then
            oMessageAttr.Value = "spreadsheet"
        ElseIf nListDocumentType = ListDocumentType.Presentation Then
            oMessageAttr.Value = "presentation"
        End If
        oTypeNode.Attributes.SetNamedItem(oMessageAttr)

        ' A size of -1 with VarWChar passes the whole XML text as one Unicode string parameter.
        Dim oMessageParameter As New OleDbParameter("XML", OleDbType.VarWChar, -1)
        oMessageParameter.Value = oMessageDoc.OuterXml
        Dim oInParams() As OleDbParameter = {oMessageParameter}
        Dim bInvokedFallback As Boolean = False
        Try
            ' Either a Nothing result or an exception from this call switches to the fallback, and
            ' bInvokedFallback records which path produced the data.
            oResultData = GetDataSet("[dbo].[ky_NETSPGetDocumentsIM2]", oInParams) ' Added support for filters.
            If oResultData Is Nothing Then
                bInvokedFallback = True
                Try
                    ' Single quotes are doubled so that a quote inside the matter code or the XML
                    ' text does not end the SQL literal. This call receives neither the search
                    ' text nor the type filter, so both are applied in code below.
                    oResultData = GetDataSet("EXEC [dbo].[ky_NETSPGetDocumentsIM] '" & oMatter.Code.Replace("'", "''") & "', '" & nSelectedActionId.ToString & "', '" & nDocFolderID.ToString & "', '" & oMsg.InnerXml.Replace("'", "''") & "'")
                Catch
                End Try
            End If
        Catch
            ' If the fallback also throws, the error is swallowed and oResultData stays Nothing,
            ' which then returns an empty list.
            bInvokedFallback = True
            Try
                oResultData = GetDataSet("EXEC [dbo].[ky_NETSPGetDocumentsIM] '" & oMatter.Code.Replace("'", "''") & "', '" & nSelectedActionId.ToString & "', '" & nDocFolderID.ToString & "', '" & oMsg.InnerXml.Replace("'", "''") & "'")
            Catch
            End Try
        End Try

        ' Every failure path from here on returns a new empty list, never Nothing, so callers can
        ' bind the result directly.
        If oResultData Is Nothing Then
            Return New List(Of DSDocumentListItem)
        End If

        Dim oTable As DataTable = Nothing
        Try
            oTable = oResultData.Tables(0)
            ' Only fallback results are sorted here, newest DiaryDate first. ToTable makes a
            ' separate sorted table, while the original stays inside the dataset, which is
            ' disposed later.
            If bInvokedFallback Then
                If oTable IsNot Nothing Then
                    Dim oTableView As DataView = oTable.DefaultView
                    oTableView.Sort = "DiaryDate Desc"
                    oTable = oTableView.ToTable
                End If
            End If
        Catch
            Try
                oResultData.Dispose()
            Catch
            End Try
            oResultData = Nothing
            Return New List(Of DSDocumentListItem)
        End Try

        If oTable Is Nothing Then
            Try
                oResultData.Dispose()
            Catch
            End Try
            oResultData = Nothing
            Return New List(Of DSDocumentListItem)
        End If

        ' With no rows, both objects are disposed before returning an empty list.
        If oTable.Rows.Count = 0 Then
            oTable.Dispose()
            oTable = Nothing
            Try
                oResultData.Dispose()
            Catch
            End Try
            oResultData = Nothing
            Return New List(Of DSDocumentListItem)
        End If

        Dim olstDocs As New List(Of DSDocumentListItem)
        Dim oUtilityItem As DSDocumentListItem

        For Each oRow As DataRow In oTable.Rows

            Dim bIsMatch As Boolean = False
            oUtilityItem = New DSDocumentListItem

            ' On the fallback path with no search text, every row counts as a match. With search
            ' text, a row matches only if one of the checks below finds it.
            If bInvokedFallback Then
                If String.IsNullOrEmpty(sSearch) Then
                    bIsMatch = True
                End If
            End If

            ' Client and matter names come from oMatter, so they are the same for every row in
            ' this list.
            oUtilityItem.ClientName = oMatter.Name
            oUtilityItem.MatterDescription = oMatter.Description
            oUtilityItem.MatterCode = oMatter.Code
            oUtilityItem.RowDocClass = oRow("DocClass").ToString
            oUtilityItem.RowIMDocID = oRow("IMDocID").ToString

            If Not IsDBNull(oRow("TrackReference")) Then
                oUtilityItem.TrackReference = oRow("TrackReference")
            Else
                oUtilityItem.TrackReference = 0
            End If

            oUtilityItem.FilePath = oRow("FilePath").ToString
            oUtilityItem.Source = oRow("DocumentSource").ToString
            oUtilityItem.RowFileType = oRow("TYPE").ToString
            oUtilityItem.HasAttachment = oRow("Attachments").ToString
            oUtilityItem.RowSubject = oRow("Subject").ToString
            oUtilityItem.RowDocument = oRow("Document").ToString
            If bInvokedFallback Then
                If Not String.IsNullOrEmpty(sSearch) Then
                    ' The search is a case-insensitive substring test under the current culture.
                    ' For example, "lease" matches "Draft Lease v2" at index 6, so the row counts
                    ' as a match.
                    If oUtilityItem.RowDocument.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        bIsMatch = True
                    End If
                End If
            End If

            oUtilityItem.DocumentName = oUtilityItem.RowDocument
            If bInvokedFallback Then
                If Not String.IsNullOrEmpty(sSearch) Then
                    If oUtilityItem.DocumentName.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        bIsMatch = True
                    End If
                End If
            End If

            ' Short text is the third field searched. DocumentName equals RowDocument, so the
            ' check before this one adds nothing beyond the RowDocument test.
            oUtilityItem.RowShortText = oRow("ShortText").ToString
            If bInvokedFallback Then
                If Not String.IsNullOrEmpty(sSearch) Then
                    If oUtilityItem.RowShortText.IndexOf(sSearch, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        bIsMatch = True
                    End If
                End If
            End If

            If Not IsDBNull(oRow("ACTIONID")) Then
                oUtilityItem.ActionID = oRow("ACTIONID")
            Else
                oUtilityItem.ActionID = 0
            End If

            oUtilityItem.DocumentType = GetDocumentTypeFromFileType(oUtilityItem.RowFileType)

            If CBool(oRow("IsInDocFolder")) Then
                oUtilityItem.InDocFolder = "Y"
            End If

            If CBool(oRow("IsShared")) Then
                oUtilityItem.IsShared = "Y"
            End If

            Try
                Dim sDiaryDay As String = CType(oRow("DiaryDate"), DateTime).ToString("yyyyMMdd")
                oUtilityItem.DiaryDate = Date.ParseExact(sDiaryDay, "yyyyMMdd", CultureInfo.InvariantCulture)

                oUtilityItem.DiaryTime = CType(oRow("DiaryDate"), DateTime).ToString("HH:mm:ss")
            Catch ex As Exception

            End Try

            Try
                Dim sDocumentDay As String = CType(oRow("DocumentDate"), DateTime).ToString("yyyyMMdd")
                oUtilityItem.DocumentDate = Date.ParseExact(sDocumentDay, "yyyyMMdd", CultureInfo.InvariantCulture)

                oUtilityItem.DocumentTime = CType(oRow("DocumentDate"), DateTime).ToString("HH:mm:ss")
            Catch ex As Exception

            End Try

            oUtilityItem.DocumentClass = oRow("DocumentClassDescription").ToString
            oUtilityItem.EmailFrom = oRow("EMAILADDRESS").ToString
            oUtilityItem.EmailTo = oRow("ADDRESSTO").ToString

            If Not IsDBNull(oRow("CurrentVersion")) Then
                oUtilityItem.CurrentVersion = oRow("CurrentVersion")
            Else
                oUtilityItem.CurrentVersion = 1
            End If

            oUtilityItem.SetSubject()
            Dim bIsAdded As Boolean = False
            ' The primary procedure already received the search and type filter, so its rows are
            ' all kept. Fallback rows must both match the search and have the requested
            ' DocumentType.
            If bInvokedFallback Then
                If bIsMatch Then
                    Select Case True
                        ' Select Case True runs the first case that evaluates to True. For a
                        ' Spreadsheet request, a row with TYPE "csv" maps to "Spreadsheet" and is
                        ' added, while a "pdf" row matches no case and is dropped.
                        Case (nListDocumentType = ListDocumentType.Document And oUtilityItem.DocumentType = "Document")
                            olstDocs.Add(oUtilityItem)
                            bIsAdded = True
                        Case (nListDocumentType = ListDocumentType.Spreadsheet And oUtilityItem.DocumentType = "Spreadsheet")
                            olstDocs.Add(oUtilityItem)
                            bIsAdded = True
                        Case (nListDocumentType = ListDocumentType.Presentation And oUtilityItem.DocumentType = "Presentation")
                            olstDocs.Add(oUtilityItem)
                            bIsAdded = True
                    End Select
                End If
            Else
                olstDocs.Add(oUtilityItem)
                bIsAdded = True
            End If

            ' Only added rows can become the selection, and when several rows share the track
            ' reference, the later one wins.
            If bIsAdded AndAlso Not nSelectedTrackReference = 0 AndAlso oUtilityItem.TrackReference = nSelectedTrackReference Then
                oSelectedItem = oUtilityItem
            End If

        Next

        ' Disposing the table does not affect the items, which hold only values copied from it.
        Try
            oTable.Dispose()
        Catch
        End Try
        oTable = Nothing

        Try
            oResultData.Dispose()
        Catch
        End Try
        oResultData = Nothing

        Return olstDocs

    End Function

    ''' <summary>
    ''' The extension is compared after ToUpper, so "Docx" and "DOCX" both give "Document". Nothing,
    ''' empty text, an unlisted extension or one with a leading dot such as ".docx" all give
    ''' "Unknown".
    ''' </summary>
    Public Shared Function GetDocumentTypeFromFileType(ByVal sFileType As String) As String

        If sFileType Is Nothing Then Return "Unknown"
        Select Case sFileType.ToUpper

            Case "BMP", "GIF", "G3N", "JPG", "JPEG", "JPE", "PNG", "TIF", "TIFF"
                Return "Image"

            Case "MOV", "MP4", "MPG", "MPEG", "AVI", "WMV", "SWF"
                Return "Multimedia"

            Case "MP3", "3GP", "WAV", "WMA", "OGG", "FLAC"
                Return "Audio"

            Case "HTML", "HTM", "XML"
                Return "Web Page"

            Case "XLS", "XLSX", "CSV", "ODS"
                Return "Spreadsheet"

            Case "MSG", "EML", "OFT" 'E-Mail
                Return "E-Mail"

            Case "DOC", "DOCX", "RTF", "INI", "TXT", "ODT"
                Return "Document"

            Case "PDF"
                Return "PDF"

            Case "PPT", "PPTX", "ODP"
                Return "Presentation"

            Case "XPS"
                Return "XPS Document"

            ' Only this mapping produces "Attachments". DisplayType has no case for it and
            ' ListDocumentType has no matching member, so such rows show the unknown icon and are
            ' dropped by the fallback filter.
            Case "ATTACHMENTS"
                Return "Attachments"

        End Select

        Return "Unknown"

    End Function

    ''' <summary>
    ''' Uses RowSubject when it is non-empty. Otherwise it takes the short text cut to 120
    ''' characters and keeps trimming at the last space while that space lies past index 99. For
    ''' example, with spaces at 100 and 110, it first cuts to 110 characters, then to 100, then
    ''' stops. Text with no space past 99 keeps up to 120 characters.
    ''' </summary>
    Private Sub SetSubject()
        ' In Visual Basic, Nothing compares equal to "", so a missing subject also falls back to
        ' the short text.
        If RowSubject = "" Then
            Subject = RowShortText
            ' If RowShortText is Nothing, reading Length throws and the Catch leaves Subject as
            ' Nothing. The loaders always pass ToString text, so there it is never Nothing.
            Try
                If Subject.Length > 120 Then
                    Subject = Subject.Substring(0, 120)
                End If

                While Subject.LastIndexOf(" ") > 99
                    Subject = Subject.Substring(0, Subject.LastIndexOf(" "))
                End While
            Catch
            End Try
        Else
            Subject = RowSubject
        End If
    End Sub

    ''' <summary>
    ''' oSelected is late-bound: Count and item(n) are resolved at run time, so any collection
    ''' exposing them, such as a list control's selected items, can be passed. If Count fails it
    ''' counts as zero and nothing is copied.
    ''' </summary>
    Public Shared Sub CreateCopyList(ByVal oSelected As Object)
        If oSelected Is Nothing Then Return

        Dim nSelected As Integer = 0
        Try
            nSelected = oSelected.Count
        Catch
        End Try

        If nSelected = 0 Then Return

        ' Builds text such as <copydocs><doc imdocid="..." trackreference="42" filepath="..."
        ' /></copydocs>, with one doc element per selected entry in selection order.
        Dim oMsg As XmlDocument
        oMsg = New XmlDocument()
        Dim oRoot As XmlElement = oMsg.CreateElement("copydocs")
        oMsg.AppendChild(oRoot)
        Dim oNode As XmlElement
        Dim oAttrib As XmlAttribute

        Dim oItem As DSDocumentListItem
        For nItem As Integer = 0 To nSelected - 1
            oItem = Nothing
            Try
                oItem = TryCast(oSelected.item(nItem), DSDocumentListItem)
            Catch
            End Try

            oNode = oMsg.CreateElement("doc")
            oRoot.AppendChild(oNode)

            oAttrib = oMsg.CreateAttribute("imdocid")
            oAttrib.Value = oItem.RowIMDocID()
            oNode.Attributes.SetNamedItem(oAttrib)
            oAttrib = oMsg.CreateAttribute("trackreference")
            oAttrib.Value = oItem.TrackReference.ToString()
            oNode.Attributes.SetNamedItem(oAttrib)
            oAttrib = oMsg.CreateAttribute("filepath")
            oAttrib.Value = oItem.FilePath()
            oNode.Attributes.SetNamedItem(oAttrib)
        Next

        ' Replaces any clipboard content with the XML text. The WPF Clipboard class requires the
        ' calling thread to be STA.
        System.Windows.Clipboard.Clear()
        System.Windows.Clipboard.SetText(oMsg.InnerXml)

    End Sub

    ''' <summary>
    ''' Records an access to this item's track reference, with the logged-on handler and a reason,
    ''' through a stored procedure. Errors creating the data object or running the procedure are
    ''' swallowed, so logging never stops the caller's work.
    ''' </summary>
    Public Sub LogAccess(ByVal sReason As String)
        Dim oData As GalvoNix.KHData = Nothing

        Try
            oData = New GalvoNix.KHData
        Catch
        End Try

        If oData Is Nothing Then Return

        Dim oParam(2) As OleDb.OleDbParameter

        oParam(0) = New OleDbParameter("TrackReference", OleDbType.Integer)
        oParam(0).Value = TrackReference
        ' The handler parameter is sized to 10 characters, and the value comes from LogonHandler.
        oParam(1) = New OleDbParameter("Handler", OleDbType.VarChar, 10)
        oParam(1).Value = LogonHandler.sHandler
        oParam(2) = New OleDbParameter("Comment", OleDbType.VarChar, 500)
        ' Nothing becomes empty text, and a reason over 500 characters is cut to fit the
        ' 500-character parameter and then trimmed. So 600 characters whose 500th is a space are
        ' sent as 499.
        If String.IsNullOrEmpty(sReason) Then
            sReason = String.Empty
        ElseIf sReason.Length > 500 Then
            sReason = sReason.Substring(0, 500).Trim
        End If

        oParam(2).Value = sReason

        Try
            ' The data object is disposed afterwards whether or not this call succeeded.
            oData.ExecuteNonQuery("[dbo].[ky_NETSPDocumentAccess]", oParam, True)
        Catch
        End Try

        Try
            oData.Dispose()
        Catch
        End Try

        Try
            oData = Nothing
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Shared form for callers that hold only a track reference and no item. It builds the same
    ''' three parameters and applies the same reason rules and error swallowing.
    ''' </summary>
    Public Shared Sub LogAccess(ByVal nTrackReference As Integer, ByVal sReason As String)
        Dim oData As GalvoNix.KHData = Nothing

        Try
            oData = New GalvoNix.KHData
        Catch
        End Try

        If oData Is Nothing Then Return

        Dim oParam(2) As OleDb.OleDbParameter

        oParam(0) = New OleDbParameter("TrackReference", OleDbType.Integer)
        oParam(0).Value = nTrackReference
        oParam(1) = New OleDbParameter("Handler", OleDbType.VarChar, 10)
        oParam(1).Value = LogonHandler.sHandler
        oParam(2) = New OleDbParameter("Comment", OleDbType.VarChar, 500)
        ' Same normalisation as the instance overload: empty for Nothing, and at most 500
        ' characters after trimming.
        If String.IsNullOrEmpty(sReason) Then
            sReason = String.Empty
        ElseIf sReason.Length > 500 Then
            sReason = sReason.Substring(0, 500).Trim
        End If

        oParam(2).Value = sReason

        Try
            oData.ExecuteNonQuery("[dbo].[ky_NETSPDocumentAccess]", oParam, True)
        Catch
        End Try

        Try
            oData.Dispose()
        Catch
        End Try

        Try
            oData = Nothing
        Catch
        End Try

    End Sub

End Class
