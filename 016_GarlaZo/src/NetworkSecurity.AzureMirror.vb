' Keeps PDF mirrors of tracked documents, restores deleted documents and reads a document's stored
' content type, working from one stored-procedure row per track reference. Each public routine
' follows the same order: fetch the row through a KHData instance, build blob or file paths from
' its FilePath, MatterUniqueID, TrackReference, Type and IsCurrent columns, dispose the data
' objects, and only then touch storage. Globals.UseAzureBlobStorage chooses between the blob
' containers named in Globals and the local file system. The mirror routine raises the class's
' MirrorCreated event through a caller-supplied dispatcher. The small copy, move and text wrappers
' at the end pass fixed default flags to fuller overloads.
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml
Imports GalvoNix
Imports KHAzureFunctions
Imports LanneVan

Partial Public Class NetworkSecurity


    ''' <summary>
    ''' Brings a document's Document.pdf mirror up to date with its source, rebuilding it only when
    ''' the mirror is missing or older than the source. Any exception in the body is swallowed by
    ''' the outer Catch, so callers get no failure signal; the Finally block still releases the
    ''' dataset and data layer.
    ''' </summary>
    Public Shared Sub FileCreateAzureMirror(ByVal nSourceTrackReference As Integer, ByVal oDispatcher As System.Windows.Threading.Dispatcher)

        ' Set when the row's IsCurrent column is False; both storage branches then exit before any
        ' mirroring.
        Dim bConfidential As Boolean = False
        Dim KHD As KHData = Nothing
        Dim oDS As DataSet = Nothing

        Try

            ' A zero track reference ends the routine before any database call.
            If nSourceTrackReference = 0 Then
                Exit Sub
            End If

            Dim sDestAddressFromDB As String = String.Empty
            Dim sPDFFile As String = String.Empty
            Dim sFromFilePath As String = String.Empty
            Dim sType As String = String.Empty

            ' Version 0 is always sent here, so the lookup runs against the document's main entry
            ' and not a particular history version.
            Dim paramList() As OleDbParameter =
    New OleDbParameter() {New OleDbParameter("TrackReference", OleDbType.Integer),
    New OleDbParameter("Version", OleDbType.Integer)}
            paramList(0).Value = nSourceTrackReference
            paramList(1).Value = 0
            Try
                ' Failures to obtain the data layer are swallowed and show up as Nothing, which
                ' ends the routine.
                KHD = GetKHD()
            Catch
            End Try
            If KHD Is Nothing Then
                Exit Sub
            End If
            Try
                ' A failed query leaves oDS as Nothing, which skips row reading; sType then stays
                ' empty and the routine does nothing more.
                oDS = KHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", paramList, False)
            Catch
            End Try
            If oDS IsNot Nothing Then

                ' Only the first row of the first table is read; an empty result leaves every path
                ' and the type empty.
                If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso
                    oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then

                    With oDS.Tables(0).Rows(0)

                        sFromFilePath = .Item("FilePath").ToString.Trim
                        ' Example: MatterUniqueID "M1" and TrackReference 42 give "M1\42"; the
                        ' source extension is added below, giving for instance "M1\42.docx".
                        sDestAddressFromDB = .Item("MatterUniqueID").ToString.Trim & "\" & .Item("TrackReference").ToString.Trim
                        sType = .Item("Type").ToString.Trim.ToLower
                        Dim bIsCurrent As Boolean = True
                        ' A NULL IsCurrent counts as current.
                        If Not IsDBNull(.Item("IsCurrent")) Then
                            bIsCurrent = CBool(.Item("IsCurrent"))
                        End If
                        If bIsCurrent = True Then
                            ' The mirror path is built before the extension is appended, so for
                            ' the example it becomes "M1\42\Document.pdf", a blob under a folder
                            ' named after the document.
                            sPDFFile = sDestAddressFromDB & "\Document.pdf"
                            Dim ext As String = String.Empty
                            ' GetExtension can throw on characters it rejects in a path; the
                            ' second attempt retries on a sanitised copy, and if that also throws
                            ' the blob name gets no extension.
                            Try
                                ext = (IO.Path.GetExtension(sFromFilePath))
                            Catch
                                Try
                                    ext = (IO.Path.GetExtension(Globals.MakeFilePathEvenSafer(sFromFilePath)))
                                Catch
                                End Try
                            End Try
                            sDestAddressFromDB &= ext
                        Else
                            bConfidential = True
                        End If


                    End With

                End If

                Try
                    ' The dataset is released as soon as the row is read; setting it to Nothing
                    ' keeps the Finally block from disposing it a second time.
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing

            End If

            Try
                KHD.Dispose()
            Catch
            End Try
            KHD = Nothing

            ' Folders (type "fol") and rows without a type are never mirrored.
            If sType <> "" AndAlso sType <> "fol" Then
                'It is a file
                'The Document.pdf in the ClientMatter\Document.pdf must exist on Azure. If it does not, then
                'we need to create it from the original document.
                If Globals.UseAzureBlobStorage Then

                    ' An empty destination means no row was found.
                    If String.IsNullOrEmpty(sDestAddressFromDB) Then
                        Exit Sub
                    End If
                    If bConfidential = True Then
                        Exit Sub
                    End If
                    Dim oAzureResult As AzureResult = Nothing
                    ' Reads the mirror's last write time from the brief-mirrors container;
                    ' oAzureResult receives the outcome of the call.
                    Dim dMirrorLWT As Date = AzureFunctions.GetDocumentFileTime(sPDFFile, Globals.AzureBlobStorageBriefMirrors, AzureFunctions.FileTimeValue.LastWriteTime, oAzureResult)
                    If oAzureResult Is Nothing Then
                        ' Assigning Nothing to a Date gives its default minimum value, so a
                        ' missing mirror compares as older than any real source time.
                        dMirrorLWT = Nothing
                    End If
                    If oAzureResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
                        'Most likely a 404 said the file does not exist, so we need to create it.
                        dMirrorLWT = Nothing
                    End If
                    oAzureResult = Nothing
                    ' The source's time is required: if this lookup fails there is nothing valid
                    ' to compare against and the routine exits.
                    Dim dFileLWT As Date = AzureFunctions.GetDocumentFileTime(sDestAddressFromDB, Globals.AzureBlobStorageClientFolder, AzureFunctions.FileTimeValue.LastWriteTime, oAzureResult)
                    If oAzureResult Is Nothing Then
                        'weird
                        Exit Sub
                    End If
                    If oAzureResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
                        Exit Sub
                    End If

                    ' Example: a mirror not found (minimum date) against a source written at 10:15
                    ' gives True and starts a rebuild; a mirror written at 10:20 against the same
                    ' source skips straight to the result check below.
                    If dMirrorLWT < dFileLWT Then
                        'Need to create the file.
                        'First steo, create a temporary folder for all this work
                        Dim sTempFolder As String = Globals.CreateATempFolder(False)
                        Dim sTempFile As String = IO.Path.Combine(sTempFolder, IO.Path.GetFileName(sDestAddressFromDB))
                        Dim sResultFile As String = String.Empty
                        ' Fetches version 0 of the tracked document into the temp folder; if
                        ' nothing arrives, no conversion runs and sResultFile stays empty.
                        FileCopy(nSourceTrackReference, 0, sTempFile)
                        'Now we automatically have the document, so we can start worrying about converting it.
                        If FileExists(sTempFile) Then
                            'Start converting
                            Dim oConversion As ConverterResult = Nothing
                            Dim sExt As String = Path.GetExtension(sTempFile).ToUpper
                            ' The extension is upper-cased first so the Case labels match
                            ' regardless of how the file was named.
                            Select Case sExt
                                ' Presentations go through two converter calls: first to HTML,
                                ' then that HTML output to PDF.
                                Case ".PPTX", ".PPT"
                                    'Extra step!
                                    'Need to convert to html first
                                    oConversion = Pose.ConvertToHTML(sTempFile, sTempFolder, Path.GetFileNameWithoutExtension(sTempFile), True)
                                    ' When a step fails, a placeholder RTF with the error text is
                                    ' converted instead, so a readable mirror still exists.
                                    If oConversion.Response = Pose.ConverterResponse.ok Then
                                        'All good!
                                        oConversion = Pose.ConvertToPDF(oConversion.ConvertedFile, sTempFolder, String.Empty, True, False, Nothing, False, False, True)
                                        If oConversion.Response = Pose.ConverterResponse.ok Then
                                            sResultFile = oConversion.ConvertedFile
                                        Else
                                            'Need to create a bogus file
                                            Dim sBogusData As String = String.Empty
                                            ' The converter's Data text is preferred; when it is
                                            ' empty the name of the Response value is used as the
                                            ' error text.
                                            If String.IsNullOrEmpty(oConversion.Data) Then
                                                sBogusData = oConversion.Response.ToString
                                            Else
                                                sBogusData = oConversion.Data
                                            End If
                                            ' The "%01" marker in the message template is replaced
                                            ' with the error text.
                                            sBogusData = msUnableToConvertDocument.Replace("%01", sBogusData)
                                            File.WriteAllText(Path.Combine(sTempFolder, Path.GetFileNameWithoutExtension(sTempFile) & ".rtf"), sBogusData)
                                            ' The placeholder is written next to the temp file
                                            ' with the same base name and an .rtf extension and
                                            ' converted in its place; if this also fails,
                                            ' sResultFile stays empty and nothing is uploaded.
                                            oConversion = Pose.ConvertToPDF(Path.Combine(sTempFolder, Path.GetFileNameWithoutExtension(sTempFile) & ".rtf"), sTempFolder, String.Empty, True, False, Nothing, False, False, True)
                                            If oConversion.Response = Pose.ConverterResponse.ok Then
                                                sResultFile = oConversion.ConvertedFile
                                            End If
                                        End If
                                    Else

                                        Dim sBogusData As String = String.Empty
                                        If String.IsNullOrEmpty(oConversion.Data) Then
                                            sBogusData = oConversion.Response.ToString
                                        Else
                                            sBogusData = oConversion.Data
                                        End If
                                        sBogusData = msUnableToConvertDocument.Replace("%01", sBogusData)
                                        File.WriteAllText(Path.Combine(sTempFolder, Path.GetFileNameWithoutExtension(sTempFile) & ".rtf"), sBogusData)
                                        oConversion = Pose.ConvertToPDF(Path.Combine(sTempFolder, Path.GetFileNameWithoutExtension(sTempFile) & ".rtf"), sTempFolder, String.Empty, True, False, Nothing, False, False, True)
                                        If oConversion.Response = Pose.ConverterResponse.ok Then
                                            sResultFile = oConversion.ConvertedFile
                                        End If
                                    End If
                                ' Archives are not converted directly; a listing of the entry
                                ' names is built as XML, and that XML is converted to PDF.
                                Case ".ZIP", ".BACPAC"
                                    'We need to make this a PDF by reading the contents in the file first
                                    Dim oArchive As ZipFile = Nothing
                                    Dim xDoc As XmlDocument = Nothing
                                    Try
                                        oArchive = New ZipFile(sTempFile)
                                        xDoc = New XmlDocument

                                        ' The root element is named after the extension without
                                        ' its dot, so "ZIP" or "BACPAC", and each entry becomes a
                                        ' File child holding its name.
                                        Dim xElem As Xml.XmlElement = xDoc.CreateElement(Path.GetExtension(sTempFile).ToUpper.Substring(1))

                                        xDoc.AppendChild(xElem)

                                        Dim xE As XmlElement
                                        For nPtr = 0 To oArchive.Count - 1
                                            xE = xDoc.CreateElement("File")
                                            xE.InnerText = oArchive(nPtr).Name
                                            xElem.AppendChild(xE)
                                        Next
                                        ' The listing replaces the temp file name with the same
                                        ' base name and an .xml extension, so the later conversion
                                        ' and any placeholder use that name.
                                        sTempFile = Path.Combine(Path.GetDirectoryName(sTempFile), Path.GetFileNameWithoutExtension(sTempFile) & ".xml")
                                        xDoc.Save(sTempFile)
                                        oConversion = Pose.ConvertToPDF(sTempFile, sTempFolder, String.Empty, True, False, Nothing, False, False, True)
                                        If oConversion.Response = Pose.ConverterResponse.ok Then
                                            sResultFile = oConversion.ConvertedFile
                                        Else
                                            'Need to create a bogus archive
                                            Dim sBogusData As String = String.Empty
                                            If String.IsNullOrEmpty(oConversion.Data) Then
                                                sBogusData = oConversion.Response.ToString
                                            Else
                                                sBogusData = oConversion.Data
                                            End If
                                            sBogusData = msUnableToConvertDocument.Replace("%01", sBogusData)
                                            File.WriteAllText(Path.Combine(sTempFolder, Path.GetFileNameWithoutExtension(sTempFile) & ".rtf"), sBogusData)
                                            oConversion = Pose.ConvertToPDF(Path.Combine(sTempFolder, Path.GetFileNameWithoutExtension(sTempFile) & ".rtf"), sTempFolder, String.Empty, True, False, Nothing, False, False, True)
                                            If oConversion.Response = Pose.ConverterResponse.ok Then
                                                sResultFile = oConversion.ConvertedFile
                                            End If
                                        End If
                                    Catch ex As Exception
                                        'We need to broadcast this, but we cannot as yet
                                        sTempFile = Path.Combine(Path.GetDirectoryName(sTempFile), Path.GetFileNameWithoutExtension(sTempFile) & ".txt")
                                        ' Reading errors become a text file holding the HResult in
                                        ' hex and the message; that file is then converted, with
                                        ' the same RTF fallback as the other cases.
                                        File.WriteAllText(sTempFile, "Error reading archive: " & ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                                        oConversion = Pose.ConvertToPDF(sTempFile, sTempFolder, String.Empty, True, False, Nothing, False, False, True)
                                        If oConversion.Response = Pose.ConverterResponse.ok Then
                                            sResultFile = oConversion.ConvertedFile
                                        Else
                                            'Need to create a bogus archive
                                            Dim sBogusData As String = String.Empty
                                            If String.IsNullOrEmpty(oConversion.Data) Then
                                                sBogusData = oConversion.Response.ToString
                                            Else
                                                sBogusData = oConversion.Data
                                            End If
                                            sBogusData = msUnableToConvertDocument.Replace("%01", sBogusData)
                                            File.WriteAllText(Path.Combine(sTempFolder, Path.GetFileNameWithoutExtension(sTempFile) & ".rtf"), sBogusData)
                                            oConversion = Pose.ConvertToPDF(Path.Combine(sTempFolder, Path.GetFileNameWithoutExtension(sTempFile) & ".rtf"), sTempFolder, String.Empty, True, False, Nothing, False, False, True)
                                            If oConversion.Response = Pose.ConverterResponse.ok Then
                                                sResultFile = oConversion.ConvertedFile
                                            End If
                                        End If
                                    Finally
                                        ' The archive is released whether the listing succeeded or
                                        ' threw.
                                        If oArchive IsNot Nothing Then
                                            Try
                                                oArchive.Dispose()
                                            Catch
                                            End Try
                                        End If
                                    End Try
                                Case Else
                                    ' Every other extension is handed to the converter as is.
                                    oConversion = Pose.ConvertToPDF(sTempFile, sTempFolder, String.Empty, True, False, Nothing, False, False, True)
                                    If oConversion.Response = Pose.ConverterResponse.ok Then
                                        sResultFile = oConversion.ConvertedFile
                                    Else
                                        'Need to create a bogus file
                                        Dim sBogusData As String = String.Empty
                                        If String.IsNullOrEmpty(oConversion.Data) Then
                                            sBogusData = oConversion.Response.ToString
                                        Else
                                            sBogusData = oConversion.Data
                                        End If
                                        sBogusData = msUnableToConvertDocument.Replace("%01", sBogusData)
                                        File.WriteAllText(Path.Combine(sTempFolder, Path.GetFileNameWithoutExtension(sTempFile) & ".rtf"), sBogusData)
                                        oConversion = Pose.ConvertToPDF(Path.Combine(sTempFolder, Path.GetFileNameWithoutExtension(sTempFile) & ".rtf"), sTempFolder, String.Empty, True, False, Nothing, False, False, True)
                                        If oConversion.Response = Pose.ConverterResponse.ok Then
                                            sResultFile = oConversion.ConvertedFile
                                        End If
                                    End If
                            End Select
                        End If
                        ' Clears the source-time result so the check further down reflects only
                        ' what happens from here.
                        oAzureResult = Nothing
                        If Not String.IsNullOrEmpty(sResultFile) Then
                            'Got a file, so now we need to import it.
                            oAzureResult = Nothing
                            ' The mirror's time is read again after the slow conversion; the
                            ' upload goes ahead only if the mirror is still missing or older than
                            ' the source time taken earlier, so a mirror refreshed in the meantime
                            ' is not overwritten.
                            dMirrorLWT = AzureFunctions.GetDocumentFileTime(sPDFFile, Globals.AzureBlobStorageBriefMirrors, AzureFunctions.FileTimeValue.LastWriteTime, oAzureResult)
                            If oAzureResult Is Nothing Then
                                dMirrorLWT = Nothing
                            End If
                            If oAzureResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
                                'Most likely a 404 said the file does not exist, so we need to create it.
                                dMirrorLWT = Nothing
                            End If
                            If dMirrorLWT < dFileLWT Then
                                'Way to go!
                                oAzureResult = AzureFunctions.UploadDocumentToAzure(sResultFile, sPDFFile, Globals.AzureBlobStorageBriefMirrors)
                            End If
                        End If
                        'Some cleanup
                        If File.Exists(sResultFile) = True Then
                            ' The converted PDF is deleted here whether or not it was uploaded.
                            File.Delete(sResultFile)
                        End If
                    End If

                    ' oAzureResult holds the last call's outcome: the upload when one ran,
                    ' otherwise the successful source or mirror time lookup, so the event also
                    ' fires when the mirror was already current.
                    If oAzureResult IsNot Nothing AndAlso oAzureResult.ErrorCode = AzureResult.AzureResultCode.Success Then

                        'This had to have worked!
                        If oDispatcher IsNot Nothing Then
                            ' Invoke runs the handler synchronously on the dispatcher's thread,
                            ' and this call waits for it; without a dispatcher no event is raised.
                            oDispatcher.Invoke(New Action(Sub()
                                                              RaiseEvent MirrorCreated()
                                                          End Sub))
                        End If

                        Exit Sub
                    End If
                Else
                    'We are not using Azure
                    If String.IsNullOrEmpty(sDestAddressFromDB) Then
                        Exit Sub
                    End If
                    ' Local mirrors live in a sibling folder named by adding "_mirrorpath" to the
                    ' source path; Document2.pdf is checked first as a pending newer copy.
                    sPDFFile = sFromFilePath & "_mirrorpath\Document2.pdf"
                    If String.IsNullOrEmpty(sDestAddressFromDB) Then
                        Exit Sub
                    End If
                    If bConfidential = True Then
                        Exit Sub
                    End If
                    ' With no Document2.pdf the normal Document.pdf is used.
                    If FileExists(sPDFFile) = False Then
                        sPDFFile = sFromFilePath & "_mirrorpath\Document.pdf"
                    Else
                        ' A pending Document2.pdf is promoted only while Document.pdf is not open
                        ' elsewhere; otherwise the timestamp check below uses Document2.pdf
                        ' itself.
                        If FileIsInUse(sFromFilePath & "_mirrorpath\Document.pdf") = False Then
                            Try
                                ' Copies with overwrite, removes the pending copy, and only then
                                ' switches to the standard name; if any step throws, sPDFFile
                                ' keeps pointing at Document2.pdf.
                                FileCopy(sPDFFile, sFromFilePath & "_mirrorpath\Document.pdf", True)

                                DeleteFileHard(sPDFFile)

                                sPDFFile = sFromFilePath & "_mirrorpath\Document.pdf"
                            Catch ex As Exception
                            End Try
                        End If

                    End If

                    ' The source time is read through the overload taking the track reference,
                    ' version 0 and the path, while the mirror is read by path only.
                    Dim dMirrorLastWriteTime As DateTime = FileGetLastWriteTime(sPDFFile)
                    Dim dFileLastWriteTime As DateTime = FileGetLastWriteTime(nSourceTrackReference, 0, sFromFilePath)

                    ' A mirror as new as, or newer than, the source is left alone and no event is
                    ' raised.
                    If dMirrorLastWriteTime >= dFileLastWriteTime Then
                        'It has already been created, so we exit here
                        Exit Sub
                    End If

                    'Calculating paths
                    Dim sFilePathToDestDirectory As String = Path.GetDirectoryName(sPDFFile)

                    ' Converts the source straight into the mirror folder with base name
                    ' "Document"; unlike the blob branch, a failed conversion leaves no
                    ' placeholder and raises no event.
                    Dim oConvert As ConverterResult =
                Pose.ConvertToPDF(sFromFilePath, sFilePathToDestDirectory, "Document", True, False, Nothing, False, False, True)

                    If oConvert.Response = Pose.ConverterResponse.ok Then

                        'Raise an event to say that a mirror has been created
                        If oDispatcher IsNot Nothing Then
                            oDispatcher.Invoke(New Action(Sub()
                                                              RaiseEvent MirrorCreated()
                                                          End Sub))
                        End If

                    End If
                End If

            End If

        Catch
        Finally

            ' Covers exits and exceptions that happen before the early disposals above.
            If oDS IsNot Nothing Then
                Try
                    oDS.Dispose()
                Catch
                End Try
            End If
            oDS = Nothing

            If KHD IsNot Nothing Then
                Try
                    KHD.Dispose()
                Catch ex As Exception
                End Try
            End If
            KHD = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Same mirroring without a dispatcher, so MirrorCreated is never raised.
    ''' </summary>
    Public Shared Sub FileCreateAzureMirror(ByVal nSourceTrackReference As Integer)
        FileCreateAzureMirror(nSourceTrackReference, Nothing)
    End Sub

    ''' <summary>
    ''' Asks blob storage to undelete a document and returns True only when that call reports
    ''' success; the local file branch always yields False for files.
    ''' </summary>
    Public Shared Function FileUndelete(ByVal nSourceTrackReference As Integer) As Boolean

        Dim bReturnValue As Boolean = False

        Dim bConfidential As Boolean = False


        ' A zero reference returns False without any database call.
        If nSourceTrackReference = 0 Then
            Return False
        End If

        Dim sDestAddressFromDB As String = String.Empty
        Dim sFromFilePath As String = String.Empty
        Dim sType As String = String.Empty

        Dim paramList() As OleDbParameter =
    New OleDbParameter() {New OleDbParameter("TrackReference", OleDbType.Integer),
    New OleDbParameter("Version", OleDbType.Integer)}
        paramList(0).Value = nSourceTrackReference
        paramList(1).Value = 0


        Dim KHD As KHData = Nothing
        Try
            KHD = GetKHD()
        Catch
        End Try
        If KHD Is Nothing Then
            ' Returning Nothing from a Boolean function yields False.
            Return Nothing
        End If

        Dim oDS As DataSet = Nothing
        Try
            oDS = KHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", paramList, False)
        Catch
        End Try

        If oDS IsNot Nothing Then

            If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso
                oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then

                With oDS.Tables(0).Rows(0)

                    sFromFilePath = .Item("FilePath").ToString.Trim
                    sDestAddressFromDB = .Item("MatterUniqueID").ToString.Trim & "\" & .Item("TrackReference").ToString.Trim
                    sType = .Item("Type").ToString.Trim.ToLower
                    Dim bIsCurrent As Boolean = True
                    If Not IsDBNull(.Item("IsCurrent")) Then
                        bIsCurrent = CBool(.Item("IsCurrent"))
                    End If
                    If bIsCurrent = True Then
                        Dim ext As String = String.Empty
                        Try
                            ext = (IO.Path.GetExtension(sFromFilePath))
                        Catch
                            Try
                                ext = (IO.Path.GetExtension(Globals.MakeFilePathEvenSafer(sFromFilePath)))
                            Catch
                            End Try
                        End Try
                        sDestAddressFromDB &= ext
                    Else
                        bConfidential = True
                    End If


                End With

            End If

            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing

        End If

        Try
            KHD.Dispose()
        Catch
        End Try
        KHD = Nothing


        ' File rows are undeleted in blob storage only; without blob storage the result is False.
        If sType <> "" AndAlso Not sType = "fol" Then

            If Globals.UseAzureBlobStorage = True Then

                ' Rows with IsCurrent False are not undeleted.
                If String.IsNullOrEmpty(sDestAddressFromDB) OrElse bConfidential Then
                    Return Nothing
                End If

                Dim oAzureResult As AzureResult = Nothing


                ' The undelete targets the current blob name, for example "M1\42.docx", in the
                ' client folder container.
                oAzureResult = AzureFunctions.UndeleteDocumentFromAzure(sDestAddressFromDB, Globals.AzureBlobStorageClientFolder)
                If oAzureResult Is Nothing Then
                    bReturnValue = False
                Else
                    If oAzureResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
                        bReturnValue = False
                    Else
                        bReturnValue = True
                    End If

                End If


            Else

                bReturnValue = False

            End If

            Return bReturnValue

        Else

            ' Folders, and rows with no type (including when no row was found), reach this branch
            ' and come back True.
            If Not String.IsNullOrEmpty(sType) AndAlso Not sType = "fol" AndAlso Not FileExists(sFromFilePath) Then
                bReturnValue = False
            Else
                bReturnValue = True
            End If

            Return bReturnValue

        End If

    End Function


    ''' <summary>
    ''' Returns the stored content type of a document or one of its versions from blob storage. It
    ''' returns Nothing for a zero reference, a missing data layer or an empty destination, and
    ''' String.Empty for folders, when blob storage is not used, or when the lookup fails.
    ''' </summary>
    Public Shared Function FileGetContentType(ByVal nSourceTrackReference As Integer, ByVal nSourceVersion As Integer) As String

        If nSourceTrackReference = 0 Then
            Return Nothing
        End If

        Dim sDestAddressFromDB As String = String.Empty
        Dim sFromFilePath As String = String.Empty
        Dim sType As String = String.Empty

        Dim paramList() As OleDbParameter =
    New OleDbParameter() {New OleDbParameter("TrackReference", OleDbType.Integer),
    New OleDbParameter("Version", OleDbType.Integer)}
        paramList(0).Value = nSourceTrackReference
        ' Unlike the routines above, the caller's version is passed, and the row's IsCurrent flag
        ' decides which container is read.
        paramList(1).Value = nSourceVersion

        Dim KHD As KHData = Nothing
        Try
            KHD = GetKHD()
        Catch
        End Try
        If KHD Is Nothing Then
            Return Nothing
        End If
        Dim oDS As DataSet = Nothing
        Try
            oDS = KHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", paramList, False)
        Catch
        End Try
        Dim bUsingHistorical As Boolean = False
        If oDS IsNot Nothing Then

            If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso
                oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then

                With oDS.Tables(0).Rows(0)

                    sFromFilePath = .Item("FilePath").ToString.Trim
                    sDestAddressFromDB = .Item("MatterUniqueID").ToString.Trim & "\" & .Item("TrackReference").ToString.Trim
                    sType = .Item("Type").ToString.Trim.ToLower
                    Dim bIsCurrent As Boolean = True
                    If Not IsDBNull(.Item("IsCurrent")) Then
                        bIsCurrent = CBool(.Item("IsCurrent"))
                    End If
                    If bIsCurrent = True Then
                        ' Unlike the mirror routine, the extension call here is not guarded.
                        sDestAddressFromDB &= (IO.Path.GetExtension(sFromFilePath))
                    Else
                        ' Historical versions get "_V" plus RetrievedVersion before the extension:
                        ' with RetrievedVersion 3 the example becomes "M1\42_V3.docx", read from
                        ' the versions container.
                        sDestAddressFromDB &= "_V" & .Item("RetrievedVersion").ToString.Trim & (IO.Path.GetExtension(sFromFilePath))
                        bUsingHistorical = True
                    End If


                End With

            End If

            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing

        End If

        Try
            KHD.Dispose()
        Catch
        End Try
        KHD = Nothing


        If sType <> "" AndAlso Not sType = "fol" Then
            'It is a file
            If Globals.UseAzureBlobStorage = True Then

                If String.IsNullOrEmpty(sDestAddressFromDB) Then
                    Return Nothing
                End If

                Dim oAzureResult As AzureResult = Nothing

                Dim sContentType As String = Nothing
                If bUsingHistorical Then
                    ' sContentType is filled in by the call through its ByRef argument.
                    oAzureResult = AzureFunctions.GetAzureDocumentContentType(sDestAddressFromDB, Globals.AzureBlobStorageClientVersionsFolder, sContentType)
                Else
                    oAzureResult = AzureFunctions.GetAzureDocumentContentType(sDestAddressFromDB, Globals.AzureBlobStorageClientFolder, sContentType)
                End If


                If oAzureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                    Return sContentType
                End If

            End If
        End If

        ' Reached for folders, for local storage, and when the lookup does not report success.
        Return String.Empty

    End Function

    ''' <summary>
    ''' Passes fixed flag values to the seven-argument FileCopy overload, which is what this wrapper
    ''' adds over a plain copy.
    ''' </summary>
    Public Shared Sub FileCopyWithError(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean)

        FileCopy(sSource, False, sTarget, False, bOverwrite, True, True)

    End Sub

    ''' <summary>
    ''' Passes fixed flag values to the six-argument LargeFileCopy overload.
    ''' </summary>
    Public Shared Sub LargeFileCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean)

        LargeFileCopy(sSource, False, sTarget, False, bOverwrite, True)

    End Sub

    ''' <summary>
    ''' Copies without overwriting an existing target.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal sTarget As String)

        FileCopy(sSource, sTarget, False)

    End Sub
    ''' <summary>
    ''' Large-file copy without overwriting an existing target.
    ''' </summary>
    Public Shared Sub LargeFileCopy(ByVal sSource As String, ByVal sTarget As String)

        LargeFileCopy(sSource, sTarget, False)

    End Sub

    ''' <summary>
    ''' Implemented as an overwriting copy followed by deleting the source; if the copy throws, the
    ''' delete is not reached and the source is kept.
    ''' </summary>
    Public Shared Sub FileMove(ByVal sSource As String, ByVal sTarget As String)

        FileCopy(sSource, sTarget, True)

        'Delete the original file
        DeleteFileHard(sSource)

    End Sub

    ''' <summary>
    ''' Same copy-then-delete move, using the large-file copy path.
    ''' </summary>
    Public Shared Sub LargeFileMove(ByVal sSource As String, ByVal sTarget As String)

        LargeFileCopy(sSource, sTarget, True)

        'Delete the original file
        DeleteFileHard(sSource)

    End Sub

    ''' <summary>
    ''' Passes True as the second argument of the two-argument FileText overload.
    ''' </summary>
    Public Shared Function FileText(ByVal sSource As String) As String

        Return FileText(sSource, True)

    End Function

End Class
