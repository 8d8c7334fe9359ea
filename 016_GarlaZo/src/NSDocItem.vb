' Represents one stored document of a matter and moves it into managed storage. The item carries
' identifiers, a path and a type code, and its methods read, classify, copy and stamp the file.
' SaveAsNewDocument reads the diary action, reserves a new track reference, names a location with
' GetEvlavelLocation, records the attachment and then hands the file to CopyToNewPath.
' SaveAsEvlavelDocument re-saves an existing item, either as a blob upload or through the same
' copier. CopyToNewPath writes site id, track reference, matter and version into the file: Open
' XML packages are edited directly by SetEvlavelDocumentProperties, older formats go through Word,
' Excel or PowerPoint over COM using SaveEvlavelProperties and UpdateDocFields, and a plain copy
' is the fallback. The only shared state is the cached Word COM type and one temp folder that
' every item reuses.
Imports GalvoNix
Imports System.IO


''' <summary>
''' Each instance is a plain holder filled in by callers. Only DocumentText and AzureDATInfo fill
''' themselves lazily. The shared methods do the storage work and take the item, or raw paths, as
''' arguments.
''' </summary>
Public Class NSDocItem

    Private _IMDocID As String
    ''' <summary>
    ''' Document-management identifier. When it is empty, GetDocument may get one through
    ''' NSIManageHandler.StoreFile using the track reference. IsReadOnly treats an item that has
    ''' neither a path nor this id as read-only.
    ''' </summary>
    Public Property IMDocID() As String
        Set(value As String)
            _IMDocID = value
        End Set
        Get
            Return _IMDocID
        End Get
    End Property

    Private _FilePath As String
    ''' <summary>
    ''' Local or network path of the file. GetDocument overwrites it with the fetched temp path
    ''' whenever a storage id is in play, even when that fetch comes back empty. IsReadOnly and both
    ''' save methods take the extension from its last segment.
    ''' </summary>
    Public Property FilePath() As String
        Set(value As String)
            _FilePath = value
        End Set
        Get
            Return _FilePath
        End Get
    End Property

    Private _Type As String
    ''' <summary>
    ''' Upper-case type code, compared literally. FOL makes SaveAsNewDocument register a folder link
    ''' instead of copying a file. When no path is set, IsReadOnly checks this code against its list
    ''' of view-only formats.
    ''' </summary>
    Public Property Type() As String
        Set(value As String)
            _Type = value
        End Set
        Get
            Return _Type
        End Get
    End Property

    Private _DocumentName As String
    Public Property DocumentName() As String
        Set(value As String)
            _DocumentName = value
        End Set
        Get
            Return _DocumentName
        End Get
    End Property

    Private _TrackReference As Integer
    ''' <summary>
    ''' Attachment key. SaveAsEvlavelDocument returns it on success, GetDocument stores the file to
    ''' the document system only when it is above zero, and AzureDATInfo is built from it.
    ''' </summary>
    Public Property TrackReference() As Integer
        Set(value As Integer)
            _TrackReference = value
        End Set
        Get
            Return _TrackReference
        End Get
    End Property

    Private _MatterCode As String
    Public Property MatterCode() As String
        Set(value As String)
            _MatterCode = value
        End Set
        Get
            Return _MatterCode
        End Get
    End Property

    Private _Version As Integer = 0
    ''' <summary>
    ''' Starts at 0. It is passed with TrackReference into NSAzureDATInfo only when that object is
    ''' first created.
    ''' </summary>
    Public Property Version() As Integer
        Set(value As Integer)
            _Version = value
        End Set
        Get
            Return _Version
        End Get
    End Property


    Private _msDocumentText As String
    ''' <summary>
    ''' Backing cache for DocumentText; Nothing means the file has not been read yet.
    ''' </summary>
    Private Property msDocumentText As String
        Set(value As String)
            _msDocumentText = value
        End Set
        Get
            Return _msDocumentText
        End Get
    End Property

    ''' <summary>
    ''' Shared across all instances. GetOrCreateWordApplication resolves the COM type for the Word
    ''' ProgID once and reuses it for every later CreateInstance.
    ''' </summary>
    Private Shared goWordType As System.Type = Nothing
    ''' <summary>
    ''' Shared temp folder. GetDocument creates it on first need and reuses it for every document
    ''' fetched in the process.
    ''' </summary>
    Private Shared msTempFolder As String
    ''' <summary>
    ''' Per-item cache behind AzureDATInfo; it stays Nothing until the property is first read.
    ''' </summary>
    Private moAzureDATInfo As NSAzureDATInfo = Nothing
    Private _SigningStatus As String

    Public Property SigningStatus() As String
        Set(value As String)
            _SigningStatus = value
        End Set
        Get
            Return _SigningStatus
        End Get
    End Property

    Public ReadOnly Property AzureDATInfo() As NSAzureDATInfo
        Get
            ' Built on first access from the TrackReference and Version current at that moment.
            ' Changing either one afterwards does not refresh the cached object.
            If moAzureDATInfo Is Nothing Then
                moAzureDATInfo = New NSAzureDATInfo(Me.TrackReference, Me.Version)
            End If
            Return moAzureDATInfo
        End Get
    End Property

    ''' <summary>
    ''' Get the text of the document
    ''' </summary>
    ''' <returns>string</returns>
    ''' <remarks>better never to return null.  Otherwise the user will be getting double error messages</remarks>
    Public ReadOnly Property DocumentText() As String
        Get
            ' The file is read only once. Any failure in FileText is swallowed, and a null or
            ' empty result is stored as String.Empty. Because that is not Nothing, a failed read
            ' is not retried for this instance.
            If msDocumentText Is Nothing Then
                Try
                    msDocumentText = NetworkSecurity.FileText(Me.FilePath, False)
                Catch
                End Try
                If String.IsNullOrEmpty(msDocumentText) Then
                    msDocumentText = String.Empty
                End If
            End If
            Return msDocumentText
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            ' With no path, the answer comes from metadata alone. An item with no IMDocID counts
            ' as read-only; otherwise the Type code decides, so a document-system item of type
            ' DOCX is editable while one of type PDF is not.
            If String.IsNullOrEmpty(Me.FilePath) Then
                If String.IsNullOrEmpty(Me.IMDocID) Then
                    Return (True)
                Else
                    Select Case Me.Type
                        ' These formats count as view-only. Any code not listed, including an
                        ' empty Type, counts as editable on this branch.
                        Case "MSG", "OFT", "PDF", "JPG", "JPEG", "JPE", "BMP", "PNG", "GIF", "TIF", "TIFF", "AVI", "WMV", "MOV", "MP4", "MP3", "MP2", "OGG", "FLAC", "WAV", "MPG", "MPEG", "3GP", "SWF", "FLV", "HTM", "HTML", "XML", "WEBP"
                            Return (True)
                        Case Else
                            Return (False)
                    End Select
                End If
            Else
                ' With a path, the extension is taken from the last segment only, so a dot in a
                ' folder name is ignored. For C:\a.b\notes the leaf is notes and the extension is
                ' empty, so the decision moves on to the file checks.
                Dim sTypeFromPath As String = Me.FilePath

                Dim nPosn As Integer = sTypeFromPath.LastIndexOf("\")
                If nPosn > -1 Then
                    sTypeFromPath = sTypeFromPath.Substring(nPosn + 1)
                End If

                Dim sExtension As String
                nPosn = sTypeFromPath.LastIndexOf(".")
                If nPosn > -1 Then
                    ' Upper-cased so that report.Pdf matches the PDF case below.
                    sExtension = sTypeFromPath.Substring(nPosn + 1).ToUpper
                Else
                    sExtension = ""
                End If

                Select Case sExtension
                    Case "MSG", "OFT", "PDF", "JPG", "JPEG", "JPE", "BMP", "PNG", "GIF", "TIF", "TIFF", "AVI", "WMV", "MOV", "MP4", "MP3", "MP2", "OGG", "FLAC", "WAV", "MPG", "MPEG", "3GP", "SWF", "FLV", "HTM", "HTML", "XML", "WEBP"
                        Return (True)
                    Case Else
                        ' A path that does not exist counts as read-only, and so does a file with
                        ' the ReadOnly attribute bit set. Only an existing, writable file of an
                        ' unlisted type returns False.
                        If Not NetworkSecurity.FileExists(Me.FilePath) Then
                            Return (True)
                        Else
                            If (NetworkSecurity.FileGetAttributes(Me.FilePath) And IO.FileAttributes.ReadOnly) = IO.FileAttributes.ReadOnly Then
                                Return (True)
                            Else
                                Return (False)
                            End If
                        End If
                End Select
            End If
        End Get
    End Property

    ''' <summary>
    ''' Writes this item's current file back to its storage slot. Returns TrackReference on success
    ''' and 0 on any failure. sMatter and bReadOnly matter only on the file-share branch, and the
    ''' file must exist at FilePath before anything is tried.
    ''' </summary>
    Public Function SaveAsEvlavelDocument(ByVal sMatter As String, ByVal bReadOnly As Boolean) As Integer

        Dim bIsNewVersion As Boolean = False
        Dim sPHPPath As String = ""
        Dim sCurrentPath As String = Me.FilePath
        Dim sNewPath As String

        ' An empty path or a missing file ends the save with 0 at once. An exception from the
        ' existence check is treated the same way.
        If String.IsNullOrEmpty(sCurrentPath) Then
            Return 0
        End If

        Try
            If Not NetworkSecurity.FileExists(sCurrentPath) Then
                Return 0
            End If
        Catch
            Return (0)
        End Try

        ' Blob mode uploads the local file and writes nothing to the file share. CopyToNewPath and
        ' its property stamping are not used on this branch.
        If Globals.UseAzureBlobStorage Then

            If NetworkSecurity.FileExists(Me.FilePath) = False Then
                Return 0
            End If

            Dim oAzInfo As NSAzureDATInfo = Me.AzureDATInfo

            ' The blob name is the matter's unique id, a backslash and the track reference. For
            ' example, MatterUniqueID 77 and track 5012 give 77\5012, and the extension is added
            ' below.
            sPHPPath = oAzInfo.MatterUniqueID.ToString.Trim + "\" + Me.TrackReference.ToString.Trim

            ' A current version keeps the plain name, e.g. 77\5012.docx. An older retrieved
            ' version gets a _V suffix, e.g. 77\5012_V3.docx for version 3, and goes to the
            ' versions folder instead of the client folder.
            If oAzInfo.IsCurrent Then
                sPHPPath += Path.GetExtension(sCurrentPath)
            Else
                sPHPPath += "_V" + oAzInfo.RetrievedVersion.ToString.Trim + Path.GetExtension(sCurrentPath)
                bIsNewVersion = True
            End If

            '' Upload the DAT file associated with this version
            Dim oRes As KHAzureFunctions.AzureResult = Nothing
            Try
                If bIsNewVersion Then
                    ' Version uploads carry no metadata. The current-version upload attaches the
                    ' metadata fetched for this track reference with version 0.
                    oRes = KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(sCurrentPath, sPHPPath, Globals.AzureBlobStorageClientVersionsFolder)
                Else
                    Dim oMeta As KHAzureFunctions.AzureMetaData = NetworkSecurity.GetAllFileMetadata(Me.TrackReference, 0)
                    oRes = KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(sCurrentPath, sPHPPath, Globals.AzureBlobStorageClientFolder, oMeta)
                End If
            Catch oEx As Exception

            End Try

            oAzInfo = Nothing
            ' An exception during upload leaves oRes as Nothing. That case lands here and returns
            ' 0, the same as an explicit error code.
            If oRes Is Nothing OrElse oRes.ErrorCode <> KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                Return (0)
            End If
            Return (Me.TrackReference)

        Else

            Dim sExtension As String = ""
            Dim sLeafName As String = ""

            ' The extension is cut from the leaf after the last backslash and upper-cased, e.g.
            ' ...\Memo.docx gives DOCX. It selects the copy strategy in CopyToNewPath.
            Dim nPosn As Integer = sCurrentPath.LastIndexOf("\")
            If nPosn > -1 Then
                sLeafName = sCurrentPath.Substring(nPosn + 1)
            Else
                sLeafName = sCurrentPath
            End If

            nPosn = sLeafName.LastIndexOf(".")
            If nPosn > -1 Then
                sExtension = sLeafName.Substring(nPosn + 1).ToUpper
            Else
                sExtension = ""
            End If

            ' The destination path comes from NSAzureDATInfo even in file-share mode. Any file
            ' already there is deleted first, and a failed delete ends the save with 0 before any
            ' copy is tried.
            sNewPath = Me.AzureDATInfo.FilePath
            Try

                If NetworkSecurity.FileExists(sNewPath) Then
                    Try
                        NetworkSecurity.DeleteFileHard(sNewPath)
                    Catch
                        Return (0)
                    End Try
                End If
            Catch
                Return (0)
            End Try

            ' Version 0 is passed whatever this item's Version is. The matter code and read-only
            ' flag come from the caller.
            If Not CopyToNewPath(sCurrentPath, sNewPath, sExtension, Me.TrackReference, 0, sMatter, bReadOnly) Then
                Return (0)
            End If

            Try
                ' Storing in the document system is best effort. A failure there is ignored, and
                ' the save still returns the track reference.
                If NSIManageHandler.bImanageActive Then
                    NSIManageHandler.StoreFile(Me.TrackReference)
                End If
            Catch
                '' ignore any exception
            End Try

            Return (Me.TrackReference)

        End If

    End Function

    ''' <summary>
    ''' Creates a new attachment on diary action nActionID from this item and returns the new track
    ''' reference, or 0 if any step fails. The order matters. The action row supplies the matter
    ''' used to build the location. A track reference must be reserved before the location can be
    ''' named. The database record is written before the file copy, so a failed copy can remove it
    ''' again. _status goes to the copy procedure as its Status parameter.
    ''' </summary>
    Public Function SaveAsNewDocument(ByVal nActionID As Integer, Optional ByVal _status As String = "0") As Integer


        Dim sEvlavelMatterNumber As String = ""
        Dim sSourceDocPath As String = ""
        Dim sDocLeafName As String = ""
        Dim sExtension As String = ""
        Dim nPosn As Integer
        Dim bIsNew As Boolean = False
        Dim dsResult As DataSet = Nothing
        Dim odb As KHData = Nothing
        Dim bMakeFileReadOnly As Boolean = False

        Try
            ' A failure to get a connection is swallowed. odb stays Nothing, and the checks below
            ' turn that into a return of 0.
            odb = NetworkSecurity.GetKHD()
        Catch
        End Try

        '' Get the the Case/Partner reference from the Handler details for the sent passed in
        Try
            ' The action must exist: the diary fetch has to return at least one row. Otherwise the
            ' method releases the data set and the connection and returns 0.
            Dim oTask As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("ActionID", OleDb.OleDbType.Integer)}
            With oTask
                oTask(0).Value = nActionID
            End With

            If odb IsNot Nothing Then
                dsResult = odb.FillDataSetWithoutTransaction("[dbo].[ky_NETCCFetchAllDiary]", oTask, False)
            End If

        Catch
        End Try

        Dim bOK As Boolean = False
        If dsResult Is Nothing Then
            If odb IsNot Nothing Then
                Try
                    odb.Dispose()
                Catch
                End Try
                odb = Nothing
            End If

            Return 0

        Else
            If dsResult.Tables IsNot Nothing AndAlso dsResult.Tables.Count > 0 AndAlso dsResult.Tables(0).Rows IsNot Nothing AndAlso dsResult.Tables(0).Rows.Count > 0 Then
                bOK = True
            End If
            If bOK = False Then
                Try
                    If dsResult IsNot Nothing Then
                        dsResult.Dispose()
                    End If
                Catch
                End Try
                dsResult = Nothing

                If odb IsNot Nothing Then
                    Try
                        odb.Dispose()
                    Catch
                    End Try
                    odb = Nothing
                End If
                Return 0
            Else
                bOK = False
                With dsResult.Tables(0)
                    Try
                        ' CASECODE becomes the matter used for the location and the file
                        ' properties. A STATUS of 1 makes the copy read-only only when the global
                        ' MakeFileReadonlyWhenComplete setting is on. A missing column or a value
                        ' that cannot be converted leaves bOK False, and the method returns 0.
                        sEvlavelMatterNumber = .Rows(0).Item("CASECODE")
                        If .Rows(0).Item("STATUS") = 1 Then
                            bMakeFileReadOnly = Globals.MakeFileReadonlyWhenComplete
                        End If
                        bOK = True
                    Catch
                    End Try
                End With

                ' The data set is released once the two values are read; only the connection is
                ' kept for the steps below.
                Try
                    dsResult.Dispose()
                Catch
                End Try
                dsResult = Nothing

                If bOK = False Then
                    If odb IsNot Nothing Then
                        Try
                            odb.Dispose()
                        Catch
                        End Try
                        odb = Nothing
                    End If
                    Return 0
                End If
            End If
        End If

        Dim sErrorString As String = String.Empty

        ' Folder links copy nothing. The folder at FilePath must exist, and an attachment record
        ' pointing at it is created from an XML description instead.
        If Me.Type = "FOL" Then
            If String.IsNullOrEmpty(Me.FilePath) Then
                If odb IsNot Nothing Then
                    Try
                        odb.Dispose()
                    Catch
                    End Try
                    odb = Nothing
                End If
                Return (0)
            End If

            If NetworkSecurity.DirectoryExists(Me.FilePath) = False Then
                If odb IsNot Nothing Then
                    Try
                        odb.Dispose()
                    Catch
                    End Try
                    odb = Nothing
                End If
                Return (0)
            End If


            If Not odb Is Nothing Then
                ' Reserves a track reference for the XML. The value finally returned is the
                ' NewTrackReference that the create call reports, not this one.
                Dim nNewTrackRef As Long = System.Convert.ToInt64(odb.ExecuteScalar("[dbo].[spGetNextTrackReferenceInDiaryAttachments]", True).ToString)

                Dim sSourceDirectoryPath As String = Me.FilePath
                Dim oXML As System.Xml.XmlDocument = New System.Xml.XmlDocument
                ' Each attribute becomes one column of the new attachment row. docname is the text
                ' Link Folder followed by the path, and document holds the bare path.
                Dim oTopElem As System.Xml.XmlElement = oXML.CreateElement("CreateDiaryAttachment")
                oXML.AppendChild(oTopElem)
                Dim oAttr As System.Xml.XmlAttribute
                oAttr = oXML.CreateAttribute("diaryid")
                oAttr.Value = nActionID.ToString
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("trackreference")
                oAttr.Value = nNewTrackRef.ToString
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("name")
                oAttr.Value = String.Empty
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("docname")
                oAttr.Value = "Link Folder " + Me.FilePath
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("document")
                oAttr.Value = Me.FilePath
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("type")
                oAttr.Value = "FOL"
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("docclass")
                oAttr.Value = "GEN"
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("dateentered")
                ' Both time stamps use the UTC form of now in yyyyMMdd HH:mm:ss. The current
                ' handler code is recorded as both the entering user and the last accessor.
                oAttr.Value = Format(Globals.GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss")
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("enterby")
                oAttr.Value = NetworkSecurity.CurrentHandlerCode
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("lastaccessed")
                oAttr.Value = Format(Globals.GetUTCTime(Date.Now), "yyyyMMdd HH:mm:ss")
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("lastaccessedby")
                oAttr.Value = NetworkSecurity.CurrentHandlerCode
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("system")
                oAttr.Value = "N"
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("dictationfile")
                oAttr.Value = String.Empty
                oTopElem.Attributes.SetNamedItem(oAttr)
                oAttr = oXML.CreateAttribute("source")
                oAttr.Value = "Captured"
                oTopElem.Attributes.SetNamedItem(oAttr)

                ' The whole XML document travels as a single wide-character string parameter.
                Dim oParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("pXML", OleDb.OleDbType.VarWChar, -1)}
                oParams(0).Value = oXML.OuterXml

                Try
                    ' Any failure here, including a missing result row, turns into a return of 0.
                    ' The Finally disposes both the data set and the connection, so odb is gone
                    ' once this branch ends.
                    dsResult = Globals.CreateDiaryAttachmentFromXML(odb, nActionID, oParams)
                    nNewTrackRef = CType(dsResult.Tables(0).Rows(0).Item("NewTrackReference"), Long)
                Catch
                    nNewTrackRef = 0
                Finally
                    If Not dsResult Is Nothing Then
                        Try
                            dsResult.Dispose()
                        Catch
                        End Try
                        dsResult = Nothing
                    End If
                    If Not odb Is Nothing Then
                        Try
                            odb.Dispose()
                        Catch
                        End Try
                        odb = Nothing
                    End If
                End Try

                Return (nNewTrackRef)
            Else
                Return (0)
            End If
        End If

        ' For a file, GetDocument resolves the source path in preview mode, fetching from the
        ' document system when it is active. The source is copied rather than checked out.
        sSourceDocPath = GetDocument(Me, True, sErrorString)

        If String.IsNullOrEmpty(sSourceDocPath) Then
            If odb IsNot Nothing Then
                Try
                    odb.Dispose()
                Catch
                End Try
                odb = Nothing
            End If
            Return (0)
        End If

        Try
            ' The resolved path must still exist. A missing file, or an exception while checking,
            ' releases the connection and returns 0.
            If NetworkSecurity.FileExists(sSourceDocPath) = False Then
                If odb IsNot Nothing Then
                    Try
                        odb.Dispose()
                    Catch
                    End Try
                    odb = Nothing
                End If
                Return (0)
            End If
        Catch oEx As Exception
            If odb IsNot Nothing Then
                Try
                    odb.Dispose()
                Catch
                End Try
                odb = Nothing
            End If
            Return (0)
        End Try

        '' Strip off the leaf name from the source path
        nPosn = sSourceDocPath.LastIndexOf("\")
        ' Leaf name and upper-case extension come from the resolved path. For ...\Letter.Docx the
        ' leaf is Letter.Docx and sExtension is DOCX.
        If nPosn > -1 Then
            sDocLeafName = sSourceDocPath.Substring(nPosn + 1)
        Else
            sDocLeafName = sSourceDocPath
        End If

        nPosn = sDocLeafName.LastIndexOf(".")
        If nPosn > -1 Then
            sExtension = sDocLeafName.Substring(nPosn + 1).ToUpper
        Else
            sExtension = ""
        End If

        '' Now get a new track reference and a new location
        Dim nTrackRef As Int32 = 0
        ' Each failed attempt waits 250 ms, takes one from this count and clears nTrackRef. So at
        ' most 10 attempts are made, and a loop that runs out returns 0.
        Dim nRetries As Int32 = 10  ' allow this many retries
        Dim sNewLocation As String
        While nRetries > 0

            nTrackRef = 0
            Try
                ' A new track reference is requested on every attempt rather than reusing the one
                ' from a failed attempt.
                nTrackRef = System.Convert.ToInt64(odb.ExecuteScalar("[dbo].[spGetNextTrackReferenceInDiaryAttachments]", True).ToString)
            Catch
                Threading.Thread.Sleep(250)
                nRetries -= 1
                nTrackRef = 0
                Continue While
            End Try

            ' The location template gets the document name and track reference filled in, e.g.
            ' F\1234\Letter_5012 when the naming method is not T. A Nothing result counts as a
            ' failed attempt.
            sNewLocation = GetEvlavelLocation(sEvlavelMatterNumber, Me.DocumentName, nTrackRef)
            If sNewLocation Is Nothing Then
                Threading.Thread.Sleep(250)
                nRetries -= 1
                nTrackRef = 0
                Continue While
            End If

            '' Append any extension if we have one
            If Not String.IsNullOrEmpty(sExtension) Then
                ' The suffix is cut from the source leaf with its case unchanged, so Letter.Docx
                ' appends .Docx to give F\1234\Letter_5012.Docx. sExtension stays upper case for
                ' the type choice.
                nPosn = sDocLeafName.LastIndexOf(".")
                If nPosn > -1 Then
                    sNewLocation = sNewLocation + sDocLeafName.Substring(nPosn)
                End If
            End If

            ' On the file share, any file already at the new location is removed first. If the
            ' delete throws, the attempt is retried with a new number.
            If Not Globals.UseAzureBlobStorage Then
                '' Delete any existing version at the new location
                Try
                    If NetworkSecurity.FileExists(sNewLocation) Then
                        Try
                            NetworkSecurity.DeleteFileHard(sNewLocation)
                        Catch
                            Threading.Thread.Sleep(250)
                            nRetries -= 1
                            nTrackRef = 0
                            Continue While
                        End Try
                    End If
                Catch
                    '' if the delete fails, we won't succeed in copying either
                    Threading.Thread.Sleep(250)
                    nRetries -= 1
                    nTrackRef = 0
                    Continue While
                End Try
            End If

            Try
                If Not odb Is Nothing Then

                    ' TrackReference is the source attachment and NewTrackReference is the one
                    ' just reserved. This record is written before the new file exists.
                    Dim oParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer),
                                                                                        New OleDb.OleDbParameter("NewDiaryID", OleDb.OleDbType.Integer),
                                                                                        New OleDb.OleDbParameter("NewTrackReference", OleDb.OleDbType.Integer),
                                                                                        New OleDb.OleDbParameter("NewLocation", OleDb.OleDbType.VarChar, 255),
                                                                                        New OleDb.OleDbParameter("Handler", OleDb.OleDbType.VarChar, 10),
                                                                                        New OleDb.OleDbParameter("Status", OleDb.OleDbType.VarChar, 5)}
                    With oParams
                        oParams(0).Value = Me.TrackReference
                        oParams(1).Value = nActionID
                        oParams(2).Value = nTrackRef
                        oParams(3).Value = sNewLocation
                        oParams(4).Value = NetworkSecurity.CurrentHandlerCode
                        oParams(5).Value = _status

                    End With
                    ' The record is written through Globals.CopyDiaryAttachment; its integer
                    ' result decides the next step.
                    Dim odr As Integer = Globals.CopyDiaryAttachment(odb, nActionID, oParams)

                    ' A negative result means the record was not written. The target file is
                    ' removed and the attempt is retried.
                    If odr < 0 Then
                        Try
                            NetworkSecurity.DeleteFileHard(sNewLocation)
                            Threading.Thread.Sleep(250)
                            nRetries -= 1
                            nTrackRef = 0
                            Continue While
                        Catch
                        End Try
                    ElseIf Not CopyToNewPath(sSourceDocPath,
                                             sNewLocation,
                                             sExtension,
                                             nTrackRef,
                                             0,
                                             sEvlavelMatterNumber,
                                             bMakeFileReadOnly) Then
                        ' The copy failed. The record just written for nTrackRef is deleted
                        ' through ky_NETAADeleteAttachments2, and the next attempt starts. An
                        ' exception from that delete is caught by the outer handler, which costs a
                        ' second attempt.
                        Threading.Thread.Sleep(250)
                        nRetries -= 1
                        Dim oTask As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("@TRACKREFERENCE", OleDb.OleDbType.Integer),
                                                                                          New OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarChar, 10)}
                        With oTask
                            oTask(0).Value = nTrackRef
                            oTask(1).Value = (odb.CurrentHandlerCode)
                        End With
                        odb.ExecuteNonQuery("[dbo].[ky_NETAADeleteAttachments2]", oTask, True)
                        nTrackRef = 0
                        Continue While
                    End If

                    Try
                        ' Only after a successful copy is the new reference stored in the document
                        ' system. A failure there does not undo the attachment.
                        If NSIManageHandler.bImanageActive Then
                            NSIManageHandler.StoreFile(nTrackRef)
                        End If
                    Catch
                        '' do nothing
                    End Try
                    ' The one successful exit from the loop. nTrackRef keeps its value and is
                    ' returned below.
                    Exit While
                End If
            Catch
                ' Any other exception from the record write, the copy or the cleanup costs one
                ' attempt and clears the reference.
                Threading.Thread.Sleep(250)
                nRetries -= 1
                nTrackRef = 0
                Continue While
            End Try
        End While

        '' Release resources
        If Not odb Is Nothing Then
            ' The connection is released on the normal path, whether the loop succeeded or ran out
            ' of attempts.
            Try
                odb.Dispose()
            Catch
            End Try
            odb = Nothing
        End If

        '' All OK 
        Return (nTrackRef)
    End Function

    ''' <summary>
    ''' Copies sOldPath to its managed destination and writes site id, track reference, matter and
    ''' version into the file where its type allows. Returns False when the copy cannot be
    ''' completed. nTrackRef 0 means a plain copy to sNewPath with no attachment bookkeeping. A
    ''' non-zero track reference in blob mode sends the file through the track-reference FileCopy
    ''' overload instead of to sNewPath. sExtension is expected upper case without a dot, as both
    ''' callers pass it.
    ''' </summary>
    Public Shared Function CopyToNewPath(ByVal sOldPath As String,
                                         ByVal sNewPath As String,
                                         ByVal sExtension As String,
                                         ByVal nTrackRef As Int32,
                                         ByVal nVersionNumber As Int32,
                                         ByVal sMatter As String,
                                         ByVal bReadOnly As Boolean) As Boolean


        Dim bSuccess As Boolean = False
        ' bOSCopyDone and oOSCopyException carry the outcome of a tracked transfer. The
        ' bOSCopyDone = False checks below turn that outcome into the return value.
        Dim bOSCopyDone As Boolean = False
        Dim oOSCopyException As Exception = Nothing

        ' The destination is turned into its UNC form before any folder is created or written.
        sNewPath = Globals.GetUNCPath(sNewPath)

        ' A local folder is prepared only when the file will land on sNewPath. That is every case
        ' except a tracked copy in blob mode, and a failure to create it returns False.
        If (nTrackRef = 0) Or Not Globals.UseAzureBlobStorage Then
            If Not Globals.CheckAndCreatePath(sNewPath) Then
                Return False
            End If
        End If

        ' Records the stage reached, so the error log shows which step failed.
        Dim sLastComment As String = ""

        '' Firstly, if the file is one of the Office types we support, try and open with the app
        '' and force a save in the new location.  Properties will be added on saving.
        Select Case sExtension
            ' The properties are written into a temporary copy, so the source file is only read.
            ' The Boolean result of SetEvlavelDocumentProperties is not checked, so an unstamped
            ' copy is still stored.
            Case "DOCX", "XLSX", "DOCM", "XLSM"
                '' For these, we could open a readonly version using office but we have a harmless adjust
                '' to copy it and set the properties without opening it in the app.
                If System.IO.File.Exists(sOldPath) Then

                    ' The temp copy sits in the shared temp folder and is named from the current
                    ' tick count and the upper-case extension.
                    Dim sTempSavePath As String = Path.Combine(Globals.EvlavelTempFolderPath, DateTime.Now.Ticks.ToString & "." & sExtension)
                    System.IO.File.Copy(sOldPath, sTempSavePath)

                    SetEvlavelDocumentProperties(sTempSavePath,
                                                  Globals.SiteGuid,
                                                  nTrackRef.ToString,
                                                  sMatter,
                                                  "1")

                    ' With no track reference, the stamped copy goes straight to sNewPath and the
                    ' read-only flag is applied if asked. No success flag is kept, so an exception
                    ' from this FileCopy leaves the method.
                    If nTrackRef = 0 Then
                        '-- there is no harm in leaving a recognizable filetype with no metadata.  If there's an issue updating it, continue without using the star.
                        NetworkSecurity.FileCopy(sTempSavePath, sNewPath, True)
                        Try
                            NetworkSecurity.DeleteFileHard(sTempSavePath)
                        Catch
                        End Try
                        If bReadOnly Then
                            Try
                                NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                            Catch
                            End Try
                        End If
                    Else
                        Try
                            ' File-share mode writes to sNewPath, applies read-only, then calls
                            ' ClearSuccessfulDiaryAttachment for this track reference and version.
                            ' Blob mode hands the temp file to the track-reference overload, and
                            ' bOSCopyDone, passed in, is what the check below reads to decide
                            ' success.
                            If Globals.UseAzureBlobStorage = False Then
                                NetworkSecurity.FileCopy(sTempSavePath, sNewPath, True)
                                If bReadOnly Then
                                    Try
                                        NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                    Catch
                                    End Try
                                End If
                                NetworkSecurity.ClearSuccessfulDiaryAttachment(nTrackRef, nVersionNumber)
                                bOSCopyDone = True
                            Else
                                NetworkSecurity.FileCopy(sTempSavePath, nTrackRef, nVersionNumber, bOSCopyDone, oOSCopyException)
                            End If
                        Catch
                            bOSCopyDone = False
                        End Try

                        ' The temp copy is removed whether or not the transfer worked. A failed
                        ' delete is ignored.
                        Try
                            If System.IO.File.Exists(sTempSavePath) Then
                                NetworkSecurity.DeleteFileHard(sTempSavePath)
                            End If
                        Catch oSmallEx As Exception
                            '' ignore delete exception
                        End Try

                        ' A failed tracked transfer is logged with the stage text and any captured
                        ' exception, and the method returns False.
                        If bOSCopyDone = False Then
                            GC.Collect()
                            NetworkSecurity.DoLogDebugError(oOSCopyException, "DocItem.CopyToNewPath", sLastComment)
                            Return (False)
                        End If
                    End If

                    bSuccess = True
                Else
                    '' We have a valid office extension but the file no longer exists.  Cannot proceed
                End If

            ' Older Word formats are not Open XML packages, so their properties are set inside
            ' Word instead of by editing the file.
            Case "DOC", "RTF"

                Dim sTempSavePath As String = Path.Combine(Globals.EvlavelTempFolderPath, DateTime.Now.Ticks.ToString & ".docx")
                ' The path is emptied straight away, so the test below is false and control always
                ' goes to the Word open-and-save branch further down.
                sTempSavePath = String.Empty

                If String.IsNullOrEmpty(sTempSavePath) = False Then
                    '' Word conversion succeeded. For now we can just copy to the new location

                    '' Set the properties

                    SetEvlavelDocumentProperties(sTempSavePath,
                                                  Globals.SiteGuid,
                                                  nTrackRef.ToString,
                                                  sMatter,
                                                  "1")

                    If nTrackRef = 0 Then
                        '-- there is no harm in leaving a recognizable filetype with no metadata.  If there's an issue updating it, continue without using the star.
                        NetworkSecurity.FileCopy(sTempSavePath, sNewPath, True)
                        Try
                            NetworkSecurity.DeleteFileHard(sTempSavePath)
                        Catch
                        End Try
                        If bReadOnly Then
                            Try
                                NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                            Catch
                            End Try
                        End If
                    Else
                        Try
                            If Globals.UseAzureBlobStorage = False Then
                                NetworkSecurity.FileCopy(sTempSavePath, sNewPath, True)
                                If bReadOnly Then
                                    Try
                                        NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                    Catch
                                    End Try
                                End If
                                NetworkSecurity.ClearSuccessfulDiaryAttachment(nTrackRef, nVersionNumber)
                                bOSCopyDone = True
                            Else
                                NetworkSecurity.FileCopy(sTempSavePath, nTrackRef, nVersionNumber, bOSCopyDone, oOSCopyException)
                            End If
                        Catch
                            bOSCopyDone = False
                        End Try

                        Try
                            If System.IO.File.Exists(sTempSavePath) Then
                                NetworkSecurity.DeleteFileHard(sTempSavePath)
                            End If
                        Catch oSmallEx As Exception
                            '' ignore delete exception
                        End Try

                        If bOSCopyDone = False Then
                            GC.Collect()
                            NetworkSecurity.DoLogDebugError(oOSCopyException, "DocItem.CopyToNewPath", sLastComment)
                            Return (False)
                        End If
                    End If

                    bSuccess = True
                Else
                    '' Open in Word and save to our new name
                    Dim oApp As Object = Nothing
                    Dim oDocs As Object = Nothing
                    Dim oDoc As Object = Nothing
                    ' The temp name keeps the source extension, e.g. DOC, and SaveAs writes to
                    ' that name.
                    sTempSavePath = Path.Combine(Globals.EvlavelTempFolderPath, DateTime.Now.Ticks.ToString & "." & sExtension)

                    Try
                        sLastComment = "launch word"
                        Dim bWasReadOnly As Boolean = False
                        Dim eAttributes As IO.FileAttributes = IO.FileAttributes.Normal

                        ' This may attach to a Word instance the user already has open. That is
                        ' why Quit below is called only when no documents remain.
                        oApp = GetOrCreateWordApplication()
                        sLastComment = "get documents object"
                        oDocs = oApp.Documents
                        sLastComment = "open original document"

                        Try
                            ' A read-only source is made writable just long enough to open it.
                            ' ReadOnly is the value 1 in FileAttributes and the bit is known to be
                            ' set here, so subtracting 1 from ReadOnly plus Archive (1 + 32 = 33)
                            ' leaves Archive (32).
                            eAttributes = IO.File.GetAttributes(sOldPath) And IO.FileAttributes.ReadOnly
                            If eAttributes = IO.FileAttributes.ReadOnly Then
                                bWasReadOnly = True
                                eAttributes = IO.File.GetAttributes(sOldPath) - 1
                                IO.File.SetAttributes(sOldPath, eAttributes)
                            End If
                        Catch
                        End Try

                        ' The document is saved to the temp path first. The property writes, field
                        ' updates and the second Save then act on the temp copy, not on the
                        ' source.
                        oDoc = oDocs.Open(sOldPath)
                        sLastComment = "save to new location"
                        oDoc.SaveAs(sTempSavePath)

                        sLastComment = "save evlavel properties"
                        ' Properties are set through COM, and then every field is updated so that
                        ' DOCPROPERTY fields show the new values before the second save.
                        SaveEvlavelProperties(oDoc, Globals.SiteGuid, nTrackRef, sMatter, 1)
                        sLastComment = "update document fields"
                        UpdateDocFields(oDoc)
                        sLastComment = "and save again"
                        oDoc.Save()
                        sLastComment = "close document"
                        ' Closing with False discards any change made after the last Save.
                        oDoc.Close(False)

                        ' eAttributes still holds the set with ReadOnly cleared, so OR-ing
                        ' ReadOnly back restores the previous attributes, e.g. 32 back to 33.
                        If bWasReadOnly Then
                            Try
                                IO.File.SetAttributes(sOldPath, eAttributes Or IO.FileAttributes.ReadOnly)
                            Catch
                            End Try
                        End If

                        ' Releases the documents collection, the document and the application in
                        ' that order. Word is quit only when it has no other documents open, and a
                        ' collection runs before the temp file is copied.
                        sLastComment = "marshal release docs"
                        Runtime.InteropServices.Marshal.ReleaseComObject(oDocs)
                        sLastComment = "marshal release doc"
                        Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                        sLastComment = "quit application"
                        Try
                            If oApp.Documents.Count = 0 Then
                                oApp.Quit(False)
                            End If
                        Catch
                        End Try
                        sLastComment = "marshal release app"
                        Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
                        oDocs = Nothing
                        oDoc = Nothing
                        oApp = Nothing
                        GC.Collect()

                        '' Copy to new location
                        If nTrackRef = 0 Then
                            ' Same copy rules as the package branch: untracked copies go to
                            ' sNewPath, tracked ones to the share or the blob store, and the temp
                            ' file is deleted afterwards.
                            NetworkSecurity.FileCopy(sTempSavePath, sNewPath, True)
                            Try
                                NetworkSecurity.DeleteFileHard(sTempSavePath)
                            Catch
                            End Try
                            If bReadOnly Then
                                Try
                                    NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                Catch
                                End Try
                            End If
                        Else
                            Try
                                If Globals.UseAzureBlobStorage = False Then
                                    NetworkSecurity.FileCopy(sTempSavePath, sNewPath, True)
                                    If bReadOnly Then
                                        Try
                                            NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                        Catch
                                        End Try
                                    End If
                                    NetworkSecurity.ClearSuccessfulDiaryAttachment(nTrackRef, nVersionNumber)
                                    bOSCopyDone = True
                                Else
                                    NetworkSecurity.FileCopy(sTempSavePath, nTrackRef, nVersionNumber, bOSCopyDone, oOSCopyException)
                                End If
                            Catch
                                bOSCopyDone = False
                            End Try

                            Try
                                If NetworkSecurity.FileExists(sTempSavePath) Then
                                    NetworkSecurity.DeleteFileHard(sTempSavePath)
                                End If
                            Catch
                            End Try

                            If bOSCopyDone = False Then
                                GC.Collect()
                                NetworkSecurity.DoLogDebugError(oOSCopyException, "DocItem.CopyToNewPath", sLastComment)
                                Return (False)
                            End If
                        End If

                        bSuccess = True
                    Catch oSaveEx As Exception
                        ' Logs the stage reached, closes the document without saving, releases
                        ' every COM object still held, quits Word only if it is idle, and deletes
                        ' any partial temp file. bSuccess stays False, so the plain copy below
                        ' runs.
                        NetworkSecurity.DoLogDebugError(oSaveEx, "DocItem.CopyToNewPath", sLastComment)
                        If Not oDoc Is Nothing Then
                            Try
                                oDoc.Close(False)
                            Catch
                            End Try
                            Try
                                Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                            Catch
                            End Try
                            oDoc = Nothing
                        End If
                        If Not oDocs Is Nothing Then
                            Try
                                Runtime.InteropServices.Marshal.ReleaseComObject(oDocs)
                            Catch
                            End Try
                            oDocs = Nothing
                        End If
                        If Not oApp Is Nothing Then
                            Try
                                If oApp.Documents.Count = 0 Then
                                    oApp.Quit(False)
                                End If
                            Catch
                            End Try
                            Try
                                Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
                            Catch
                            End Try
                            oApp = Nothing
                        End If
                        Try
                            If NetworkSecurity.FileExists(sTempSavePath) Then
                                NetworkSecurity.DeleteFileHard(sTempSavePath)
                            End If
                        Catch
                        End Try
                    End Try

                    ' A final collection runs whether the Word step succeeded or failed.
                    GC.Collect()

                    If bSuccess Then
                        '' done
                    Else
                        Try
                            ' The fallback copies the source file unchanged, so the stored file
                            ' carries no stamped properties. Untracked copies use LargeFileCopy.
                            sLastComment = "Try OS copy after Word open and save fail"
                            If nTrackRef = 0 Then
                                NetworkSecurity.LargeFileCopy(sOldPath, sNewPath)
                                If bReadOnly Then
                                    Try
                                        NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                    Catch
                                    End Try
                                End If
                            Else
                                Try
                                    If Globals.UseAzureBlobStorage = False Then
                                        NetworkSecurity.FileCopy(sOldPath, sNewPath, True)
                                        If bReadOnly Then
                                            Try
                                                NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                            Catch
                                            End Try
                                        End If
                                        bOSCopyDone = True
                                    Else
                                        NetworkSecurity.FileCopy(sOldPath, nTrackRef, nVersionNumber, bOSCopyDone, oOSCopyException)
                                    End If
                                Catch
                                    bOSCopyDone = False
                                End Try
                                If bOSCopyDone = False Then
                                    NetworkSecurity.DoLogDebugError(oOSCopyException, "DocItem.CopyToNewPath", sLastComment)
                                    Return (False)
                                End If
                            End If
                        Catch oExCopy As Exception
                            NetworkSecurity.DoLogDebugError(oExCopy, "DocItem.CopyToNewPath", "Copy, no update")
                            Return (False)
                        End Try
                    End If
                End If

            ' Excel is started as a new instance rather than attached to a running one, but it is
            ' quit only when it has no workbooks open.
            Case "XLS"

                '' Open in Excel and save to our new name
                Dim oApp As Microsoft.Office.Interop.Excel.Application = Nothing
                Dim oWbks As Microsoft.Office.Interop.Excel.Workbooks = Nothing
                Dim oWbk As Microsoft.Office.Interop.Excel.Workbook = Nothing
                ' Temp name from the tick count with the source extension, e.g. a name ending
                ' .XLS.
                Dim sTempSavePath As String = Path.Combine(Globals.EvlavelTempFolderPath, DateTime.Now.Ticks.ToString & "." & sExtension)

                Try
                    sLastComment = "Open and save Excel"

                    oApp = New Microsoft.Office.Interop.Excel.Application
                    sLastComment = "Get Workbooks"
                    oWbks = oApp.Workbooks
                    sLastComment = "Open Workbook"
                    ' The workbook is opened from the source and saved under the temp name after
                    ' its properties are set, so the source is only read.
                    oWbk = oWbks.Open(sOldPath)

                    '' save properties
                    SaveEvlavelProperties(oWbk, Globals.SiteGuid, nTrackRef, sMatter, 1)

                    ' Save the Excel document
                    oWbk.SaveAs(FileName:=sTempSavePath)

                    oWbk.Close(False)

                    ' For some reason, the file is not closed until these are released, 
                    ' and OS copy fails.
                    Runtime.InteropServices.Marshal.ReleaseComObject(oWbk)
                    Runtime.InteropServices.Marshal.ReleaseComObject(oWbks)
                    Try
                        If oApp.Workbooks.Count = 0 Then
                            oApp.Quit()
                        End If
                    Catch
                    End Try
                    Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
                    oWbk = Nothing
                    oWbks = Nothing
                    oApp = Nothing
                    ' The collection runs after every Excel reference is released and before the
                    ' temp file is copied.
                    GC.Collect()


                    '' Copy to new location
                    If nTrackRef = 0 Then
                        '-- there is no harm in leaving a recognizable filetype with no metadata.  If there's an issue updating it, continue without using the star.
                        NetworkSecurity.FileCopy(sTempSavePath, sNewPath, True)
                        Try
                            NetworkSecurity.DeleteFileHard(sTempSavePath)
                        Catch
                        End Try
                        If bReadOnly Then
                            Try
                                NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                            Catch
                            End Try
                        End If
                    Else
                        Try
                            If Globals.UseAzureBlobStorage = False Then
                                NetworkSecurity.FileCopy(sTempSavePath, sNewPath, True)
                                If bReadOnly Then
                                    Try
                                        NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                    Catch
                                    End Try
                                End If
                                NetworkSecurity.ClearSuccessfulDiaryAttachment(nTrackRef, nVersionNumber)
                                bOSCopyDone = True
                            Else
                                NetworkSecurity.FileCopy(sTempSavePath, nTrackRef, nVersionNumber, bOSCopyDone, oOSCopyException)
                            End If
                        Catch
                            bOSCopyDone = False
                        End Try

                        Try
                            If NetworkSecurity.FileExists(sTempSavePath) Then
                                NetworkSecurity.DeleteFileHard(sTempSavePath)
                            End If
                        Catch
                        End Try

                        If bOSCopyDone = False Then
                            NetworkSecurity.DoLogDebugError(oOSCopyException, "DocItem.CopyToNewPath", sLastComment)
                            Return (False)
                        End If
                    End If

                    bSuccess = True
                Catch oSaveEx As Exception
                    ' Same cleanup as the Word branch: close without saving, release, quit if idle
                    ' and delete any temp file. Control then falls through to the plain copy.
                    NetworkSecurity.DoLogDebugError(oSaveEx, "DocItem.CopyToNewPath", sLastComment)
                    If Not oWbk Is Nothing Then
                        Try
                            oWbk.Close(False)
                        Catch
                        End Try
                        Try
                            Runtime.InteropServices.Marshal.ReleaseComObject(oWbk)
                        Catch
                        End Try
                        oWbk = Nothing

                    End If
                    If Not oWbks Is Nothing Then
                        Try
                            Runtime.InteropServices.Marshal.ReleaseComObject(oWbks)
                        Catch
                        End Try
                        oWbks = Nothing
                    End If
                    If Not oApp Is Nothing Then
                        Try
                            If oApp.Workbooks.Count = 0 Then
                                oApp.Quit()
                            End If
                        Catch
                        End Try
                        Try
                            Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
                        Catch
                        End Try
                        oApp = Nothing
                    End If
                    Try
                        If NetworkSecurity.FileExists(sTempSavePath) Then
                            NetworkSecurity.DeleteFileHard(sTempSavePath)
                        End If
                    Catch oEx As Exception
                    End Try
                End Try

                ' Runs whether or not the Excel step succeeded; the bSuccess test below decides
                ' whether a plain copy is needed.
                GC.Collect()

                If bSuccess Then
                    '' done
                Else
                    Try
                        '' try OS copy
                        sLastComment = "Copy Excel after open and save fail"
                        ' The fallback copies the unstamped source. Untracked copies use
                        ' LargeFileCopy, and tracked ones follow the share or blob rules.
                        If nTrackRef = 0 Then
                            NetworkSecurity.LargeFileCopy(sOldPath, sNewPath)
                            If bReadOnly Then
                                Try
                                    NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                Catch
                                End Try
                            End If
                        Else
                            Try
                                If Globals.UseAzureBlobStorage = False Then
                                    NetworkSecurity.FileCopy(sOldPath, sNewPath, True)
                                    If bReadOnly Then
                                        Try
                                            NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                        Catch
                                        End Try
                                    End If
                                    bOSCopyDone = True
                                Else
                                    NetworkSecurity.FileCopy(sOldPath, nTrackRef, nVersionNumber, bOSCopyDone, oOSCopyException)
                                End If
                            Catch
                                bOSCopyDone = False
                            End Try
                            If bOSCopyDone = False Then
                                NetworkSecurity.DoLogDebugError(oOSCopyException, "DocItem.CopyToNewPath", sLastComment)
                                Return (False)
                            End If
                        End If
                    Catch oExCopy As Exception
                        NetworkSecurity.DoLogDebugError(oExCopy, "DocItem.CopyToNewPath", sLastComment)
                        Return (False)
                    End Try

                End If

            ' Presentations are never edited as packages here, PPTX and PPTM included. Every
            ' presentation is opened, stamped and saved through COM.
            Case "PPT", "PPTX", "PPTM"
                sLastComment = "open and save powerpoint"
                Dim oApp As Microsoft.Office.Interop.PowerPoint.Application = Nothing
                Dim oPresfs As Microsoft.Office.Interop.PowerPoint.Presentations = Nothing
                Dim oPresf As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
                Dim sTempSavePath As String = Path.Combine(Globals.EvlavelTempFolderPath, DateTime.Now.Ticks.ToString & "." & sExtension)

                Try

                    oApp = New Microsoft.Office.Interop.PowerPoint.Application
                    oPresfs = oApp.Presentations
                    ' Opened read-write and not untitled, with a window. The tri-state arguments
                    ' follow the Presentations.Open order of ReadOnly, Untitled and WithWindow.
                    oPresf = oPresfs.Open(sOldPath,
                                          Microsoft.Office.Core.MsoTriState.msoFalse,
                                          Microsoft.Office.Core.MsoTriState.msoFalse,
                                          Microsoft.Office.Core.MsoTriState.msoTrue)


                    '' save properties
                    SaveEvlavelProperties(oPresf, Globals.SiteGuid, nTrackRef, sMatter, 1)

                    ' Save the presentation
                    oPresf.SaveAs(sTempSavePath)

                    oPresf.Close()

                    ' For some reason, the file is not closed until these are released, 
                    ' and OS copy fails.
                    Runtime.InteropServices.Marshal.ReleaseComObject(oPresf)
                    Runtime.InteropServices.Marshal.ReleaseComObject(oPresfs)
                    ' Unlike the Word and Excel branches, PowerPoint is quit here without checking
                    ' for other open presentations.
                    oApp.Quit()
                    Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
                    oPresfs = Nothing
                    oPresf = Nothing
                    oApp = Nothing
                    GC.Collect()

                    '' Copy to new location
                    If nTrackRef = 0 Then
                        '-- there is no harm in leaving a recognizable filetype with no metadata.  If there's an issue updating it, continue without using the star.
                        NetworkSecurity.FileCopy(sTempSavePath, sNewPath, True)
                        Try
                            NetworkSecurity.DeleteFileHard(sTempSavePath)
                        Catch
                        End Try
                        If bReadOnly Then
                            Try
                                NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                            Catch
                            End Try
                        End If
                    Else
                        Try
                            If Globals.UseAzureBlobStorage = False Then
                                NetworkSecurity.FileCopy(sTempSavePath, sNewPath, True)
                                If bReadOnly Then
                                    Try
                                        NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                    Catch
                                    End Try
                                End If
                                NetworkSecurity.ClearSuccessfulDiaryAttachment(nTrackRef, nVersionNumber)
                                bOSCopyDone = True
                            Else
                                NetworkSecurity.FileCopy(sTempSavePath, nTrackRef, nVersionNumber, bOSCopyDone, oOSCopyException)
                            End If
                        Catch
                            bOSCopyDone = False
                        End Try

                        Try
                            If NetworkSecurity.FileExists(sTempSavePath) Then
                                NetworkSecurity.DeleteFileHard(sTempSavePath)
                            End If
                        Catch
                        End Try

                        If bOSCopyDone = False Then
                            NetworkSecurity.DoLogDebugError(oOSCopyException, "DocItem.CopyToNewPath", sLastComment)
                            Return (False)
                        End If
                    End If

                    bSuccess = True

                Catch oSaveEx As Exception
                    ' Logs the stage, closes and releases what is held, quits PowerPoint and
                    ' deletes any temp file. The plain copy below then runs.
                    NetworkSecurity.DoLogDebugError(oSaveEx, "DocItem.CopyToNewPath", sLastComment)
                    If Not oPresf Is Nothing Then
                        Try
                            oPresf.Close()
                        Catch
                        End Try
                        Try
                            Runtime.InteropServices.Marshal.ReleaseComObject(oPresf)
                        Catch
                        End Try
                        oPresf = Nothing
                    End If
                    If Not oPresfs Is Nothing Then
                        Try
                            Runtime.InteropServices.Marshal.ReleaseComObject(oPresfs)
                        Catch
                        End Try
                        oPresfs = Nothing
                    End If
                    If Not oApp Is Nothing Then
                        Try
                            oApp.Quit()
                        Catch
                        End Try
                        Try
                            Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
                        Catch
                        End Try
                        oApp = Nothing
                    End If
                    Try
                        If NetworkSecurity.FileExists(sTempSavePath) Then
                            NetworkSecurity.DeleteFileHard(sTempSavePath)
                        End If
                    Catch oEx As Exception
                    End Try
                End Try

                GC.Collect()

                If bSuccess Then
                    '' done
                Else
                    ' The fallback copies the unstamped source. Untracked copies use
                    ' LargeFileCopy, and a failed tracked transfer returns False.
                    Try
                        sLastComment = "copy OS after open save powerpoint fail"
                        '' try OS copy
                        '-- there is no harm in leaving a recognizable filetype with no metadata.  If there's an issue updating it, continue without using the star.
                        If nTrackRef = 0 Then
                            NetworkSecurity.LargeFileCopy(sOldPath, sNewPath)
                            If bReadOnly Then
                                Try
                                    NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                Catch
                                End Try
                            End If
                        Else
                            Try
                                If Globals.UseAzureBlobStorage = False Then
                                    NetworkSecurity.FileCopy(sOldPath, sNewPath, True)
                                    If bReadOnly Then
                                        Try
                                            NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                        Catch
                                        End Try
                                    End If
                                    bOSCopyDone = True
                                Else
                                    NetworkSecurity.FileCopy(sOldPath, nTrackRef, nVersionNumber, bOSCopyDone, oOSCopyException)
                                End If
                            Catch
                                bOSCopyDone = False
                            End Try

                            If bOSCopyDone = False Then
                                NetworkSecurity.DoLogDebugError(oOSCopyException, "DocItem.CopyToNewPath", sLastComment)
                                Return (False)
                            End If
                        End If
                    Catch oExCopy As Exception
                        NetworkSecurity.DoLogDebugError(oExCopy, "DocItem.CopyToNewPath", sLastComment)
                        Return (False)
                    End Try

                End If

            Case Else
                '' We will try to use OS copy for all other file types
                Try
                    ' Every other type, such as PDF or images, is copied as is with no property
                    ' stamping. Untracked copies use LargeFileCopy.
                    sLastComment = "OS copy for non-office doc"
                    '-- there is no harm in leaving a recognizable filetype with no metadata.  If there's an issue updating it, continue without using the star.
                    If nTrackRef = 0 Then
                        NetworkSecurity.LargeFileCopy(sOldPath, sNewPath)
                        If bReadOnly Then
                            Try
                                NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                            Catch
                            End Try
                        End If
                    Else
                        Try
                            If Globals.UseAzureBlobStorage = False Then
                                ' Tracked copy on the share: write, apply read-only if asked, then
                                ' call ClearSuccessfulDiaryAttachment. Blob mode goes through the
                                ' track-reference overload.
                                NetworkSecurity.FileCopy(sOldPath, sNewPath, True)
                                If bReadOnly Then
                                    Try
                                        NetworkSecurity.FileSetAttributes(sNewPath, IO.FileAttributes.ReadOnly)
                                    Catch
                                    End Try
                                End If
                                NetworkSecurity.ClearSuccessfulDiaryAttachment(nTrackRef, nVersionNumber)
                                bOSCopyDone = True
                            Else
                                NetworkSecurity.FileCopy(sOldPath, nTrackRef, nVersionNumber, bOSCopyDone, oOSCopyException)
                            End If
                        Catch
                            bOSCopyDone = False
                        End Try

                        If bOSCopyDone = False Then
                            NetworkSecurity.DoLogDebugError(oOSCopyException, "DocItem.CopyToNewPath", sLastComment)
                            Return (False)
                        End If
                    End If
                Catch oExCopy As Exception
                    NetworkSecurity.DoLogDebugError(oExCopy, "DocItem.CopyToNewPath", sLastComment)
                    Return (False)
                End Try


        End Select
        ' Any branch that did not return False ends here as success.
        Return (True)
    End Function


    ''' <summary>
    ''' True when any winword process runs in the same Windows session as this process. If the
    ''' session id cannot be read it stays 0. An exception while listing processes ends the scan
    ''' with the result found so far.
    ''' </summary>
    Private Shared Function WordIsRunning()
        Dim nMySessionId As Integer = 0
        Try
            nMySessionId = Process.GetCurrentProcess.SessionId
        Catch
        End Try

        Dim bResult As Boolean = False
        Try
            Dim oProcs As Process() = Process.GetProcessesByName("winword")
            For Each oProc As Process In oProcs
                If oProc.SessionId = nMySessionId Then
                    bResult = True
                End If
            Next
        Catch
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns a late-bound Word application in up to three tries. First a new instance when none
    ''' runs in this session. Otherwise, or if creation fails, the running instance from the COM
    ''' running object table. Last, GetObject with an empty path. That third call is not wrapped in
    ''' a handler, so its exception reaches the caller; in CopyToNewPath it is caught and leads to
    ''' the plain-copy fallback.
    ''' </summary>
    Private Shared Function GetOrCreateWordApplication()

        Dim oApp As Object = Nothing
        Dim i As Long
        Dim sPath As String = String.Empty
        Dim sDebug As String

        ' Fixed at False, so sDebug is built but never written. Setting it to True writes the
        ' trace to a time-stamped .log file in a KHGOCWALogs folder under the user temp path.
        Dim bDebugLogging As Boolean = False

        If bDebugLogging Then
            sPath = System.IO.Path.GetTempPath
            If String.IsNullOrEmpty(sPath) = False AndAlso System.IO.Directory.Exists(sPath) Then
                sPath = IO.Path.Combine(sPath, "KHGOCWALogs")
                If System.IO.Directory.Exists(sPath) = False Then
                    System.IO.Directory.CreateDirectory(sPath)
                End If
                sPath = System.IO.Path.Combine(sPath, "KHGOCWA" + System.DateTime.Now.ToString("yyyyMMddHHmmss") + ".log")
            End If
        End If

        sDebug = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - Start"
        Dim bIsWordRunning As Boolean = WordIsRunning()
        sDebug += vbCrLf + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - WordIsRunning: " + bIsWordRunning.ToString()
        '' Firstly try and add 
        If (bIsWordRunning = False) Then

            ' Create a new instance of Word

            If goWordType Is Nothing Then
                ' Resolved once and kept in the shared field for later calls.
                goWordType = System.Type.GetTypeFromProgID("word.application")
            End If
            Try

                ' A successful creation returns at once, and the running-instance lookup below is
                ' skipped.
                oApp = System.Activator.CreateInstance(goWordType)

                sDebug += vbCrLf + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - Created Word.Application Instance"
                If bDebugLogging Then
                    Try
                        IO.File.WriteAllText(sPath, sDebug)
                    Catch
                    End Try
                End If

                Return oApp

            Catch oEx As Exception

                sDebug += vbCrLf + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - Word.Application Not Created: " + oEx.Message
            End Try

        End If

        '' Next try marshal - this is problematic in th scwa exe

        Try
            ' Reached when Word already runs in this session or creation failed. A failure leaves
            ' oApp Nothing and adds the message, and any inner exception, to the trace.
            oApp = Runtime.InteropServices.Marshal.GetActiveObject("word.application")
        Catch oMEx As Exception
            oApp = Nothing
            sDebug += vbCrLf + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - Marshal.GetActiveObject failed: " + oMEx.Message
            If oMEx.InnerException IsNot Nothing Then
                sDebug += vbCrLf + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - Marshal.GetActiveObject failed (inner exception): " + oMEx.InnerException.Message
            End If
        End Try

        If oApp IsNot Nothing Then
            Try
                sDebug += vbCrLf + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - GetActiveObject succeeded"
                If bDebugLogging Then
                    Try
                        IO.File.WriteAllText(sPath, sDebug)
                    Catch
                    End Try
                End If
            Catch
            End Try
            Return oApp
        End If

        '' Final can try GetObject
        oApp = GetObject("", "word.application")
        ' The trace line is added only if GetObject returned without throwing.
        sDebug += vbCrLf + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " - GetObject completed"
        If bDebugLogging Then
            Try
                IO.File.WriteAllText(sPath, sDebug)
            Catch
            End Try
        End If

        Return oApp

    End Function


    ''' <summary>
    ''' Resolves a readable local path for oDoc and returns it, or returns an empty string with
    ''' ErrorString saying why. When the document system is active, the file is fetched into the
    ''' shared temp folder: read-only items and previews are copied, others are checked out, and a
    ''' failed checkout is retried as a plain copy. The fetched path overwrites oDoc.FilePath even
    ''' when it is empty, so after a failed fetch the fallback to FilePath finds nothing.
    ''' </summary>
    Private Shared Function GetDocument(ByVal oDoc As NSDocItem, ByVal bForPreview As Boolean, ByRef ErrorString As String) As String
        ErrorString = String.Empty

        Dim sPath As String = ""
        Dim sStorageID As String = ""

        '' Firstly, if we have an IMan document id, check it out which copies it to a temp folder
        '' We do this regardless of it the NSDocItem has a path or not because checking it out is the act
        '' of locking it, and we do not want someone to change the version while we are working with it.
        '' If the Document path is set then we assume the action of checking out has already been done.

        If NSIManageHandler.bImanageActive Then
            Dim sBannerMatter As String = String.Empty
            ' A matter code that the document system does not accept stops here, with a message
            ' built from the configured matter label. An empty matter code skips the check.
            If String.IsNullOrEmpty(oDoc.MatterCode) = False Then
                If NSIManageHandler.CheckImanageMatter(oDoc.MatterCode, sBannerMatter) = False Then
                    ErrorString = "Cannot proceed. This " + Globals.MatterLabel + " was not correctly linked to IManage"
                    Return (String.Empty)
                End If
            End If

            Try
                sStorageID = oDoc.IMDocID
            Catch oEx As Exception
                Return ("")
            End Try

            If sStorageID = "" Then
                ' An item with no id is first stored under its track reference to get one. A track
                ' reference of 0 or less skips this, which leaves no storage id and no fetch.
                If oDoc.TrackReference > 0 Then
                    sStorageID = NSIManageHandler.StoreFile(oDoc.TrackReference.ToString)
                End If
            End If

        Else
            sStorageID = ""
        End If

        If sStorageID <> "" Then
            ' Created on first use and then shared by every item for the rest of the process.
            If String.IsNullOrEmpty(msTempFolder) Then
                msTempFolder = Globals.CreateATempFolder(False)
            End If
            ' Previews and read-only items are copied without a lock. Only an editable,
            ' non-preview item is checked out.
            If oDoc.IsReadOnly = True Or bForPreview = True Then
                Try
                    sPath = NSIManageHandler.GetIMDocument(sStorageID, msTempFolder)
                Catch oEx As Exception
                    sPath = ""
                End Try
            Else
                Try
                    sPath = NSIManageHandler.CheckoutDocument(sStorageID, msTempFolder)
                Catch oEx As Exception
                    '' We will try the upload again in case the earlier failure was due to it previously being uploaded.
                    Try
                        sPath = NSIManageHandler.GetIMDocument(sStorageID, msTempFolder)
                    Catch oEx2 As Exception
                        sPath = ""
                    End Try
                End Try
            End If
            oDoc.FilePath = sPath
        End If

        If String.IsNullOrEmpty(sPath) Then

            Try
                ' With no fetched path, the item's own FilePath is used. An empty path gives an
                ' empty result with ErrorString still empty.
                sPath = oDoc.FilePath
            Catch oEx As Exception
                Return ("")
            End Try
            If sPath = "" Then
                Return ("")
            End If
        End If

        If String.IsNullOrEmpty(sPath) = False Then

            Try

                ' FileExists fills ErrorString. When the file is missing, the path is appended
                ' after a blank line so the message names the file.
                If NetworkSecurity.FileExists(sPath, ErrorString) Then
                    Return sPath
                Else
                    ErrorString += vbCrLf + vbCrLf + sPath
                End If

            Catch oEx As Exception

            End Try

        End If

        Return ("")

    End Function

    Public Shared Function GetEvlavelLocation(ByVal sMatter As String,
                                               ByVal sDocumentName As String,
                                               ByVal nTrackReference As Int32) As String
        ' Fills the template from the one-argument overload. {DocumentName} gets the name made
        ' path-safe by Globals.MakeFilePathEvenSafer, and {NewTrackRef} gets the number. For
        ' example, F\1234\{DocumentName}_{NewTrackRef} with Letter and 5012 becomes
        ' F\1234\Letter_5012. No extension is added here.
        Return Replace(Replace(GetEvlavelLocation(sMatter),
                               "{DocumentName}",
                               Globals.MakeFilePathEvenSafer(sDocumentName)),
                               "{NewTrackRef}",
                               nTrackReference.ToString)
    End Function

    ''' <summary>
    ''' Builds the location template for sMatter from the case-folder row and the storage method.
    ''' Returns an empty string when the row is missing, the method is not handled, or a required
    ''' folder cannot be created. The template ends in {NewTrackRef} alone when DocumentNamingMethod
    ''' is T, and in {DocumentName}_{NewTrackRef} otherwise, ready for the three-argument overload.
    ''' </summary>
    Public Shared Function GetEvlavelLocation(ByVal sMatter As String)
        Dim sSCWPFolder = ""
        Dim sUNCSCWPFolder = ""
        Dim sClientFolder = ""
        Dim sUNCClientFolder = ""
        Dim sStorageMethod = ""
        Dim sPath As String = ""

        ' The matter is sent as up to 20 characters and the naming method as one character.
        Dim oParams As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("Matter", OleDb.OleDbType.VarChar, 20), New OleDb.OleDbParameter("documentnamingmethod", OleDb.OleDbType.VarChar, 1)}
        oParams(0).Value = sMatter
        oParams(1).Value = Globals.DocumentNamingMethod

        Dim oDB As KHData = Nothing
        Try
            ' A connection failure is swallowed. dsResults then stays Nothing, and bOK False leads
            ' to an empty return.
            oDB = NetworkSecurity.GetKHD()
        Catch
        End Try

        Dim dsResults As DataSet = Nothing
        Dim bOK As Boolean = False

        Try
            If oDB IsNot Nothing Then
                dsResults = oDB.FillDataSetWithoutTransaction("[dbo].[ky_NETGetCaseFolders]", oParams, False)
            End If
        Catch
        End Try

        If dsResults IsNot Nothing Then

            '' Read through the results to retrieve the Evlavel meta data that we want

            Try
                ' Only the first row is read. A missing column throws inside the Try and leaves
                ' bOK False.
                If dsResults.Tables IsNot Nothing AndAlso dsResults.Tables.Count > 0 AndAlso dsResults.Tables(0).Rows IsNot Nothing AndAlso dsResults.Tables(0).Rows.Count > 0 Then
                    With dsResults.Tables(0).Rows(0)
                        sSCWPFolder = .Item("SCWPFolder").ToString
                        sUNCSCWPFolder = .Item("UNCSCWPFolder").ToString
                        sClientFolder = .Item("ClientFolder").ToString
                        sUNCClientFolder = .Item("UNCClientFolder").ToString
                        Dim sDocumentFolder As String = .Item("DocumentFolder").ToString
                        Dim sUNCDocumentFolder As String = .Item("UNCDocumentFolder").ToString
                        sStorageMethod = .Item("StorageMethod").ToString

                        bOK = True
                    End With
                End If
            Catch
            End Try

            Try
                dsResults.Dispose()
            Catch
            End Try
            dsResults = Nothing

        End If

        If bOK = False Then
            If oDB IsNot Nothing Then
                Try
                    oDB.Dispose()
                Catch
                End Try
                oDB = Nothing
            End If
            Return String.Empty
        End If

        Dim sStorageFolder As String = ""
        Dim sMatterBase As String = ""

        ' D files into a year-and-month folder under the UNC SCWP folder, and C into a per-matter
        ' folder under the UNC client folder. Any other method, including U, leaves sStorageFolder
        ' empty, and the method returns an empty string.
        Select Case sStorageMethod   ' D=Date folder, U= Universal, C=SCWP Matter

            Case "D"
                sStorageFolder = sUNCSCWPFolder
                '' Append year and month
                If Right(sStorageFolder, 1) <> "\" Then
                    sStorageFolder = sStorageFolder + "\"
                End If

                ' The month is padded by adding 100 and keeping the last two digits: March gives
                ' 103, so 03, which is appended after the four-digit year.
                sStorageFolder = sStorageFolder + Year(Today).ToString
                sStorageFolder = sStorageFolder + Right((100 + Month(Today)).ToString, 2)

            Case "C"
                ' The C method needs a UNC client folder. Without one the method returns an empty
                ' string at once.
                If String.IsNullOrEmpty(sUNCClientFolder) Then
                    If oDB IsNot Nothing Then
                        Try
                            oDB.Dispose()
                        Catch
                        End Try
                        oDB = Nothing
                    End If
                    Return ("")
                Else
                    sStorageFolder = sUNCClientFolder
                End If

        End Select

        If sStorageFolder = "" Then
            If Not oDB Is Nothing Then
                Try
                    oDB.Dispose()
                Catch
                End Try
                oDB = Nothing
            End If
            Return ("")
        End If

        '' Now make sure we have a valid folder
        If Not Globals.UseAzureBlobStorage Then

            ' On the file share the folder must exist or be creatable. A creation error is
            ' swallowed and the second existence check decides. In blob mode no folder is checked.
            If NetworkSecurity.DirectoryExists(sStorageFolder) = False Then
                Try
                    NetworkSecurity.DirectoryCreate(sStorageFolder)
                Catch oEx As Exception

                End Try
                If NetworkSecurity.DirectoryExists(sStorageFolder) = False Then
                    If Not oDB Is Nothing Then
                        Try
                            oDB.Dispose()
                        Catch
                        End Try
                        oDB = Nothing
                    End If
                    Return ("")
                End If
            End If

        End If

        ''  Append any matter base directory.  For now this is derived directly from the full matter ref.
        Dim sMatterFolder As String = ""


        If sStorageMethod = "C" Then
            ' The matter folder is the part after the last slash, trimmed: ABC/1234 gives 1234,
            ' and a code without a slash is used whole.
            If sMatter.LastIndexOf("/") > -1 Then
                sMatterBase = sMatter.Substring(sMatter.LastIndexOf("/") + 1).Trim
            Else
                sMatterBase = sMatter
            End If

            If Right(sStorageFolder, 1) <> "\" Then
                sStorageFolder = sStorageFolder + "\"
            End If

            sStorageFolder = sStorageFolder + sMatterBase
            ' The per-matter folder gets the same exist-or-create check as the storage root, again
            ' only outside blob mode.
            If Not Globals.UseAzureBlobStorage Then
                If NetworkSecurity.DirectoryExists(sStorageFolder) = False Then
                    Try
                        NetworkSecurity.DirectoryCreate(sStorageFolder)
                    Catch oEx As Exception

                    End Try
                    If NetworkSecurity.DirectoryExists(sStorageFolder) = False Then
                        If Not oDB Is Nothing Then
                            Try
                                oDB.Dispose()
                            Catch
                            End Try
                            oDB = Nothing
                        End If
                        Return ("")
                    End If
                End If
            End If

            sMatterFolder = sStorageFolder
            ' A trailing backslash is added before the naming pattern, e.g. F\1234 becomes
            ' F\1234\{DocumentName}_{NewTrackRef}.
            If Right(sMatterFolder, 1) <> "\" Then
                sMatterFolder += "\"
            End If
            If Globals.DocumentNamingMethod = "T" Then
                sMatterFolder += "{NewTrackRef}"
            Else
                sMatterFolder += "{DocumentName}_{NewTrackRef}"
            End If
        Else
            sMatterFolder = sStorageFolder
            ' D storage gets the same ending straight after the year-and-month folder, with no
            ' matter folder in between.
            If Right(sMatterFolder, 1) <> "\" Then
                sMatterFolder += "\"
            End If
            If Globals.DocumentNamingMethod = "T" Then
                sMatterFolder += "{NewTrackRef}"
            Else
                sMatterFolder += "{DocumentName}_{NewTrackRef}"
            End If
        End If


        If Not oDB Is Nothing Then
            Try
                oDB.Dispose()
            Catch
            End Try
            oDB = Nothing
        End If

        Return (sMatterFolder)

    End Function


    ''' <param name="sPath">Full Path to image</param>
    ''' <returns>Boolen true if success or file not recognized as one to add metadata to.  False if file could not be updated with it's metadata.</returns>
    Private Shared Function SetEvlavelDocumentProperties(ByVal sPath As String,
                                                          ByVal sEvlavelSiteID As String,
                                                          ByVal sEvlavelTrackReference As String,
                                                          ByVal sEvlavelMatterReference As String,
                                                          ByVal sEvlavelVersionNumber As String) As Boolean

        '' The logic here will be to create a custom properties part for docx and xlxs native file if it doesn't already exist using contents
        '' from a phantom template.  We also then create a list of the properties used in the document and set a property in that list for
        '' each type we see in a field.  In this way we ensure whichever fields are in the document, when filled with properie, will have
        '' those properties available.
        '' The key steps are removing the content fields and updating the variables.  The Field is locked to prevent it being updates from
        '' the custom properties, so the variable (from docproperty EvlavelTrackReference) will not be updated from the custom properties.
        '' the same format for the content fields is maintained.

        Dim oDocZip As LanneVan.ZipFile = Nothing
        ' oEx holds the first failure from any stage. It decides whether the archive is saved and
        ' what the method returns.
        Dim oEx As Exception = Nothing
        Dim bTestNoWordEdit As Boolean = False

        ' Works only on Open XML packages. DOCX, XLSX, DOCM and XLSM pass; any other extension, or
        ' none, returns False with the file untouched.
        Dim sExt As String = System.IO.Path.GetExtension(sPath)
        If String.IsNullOrEmpty(sExt) = False Then
            If sExt.Substring(0, 1) = "." Then
                sExt = sExt.Substring(1)
            End If
            sExt = sExt.ToUpper
            Select Case sExt
                Case "DOCX", "XLSX", "DOCM", "XLSM"

                Case Else
                    Return False
            End Select
        Else
            Return False
        End If

        ' Recomputed in upper case without the dot, e.g. .docx becomes DOCX, for the document.xml
        ' step below.
        sExt = System.IO.Path.GetExtension(sPath).ToUpper
        If String.IsNullOrEmpty(sExt) Then
            sExt = String.Empty
        ElseIf sExt.Substring(0, 1) = "." Then
            sExt = sExt.Substring(1)
        End If

        Dim sTempFolder As String
        Try
            ' A fixed KHNSDTemp folder under the user temp path is wiped and recreated on every
            ' call, so parts extracted by an earlier call do not mix with this one.
            sTempFolder = IO.Path.GetTempPath
            sTempFolder = IO.Path.Combine(sTempFolder, "KHNSDTemp")
            If Directory.Exists(sTempFolder) Then
                Directory.Delete(sTempFolder, True)
            End If
            Directory.CreateDirectory(sTempFolder)
        Catch
            Return False
        End Try

        Dim bCustomDocPropsExists As Boolean = False

        Try

            oDocZip = New LanneVan.ZipFile(sPath)
            ' Extracting a missing entry leaves no file. That is how the existence of a
            ' custom-properties part is detected.
            oDocZip.ExtractSelectedEntry("docProps\custom.xml", sTempFolder)
            Dim sCustomDocPropPath As String = IO.Path.Combine(sTempFolder, "docProps", "custom.xml")
            If NetworkSecurity.FileExists(sCustomDocPropPath) Then
                bCustomDocPropsExists = True
            End If

            Dim oDocXml As System.Xml.XmlDocument = Nothing
            Dim oNSM As System.Xml.XmlNamespaceManager
            Dim oAttr As System.Xml.XmlAttribute = Nothing
            Dim oElem As System.Xml.XmlElement
            Dim oPropElem As System.Xml.XmlElement
            Dim oTextElem As System.Xml.XmlElement
            Dim sValue As String
            Dim nPID As Integer

            If Not bCustomDocPropsExists Then
                ' A package without custom properties also needs a relationship to the new part. A
                ' relationship already targeting custom.xml is left alone.
                oDocZip.ExtractSelectedEntry("_rels\.rels", sTempFolder)

                oDocXml = New System.Xml.XmlDocument
                oDocXml.Load(IO.Path.Combine(sTempFolder, "_rels\.rels"))
                oNSM = New System.Xml.XmlNamespaceManager(oDocXml.NameTable)
                oNSM.AddNamespace("w", "http://schemas.openxmlformats.org/package/2006/relationships")

                oElem = oDocXml.SelectSingleNode("w:Relationships/w:Relationship[@Target=""custom.xml""]", oNSM)
                If oElem Is Nothing Then
                    Dim nRelID As Integer = 0

                    ' Finds the highest numeric rId, so the new relationship gets the next one:
                    ' rId1, rId2 and rId7 give rId8. Ids that are not rId followed by a number are
                    ' skipped.
                    For Each oRel As System.Xml.XmlElement In oDocXml.SelectNodes("w:Relationships/w:Relationship", oNSM)
                        oAttr = oRel.Attributes.GetNamedItem("Id")
                        If String.IsNullOrEmpty(oAttr.Value) = False Then
                            If oAttr.Value.IndexOf("rId") = 0 Then
                                Dim sNumPart As String = oAttr.Value.Substring(3)
                                Dim nID As Integer = 0
                                Try
                                    nID = CInt(sNumPart)
                                Catch
                                End Try
                                If nID <> 0 Then
                                    If nID > nRelID Then
                                        nRelID = nID
                                    End If
                                End If
                            End If
                        End If
                    Next

                    oElem = oDocXml.CreateElement("Relationship", "http://schemas.openxmlformats.org/package/2006/relationships")
                    oDocXml.SelectSingleNode("w:Relationships", oNSM).AppendChild(oElem)

                    oAttr = oDocXml.CreateAttribute("Id")
                    oAttr.Value = "rId" + (nRelID + 1).ToString
                    oElem.Attributes.SetNamedItem(oAttr)

                    oAttr = oDocXml.CreateAttribute("Type")
                    oAttr.Value = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/xml"
                    oElem.Attributes.SetNamedItem(oAttr)

                    oAttr = oDocXml.CreateAttribute("Target")
                    oAttr.Value = "custom.xml"
                    oElem.Attributes.SetNamedItem(oAttr)

                    oDocXml.Save(IO.Path.Combine(sTempFolder, "_rels\.rels"))

                    ' The edited relationships file is written back into the archive from the temp
                    ' folder. The archive itself is saved only at the end.
                    oDocZip.UpdateFile(sTempFolder, "_rels\.rels")

                End If
            End If

            oDocXml = New System.Xml.XmlDocument
            If Not bCustomDocPropsExists Then
                If Not NetworkSecurity.DirectoryExists(IO.Path.Combine(sTempFolder, "docProps")) Then
                    NetworkSecurity.DirectoryCreate(IO.Path.Combine(sTempFolder, "docProps"))
                End If
                ' The starting part is an empty Properties element in the custom-properties and
                ' variant-types namespaces.
                NetworkSecurity.FileWriteAllText(sCustomDocPropPath, "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" + vbCrLf + "<Properties xmlns=""http://schemas.openxmlformats.org/officeDocument/2006/custom-properties"" xmlns:vt=""http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes""></Properties>")
            End If
            oDocXml.Load(sCustomDocPropPath)
            oNSM = New System.Xml.XmlNamespaceManager(oDocXml.NameTable)
            oNSM.AddNamespace("x", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
            oNSM.AddNamespace("vt", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")

            Dim oPropertiesElem As System.Xml.XmlElement = oDocXml.SelectSingleNode("x:Properties", oNSM)

            ' pid numbers for new properties start above the largest existing pid and never below
            ' 3. With no properties the first one added gets 3; with pids 2 and 5 it gets 6. Each
            ' added property takes the next number.
            nPID = 2

            For Each oPropElem In oPropertiesElem.SelectNodes("x:property", oNSM)
                oAttr = oPropElem.Attributes.GetNamedItem("pid")
                If Not oAttr Is Nothing Then
                    Dim nValue As Integer = 0
                    Try
                        nValue = CInt(oAttr.Value)
                    Catch
                    End Try
                    If nValue > 0 Then
                        If nPID < nValue Then nPID = nValue
                    End If
                End If
            Next

            nPID += 1

            '' Check if our EvlavelSiteID property has been defined
            oPropElem = oPropertiesElem.SelectSingleNode("x:property[@name=""EvlavelSiteID""]", oNSM)
            ' Each of the four properties is found by name or created with the fmtid below, the
            ' next pid and its name. Its vt:lpwstr text is then set, so an existing property keeps
            ' its pid but gets the new value.
            If oPropElem Is Nothing Then
                oPropElem = oDocXml.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oPropertiesElem.AppendChild(oPropElem)
                oAttr = oDocXml.CreateAttribute("fmtid")
                oAttr.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oPropElem.Attributes.SetNamedItem(oAttr)
                oAttr = oDocXml.CreateAttribute("pid")
                oAttr.Value = nPID.ToString
                oPropElem.Attributes.SetNamedItem(oAttr)
                nPID += 1
                oAttr = oDocXml.CreateAttribute("name")
                oAttr.Value = "EvlavelSiteID"
                oPropElem.Attributes.SetNamedItem(oAttr)
            End If
            oTextElem = oPropElem.SelectSingleNode("vt:lpwstr", oNSM)
            If oTextElem Is Nothing Then
                oTextElem = oDocXml.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oPropElem.AppendChild(oTextElem)
            End If
            oTextElem.InnerText = sEvlavelSiteID

            '' Check if our EvlavelTrackReference property has been defined
            oPropElem = oPropertiesElem.SelectSingleNode("x:property[@name=""EvlavelTrackReference""]", oNSM)
            ' Same find-or-create for the track reference, which is stored as text.
            If oPropElem Is Nothing Then
                oPropElem = oDocXml.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oPropertiesElem.AppendChild(oPropElem)
                oAttr = oDocXml.CreateAttribute("fmtid")
                oAttr.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oPropElem.Attributes.SetNamedItem(oAttr)
                oAttr = oDocXml.CreateAttribute("pid")
                oAttr.Value = nPID.ToString
                oPropElem.Attributes.SetNamedItem(oAttr)
                nPID += 1
                oAttr = oDocXml.CreateAttribute("name")
                oAttr.Value = "EvlavelTrackReference"
                oPropElem.Attributes.SetNamedItem(oAttr)
            End If
            oTextElem = oPropElem.SelectSingleNode("vt:lpwstr", oNSM)
            If oTextElem Is Nothing Then
                oTextElem = oDocXml.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oPropElem.AppendChild(oTextElem)
            End If
            oTextElem.InnerText = sEvlavelTrackReference

            '' Check if our EvlavelMatterReference property has been defined
            oPropElem = oPropertiesElem.SelectSingleNode("x:property[@name=""EvlavelMatterReference""]", oNSM)
            ' Same find-or-create for the matter reference.
            If oPropElem Is Nothing Then
                oPropElem = oDocXml.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oPropertiesElem.AppendChild(oPropElem)
                oAttr = oDocXml.CreateAttribute("fmtid")
                oAttr.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oPropElem.Attributes.SetNamedItem(oAttr)
                oAttr = oDocXml.CreateAttribute("pid")
                oAttr.Value = nPID.ToString
                oPropElem.Attributes.SetNamedItem(oAttr)
                nPID += 1
                oAttr = oDocXml.CreateAttribute("name")
                oAttr.Value = "EvlavelMatterReference"
                oPropElem.Attributes.SetNamedItem(oAttr)
            End If
            oTextElem = oPropElem.SelectSingleNode("vt:lpwstr", oNSM)
            If oTextElem Is Nothing Then
                oTextElem = oDocXml.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oPropElem.AppendChild(oTextElem)
            End If
            oTextElem.InnerText = sEvlavelMatterReference

            '' Check if our EvlavelVersionNumber property has been defined
            oPropElem = oPropertiesElem.SelectSingleNode("x:property[@name=""EvlavelVersionNumber""]", oNSM)
            ' Same find-or-create for the version number, which CopyToNewPath always passes as 1.
            If oPropElem Is Nothing Then
                oPropElem = oDocXml.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oPropertiesElem.AppendChild(oPropElem)
                oAttr = oDocXml.CreateAttribute("fmtid")
                oAttr.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oPropElem.Attributes.SetNamedItem(oAttr)
                oAttr = oDocXml.CreateAttribute("pid")
                oAttr.Value = nPID.ToString
                oPropElem.Attributes.SetNamedItem(oAttr)
                nPID += 1
                oAttr = oDocXml.CreateAttribute("name")
                oAttr.Value = "EvlavelVersionNumber"
                oPropElem.Attributes.SetNamedItem(oAttr)
            End If
            oTextElem = oPropElem.SelectSingleNode("vt:lpwstr", oNSM)
            If oTextElem Is Nothing Then
                oTextElem = oDocXml.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oPropElem.AppendChild(oTextElem)
            End If
            oTextElem.InnerText = sEvlavelVersionNumber

            ' The finished custom.xml is saved and pushed into the archive. Any exception up to
            ' here is kept in oEx and skips the body step.
            oDocXml.Save(sCustomDocPropPath)

            oDocZip.UpdateFile(sTempFolder, "docProps\custom.xml")


        Catch oEx2 As Exception
            oEx = oEx2
        End Try

        ' Only DOCX bodies are refreshed; DOCM, XLSX and XLSM get the custom properties alone.
        ' Site id, track reference and version fields are refreshed; the matter reference has no
        ' body update.
        If sExt = "DOCX" AndAlso oEx Is Nothing Then

            Dim bUpdated As Boolean = False

            Dim sFullPath As String = ""

            Try
                oDocZip.ExtractSelectedEntry("word\document.xml", sTempFolder)
                Dim sDocPath As String = IO.Path.Combine(sTempFolder, "word\document.xml")
                If NetworkSecurity.FileExists(sDocPath) Then
                    Dim oDocXml As New System.Xml.XmlDocument
                    oDocXml.Load(sDocPath)
                    Dim oNSM As New System.Xml.XmlNamespaceManager(oDocXml.NameTable)
                    If sExt = "DOCX" Then
                        oNSM.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
                    ElseIf sExt = "XLSX" Or sExt = "XLSM" Then
                        oNSM.AddNamespace("s", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
                    End If
                    Dim oTextElem As System.Xml.XmlElement
                    Dim sValue As String

                    ' Each DOCPROPERTY instruction naming the property is rewritten with the value
                    ' after the name. The run after the instruction's run must hold a separate
                    ' field character. If it does, the run after that holds the displayed result,
                    ' and its w:t text is set to the value so the document shows it without a
                    ' field update.
                    For Each oTextElem In oDocXml.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelSiteID "")]", oNSM)
                        sValue = " DOCPROPERTY EvlavelSiteID " + sEvlavelSiteID + " \* MERGEFORMAT "
                        oTextElem.InnerText = sValue
                        Dim oElem As System.Xml.XmlElement = oTextElem.ParentNode
                        Dim bIsOK As Boolean = False
                        If Not oElem Is Nothing Then
                            oElem = oElem.NextSibling
                            If oElem.SelectSingleNode("w:fldChar", oNSM) IsNot Nothing AndAlso oElem.SelectSingleNode("w:fldChar", oNSM).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso oElem.SelectSingleNode("w:fldChar", oNSM).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                bIsOK = True
                            End If
                        End If
                        If Not bIsOK Then
                            oElem = Nothing
                        End If
                        If Not oElem Is Nothing Then
                            oElem = oElem.NextSibling
                            If Not oElem Is Nothing Then
                                oTextElem = oElem.SelectSingleNode("w:t", oNSM)
                                oTextElem.InnerText = sEvlavelSiteID
                            End If
                        End If
                    Next
                    ' Same rewrite for track reference fields.
                    For Each oTextElem In oDocXml.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelTrackReference "")]", oNSM)
                        sValue = " DOCPROPERTY EvlavelTrackReference " + sEvlavelTrackReference + " \* MERGEFORMAT "
                        oTextElem.InnerText = sValue
                        Dim oElem As System.Xml.XmlElement = oTextElem.ParentNode
                        Dim bIsOK As Boolean = False
                        If Not oElem Is Nothing Then
                            oElem = oElem.NextSibling
                            If oElem.SelectSingleNode("w:fldChar", oNSM) IsNot Nothing AndAlso oElem.SelectSingleNode("w:fldChar", oNSM).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso oElem.SelectSingleNode("w:fldChar", oNSM).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                bIsOK = True
                            End If
                        End If
                        If Not bIsOK Then
                            oElem = Nothing
                        End If
                        If Not oElem Is Nothing Then
                            oElem = oElem.NextSibling
                            If Not oElem Is Nothing Then
                                oTextElem = oElem.SelectSingleNode("w:t", oNSM)
                                oTextElem.InnerText = sEvlavelTrackReference
                            End If
                        End If
                    Next
                    ' Same rewrite for version number fields.
                    For Each oTextElem In oDocXml.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelVersionNumber "")]", oNSM)
                        sValue = " DOCPROPERTY EvlavelVersionNumber " + sEvlavelVersionNumber + " \* MERGEFORMAT "
                        oTextElem.InnerText = sValue
                        Dim oElem As System.Xml.XmlElement = oTextElem.ParentNode
                        Dim bIsOK As Boolean = False
                        If Not oElem Is Nothing Then
                            oElem = oElem.NextSibling
                            If oElem.SelectSingleNode("w:fldChar", oNSM) IsNot Nothing AndAlso oElem.SelectSingleNode("w:fldChar", oNSM).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso oElem.SelectSingleNode("w:fldChar", oNSM).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                bIsOK = True
                            End If
                        End If
                        If Not bIsOK Then
                            oElem = Nothing
                        End If
                        If Not oElem Is Nothing Then
                            oElem = oElem.NextSibling
                            If Not oElem Is Nothing Then
                                oTextElem = oElem.SelectSingleNode("w:t", oNSM)
                                oTextElem.InnerText = sEvlavelVersionNumber
                            End If
                        End If
                    Next

                    ' Saved and pushed back into the archive like the properties part.
                    oDocXml.Save(IO.Path.Combine(sTempFolder, "word\document.xml"))

                    oDocZip.UpdateFile(sTempFolder, "word\document.xml")
                End If
            Catch oEx2 As Exception
                oEx = oEx2
            End Try

        End If

        ' The archive is written back to sPath only when every stage succeeded. A save error
        ' disposes the archive and becomes the result.
        If oEx Is Nothing Then
            Try
                oDocZip.Save(sPath)
            Catch oEx2 As Exception
                Try
                    If Not oDocZip Is Nothing Then
                        Try
                            oDocZip.Dispose()
                        Catch
                        End Try
                    End If
                    oDocZip = Nothing
                Catch

                End Try
                oEx = oEx2
            End Try
        End If

        If oEx Is Nothing Then
            Try
                If Not oDocZip Is Nothing Then
                    Try
                        oDocZip.Dispose()
                    Catch
                    End Try
                End If
                oDocZip = Nothing
            Catch oEx2 As Exception
                oEx = oEx2
            End Try
        End If

        ' Disposes the archive on the paths where an earlier error left it open.
        Try
            If Not oDocZip Is Nothing Then
                Try
                    oDocZip.Dispose()
                Catch
                End Try
                oDocZip = Nothing
            End If
        Catch
        End Try

        ' True means the package was stamped and saved. False covers non-package types,
        ' temp-folder failures and any XML or archive error.
        If Not oEx Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Sets the four properties on an Office document object through late-bound COM. CopyToNewPath
    ''' uses it for Word documents, Excel workbooks and PowerPoint presentations. An Item lookup for
    ''' a missing name throws and is swallowed, which leaves the variable Nothing and triggers an
    ''' Add. DebuggerHidden keeps the debugger from stepping into it.
    ''' </summary>
    <DebuggerHidden()>
    Private Shared Sub SaveEvlavelProperties(ByVal oDoc As Object,
                                              ByVal sSiteID As String,
                                              ByVal nTrackReference As Int32,
                                              ByVal sMatterCode As String,
                                              ByVal nCurrentVersion As Int32
                                              )

        Dim sLastMethodCalled As String = String.Empty

        Dim oDocProps As Object = Nothing
        Dim oDocPropsType As Type = Nothing
        Dim oTrackRefProp As Object = Nothing
        Dim oMatterCodeProp As Object = Nothing
        Dim oCurrentVersionProp As Object = Nothing
        Dim oSiteIDProp As Object = Nothing

        Try
            Try
                ' Without a properties collection the type stays Nothing. Each Add below then
                ' throws on the Nothing type and is logged.
                oDocProps = oDoc.CustomDocumentProperties
                oDocPropsType = oDocProps.GetType
            Catch oEx As Exception
                NetworkSecurity.DoLogDebugError(oEx, "SaveEvlavelProperties", "Trying to get CustomDocumentProperties and Type")
            End Try

            If Not oDocPropsType Is Nothing Then

                Try
                    oSiteIDProp = oDocPropsType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oDocProps, New Object() {"EvlavelSiteID"})
                Catch
                End Try

                Try
                    oTrackRefProp = oDocPropsType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oDocProps, New Object() {"EvlavelTrackReference"})
                Catch
                End Try

                Try
                    oMatterCodeProp = oDocPropsType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oDocProps, New Object() {"EvlavelMatterReference"})
                Catch
                End Try

                Try
                    oCurrentVersionProp = oDocPropsType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oDocProps, New Object() {"EvlavelVersionNumber"})
                Catch
                End Try

            End If

            If oSiteIDProp Is Nothing Then
                Try
                    ' Add takes the name, LinkToContent False, a string type and the value, so a
                    ' new property is created already holding its value.
                    oSiteIDProp = oDocPropsType.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod, Nothing, oDocProps, New Object() {"EvlavelSiteID", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, sSiteID})
                Catch oEx As Exception
                    NetworkSecurity.DoLogDebugError(oEx, "SaveEvlavelProperties", "Trying to add EvlavelSiteID property")
                End Try
                If Not oSiteIDProp Is Nothing Then
                    sLastMethodCalled = "trying to set EvlavelSiteID"
                    oSiteIDProp.value = sSiteID
                End If
            End If

            If oTrackRefProp Is Nothing Then
                Try
                    oTrackRefProp = oDocPropsType.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod, Nothing, oDocProps, New Object() {"EvlavelTrackReference", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, nTrackReference.ToString})
                Catch oEx As Exception
                    NetworkSecurity.DoLogDebugError(oEx, "SaveEvlavelProperties", "Trying to add EvlavelTrackReference property")
                End Try
                If Not oTrackRefProp Is Nothing Then
                    sLastMethodCalled = "trying to set EvlavelTrackReference"
                    oTrackRefProp.value = nTrackReference.ToString
                End If
            End If

            If oMatterCodeProp Is Nothing Then
                Try
                    oMatterCodeProp = oDocPropsType.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod, Nothing, oDocProps, New Object() {"EvlavelMatterReference", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, sMatterCode})
                Catch oEx As Exception
                    NetworkSecurity.DoLogDebugError(oEx, "SaveEvlavelProperties", "Trying to add EvlavelMatterReference property")
                End Try
                If Not oMatterCodeProp Is Nothing Then
                    sLastMethodCalled = "trying to set EvlavelMatterReference"
                    oMatterCodeProp.value = sMatterCode.ToString
                End If
            End If

            If oCurrentVersionProp Is Nothing Then
                Try
                    oCurrentVersionProp = oDocPropsType.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod, Nothing, oDocProps, New Object() {"EvlavelVersionNumber", False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, nCurrentVersion.ToString})
                Catch oEx As Exception
                    NetworkSecurity.DoLogDebugError(oEx, "SaveEvlavelProperties", "Trying to add EvlavelVersionNumber property")
                End Try
                If Not oCurrentVersionProp Is Nothing Then
                    sLastMethodCalled = "trying to set EvlavelVersionNumber"
                    oCurrentVersionProp.value = nCurrentVersion.ToString
                End If
            End If

        Catch oEx As Exception
            NetworkSecurity.DoLogDebugError(oEx, "SaveEvlavelProperties", "Unexpected error " & sLastMethodCalled)
        End Try

        '' CurrentVersionProp
        If Not oCurrentVersionProp Is Nothing Then
            ' The version, matter and track properties, existing or newly added, all get their
            ' values here and are then released. The site id property gets its value only when it
            ' is added above.
            Try
                oCurrentVersionProp.value = nCurrentVersion.ToString
            Catch
            End Try
            Try
                Runtime.InteropServices.Marshal.ReleaseComObject(oCurrentVersionProp)
            Catch
            End Try
        End If

        '' MatterCodeProp
        If Not oMatterCodeProp Is Nothing Then
            Try
                oMatterCodeProp.value = sMatterCode
            Catch
            End Try
            Try
                Runtime.InteropServices.Marshal.ReleaseComObject(oMatterCodeProp)
            Catch
            End Try
        End If

        '' TrackRefProp
        If Not oTrackRefProp Is Nothing Then
            Try
                oTrackRefProp.value = nTrackReference.ToString
            Catch oEx As Exception
            End Try
            Try
                Runtime.InteropServices.Marshal.ReleaseComObject(oTrackRefProp)
            Catch
            End Try
        End If

        '' docPropsCol
        If Not oDocProps Is Nothing Then
            Try
                ' The properties collection is released last, after the individual properties
                ' taken from it.
                Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
            Catch
            End Try
        End If

        oMatterCodeProp = Nothing
        oTrackRefProp = Nothing
        oCurrentVersionProp = Nothing
        oDocProps = Nothing
        oDocPropsType = Nothing

        ' The collection runs after every reference is dropped, so the COM objects are released
        ' before the caller saves.
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Updates fields in every story of a Word document. Each story is handed to UpdateStoryFields
    ''' and released afterwards, and an error in one story does not stop the others. A Nothing
    ''' document does nothing.
    ''' </summary>
    Public Shared Sub UpdateDocFields(ByVal oDocW As Object)

        ' Update the fields that are stored in each of 
        ' the story ranges for the document.
        ' The code loops through all the story ranges and 
        ' updates the fields in each story range.

        If Not oDocW Is Nothing Then
            Dim oStoryRange As Object = Nothing
            Dim i As Integer
            Dim ranges As Object = Nothing

            Try

                ranges = oDocW.StoryRanges
                i = ranges.Count

                For Each oStoryRange In ranges
                    Try
                        Try
                            UpdateStoryFields(oStoryRange)
                        Catch
                        End Try

                    Finally
                        If Not oStoryRange Is Nothing Then
                            ' Each story range object is released in the Finally, even when
                            ' updating its fields failed.
                            Runtime.InteropServices.Marshal.ReleaseComObject(oStoryRange)
                        End If
                    End Try
                Next oStoryRange
            Catch
            Finally
                If Not (ranges Is Nothing) Then
                    Try
                        Runtime.InteropServices.Marshal.ReleaseComObject(ranges)
                    Catch
                    End Try

                    ranges = Nothing
                End If
            End Try
        End If

    End Sub

    Private Shared Sub UpdateStoryFields(ByVal oStory As Object)
        ' This is a recursive function that updates all the fields in the 
        ' specified story range. A recursive function is one that calls 
        ' itself.
        '
        ' Some story ranges have connecting ranges. For example, long 
        ' text boxes set up in Word can be connected and the story text
        ' continues from one text box to the next. The Word object model 
        ' doesn't support a collection of linked text boxes.
        '
        ' To get around this problem, the code loops through the linked 
        ' list of story ranges by checking the NextStoryRange property. 
        ' When this property returns Nothing, the function knows it has 
        ' found the last linked story range.



        Dim oFields As Object = Nothing

        Try

            oFields = oStory.Fields
            Dim nCount As Integer = oFields.Count

            Dim i As Integer = 0
            ' Word field collections start at 1, so i is incremented before Item(i), which visits
            ' 1 through nCount. The count is read once, before the loop.
            While i < nCount
                i += 1
                Dim oField As Object = Nothing
                Try

                    oField = oFields.Item(i)

                    ' Fill-in, Ask and form text fields are skipped because updating them prompts
                    ' for input. Every other field is updated, and a failure on one field moves on
                    ' to the next.
                    If Not ((oField.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldFillIn) Or (oField.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldAsk) Or (oField.Type = Microsoft.Office.Interop.Word.WdFieldType.wdFieldFormTextInput)) Then
                        oField.Update()

                    End If

                Catch

                Finally
                    If Not oField Is Nothing Then
                        Try
                            ' Each field object is released in the Finally, whether or not its
                            ' update succeeded.
                            Runtime.InteropServices.Marshal.ReleaseComObject(oField)
                        Catch
                        End Try
                        oField = Nothing
                    End If
                End Try

            End While

        Catch
        Finally
            If Not oFields Is Nothing Then
                Try
                    Runtime.InteropServices.Marshal.ReleaseComObject(oFields)

                Catch
                End Try
                oFields = Nothing
            End If
        End Try
        ' Loop through each story range in the linked list.
        If oStory.StoryType <> Microsoft.Office.Interop.Word.WdStoryType.wdMainTextStory Then
            Dim oNextStory As Object = Nothing
            Try

                ' Reached only for stories other than the main text.
                oNextStory = oStory.NextStoryRange
                ' If there is another story range, run the function 
                ' again. To visualize linked story ranges in the 
                ' Word object model, display a Word document that 
                ' contains linked text boxes, and then press 
                ' CTRL+ALT+HOME+PAGE DOWN. The insertion point
                ' jumps from text box to text box as you go down the 
                ' linked list.

                If Not oNextStory Is Nothing Then
                    UpdateStoryFields(oNextStory)
                End If
            Catch
            Finally
                If Not oNextStory Is Nothing Then
                    Try
                        Runtime.InteropServices.Marshal.ReleaseComObject(oNextStory)
                    Catch
                    End Try
                    oNextStory = Nothing
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deletes the four properties from a document through late-bound COM, the reverse of
    ''' SaveEvlavelProperties. A missing property makes its Item lookup throw, which is swallowed,
    ''' so only properties that are present are deleted. A Delete failure jumps to the log with the
    ''' name of the property being removed, and the properties after it in the sequence are left in
    ''' place.
    ''' </summary>
    <DebuggerHidden()>
    Public Shared Sub RemoveEvlavelProperties(ByVal oDoc As Object)
        Dim sLastMethodCalled As String = String.Empty

        Dim oDocProps As Object = Nothing
        Dim oDocPropsType As Type = Nothing
        Dim oDocPropType As Type = Nothing
        Dim oTrackRefProp As Object = Nothing
        Dim oMatterCodeProp As Object = Nothing
        Dim oCurrentVersionProp As Object = Nothing
        Dim oSiteIDProp As Object = Nothing

        Try

            Try
                oDocProps = oDoc.CustomDocumentProperties
                oDocPropsType = oDocProps.GetType
            Catch oEx As Exception
                NetworkSecurity.DoLogDebugError(oEx, "RemoveEvlavelProperties", "Trying to get CustomDocumentProperties and Type")
            End Try

            If Not oDocPropsType Is Nothing Then

                Try
                    oSiteIDProp = oDocPropsType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oDocProps, New Object() {"EvlavelSiteID"})
                Catch
                End Try

                Try
                    oTrackRefProp = oDocPropsType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oDocProps, New Object() {"EvlavelTrackReference"})
                Catch
                End Try

                Try
                    oMatterCodeProp = oDocPropsType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oDocProps, New Object() {"EvlavelMatterReference"})
                Catch
                End Try

                Try
                    oCurrentVersionProp = oDocPropsType.InvokeMember("Item", Reflection.BindingFlags.GetProperty, Nothing, oDocProps, New Object() {"EvlavelVersionNumber"})
                Catch
                End Try

            End If

            If Not oSiteIDProp Is Nothing Then

                sLastMethodCalled = "trying to remove EvlavelSiteID"

                Try
                    oDocPropType = oSiteIDProp.GetType
                Catch
                End Try

                If Not oDocPropType Is Nothing Then
                    ' Delete is called on the property object itself. Its COM type comes from
                    ' GetType on that object.
                    oDocPropType.InvokeMember("Delete", Reflection.BindingFlags.InvokeMethod, Nothing, oSiteIDProp, Nothing)
                End If

            End If

            If Not oTrackRefProp Is Nothing Then

                sLastMethodCalled = "trying to remove EvlavelTrackReference"

                Try
                    oDocPropType = oTrackRefProp.GetType
                Catch
                End Try

                If Not oDocPropType Is Nothing Then
                    oDocPropType.InvokeMember("Delete", Reflection.BindingFlags.InvokeMethod, Nothing, oTrackRefProp, Nothing)
                End If

            End If

            If Not oMatterCodeProp Is Nothing Then

                sLastMethodCalled = "trying to remove EvlavelMatterReference"

                Try
                    oDocPropType = oMatterCodeProp.GetType
                Catch
                End Try

                If Not oDocPropType Is Nothing Then
                    oDocPropType.InvokeMember("Delete", Reflection.BindingFlags.InvokeMethod, Nothing, oMatterCodeProp, Nothing)
                End If

            End If

            If Not oCurrentVersionProp Is Nothing Then


                sLastMethodCalled = "trying to remove EvlavelVersionNumber"

                Try
                    oDocPropType = oCurrentVersionProp.GetType
                Catch
                End Try

                If Not oDocPropType Is Nothing Then
                    oDocPropType.InvokeMember("Delete", Reflection.BindingFlags.InvokeMethod, Nothing, oCurrentVersionProp, Nothing)
                End If

            End If

        Catch oEx As Exception
            NetworkSecurity.DoLogDebugError(oEx, "RemoveEvlavelProperties", "Unexpected error " & sLastMethodCalled)
        End Try

        '' CurrentVersionProp
        If Not oCurrentVersionProp Is Nothing Then
            Try
                ' References are released whether the deletes worked or not.
                Runtime.InteropServices.Marshal.ReleaseComObject(oCurrentVersionProp)
            Catch
            End Try
        End If

        '' MatterCodeProp
        If Not oMatterCodeProp Is Nothing Then
            Try
                Runtime.InteropServices.Marshal.ReleaseComObject(oMatterCodeProp)
            Catch
            End Try
        End If

        '' TrackRefProp
        If Not oTrackRefProp Is Nothing Then
            Try
                Runtime.InteropServices.Marshal.ReleaseComObject(oTrackRefProp)
            Catch
            End Try
        End If

        '' docPropsCol
        If Not oDocProps Is Nothing Then
            Try
                Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
            Catch
            End Try
        End If

        oMatterCodeProp = Nothing
        oTrackRefProp = Nothing
        oCurrentVersionProp = Nothing
        oDocProps = Nothing
        oDocPropsType = Nothing

        GC.Collect()

    End Sub

    ''' <summary>
    ''' Looks up the matter code and action id for a track reference through
    ''' ky_NETSPGetDocumentContext and returns them in the ByRef arguments. They are reset to empty
    ''' and 0 only once a connection is obtained, so without a connection the caller's values come
    ''' back unchanged.
    ''' </summary>
    Public Shared Sub GetDocumentContext(ByVal nTrackReference As Integer, ByRef sMatterCode As String, ByRef nActionID As Integer)
        Dim odr As DataSet = Nothing
        Dim odb As KHData = Nothing

        Try
            odb = NetworkSecurity.GetKHD()
        Catch
        End Try

        If odb IsNot Nothing Then

            sMatterCode = ""
            nActionID = 0

            '' Get the the Case/Partner reference from the Handler details for the sent passed in
            Dim oTask As OleDb.OleDbParameter() = New OleDb.OleDbParameter() {New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)}
            With oTask
                oTask(0).Value = nTrackReference
            End With
            Try
                If odb IsNot Nothing Then
                    ' A failed query leaves odr Nothing. The connection is then disposed and the
                    ' reset values are returned.
                    odr = odb.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetDocumentContext]", oTask, False)
                End If
            Catch
            End Try

            If odr Is Nothing Then
                If odb IsNot Nothing Then
                    Try
                        odb.Dispose()
                    Catch
                    End Try
                End If
                odb = Nothing
                Return
            Else
                If odr.Tables IsNot Nothing AndAlso odr.Tables.Count > 0 AndAlso odr.Tables(0).Rows IsNot Nothing AndAlso odr.Tables(0).Rows.Count > 0 Then
                    Try
                        ' Null columns keep the reset values. Only the first row is read, and a
                        ' conversion error leaves whatever was set before it.
                        If IsDBNull(odr.Tables(0).Rows(0).Item("ActionID")) = False Then
                            nActionID = CInt(odr.Tables(0).Rows(0).Item("ActionID"))
                        End If
                        If IsDBNull(odr.Tables(0).Rows(0).Item("MatterCode")) = False Then
                            sMatterCode = CStr(odr.Tables(0).Rows(0).Item("MatterCode"))
                        End If
                    Catch oEx As Exception

                    End Try
                End If
                Try
                    odr.Dispose()
                Catch
                End Try
                odr = Nothing

                Try
                    ' The connection is disposed as soon as the row has been read.
                    odb.Dispose()
                Catch
                End Try
                odb = Nothing
            End If

        End If

    End Sub

End Class
