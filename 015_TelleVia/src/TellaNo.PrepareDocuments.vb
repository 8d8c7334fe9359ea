' Prepares a list of precedent documents for generation by giving each included item a local
' working copy, and dispatches field reading and writing by file type. PrepareDocuments counts the
' included items, then for each one refreshes the precedent and maps its path into a Precedents
' tree under the application folder. It converts the file to .docx or .xlsx where needed, keeps
' the ".mirror" copies in step, and sets TempFile and TempLocation. Items that share a Document
' key reuse the temp file of the first item prepared for that key. Progress events bracket the
' loop, and every log line is written only when the caller passes a log string. GetFieldNames
' reads fields from TempFile and InsertFieldNames writes to TempGenFile, each choosing a reader or
' writer from the extension.
Imports CDS
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows
Imports GalvoNix
Imports HtmlAgilityPack
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Spreadsheet
Imports KHDocumentClassControls
Imports SolveTra
Imports System.Windows.Threading
Imports System.Windows.Forms
Imports KHCommonControls.KHFilePreviewWindow
Imports System.Xml
Imports ZenroTro
Imports System.Linq
Imports GarlaZo
Imports KHAzureFunctions
Imports GalvoNix.SharedFunctions

Partial Public Class TellaNo

#Region "Properties"
#End Region

#Region "Events"
    'Show the Prepare Progress bar

    'Update the progress bar

    'Close the progress bar

#End Region

#Region "Public Functions"

    'update precedents so that the files are up to date
    Friend Shared Function PrepareDocuments(oOwner As Window, oCompleteList As List(Of DocumentToGenerate), ByRef sLogProgress As String) As List(Of DocumentToGenerate)
        ' Every log line below is guarded by an Is Nothing test, so passing Nothing turns tracing
        ' off and any other string receives the appended step-by-step trace through ByRef.
        BusyOrNot.SetBusy()
        Dim sTempAppFolder As String = String.Empty
        ' Maps each Document key to the first item that was successfully prepared for it, so that
        ' later items with the same key can reuse its temp file instead of being converted again.
        Dim oTemporaryGroup = New Dictionary(Of String, DocumentToGenerate)
        If Not sLogProgress Is Nothing Then
            sLogProgress &= vbCrLf & "Precedents passed in: " & oCompleteList.Count.ToString
        End If
        ' This refers to the caller's own list, not a copy, and the items in it are changed in
        ' place as the loop redirects FilePathUNC and sets TempFile and TempLocation.
        Dim olPrecedents As List(Of DocumentToGenerate) = oCompleteList
        Dim oFinal = New List(Of DocumentToGenerate)
        RaiseEvent ShowPrepareProgress()

        ' The first pass only counts included items so that progress can report a position out of
        ' a total; for example, 5 items with 3 included report 1 of 3, 2 of 3 and 3 of 3, and
        ' excluded items never appear in the result.
        Dim nTotalDocs As Integer = 0
        Dim nCurrentDoc As Integer = 0
        For Each oItem As DocumentToGenerate In olPrecedents
            If Not sLogProgress Is Nothing Then
                sLogProgress &= vbCrLf & "Precedent: " & oItem.FilePath & " - Included: " & oItem.IncludeDocument.ToString
            End If
            If oItem.IncludeDocument Then
                nTotalDocs += 1
            End If
        Next
        If Not sLogProgress Is Nothing Then
            sLogProgress &= vbCrLf & "nTotalDocs: " & nTotalDocs.ToString
        End If
        For Each oItem As DocumentToGenerate In olPrecedents
            If oItem.IncludeDocument Then
                If Not sLogProgress Is Nothing Then
                    sLogProgress &= vbCrLf & "Include: " & oItem.FilePathUNC.ToString
                End If
                nCurrentDoc += 1
                RaiseEvent ChangePrepareProgress(nCurrentDoc, nTotalDocs)
                ' UpdatePrecedent runs for every included item, even when its Document key was
                ' already prepared earlier in the loop.
                TellaNo.UpdatePrecedent(oItem, sLogProgress)
                ' The temp folder is created once, on the first included item, and shared by all
                ' later items; if no item is included, no folder is created.
                If String.IsNullOrEmpty(sTempAppFolder) Then
                    sTempAppFolder = TellaNo.CreateATempFolder(False)
                End If
                If Not sLogProgress Is Nothing Then
                    sLogProgress &= vbCrLf & "Check document Key: " & oItem.Document.ToString
                End If
                ' Only the first item seen for a Document key goes through path mapping,
                ' conversion and copying; later items with that key take the Else branch near the
                ' end.
                If Not oTemporaryGroup.ContainsKey(oItem.Document) Then
                    If Not sLogProgress Is Nothing Then
                        sLogProgress &= vbCrLf & "Document Key does not exist yet"
                    End If
                    Dim sPreviewDocPath As String = oItem.FilePathUNC
                    ' Starts as the source file's own directory and is replaced further down by
                    ' the matching folder under the application folder when the source lies
                    ' outside it.
                    Dim sConvertedPrecDocPath As String = System.IO.Path.GetDirectoryName(oItem.FilePathUNC)
                    'Ensure azure targets are updated also
                    Dim sTreeGroup As String = String.Empty
                    Dim sAzurePath As String = String.Empty
                    Dim sAzureTarget As String = String.Empty
                    ' For blob storage, the relative path is the UNC path with a known root and
                    ' the separator after it removed (hence the +1): "<root>\Wills\A.docx" gives
                    ' "Wills\A.docx" and the target "Wills\A.docx.mirror". Any exception here is
                    ' swallowed, so the loop goes on with the target empty or unchanged.
                    Try
                        If Globals.UseAzureBlobStorage Then
                            If oItem.FilePathUNC.IndexOf(EvlavelDocGenFolderPath, 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                sAzurePath = oItem.FilePathUNC.Substring(EvlavelDocGenFolderPath.Length + 1)
                                sAzureTarget = sAzurePath & ".mirror"
                            ElseIf oItem.FilePathUNC.IndexOf(NetworkSecurity.PrecedentsFolder, 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                sAzurePath = oItem.FilePathUNC.Substring(NetworkSecurity.PrecedentsFolder.Length + 1)
                                sAzureTarget = sAzurePath & ".mirror"
                                ' A file found under PrecedentsFolder is redirected to the same
                                ' relative path under EvlavelDocGenFolderPath, so every later step
                                ' reads from there.
                                oItem.OverrideFilePathUNC(Path.Combine(EvlavelDocGenFolderPath, sAzurePath))
                            ElseIf oItem.FilePath.IndexOf(NetworkSecurity.PrecedentsFolder, 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                                ' This branch tests FilePath rather than FilePathUNC, so it
                                ' applies when only the non-UNC path starts with PrecedentsFolder.
                                sAzurePath = oItem.FilePath.Substring(NetworkSecurity.PrecedentsFolder.Length + 1)
                                sAzureTarget = sAzurePath & ".mirror"
                                oItem.OverrideFilePathUNC(Path.Combine(EvlavelDocGenFolderPath, sAzurePath))
                            ElseIf oItem.FilePathUNC.IndexOf("\KHTemplateEmails\", 0, StringComparison.InvariantCultureIgnoreCase) <= -1 Then
                                'Ignore email templates folder
                                sAzurePath = oItem.FilePathUNC.Substring(EvlavelDocGenFolderPath.Length + 1)
                                sAzureTarget = sAzurePath & ".mirror"

                            End If
                        End If
                    Catch ex As Exception

                    End Try

                    If Not sLogProgress Is Nothing Then
                        sLogProgress &= vbCrLf & "Document UNC File Path: " & oItem.FilePathUNC
                    End If
                    ' A source outside the application folder gets a mirrored folder under
                    ' "<app>\Precedents" that keeps its subfolder tree. A source already inside
                    ' the application folder keeps its own directory as the place for converted
                    ' copies.
                    If oItem.FilePathUNC.ToLower.IndexOf(EvlavelApplicationFolderPath.ToLower) <> 0 Then
                        If Not sLogProgress Is Nothing Then
                            sLogProgress &= vbCrLf & "Path " & oItem.FilePathUNC & " does not start with app folder path " & EvlavelApplicationFolderPath
                            sLogProgress &= vbCrLf & "Converted Prec Doc Path: " & sConvertedPrecDocPath
                            sLogProgress &= vbCrLf & "Precedents Folder: " & NetworkSecurity.PrecedentsFolder
                        End If
                        If sConvertedPrecDocPath.ToLower.IndexOf(NetworkSecurity.PrecedentsFolder.ToLower) = 0 Then
                            ' Walks up from the file's directory to the root, adding each folder
                            ' name to the front. With root "<P>" and directory "<P>\Wills\Old",
                            ' the first pass gives "Old", the second gives "Wills\Old", and the
                            ' loop stops at the root's length.
                            While sConvertedPrecDocPath.Length > NetworkSecurity.PrecedentsFolder.Length

                                If Not String.IsNullOrEmpty(sTreeGroup) Then
                                    sTreeGroup = "\" & sTreeGroup
                                End If
                                sTreeGroup = System.IO.Path.GetFileName(sConvertedPrecDocPath) & sTreeGroup

                                sConvertedPrecDocPath = System.IO.Path.GetDirectoryName(sConvertedPrecDocPath)
                            End While
                        Else
                            ' The same walk runs against the doc-gen root. If the directory lies
                            ' under neither root, sTreeGroup stays empty and the file lands
                            ' directly in "<app>\Precedents".
                            If sConvertedPrecDocPath.ToLower.IndexOf(EvlavelDocGenFolderPath.ToLower) = 0 Then
                                While sConvertedPrecDocPath.Length > msEvlavelDocGenFolderPath.Length

                                    If Not String.IsNullOrEmpty(sTreeGroup) Then
                                        sTreeGroup = "\" & sTreeGroup
                                    End If
                                    sTreeGroup = System.IO.Path.GetFileName(sConvertedPrecDocPath) & sTreeGroup

                                    sConvertedPrecDocPath = System.IO.Path.GetDirectoryName(sConvertedPrecDocPath)
                                End While
                            End If
                            'Don't try and use an app folder
                        End If
                        ' Rebuilds the saved tree under the application folder one level at a
                        ' time, creating each missing folder. "Wills\Old" yields
                        ' "<app>\Precedents\Wills" and then "<app>\Precedents\Wills\Old".
                        sConvertedPrecDocPath = System.IO.Path.Combine(EvlavelApplicationFolderPath, "Precedents")
                        If Not NetworkSecurity.DirectoryExists(sConvertedPrecDocPath) Then
                            NetworkSecurity.DirectoryCreate(sConvertedPrecDocPath)
                        End If
                        Do Until String.IsNullOrEmpty(sTreeGroup)
                            If sTreeGroup.IndexOf("\") > -1 Then
                                sConvertedPrecDocPath = System.IO.Path.Combine(sConvertedPrecDocPath, sTreeGroup.Substring(0, sTreeGroup.IndexOf("\")))
                                sTreeGroup = sTreeGroup.Substring(sTreeGroup.IndexOf("\") + 1)
                            Else
                                sConvertedPrecDocPath = System.IO.Path.Combine(sConvertedPrecDocPath, sTreeGroup)
                                sTreeGroup = String.Empty
                            End If

                            If NetworkSecurity.DirectoryExists(sConvertedPrecDocPath) = False Then
                                NetworkSecurity.DirectoryCreate(sConvertedPrecDocPath)
                            End If
                        Loop
                    Else
                        If Not sLogProgress Is Nothing Then
                            sLogProgress &= vbCrLf & "Path " & oItem.FilePathUNC & " starts with app folder path " & EvlavelApplicationFolderPath
                        End If
                    End If

                    Dim sPrecedentName As String = Path.GetFileNameWithoutExtension(oItem.FilePathUNC)
                    Dim sPrecedentExt As String = Path.GetExtension(oItem.FilePathUNC)

                    'extension parsing
                    Dim sExtension = sPrecedentExt
                    ' Sets the target format. Word-processing and text formats become .docx,
                    ' spreadsheet formats become .xlsx, and macro-enabled files keep their own
                    ' extension. Any other extension, such as ".pdf", is left as it is, so
                    ' sExtension then equals the source extension.
                    Select Case sPrecedentExt.ToLower
                        Case ".htm",
                             ".html", ".docx", ".doc",
                         ".rtf",
                         ".txt",
                             ".wps",
                             ".odt"
                            sExtension = ".docx"
                        Case ".xls",
                             ".xlsx",
                             ".csv",
                             ".ods"
                            sExtension = ".xlsx"
                        Case ".xlsm"
                            sExtension = ".xlsm"
                        Case ".docm"
                            sExtension = ".docm"
                    End Select
                    ' This is where the ready-to-use precedent lives; "Lease.rtf" maps to
                    ' "<target>\Lease.docx".
                    Dim sProcessedPrecedentPath As String = Path.Combine(sConvertedPrecDocPath, sPrecedentName & sExtension)
                    If Not sLogProgress Is Nothing Then
                        sLogProgress &= vbCrLf & "Converted Prec Doc: " & sProcessedPrecedentPath
                    End If

                    'checks
                    Dim sMirrorPrecedentPath As String = String.Empty
                    ' The mirror is a sibling file named with ".mirror" appended. It counts as
                    ' current when it is at most one second older than the source: against a
                    ' source written at 10:00:05, a mirror stamped 10:00:04 passes and one stamped
                    ' 10:00:03 fails. Any file-access error leaves it marked not current.
                    Dim bMirrorUpToDate As Boolean = False
                    'Firstly set the mirror path to be the current path
                    sMirrorPrecedentPath = oItem.FilePathUNC & ".mirror"
                    'Secondly check to see if the path exists and is current
                    Try
                        If NetworkSecurity.FileExists(sMirrorPrecedentPath) Then
                            If NetworkSecurity.FileGetLastWriteTime(sMirrorPrecedentPath) >= NetworkSecurity.FileGetLastWriteTime(oItem.FilePathUNC).AddSeconds(-1) Then
                                bMirrorUpToDate = True
                                'Only if it exists and is current then use the mirror path
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    If Not sLogProgress Is Nothing Then
                        sLogProgress &= vbCrLf & "Mirror Up To Date: " & bMirrorUpToDate.ToString
                    End If
                    ' A stale or missing mirror means the source itself is used. A current mirror
                    ' is taken to be in the target format already, so sPrecedentExt is set to
                    ' sExtension, which sends the item down the copy-only branch below.
                    If bMirrorUpToDate = False Then
                        'the mirror does not exist or is not up to date so set the sMirrorPrecedentPath to now be the source file
                        If Not sLogProgress Is Nothing Then
                            sLogProgress &= vbCrLf & "set mirror to filepathunc"
                        End If
                        sMirrorPrecedentPath = oItem.FilePathUNC
                    Else
                        If Not sLogProgress Is Nothing Then
                            sLogProgress &= vbCrLf & "set original extension"
                        End If
                        'The mirror is up to date so set the extension to be the same as the mirror
                        sPrecedentExt = sExtension
                    End If
                    If Not sLogProgress Is Nothing Then
                        sLogProgress &= vbCrLf & "after mirror up to date check"
                    End If
                    ' When no format change is needed, the file is copied to the processed path
                    ' only if that copy is missing or older. The copy is stamped with the source's
                    ' write time so the next run compares them as equal and skips the copy.
                    If sPrecedentExt.ToLower = sExtension.ToLower Then
                        If Not sLogProgress Is Nothing Then
                            sLogProgress &= vbCrLf & "after mirror up to date - branch 1"
                        End If
                        If NetworkSecurity.FileExists(sProcessedPrecedentPath) = False Then
                            NetworkSecurity.FileCopy(sMirrorPrecedentPath, sProcessedPrecedentPath)
                            ' Copying the timestamp rather than keeping the copy time is what lets
                            ' the older-than test below detect real source changes.
                            NetworkSecurity.FileSetLastWriteTime(sProcessedPrecedentPath, NetworkSecurity.FileGetLastWriteTime(sMirrorPrecedentPath))
                        Else
                            If NetworkSecurity.FileGetLastWriteTime(sProcessedPrecedentPath) < NetworkSecurity.FileGetLastWriteTime(sMirrorPrecedentPath) Then
                                NetworkSecurity.FileCopy(sMirrorPrecedentPath, sProcessedPrecedentPath, True)
                                NetworkSecurity.FileSetLastWriteTime(sProcessedPrecedentPath, NetworkSecurity.FileGetLastWriteTime(sMirrorPrecedentPath))
                            End If
                        End If
                        'change oItem to point at converted precedent
                        oItem.OverrideFilePathUNC(sProcessedPrecedentPath)
                        If Not sLogProgress Is Nothing Then
                            sLogProgress &= vbCrLf & "Converted Prec Doc After Mirror Check: " & sProcessedPrecedentPath
                        End If
                    Else
                        If Not sLogProgress Is Nothing Then
                            ' When the format changes, a copy of the raw source is kept in the
                            ' target folder under its original extension. Any old processed file
                            ' is deleted, and DocManager converts the copy with an empty second
                            ' argument.
                            sLogProgress &= vbCrLf & "after mirror up to date - branch 2"
                        End If
                        Dim sAppFolderSourcePrecedentPath As String = System.IO.Path.Combine(sConvertedPrecDocPath, sPrecedentName & sPrecedentExt)
                        If NetworkSecurity.FileExists(sAppFolderSourcePrecedentPath) = False Then
                            NetworkSecurity.FileCopy(sMirrorPrecedentPath, sAppFolderSourcePrecedentPath)
                            NetworkSecurity.FileSetLastWriteTime(sAppFolderSourcePrecedentPath, NetworkSecurity.FileGetLastWriteTime(sMirrorPrecedentPath))
                            If NetworkSecurity.FileExists(sProcessedPrecedentPath) Then
                                ' Deleting the old processed file before conversion means a failed
                                ' conversion cannot leave an out-of-date converted copy behind.
                                NetworkSecurity.DeleteFileHard(sProcessedPrecedentPath)
                            End If
                            If Not sLogProgress Is Nothing Then
                                sLogProgress &= vbCrLf & "converting document"
                            End If
                            Try
                                ' Conversion errors here are only logged; oItem is still pointed
                                ' at the processed path afterwards, whether or not that file was
                                ' produced.
                                Dim odocmgrresult = DocManager.ConvertDocument(sAppFolderSourcePrecedentPath, String.Empty)
                                If Not sLogProgress Is Nothing Then
                                    sLogProgress &= vbCrLf & odocmgrresult.DocManagerExceptionCode.ToString
                                End If
                            Catch ex As Exception
                                If Not sLogProgress Is Nothing Then
                                    sLogProgress &= vbCrLf & ex.Message.ToString
                                End If
                            End Try
                            If Not sLogProgress Is Nothing Then
                                sLogProgress &= vbCrLf & "converted document"
                            End If
                        Else
                            ' Conversion runs again only when the kept raw copy is older than the
                            ' source; otherwise the existing processed file is reused. Errors in
                            ' this path are swallowed without logging.
                            If NetworkSecurity.FileGetLastWriteTime(sAppFolderSourcePrecedentPath) < NetworkSecurity.FileGetLastWriteTime(sMirrorPrecedentPath) Then
                                NetworkSecurity.FileCopy(sMirrorPrecedentPath, sAppFolderSourcePrecedentPath, True)
                                NetworkSecurity.FileSetLastWriteTime(sAppFolderSourcePrecedentPath, NetworkSecurity.FileGetLastWriteTime(sMirrorPrecedentPath))
                                If NetworkSecurity.FileExists(sProcessedPrecedentPath) Then
                                    NetworkSecurity.DeleteFileHard(sProcessedPrecedentPath)
                                End If
                                Try
                                    Dim odocmgrresult = DocManager.ConvertDocument(sAppFolderSourcePrecedentPath, String.Empty)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        ' From here on FilePathUNC names the processed file in the target folder,
                        ' not the original source.
                        oItem.OverrideFilePathUNC(sProcessedPrecedentPath)
                    End If
                    'Add check mirror location
                    If Not sLogProgress Is Nothing Then
                        sLogProgress &= vbCrLf & "Check mirror location"
                    End If
                    ' The temp working copy is produced in one of three ways. Email templates,
                    ' whose path contains "\KHTemplateEmails\", are copied straight from FilePath.
                    ' A current mirror is copied across. Anything else is converted into the temp
                    ' folder.
                    If sMirrorPrecedentPath.IndexOf("\KHTemplateEmails\", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                        If Not sLogProgress Is Nothing Then
                            sLogProgress &= vbCrLf & "Check mirror location Branch 1"
                        End If
                        bMirrorUpToDate = True
                        oItem.TempFile = System.IO.Path.Combine(sTempAppFolder, System.IO.Path.GetFileName(oItem.FilePathUNC))
                        ' The source here is oItem.FilePath, not the redirected FilePathUNC, and
                        ' the file name is taken from FilePathUNC; an existing temp file is
                        ' overwritten.
                        File.Copy(oItem.FilePath, oItem.TempFile, True)
                        oItem.TempLocation = sTempAppFolder
                        oFinal.Add(oItem)
                    ElseIf bMirrorUpToDate = True Then
                        If Not sLogProgress Is Nothing Then
                            sLogProgress &= vbCrLf & "Check mirror location Branch 2"
                        End If
                        'We should now simply store locally production a parsed documents
                        NetworkSecurity.FileCopy(sMirrorPrecedentPath, System.IO.Path.Combine(sTempAppFolder, System.IO.Path.GetFileName(sMirrorPrecedentPath).Substring(0, System.IO.Path.GetFileName(sMirrorPrecedentPath).Length - 7)))

                        oItem.TempFile = System.IO.Path.Combine(sTempAppFolder, System.IO.Path.GetFileName(oItem.FilePathUNC))
                        oItem.TempLocation = sTempAppFolder
                        oFinal.Add(oItem)
                    Else
                        If Not sLogProgress Is Nothing Then
                            sLogProgress &= vbCrLf & "Check mirror location Branch 3"
                            sLogProgress &= vbCrLf & "Need to Convert Document"
                        End If
                        ' Converts the current UNC file into the temp folder. On success, Output
                        ' holds the path of the result.
                        Dim oConvertedResult = DocManager.ConvertDocument(oItem.FilePathUNC, sTempAppFolder, False, False, False)

                        If oConvertedResult.DocManagerException Is Nothing Then
                            'Conv successful
                            If Not sLogProgress Is Nothing Then
                                sLogProgress &= vbCrLf & "Conversion Successful"
                            End If
                            ' For file input, the extensions before and after conversion decide
                            ' what happens. If they match, the UNC file is converted again in
                            ' place, and the result refreshes the mirror, either by upload to blob
                            ' storage or by copying it beside sPreviewDocPath, which holds the
                            ' path as it was before any redirect.
                            If oConvertedResult.DocManagerAdditionalOutputCode <> DocManagerResult.AdditionalOutputCode.IsStringInput Then
                                Dim oOriginalFileExt As String = System.IO.Path.GetExtension(oItem.FilePathUNC).ToLower
                                Dim oConvertedFileExt As String = System.IO.Path.GetExtension(oConvertedResult.Output).ToLower
                                If Not String.IsNullOrEmpty(oOriginalFileExt) And Not String.IsNullOrEmpty(oConvertedFileExt) Then
                                    If oOriginalFileExt = oConvertedFileExt Then
                                        'We must save the converted file back to the UNC Path

                                        Try
                                            Dim oSaveResult = DocManager.ConvertDocument(oItem.FilePathUNC, String.Empty)
                                            If oSaveResult.DocManagerExceptionCode <> DocManagerResult.ExceptionCode.NoException Then
                                                ' A failed in-place save is reported through
                                                ' ErrorUpdatingPrecedent with the owner window;
                                                ' exceptions from the save or the mirror refresh are
                                                ' swallowed.
                                                RaiseEvent ErrorUpdatingPrecedent(oOwner, oItem.FilePathUNC, oSaveResult)
                                            End If
                                            Try
                                                If Globals.UseAzureBlobStorage Then
                                                    Try
                                                        ' The upload runs only when the target contains a
                                                        ' separator, that is, when a relative path with at
                                                        ' least one folder was worked out earlier; an empty
                                                        ' target is skipped.
                                                        If sAzureTarget.IndexOf("\") > -1 Then
                                                            AzureFunctions.UploadDocumentToAzure(oSaveResult.Output, sAzureTarget, Globals.AzureBlobStorageTemplatesFolder, Nothing)
                                                        End If
                                                    Catch ex As Exception
                                                    End Try
                                                Else
                                                    NetworkSecurity.FileCopy(oSaveResult.Output, sPreviewDocPath & ".mirror", True)
                                                End If
                                            Catch ex As Exception
                                                'if the file didn't convert then it is locked.
                                            End Try
                                        Catch ex As Exception
                                            'the file is currently in use
                                        End Try
                                    Else
                                        'create a new file called the same as the orig doc but with the new extension
                                        Try
                                            ' If the extension changed, the converted output is
                                            ' saved next to the UNC source under the new
                                            ' extension. The move is recorded through
                                            ' "RelocatePrecedent" with the Document key and the
                                            ' extension in upper case without its dot, so ".docx"
                                            ' becomes "DOCX". The new path is built from
                                            ' FilePath's directory.
                                            NetworkSecurity.FileCopy(oConvertedResult.Output, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oItem.FilePathUNC), System.IO.Path.GetFileNameWithoutExtension(oItem.FilePathUNC) & oConvertedFileExt), True)
                                            DBCode.ExecuteNonQuery("RelocatePrecedent", oItem.Document, oConvertedFileExt.Replace(".", "").ToUpper, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(oItem.FilePath), System.IO.Path.GetFileNameWithoutExtension(oItem.FilePathUNC) & oConvertedFileExt))
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            End If
                            ' TempFile uses the converter's output path when one is given,
                            ' otherwise a file of the same name in the temp folder.
                            If Not String.IsNullOrEmpty(oConvertedResult.Output) Then
                                oItem.TempFile = oConvertedResult.Output
                            Else
                                oItem.TempFile = System.IO.Path.Combine(sTempAppFolder, System.IO.Path.GetFileName(oItem.FilePathUNC))
                            End If
                            oItem.TempLocation = sTempAppFolder
                            oFinal.Add(oItem)
                        Else
                            ' When no converter exists for the type, the raw file is copied into
                            ' the temp folder unchanged and the item is still included.
                            If oConvertedResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType Then
                                If Not sLogProgress Is Nothing Then
                                    sLogProgress &= vbCrLf & "Conversion Returned No Converter For This Type"
                                End If
                                oItem.TempLocation = sTempAppFolder
                                oItem.TempFile = System.IO.Path.Combine(sTempAppFolder, System.IO.Path.GetFileName(oItem.FilePathUNC))
                                NetworkSecurity.FileCopy(oItem.FilePathUNC, oItem.TempFile)
                                oFinal.Add(oItem)
                            Else
                                ' For any other failure, a text file describing the error is
                                ' written to the temp folder, named after the precedent or, if
                                ' that name cannot be read, after the Document key. It is
                                ' converted and stands in for the precedent.
                                Dim sTextFileName As String = String.Empty
                                Try
                                    sTextFileName = System.IO.Path.GetFileNameWithoutExtension(oItem.FilePathUNC)
                                Catch ex As Exception
                                    sTextFileName = oItem.Document
                                End Try
                                sTextFileName = System.IO.Path.Combine(sTempAppFolder, sTextFileName & ".txt")
                                oItem.TempLocation = sTempAppFolder
                                Dim sErrorMessage As String = "Error retrieving Precedent"
                                sErrorMessage &= vbCrLf
                                sErrorMessage &= vbCrLf & "Precedent: " & oItem.Document & " - " & oItem.Name
                                sErrorMessage &= vbCrLf & "Error: " & oConvertedResult.DocManagerException.Message
                                If Not String.IsNullOrEmpty(oConvertedResult.DocManagerAdditionalOutput) Then
                                    sErrorMessage &= vbCrLf & "Additional information: " & oConvertedResult.DocManagerAdditionalOutput
                                End If
                                sErrorMessage &= vbCrLf
                                sErrorMessage &= vbCrLf & "Please review your Precedents"
                                If Not sLogProgress Is Nothing Then
                                    sLogProgress &= vbCrLf & "=================" & sErrorMessage & vbCrLf & "================="
                                End If
                                NetworkSecurity.FileWriteAllText(sTextFileName, sErrorMessage)
                                oConvertedResult = DocManager.ConvertDocument(sTextFileName, sTempAppFolder)
                                ' If even the error document fails to convert, the item is left
                                ' out of the result and TempFile keeps its previous value.
                                If oConvertedResult.DocManagerException Is Nothing Then
                                    'if we've successfully converted the text doc then add it to the list
                                    oItem.TempFile = oConvertedResult.Output
                                    oFinal.Add(oItem)
                                End If
                            End If
                        End If
                    End If

                    ' Only items actually added register under their key. A failed item leaves the
                    ' key free, so the next item with the same key goes through full preparation
                    ' again.
                    If oFinal.Contains(oItem) Then
                        oTemporaryGroup(oItem.Document) = oItem
                    End If
                Else
                    Dim oSisterDTG As DocumentToGenerate = Nothing
                    Try
                        ' This branch is reached only when the key is already present, so the
                        ' lookup gives the first prepared item, and both items end up sharing one
                        ' temp file.
                        oSisterDTG = oTemporaryGroup(oItem.Document)
                    Catch ex As Exception
                    End Try
                    If Not oSisterDTG Is Nothing Then
                        oItem.TempLocation = oSisterDTG.TempLocation
                        oItem.TempFile = oSisterDTG.TempFile
                        oFinal.Add(oItem)
                    End If
                End If
            End If
        Next

        ' The result holds only included items that were prepared or shared, in input order;
        ' excluded and failed items are dropped.
        RaiseEvent ClosePrepareProgress()

        Return oFinal

    End Function
#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Opens a Word, Excel or SDLT to gather the runs
    ''' </summary>
    ''' <param name="oDTG">The document to be parsed</param>
    ''' <remarks></remarks>
    Private Shared Sub GetFieldNames(oDTG As DocumentToGenerate)
        ' The extension is taken from TempFile, the working copy set by PrepareDocuments, so this
        ' must run after preparation.
        Dim sFileExt As String = System.IO.Path.GetExtension(oDTG.TempFile)
        Dim oFieldsDoc As New XmlDocument
        ' Fields is reset to an empty "Fields" root before dispatch, so an unsupported extension
        ' leaves the item with an empty field document rather than stale fields.
        Dim oNode As XmlElement = oFieldsDoc.CreateElement("Fields")

        oFieldsDoc.AppendChild(oNode)
        oDTG.Fields = oFieldsDoc

        If Not String.IsNullOrEmpty(sFileExt) Then
            ' A leading dot is removed and the rest lower-cased, so ".DOCM" becomes "docm" and
            ' goes to ReadDocXRuns. An extension of only "." becomes empty and matches nothing.
            If sFileExt.Substring(0, 1) = "." Then
                sFileExt = sFileExt.Substring(1)
            End If
            sFileExt = sFileExt.ToLower
            If Not String.IsNullOrEmpty(sFileExt) Then
                If sFileExt = "docx" Or sFileExt = "docm" Then
                    ReadDocXRuns(oDTG)
                End If
                If sFileExt = "xlsx" Or sFileExt = "xlsm" Then
                    ReadXlsXRuns(oDTG)
                End If
                If sFileExt = "sdlt" Then
                    ReadSDLTRuns(oDTG)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Insert the gathered runs into the file
    ''' </summary>
    ''' <param name="oDTG">The document to be written to</param>
    ''' <remarks></remarks>
    Private Shared Sub InsertFieldNames(oDTG As DocumentToGenerate, oParser As UDFParsing)
        ' This uses TempGenFile, not TempFile, and does not touch Fields. An unsupported or empty
        ' extension does nothing.
        Dim sFileExt As String = System.IO.Path.GetExtension(oDTG.TempGenFile)

        If Not String.IsNullOrEmpty(sFileExt) Then

            ' The dot is stripped and the rest lower-cased, as in GetFieldNames, so both methods
            ' map the same extensions to the same readers and writers.
            If sFileExt.Substring(0, 1) = "." Then
                sFileExt = sFileExt.Substring(1)
            End If
            sFileExt = sFileExt.ToLower
            If Not String.IsNullOrEmpty(sFileExt) Then
                If sFileExt = "docx" Or sFileExt = "docm" Then
                    InsertDocXRuns(oDTG, oParser)
                End If
                If sFileExt = "xlsx" Or sFileExt = "xlsm" Then
                    InsertXlsXRuns(oDTG, oParser)
                End If
                If sFileExt = "sdlt" Then
                    InsertSDLTRuns(oDTG, oParser)
                End If
            End If
        End If
    End Sub

#End Region
End Class
