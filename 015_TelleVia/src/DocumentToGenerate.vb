' Holds one document that a template action can generate, built from database rows by the two
' ListDocuments overloads, and works out where its precedent file is read from. Assigning
' FilePathUNC does that work: with Azure blob storage enabled it maps the path under
' TellaNo.EvlavelDocGenFolderPath, fetches the file and its .mirror companion from the templates
' container (or uploads the network copy there), and records the outcome in a shared map so later
' instances with the same path skip it. PrecedentExists then reports, and caches per instance,
' whether the resolved file can be found, asking TellaNo to fetch it once if not. IncludeDocument
' is the one property that raises PropertyChanged, and Dispose clears the instance's two temporary
' folders.
Option Explicit On

Imports GarlaZo

Imports System.ComponentModel

'------------------------------------------------------------
'- 43852 - Represents a Document to be Generated
'------------------------------------------------------------
Public Class DocumentToGenerate
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Shared by every instance for the life of the process and keyed by the path exactly as passed
    ''' to the FilePathUNC setter, so each distinct path is resolved against Azure once. Keys use
    ''' the default case-sensitive comparison, so the same path in different case is resolved again.
    ''' </summary>
    Private Shared moPrecedentsInAzure As New Dictionary(Of String, PrecedentInAzure)

    Private mbIncludeDocument As Boolean
    ''' <summary>
    ''' Tri-state cache for PrecedentExists: 0 means not yet checked, 1 means the file was found, 2
    ''' means it was not. Once it is 1 or 2 this instance never checks again.
    ''' </summary>
    Private mnPrecedentExists As Integer = 0

    ''' <summary>
    ''' Builds a new instance carrying this one's settings for generating the same precedent again.
    ''' The new instance starts with its existence cache at 0, so its PrecedentExists performs a
    ''' fresh check.
    ''' </summary>
    Public Function Clone() As DocumentToGenerate
        Dim oClonedDocumentToGenerate As New DocumentToGenerate With {
            .IncludeDocument = Me.IncludeDocument,
            .AlreadyCreated = Me.AlreadyCreated,
            .ConvertToPDF = Me.ConvertToPDF,
            .Document = Me.Document,
            .Name = Me.Name,
            .IsOptional = Me.IsOptional,
            .FilePath = Me.FilePath
        }
        ' Goes through OverrideFilePathUNC rather than the property so the already resolved path
        ' is kept as is and the Azure mapping in the setter is not run a second time.
        oClonedDocumentToGenerate.OverrideFilePathUNC(Me.FilePathUNC)
        oClonedDocumentToGenerate.TempLocation = Me.TempLocation
        oClonedDocumentToGenerate.TempFile = Me.TempFile
        oClonedDocumentToGenerate.ActionCode = Me.ActionCode
        oClonedDocumentToGenerate.SequenceNumber = Me.SequenceNumber
        oClonedDocumentToGenerate.DocClass = Me.DocClass
        oClonedDocumentToGenerate.Store = Me.Store
        oClonedDocumentToGenerate.StartToken = Me.StartToken
        oClonedDocumentToGenerate.EndToken = Me.EndToken
        oClonedDocumentToGenerate.Dictation = Me.Dictation
        oClonedDocumentToGenerate.OpenDuringDictation = Me.OpenDuringDictation
        oClonedDocumentToGenerate.Overwrite = Me.Overwrite
        ' The clone gets no target, so its output location has to be decided again.
        oClonedDocumentToGenerate.TargetUNC = String.Empty
        ' Round-tripping through OuterXml gives the clone its own field document, so edits to one
        ' copy's Fields do not reach the other. Me.Fields must not be Nothing, or OuterXml throws
        ' here.
        oClonedDocumentToGenerate.Fields = New Xml.XmlDocument
        oClonedDocumentToGenerate.Fields.LoadXml(Me.Fields.OuterXml)
        Return oClonedDocumentToGenerate
    End Function
    ''' <summary>
    ''' Checks once whether the file at FilePathUNC exists, asking TellaNo.RaiseFetchDocument to
    ''' supply it if missing, and caches the answer in mnPrecedentExists. Reading it can touch the
    ''' network and raise an event, so bindings that read it, such as FileExistenceVisibility, pay
    ''' that cost the first time.
    ''' </summary>
    Public ReadOnly Property PrecedentExists As Boolean
        Get
            ' Always check for Documents, just in case the user selected a Cloned Document when the Document 
            ' that was cloned has been generated
            If mnPrecedentExists = 0 Then
                ' An empty or Nothing path counts as not found straight away, with no file-system
                ' call.
                If String.IsNullOrEmpty(Me.FilePathUNC) Then
                    ' used to be Me.FilePath, but won't exist because FILEPATH has not been calculated
                    mnPrecedentExists = 2
                Else
                    Dim bExists As Boolean = False
                    ' Any exception from the existence check is swallowed and treated as the file
                    ' being absent.
                    Try
                        ' Me.FilePath will be blank
                        bExists = NetworkSecurity.FileExists(Me.FilePathUNC)
                    Catch
                    End Try
                    If bExists = True Then
                        'cloned document may already have been generated
                        mnPrecedentExists = 1
                    Else
                        ' The result is marked as not found before the fetch, so a fetch that
                        ' throws or does not produce the file leaves the answer at not found.
                        mnPrecedentExists = 2
                        Try
                            ' Try and download the file
                            TellaNo.RaiseFetchDocument(Me)
                            Try
                                ' FilePathUNC is read again after the fetch call, so whatever path
                                ' the property holds at that point is the one checked.
                                bExists = NetworkSecurity.FileExists(Me.FilePathUNC)
                            Catch
                            End Try
                        Catch
                        End Try
                        If bExists = True Then
                            mnPrecedentExists = 1
                        End If
                    End If
                End If
            End If
            ' By this point mnPrecedentExists is always 1 or 2, so only 2 gives False.
            If mnPrecedentExists = 2 Then
                PrecedentExists = False
            Else
                PrecedentExists = True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shows a not-found indicator: Collapsed when the precedent exists and Visible when it does
    ''' not.
    ''' </summary>
    Public ReadOnly Property FileExistenceVisibility As System.Windows.Visibility
        Get
            If PrecedentExists = True Then
                FileExistenceVisibility = System.Windows.Visibility.Collapsed
            Else
                FileExistenceVisibility = System.Windows.Visibility.Visible
            End If
        End Get
    End Property

    Public Property IncludeDocument As Boolean
        Get
            Return mbIncludeDocument
        End Get
        Set(value As Boolean)
            mbIncludeDocument = value
            NotifyPropertyChanged("IncludeDocument")
        End Set
    End Property
    ''' <summary>
    ''' A document the user may tick or untick. With ListDocuments' defaults, an optional document
    ''' or one already created starts excluded and can be changed, while a mandatory one not yet
    ''' created (IsOptional False, AlreadyCreated "N") starts included and stays locked.
    ''' </summary>
    Public ReadOnly Property AllowIncludeChange As Boolean
        Get
            If IsOptional Then
                Return True
            ElseIf AlreadyCreated = "Y" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property AlreadyCreated As String

    Public Property Document As String
    Public Property Name As String
    Public Property IsOptional As Boolean
    Public Property FilePath As String

    Public Property GeneratedTrackReference As Integer = 0

    Private msFilePathUNC As String = Nothing
    ''' <summary>
    ''' Assigning this property resolves the precedent location rather than storing the value as
    ''' given. When Azure is off or the file cannot be obtained from the container, the original
    ''' value is kept. Otherwise the path of the local cached copy is stored and mnPrecedentExists
    ''' is set to 1.
    ''' </summary>
    Public Property FilePathUNC As String
        Get
            Return msFilePathUNC
        End Get
        Set(value As String)
            ' Dictionary.ContainsKey throws ArgumentNullException on Nothing, so the value must be
            ' a string. A path already in the map takes its stored result and leaves
            ' mnPrecedentExists untouched, so PrecedentExists will do its own check later.
            If moPrecedentsInAzure.ContainsKey(value) = True Then
                ' We have already mapped this file to Azure. Overall Improvement on Performance
                msFilePathUNC = moPrecedentsInAzure.Item(value).msCalculatedPath
                ' jump out of here
                Exit Property
            End If

            Dim oInAzure As New PrecedentInAzure
            oInAzure.msOriginalPath = value
            ' With Azure storage switched off, control goes straight to the common tail, where the
            ' path is recorded unchanged.
            If Globals.UseAzureBlobStorage = True Then
                '42034 04-07-2019
                ' we need to check if the files are in Azure Blob Storage
                ' Does file exist on the network? if no does it exist on Azure blob storage
                Dim sPrecedentNameInAzure As String = String.Empty
                Dim sMirrorNameInAzure As String = String.Empty
                Try
                    ' Strip out leading Root UNC to give us the Azure Name, but remember if this is a doc excluded 
                    ' from cached file location (e.g. TEMP folder) then we need to just remove the TEMP folder because
                    ' docs in cache are stored in Azure without root folder
                    If value.IndexOf(System.IO.Path.GetTempPath, 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                        sPrecedentNameInAzure = value.Substring(System.IO.Path.GetTempPath.Length)
                    Else
                        sPrecedentNameInAzure = value.Substring(Globals.PrecedentFolderUNC.Length)
                    End If
                Catch
                End Try
                ' Drops one leading backslash so the blob name is relative. The IsNullOrEmpty
                ' guard stops Substring(0, 1) from throwing on an empty name.
                If String.IsNullOrEmpty(sPrecedentNameInAzure) = False AndAlso sPrecedentNameInAzure.Substring(0, 1) = "\" Then
                    sPrecedentNameInAzure = sPrecedentNameInAzure.Substring(1)
                End If
                ' Each precedent has a companion blob whose name is the precedent name followed by
                ' ".mirror".
                sMirrorNameInAzure = sPrecedentNameInAzure & ".mirror"
                Dim sExpectedLocalPath As String = TellaNo.EvlavelDocGenFolderPath
                Dim sSourceRemaining As String = sPrecedentNameInAzure

                Dim sMirrorRemaining As String = sMirrorNameInAzure
                ' Walks the folder part of the name, creating each level of the local cache. For
                ' "Letters\Intro.docx" this leaves sExpectedLocalPath as
                ' EvlavelDocGenFolderPath\Letters and sSourceRemaining as "Intro.docx". A failure
                ' to create a folder is ignored.
                While sSourceRemaining.IndexOf("\") > -1
                    ' to make sure the folders exist in the cache
                    sExpectedLocalPath = System.IO.Path.Combine(sExpectedLocalPath, sSourceRemaining.Substring(0, sSourceRemaining.IndexOf("\")))
                    sSourceRemaining = sSourceRemaining.Substring(sSourceRemaining.IndexOf("\") + 1)
                    If NetworkSecurity.DirectoryExists(sExpectedLocalPath) = False Then
                        Try
                            NetworkSecurity.DirectoryCreate(sExpectedLocalPath)
                        Catch ex As Exception

                        End Try
                    End If
                End While

                ' The local mirror file sits next to the local precedent, for example
                ' "Intro.docx.mirror".
                sMirrorRemaining = sSourceRemaining & ".mirror"

                ' A cached copy is used as is, with no call to Azure and no staleness check.
                ' The map stores the local copy, and this instance and later instances with
                ' this path get that copy.
                If IO.File.Exists(IO.Path.Combine(sExpectedLocalPath, sSourceRemaining)) = True Then
                    ' Marks the precedent as present directly, so PrecedentExists will not check
                    ' or fetch for this instance.
                    mnPrecedentExists = 1

                    oInAzure.msCalculatedPath = System.IO.Path.Combine(sExpectedLocalPath, sSourceRemaining)

                    moPrecedentsInAzure.Add(oInAzure.msOriginalPath, oInAzure)

                    ' got to this successfully so we can just set the path to the cached copy
                    msFilePathUNC = oInAzure.msCalculatedPath
                    Exit Property
                End If


                Dim bSourceExistsInAzure As Boolean = False
                Dim bTargetExistsInAzure As Boolean = False

                Dim oResult As KHAzureFunctions.AzureResult = Nothing
                ' Names beginning with "KHTemplateEmails" skip every Azure call here, so they
                ' always fall through to the original network path below.
                If sPrecedentNameInAzure.IndexOf("KHTemplateEmails") <> 0 Then
                    Try
                        ' Exceptions, and any result other than Success, both leave the source
                        ' flagged as absent from the container.
                        oResult = KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(sPrecedentNameInAzure, Globals.AzureBlobStorageTemplatesFolder)
                    Catch
                    End Try
                    If oResult IsNot Nothing AndAlso oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                        bSourceExistsInAzure = True
                    End If
                    oResult = Nothing
                    Try
                        ' The mirror's presence only decides whether its timestamp is read later.
                        ' It does not affect which path ends up being used.
                        oResult = KHAzureFunctions.AzureFunctions.DocumentExistsInAzure(sMirrorNameInAzure, Globals.AzureBlobStorageTemplatesFolder)
                    Catch
                    End Try
                    If oResult IsNot Nothing AndAlso oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                        bTargetExistsInAzure = True
                    End If
                    If bSourceExistsInAzure = False Then
                        ' When the blob is missing but the network file is there, the network file
                        ' is uploaded so that a later resolution finds it in the container.
                        If NetworkSecurity.FileExists(value) = True Then
                            ' IF file still exists on the network we should upload it to Azure Container for next time.
                            oResult = Nothing
                            Try
                                ' Upload is attempted only for names that contain a folder
                                ' separator, so a file directly under the root is never uploaded.
                                If String.IsNullOrEmpty(sPrecedentNameInAzure) = False AndAlso sPrecedentNameInAzure.IndexOf("\") > -1 Then
                                    oResult = KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(value, sPrecedentNameInAzure, Globals.AzureBlobStorageTemplatesFolder, Nothing)
                                End If
                            Catch
                            End Try
                            If oResult IsNot Nothing AndAlso oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                bSourceExistsInAzure = True
                            End If
                        End If
                    End If
                End If

                ' Without the precedent in the container, the original path is recorded in the map
                ' and used, and mnPrecedentExists is left for PrecedentExists to settle.
                If bSourceExistsInAzure = False Then
                    ' we are just going to exit this property and use the Calculated Path as normal
                    oInAzure.msCalculatedPath = value
                    moPrecedentsInAzure.Add(oInAzure.msOriginalPath, oInAzure)
                    msFilePathUNC = value
                    Exit Property
                End If

                ' try to download the original 
                oResult = Nothing
                ' If a timestamp lookup fails, the time stays Date.MinValue. The freshness
                ' comparison below is then never true, so no re-download is triggered.
                Dim dtGeneratedTime As DateTime = Date.MinValue
                Dim dtMirrorTime As DateTime = Date.MinValue
                Try
                    dtGeneratedTime = KHAzureFunctions.AzureFunctions.GetDocumentFileTime(sPrecedentNameInAzure, Globals.AzureBlobStorageTemplatesFolder, KHAzureFunctions.AzureFunctions.FileTimeValue.CreationTime, oResult)
                Catch
                End Try
                Try
                    ' try to download the mirror
                    If bTargetExistsInAzure = True Then
                        dtMirrorTime = KHAzureFunctions.AzureFunctions.GetDocumentFileTime(sMirrorNameInAzure, Globals.AzureBlobStorageTemplatesFolder, KHAzureFunctions.AzureFunctions.FileTimeValue.CreationTime, oResult)
                    End If
                Catch
                End Try
                oResult = Nothing

                Dim bDownloadedPrecedent As Boolean = False
                Dim bDownloadedMirror As Boolean = False
                ' Downloads the precedent into the cache folder under its remaining name.
                If IO.File.Exists(IO.Path.Combine(sExpectedLocalPath, sSourceRemaining)) = False Then
                    oResult = Nothing
                    Try
                        oResult = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzure(sPrecedentNameInAzure, Globals.AzureBlobStorageTemplatesFolder, sExpectedLocalPath, sSourceRemaining)
                    Catch ex As Exception
                    End Try

                    If oResult IsNot Nothing AndAlso oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                        bDownloadedPrecedent = True
                        Try
                            ' Stamping the local copy's last-write time with the blob's creation
                            ' time is what the freshness check below compares against. A failed
                            ' stamp is ignored.
                            IO.File.SetLastWriteTime(IO.Path.Combine(sExpectedLocalPath, sSourceRemaining), dtGeneratedTime)
                        Catch
                        End Try
                    End If
                Else
                    bDownloadedPrecedent = True
                End If
                If bDownloadedPrecedent = True Then
                    ' Re-downloads when the blob is more than five seconds newer than the local
                    ' stamp. For example, with a local stamp of T, a blob time of T+4s keeps the
                    ' copy and T+6s deletes it and fetches it again. If the delete fails, the file
                    ' still exists and no second download happens.
                    If dtGeneratedTime > IO.File.GetLastWriteTime(IO.Path.Combine(sExpectedLocalPath, sSourceRemaining)).AddSeconds(5) Then
                        ' if the precedent in azure is newer, i.e. after it was downloaded delete it, and download again
                        Try
                            IO.File.Delete(IO.Path.Combine(sExpectedLocalPath, sSourceRemaining))
                        Catch
                        End Try
                        bDownloadedPrecedent = False
                        If IO.File.Exists(IO.Path.Combine(sExpectedLocalPath, sSourceRemaining)) = False Then
                            oResult = Nothing
                            Try
                                oResult = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzure(sPrecedentNameInAzure, Globals.AzureBlobStorageTemplatesFolder, sExpectedLocalPath, sSourceRemaining)
                            Catch ex As Exception
                            End Try
                            If oResult IsNot Nothing AndAlso oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                bDownloadedPrecedent = True
                                Try
                                    IO.File.SetLastWriteTime(IO.Path.Combine(sExpectedLocalPath, sSourceRemaining), dtGeneratedTime)
                                Catch
                                End Try
                            End If
                        End If
                    End If
                End If

                ' The mirror is fetched and refreshed the same way, but the outcome is not checked
                ' afterwards, so a missing mirror does not stop the cached precedent from being
                ' used.
                If IO.File.Exists(IO.Path.Combine(sExpectedLocalPath, sMirrorRemaining)) = False Then
                    oResult = Nothing
                    Try
                        oResult = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzure(sMirrorNameInAzure, Globals.AzureBlobStorageTemplatesFolder, sExpectedLocalPath, sMirrorRemaining)
                    Catch ex As Exception
                    End Try
                    If oResult IsNot Nothing AndAlso oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                        bDownloadedMirror = True
                        Try
                            IO.File.SetLastWriteTime(IO.Path.Combine(sExpectedLocalPath, sMirrorRemaining), dtMirrorTime)
                        Catch
                        End Try
                    End If
                Else
                    bDownloadedMirror = True
                End If
                If bDownloadedMirror = True Then
                    If dtMirrorTime > IO.File.GetLastWriteTime(IO.Path.Combine(sExpectedLocalPath, sMirrorRemaining)).AddSeconds(5) Then
                        ' if the mirror in azure is newer, i.e. after it was downloaded delete it, and download again
                        Try
                            IO.File.Delete(IO.Path.Combine(sExpectedLocalPath, sMirrorRemaining))
                        Catch
                        End Try
                        bDownloadedMirror = False
                        If IO.File.Exists(IO.Path.Combine(sExpectedLocalPath, sMirrorRemaining)) = False Then
                            oResult = Nothing
                            Try
                                oResult = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzure(sMirrorNameInAzure, Globals.AzureBlobStorageTemplatesFolder, sExpectedLocalPath, sMirrorRemaining)
                            Catch ex As Exception
                            End Try
                            If oResult IsNot Nothing AndAlso oResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                bDownloadedMirror = True
                                Try
                                    IO.File.SetLastWriteTime(IO.Path.Combine(sExpectedLocalPath, sMirrorRemaining), dtMirrorTime)
                                Catch
                                End Try
                            End If
                        End If
                    End If
                End If

                ' Only a successful precedent download redirects the path to the local copy and
                ' marks it as existing. Otherwise the original value is kept.
                If bDownloadedPrecedent = True Then
                    value = System.IO.Path.Combine(sExpectedLocalPath, sSourceRemaining)
                    mnPrecedentExists = 1
                End If
            End If
            ' Common tail for the non-Azure case and the download case. The original path is
            ' mapped to whichever path was chosen, and the map is used for every later assignment
            ' of the same value.
            oInAzure.msCalculatedPath = value
            moPrecedentsInAzure.Add(oInAzure.msOriginalPath, oInAzure)
            msFilePathUNC = value
        End Set
    End Property
    Public Sub OverrideFilePathUNC(ByVal sNewPath As String)
        msFilePathUNC = sNewPath
    End Sub

    Public Property TempLocation As String
    Public Property TempFile As String
    Public Property TempGenLocation As String
    Public Property TempGenFile As String
    Public Property ActionCode As String
    Public Property SequenceNumber As String
    Public Property DocClass As String
    Public Property Store As String
    Public Property StartToken As String
    Public Property EndToken As String
    Public Property Dictation As Boolean
    Public Property OpenDuringDictation As Boolean
    Public Property Overwrite As Boolean
    Public Property TargetUNC As String
    Public Property Fields As Xml.XmlDocument
    Public Property Search As String
    Public Property ConvertToPDF As Boolean
    Public Property DocNaming As String = String.Empty

    ''' <summary>
    ''' Loads the documents a template action offers for choice. Any database exception is
    ''' swallowed, and an empty list is returned when there are no rows.
    ''' </summary>
    Public Shared Function ListDocuments(nActionID As Integer) As List(Of DocumentToGenerate)
        Dim oReturn As New List(Of DocumentToGenerate)
        Dim oDoc As DocumentToGenerate
        Dim oData As DataSet
        Dim oRow As DataRow

        oData = Nothing
        Try
            ' The second argument is passed as an empty string.
            oData = DBCode.FillDataSet("GetTemplateActionDocumentsToChooseFrom", New String() {nActionID.ToString, ""})
        Catch : End Try
        If (oData IsNot Nothing) AndAlso (oData.Tables IsNot Nothing) AndAlso (oData.Tables.Count <> 0) AndAlso (oData.Tables(0).Rows IsNot Nothing) AndAlso (oData.Tables(0).Rows.Count <> 0) Then
            For Each oRow In oData.Tables(0).Rows
                oDoc = New DocumentToGenerate
                oDoc.AlreadyCreated = CStr(oRow("ALREADYCREATED"))
                oDoc.Document = CStr(oRow("DOCUMENT"))
                oDoc.Name = CStr(oRow("NAME"))
                ' Flag columns count as true only when they equal "Y". Any other value gives
                ' False.
                If oRow("OPTIONAL") = "Y" Then
                    oDoc.IsOptional = True
                Else
                    oDoc.IsOptional = False
                End If
                ' Default selection: documents already created and optional documents start
                ' unticked, and only mandatory new documents start ticked. AlreadyCreated and
                ' IsOptional are set first because this decision reads them.
                If oDoc.AlreadyCreated = "Y" Then
                    oDoc.IncludeDocument = False
                Else
                    If oDoc.IsOptional = True Then
                        oDoc.IncludeDocument = False
                    Else
                        oDoc.IncludeDocument = True
                    End If
                End If
                oDoc.FilePath = CStr(oRow("FILEPATH"))
                ' This assignment runs the resolving setter, so each row can cause folder
                ' creation, Azure calls and downloads unless its path is already in the shared
                ' map.
                oDoc.FilePathUNC = CStr(oRow("FILEPATHUNC"))
                oDoc.ActionCode = CStr(oRow("ACTIONCODE"))
                oDoc.SequenceNumber = CStr(oRow("SeqNo"))
                oDoc.DocClass = CStr(oRow("DOCCLASS"))
                oDoc.Store = CStr(oRow("STORE"))
                oDoc.StartToken = CStr(oRow("STARTTOKEN"))
                oDoc.EndToken = CStr(oRow("ENDTOKEN"))
                If oRow("DICTATION") = "Y" Then
                    oDoc.Dictation = True
                Else
                    oDoc.Dictation = False
                End If
                If oRow("OPENDURINGDICTATION") = "Y" Then
                    oDoc.OpenDuringDictation = True
                Else
                    oDoc.OpenDuringDictation = False
                End If
                If oRow("OVERWRITE") = "Y" Then
                    oDoc.Overwrite = True
                Else
                    oDoc.Overwrite = False
                End If
                ' Unlike the "Y" flags, this column goes through CBool, so it must hold a value
                ' CBool accepts, such as a bit or Boolean.
                oDoc.ConvertToPDF = CBool(oRow("ConvertToPDF"))
                oDoc.Search = String.Empty
                oReturn.Add(oDoc)
            Next
        End If
        ' The DataSet is disposed whether or not rows were read, and failures during disposal are
        ' ignored.
        Try
            If (oData IsNot Nothing) Then
                oData.Dispose()
            End If
        Catch
        End Try
        Try
            oData = Nothing
        Catch
        End Try
        Return oReturn
    End Function

    ''' <summary>
    ''' Same row-to-document mapping as the action overload, but selects the documents for a single
    ''' document code through GetTemplateActionDocumentsForTDOC.
    ''' </summary>
    Public Shared Function ListDocuments(sDocumentCodeToGenerate As String) As List(Of DocumentToGenerate)
        Dim oReturn As New List(Of DocumentToGenerate)
        Dim oDoc As DocumentToGenerate
        Dim oData As DataSet
        Dim oRow As DataRow

        oData = Nothing
        Try
            oData = DBCode.FillDataSet("GetTemplateActionDocumentsForTDOC", New String() {sDocumentCodeToGenerate})
        Catch : End Try
        If (oData IsNot Nothing) AndAlso (oData.Tables IsNot Nothing) AndAlso (oData.Tables.Count <> 0) AndAlso (oData.Tables(0).Rows IsNot Nothing) AndAlso (oData.Tables(0).Rows.Count <> 0) Then
            For Each oRow In oData.Tables(0).Rows
                oDoc = New DocumentToGenerate
                oDoc.AlreadyCreated = CStr(oRow("ALREADYCREATED"))
                oDoc.Document = CStr(oRow("DOCUMENT"))
                oDoc.Name = CStr(oRow("NAME"))
                If oRow("OPTIONAL") = "Y" Then
                    oDoc.IsOptional = True
                Else
                    oDoc.IsOptional = False
                End If
                If oDoc.AlreadyCreated = "Y" Then
                    oDoc.IncludeDocument = False
                Else
                    If oDoc.IsOptional = True Then
                        oDoc.IncludeDocument = False
                    Else
                        oDoc.IncludeDocument = True
                    End If
                End If
                oDoc.FilePath = CStr(oRow("FILEPATH"))
                oDoc.FilePathUNC = CStr(oRow("FILEPATHUNC"))
                oDoc.ActionCode = CStr(oRow("ACTIONCODE"))
                oDoc.SequenceNumber = CStr(oRow("SeqNo"))
                oDoc.DocClass = CStr(oRow("DOCCLASS"))
                oDoc.Store = CStr(oRow("STORE"))
                oDoc.StartToken = CStr(oRow("STARTTOKEN"))
                oDoc.EndToken = CStr(oRow("ENDTOKEN"))
                If oRow("DICTATION") = "Y" Then
                    oDoc.Dictation = True
                Else
                    oDoc.Dictation = False
                End If
                If oRow("OPENDURINGDICTATION") = "Y" Then
                    oDoc.OpenDuringDictation = True
                Else
                    oDoc.OpenDuringDictation = False
                End If
                If oRow("OVERWRITE") = "Y" Then
                    oDoc.Overwrite = True
                Else
                    oDoc.Overwrite = False
                End If
                oDoc.ConvertToPDF = CBool(oRow("ConvertToPDF"))
                oDoc.Search = String.Empty
                oReturn.Add(oDoc)
            Next
        End If
        Try
            If (oData IsNot Nothing) Then
                oData.Dispose()
            End If
        Catch
        End Try
        Try
            oData = Nothing
        Catch
        End Try
        Return oReturn
    End Function

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' On the first explicit Dispose, deletes the browsed temp folder and the generated temp
        ' folder if they exist. Every failure is swallowed, so disposal never throws.
        If Not Me.disposedValue Then
            If disposing Then
                Dim bExists As Boolean = False
                ' An unset folder, or one that no longer exists, is skipped without calling
                ' ClearFolder.
                If String.IsNullOrEmpty(Me.TempLocation) = False Then
                    Try
                        bExists = System.IO.Directory.Exists(Me.TempLocation)
                    Catch
                    End Try
                    If bExists = True Then
                        ' Delete the Browsed directory
                        Try
                            TellaNo.ClearFolder(Me.TempLocation, True)
                        Catch
                        End Try
                    End If
                End If
                bExists = False
                If String.IsNullOrEmpty(Me.TempGenLocation) = False Then
                    Try
                        bExists = System.IO.Directory.Exists(Me.TempGenLocation)
                    Catch
                    End Try
                    If bExists = True Then
                        ' Delete the Created directory
                        Try
                            TellaNo.ClearFolder(Me.TempGenLocation, True)
                        Catch
                        End Try
                    End If
                End If
            End If
        End If
        ' Set on every call, including one with disposing False, so the folders are cleared at
        ' most once.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Each new instance, clones included, is added to TellaNo.moGarbage under a fresh Guid, so
    ''' that collection keeps a reference to it.
    ''' </summary>
    Public Sub New()
        'Sample to the New Collection thing
        TellaNo.moGarbage.Add(Guid.NewGuid, Me)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raised only from the IncludeDocument setter, so bound views refresh the include tick box and
    ''' nothing else.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
End Class
