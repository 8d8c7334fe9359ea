' Saves every attachment entry of an AttachmentCollection into the document store. Each entry is
' registered through SaveEmailAttachments, copied to its track reference with
' NetworkSecurity.FileCopy, and on failure its diary step is deleted and the copy error is
' rethrown. SaveTheCollectionThread does this on a worker thread, reporting per-item status
' through AddinModule.oDispatcher and appending error text to the shared msCollectionThreadErrors.
' dtSaveTheCollection_Tick does the same from a one-shot Windows Forms timer whose Tag holds the
' collection, showing modal dialogs directly. mdtLaunchCollectionThread_Tick polls
' moListOfCollectionThreads, starts the queued threads one after another, and once the list is
' empty stops itself, raises ProcessingComplete and shows and clears the gathered errors.
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Interop
Imports DalvaNia.My.Resources
Imports System.Windows.Threading
Imports GalvoNix
Imports DalvaNia.MyEnums
Imports GarlaZo
Imports LorroRix
Imports LorroRix.decoding
Imports LorroRix.Outlook_Common
Imports DalvaNia.ClassHolder
Imports DalvaNia.BL.DBAccess
Imports DalvaNia.BL.DBManager

Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace BL
Partial Friend Class OutlookCode

    'the Save the Collection process can be drawn out and will therefore run in a separate thread,
    'so the creation of the evlavel data object must take place in that thread and not on the main thread.
    Private Shared Sub SaveTheCollectionThread(ByVal oAttachmentCollection As AttachmentCollection)

        ' A missing collection returns at once, so nothing is saved and the temporary folder is
        ' left in place.
        If oAttachmentCollection Is Nothing Then
            Exit Sub
        End If

        Dim colAttachments As List(Of AttachmentEntry) = Nothing

        Dim mailObj As KHEmail = Nothing
        Dim oEvlavel As GalvoNix.KHData

        Dim bIsTestDB As Boolean = False
        Dim bProgressUpdate As Boolean = False

        ' Any failed copy clears this flag, and the Outlook item is deleted at the end only while
        ' it stays True.
        Dim bProcessedAll As Boolean = True

        colAttachments = oAttachmentCollection.colAttachments
        mailObj = oAttachmentCollection.mailObj

        ' Both the entry list and the shared mail object are needed, because every entry is
        ' written through the same KHEmail instance.
        If colAttachments Is Nothing OrElse mailObj Is Nothing Then
            Exit Sub
        End If

        ' The data object is fetched here on the worker thread, and every later use re-fetches it
        ' if it is Nothing, because the failure path kills it.
        oEvlavel = BL.DBManager.GetGalvoNixObject
        Dim insertStatement As String = String.Empty

        For Each oEItem As AttachmentEntry In colAttachments
            ' The one mailObj is reused for every entry, so each pass overwrites the
            ' per-attachment fields before the record is saved.
            mailObj.DocumentClass = oEItem.ClassCode()

            ' Add if using general class
            mailObj.AttachmentType = GetExtension(oEItem.FilePath)
            ' With no extension, the MIME type is sniffed from the file content and the matching
            ' extension is appended. For example, a path ending "scan" gets the extension mapped
            ' from its detected type. If detection throws, sNewPath stays empty and the entry
            ' stays extensionless.
            If String.IsNullOrEmpty(mailObj.AttachmentType) Then
                Dim sNewPath As String = String.Empty
                Try
                    sNewPath = oEItem.FilePath & GarlaZo.NetworkSecurity.GetExtensionForMimeType(GarlaZo.NetworkSecurity.GetMimeFromFile(oEItem.FilePath))
                Catch ex As Exception

                End Try
                If Not String.IsNullOrEmpty(sNewPath) Then
                    ' This copy is outside any Try, so a failure here is not caught in this
                    ' method. A copy left by an earlier run is overwritten.
                    System.IO.File.Copy(oEItem.FilePath, sNewPath, True)
                    ' From here on the entry points at the copy with the extension, and the
                    ' original extensionless file is left where it was.
                    oEItem.FilePath = sNewPath
                    mailObj.AttachmentType = GetExtension(oEItem.FilePath)
                End If
            End If

            mailObj.AttachmentName = CheckString(oEItem.Name)

            ' Or evaluates both sides. The file's own date is used unless the use-mail-date flag
            ' is set and a mail time string is present.
            If oAttachmentCollection.bUseMailDateForAllAttachments() = False Or _
                String.IsNullOrEmpty(oAttachmentCollection.sMailTime) Then

                mailObj.MailDate = oEItem.ActualFileDate
            Else
                mailObj.MailDate = oAttachmentCollection.dtMailDate
            End If

            If mailObj.AttachmentName = "" Then
                mailObj.AttachmentName = "(no name)"
            End If

            ' The flag is read here and cleared below after the first entry, so only the first
            ' entry processed is marked as the main mail file.
            mailObj.IsMainMailFile = oAttachmentCollection.bHasMainMailFile()

            Dim sFileText As String = String.Empty
            ' Captured before any .msg/.eml conversion. Its value after SaveEmailAttachments is
            ' the target of the backup copy made further down.
            Dim filePath As String = oEItem.FilePath

            ' Item text is passed on only when the HasCreateDATXML setting is on; otherwise an
            ' empty string goes to SaveEmailAttachments.
            If HasCreateDATXML Then
                sFileText = oEItem.FileText
            End If

            If bProgressUpdate Then
                If AddinModule.oDispatcher IsNot Nothing Then
                    AddinModule.oDispatcher.Invoke(New SetPercentageProgressWPFResizeHandler(AddressOf ProcessProgressBarResize), DispatcherPriority.Normal)
                End If
            End If

            ' SaveEmailAttachments runs here only for items with an extension. Items without one
            ' are saved further down, where no file copy is made.
            If Not String.IsNullOrEmpty(mailObj.AttachmentType) Then
                ' mailObj.TrackReference as left by this call is the reference stored on the entry
                ' next and used for the file copy.
                mailObj.AttachmentLocation = SaveEmailAttachments(oAttachmentCollection.diaryID, _
                                                                            mailObj, _
                                                                            oAttachmentCollection.objMultiSelectDocFolders, _
                                                                            sFileText, _
                                                                            filePath)
                oEItem.TrackReference = mailObj.TrackReference
            End If

            ' Cleared after each entry, so later entries in the same collection are not treated as
            ' the main mail file.
            oAttachmentCollection.bHasMainMailFile = False

            Dim blnCopiedFilesuccessfully As Boolean = False
            Dim oCopyException As Exception = Nothing

            ' Any exception that escapes the inner handlers lands in the outer Catch, which only
            ' logs it. blnCopiedFilesuccessfully then keeps its current value for the checks after
            ' this block.
            Try
                Dim sItemExt As String = String.Empty
                Try
                    ' The .eml branch is nested inside the .msg test, so only files that arrived
                    ' as .msg are converted. A file that already ends in .eml is left as it is.
                    sItemExt = Path.GetExtension(oEItem.FilePath).ToLower
                    If sItemExt = ".msg" Then
                        If GarlaZo.NetworkSecurity.GetMimeFromFile(oEItem.FilePath) = "text/plain" Then
                            'file has been wrongly saved as .msg, but is actually .eml
                            Dim sEmlFileName As String = String.Empty
                            Try
                                ' Done as copy then delete rather than a move. If the delete
                                ' throws, the Catch skips the path update, so the entry keeps its
                                ' .msg path while the .eml copy remains on disk.
                                sEmlFileName = Path.Combine(Path.GetDirectoryName(oEItem.FilePath), Path.GetFileNameWithoutExtension(oEItem.FilePath) & ".eml")
                                System.IO.File.Copy(oEItem.FilePath, sEmlFileName, True)
                                System.IO.File.Delete(oEItem.FilePath)
                                oEItem.FilePath = sEmlFileName
                                sItemExt = ".eml"
                            Catch ex As Exception

                            End Try

                        End If
                        If sItemExt = ".eml" Then
                            'convert the .eml file back to .msg
                            Dim sNewItemPath As String = Path.Combine(Path.GetDirectoryName(oEItem.FilePath), Path.GetFileNameWithoutExtension(oEItem.FilePath) & ".msg")
                            Try
                                ' An existing .msg whose last access time is older than the .eml's
                                ' is removed before converting, so the converter's output is not
                                ' blocked by it. A newer one is kept.
                                If System.IO.File.Exists(sNewItemPath) = True Then
                                    If System.IO.File.GetLastAccessTime(sNewItemPath) < System.IO.File.GetLastAccessTime(oEItem.FilePath) Then
                                        GarlaZo.NetworkSecurity.DeleteFileHard(sNewItemPath)

                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                            Try
                                ' The converter writes into the .eml's own directory. Only an ok
                                ' response switches the entry to the converted file; any other
                                ' response keeps the .eml path.
                                Dim msgConvert As LanneVan.ConverterResult = LanneVan.Pose.ConvertToMSG(oEItem.FilePath, Path.GetDirectoryName(oEItem.FilePath))
                                If msgConvert.Response = LanneVan.Pose.ConverterResponse.ok Then
                                    oEItem.FilePath = msgConvert.ConvertedFile
                                    sItemExt = ".msg"
                                End If
                            Catch ex As Exception

                            End Try

                        End If
                    End If
                Catch ex As Exception

                End Try
                Try
                    ' File.Copy here does not overwrite, so an existing target makes it throw. Any
                    ' failure empties filePath, and later steps then neither delete nor read the
                    ' backup.
                    If Not String.IsNullOrEmpty(mailObj.AttachmentType) Then
                        If Not String.IsNullOrEmpty(filePath) Then
                            System.IO.File.Copy(oEItem.FilePath, filePath)
                        End If
                    End If
                Catch ex As Exception
                    filePath = String.Empty
                End Try
                Try
                    If Not bIsTestDB = True Then
                        If Not String.IsNullOrEmpty(mailObj.AttachmentType) Then
                            ' The success flag and exception variables are handed to FileCopy and
                            ' read back afterwards as the result of the copy.
                            Call NetworkSecurity.FileCopy(oEItem.FilePath, mailObj.TrackReference, 0, blnCopiedFilesuccessfully, oCopyException)
                        Else
                            'no attachment but save a record in the database tables with a file name of filePath
                            mailObj.AttachmentLocation = SaveEmailAttachments(oAttachmentCollection.diaryID, _
                                                                                        mailObj, _
                                                                                        oAttachmentCollection.objMultiSelectDocFolders, _
                                                                                        sFileText, _
                                                                                        filePath)
                            oEItem.TrackReference = mailObj.TrackReference
                            blnCopiedFilesuccessfully = True
                        End If
                    End If
                Catch ex As Exception
                    ' Exceptions thrown by FileCopy or SaveEmailAttachments are stored and treated
                    ' the same as a copy that reported failure.
                    bProcessedAll = False
                    blnCopiedFilesuccessfully = False
                    oCopyException = ex
                End Try

                Dim sMessage As String = String.Empty

                ' Dispatcher.Invoke blocks this worker until the UI thread has run the status
                ' handler on the setStatus wrapper that carries the entry.
                If blnCopiedFilesuccessfully = False Then
                    Dim runDownload As New setStatus
                    runDownload.pEntry = oEItem
                    bProcessedAll = False
                    Dim sFileName As String = "(unknown file)"
                    Try
                        sFileName = Path.GetFileName(oEItem.FilePath)
                    Catch ex As Exception

                    End Try

                    Try
                        If Not oCopyException Is Nothing Then
                            sMessage = "Error copying file to track reference: " & mailObj.TrackReference.ToString() & vbNewLine & oCopyException.Message
                            DebugMessage(DebugLevel.Debug, sMessage)
                            If AddinModule.oDispatcher IsNot Nothing Then
                                AddinModule.oDispatcher.Invoke(New SetStatusWPFHandler(AddressOf runDownload.SetStatusFailed), DispatcherPriority.Normal)
                            End If
                        Else
                            sMessage = "Error copying file to track reference: " & mailObj.TrackReference.ToString() & vbNewLine & "no error returned"
                            DebugMessage(DebugLevel.Debug, sMessage)
                            If AddinModule.oDispatcher IsNot Nothing Then
                                AddinModule.oDispatcher.Invoke(New SetStatusWPFHandler(AddressOf runDownload.SetStatusNoError), DispatcherPriority.Normal)
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                    ' Guarantees a non-empty message is queued even when building the detailed
                    ' text above threw.
                    If String.IsNullOrEmpty(sMessage) Then
                        If oCopyException IsNot Nothing Then
                            sMessage = "error copying file: " & oCopyException.Message
                        Else
                            sMessage = "unknown error copying file"
                        End If
                    End If

                Else
                    ' On success, DeletedAddedEmail runs on its own STA thread, which is started
                    ' and not waited for.
                    Dim runDeleteAddedEmail As New Thread(AddressOf oEItem.DeletedAddedEmail)
                    runDeleteAddedEmail.SetApartmentState(ApartmentState.STA)
                    runDeleteAddedEmail.Start()
                End If

                If Not String.IsNullOrEmpty(sMessage) Then
                    Try
                        ' Messages are separated by a blank line. The launcher tick reads this
                        ' text and clears it once every queued thread has finished.
                        If Not String.IsNullOrEmpty(msCollectionThreadErrors) Then
                            msCollectionThreadErrors = msCollectionThreadErrors & vbNewLine & vbNewLine
                        Else
                            msCollectionThreadErrors = String.Empty
                        End If
                        msCollectionThreadErrors &= sMessage
                    Catch ex As Exception

                    End Try
                End If


                ' Success marks the DATSuccess row for this track reference with Status 1 and
                ' deletes the backup copy. Errors in either step are swallowed.
                If blnCopiedFilesuccessfully = True Then
                    Try
                        If HasDATSuccessTable Then
                            Dim sUpdateStatement As String = "UPDATE [DSU] SET [DSU].[Status] = 1 FROM [dbo].[DATSuccess] [DSU] WHERE [DSU].[TrackReference] = " & mailObj.TrackReference.ToString()
                            Try
                                If oEvlavel Is Nothing Then
                                    oEvlavel = DBManager.GetGalvoNixObject
                                End If
                                oEvlavel.ExecuteStatement(sUpdateStatement, True)
                            Catch ex As Exception

                            End Try
                        End If
                        If Not String.IsNullOrEmpty(filePath) Then
                            Call GarlaZo.NetworkSecurity.DeleteFileHard(filePath)
                        End If
                    Catch ex As Exception

                    End Try
                    ' Emptied so no later step in this iteration can reuse a backup path that has
                    ' just been deleted.
                    filePath = String.Empty
                Else
                    ' On failure the backup bytes are stored through the stored procedure as
                    ' version 0. If filePath is empty, ReadAllBytes throws, the outer Try swallows
                    ' it, and nothing is stored.
                    Try
                        If HasDATSuccessTable Then
                            Dim oFileBytes() As Byte = IO.File.ReadAllBytes(filePath)
                            Dim paramTrackReference As OleDbParameter = New OleDbParameter("Trackreference", OleDb.OleDbType.Integer)
                            paramTrackReference.Value = mailObj.TrackReference
                            Dim paramVersion As OleDbParameter = New OleDbParameter("Version", OleDb.OleDbType.Integer)
                            paramVersion.Value = 0
                            ' A size of -1 leaves the binary parameter unbounded, so the whole
                            ' file content is sent.
                            Dim paramData As OleDbParameter = New OleDbParameter("Data", OleDb.OleDbType.LongVarBinary, -1)
                            paramData.Value = oFileBytes

                            Dim arrParams() As OleDbParameter = {paramTrackReference, paramVersion, paramData}
                            Try
                                If oEvlavel Is Nothing Then
                                    oEvlavel = DBManager.GetGalvoNixObject
                                End If
                                oEvlavel.ExecuteNonQuery("[dbo].[ky_NETSPSaveFailedDiaryAttachment]", arrParams, True)
                            Catch ex As Exception

                            End Try
                        End If
                    Catch ex As Exception

                    End Try
                End If

                ' Forced to True once the failure has been recorded. As a result, the IManage step
                ' runs and the delete-and-rethrow block below is reached only when an exception
                ' escaped to the outer Catch before this line.
                blnCopiedFilesuccessfully = True


            Catch ex As Exception

                Dim sException As String = String.Empty
                Try

                    ' If building this text throws, for example while reading TrackReference, the
                    ' shorter fallback below is used instead.
                    sException = "Error copying file to track reference(2): " & mailObj.TrackReference.ToString() & vbNewLine & ex.Message
                    DebugMessage(DebugLevel.Debug, sException)
                Catch ex1 As Exception

                End Try

                If String.IsNullOrEmpty(sException) Then
                    sException = "error copying file (2): " & ex.Message
                End If

                Try
                    If Not String.IsNullOrEmpty(msCollectionThreadErrors) Then
                        msCollectionThreadErrors = msCollectionThreadErrors & vbNewLine & vbNewLine
                    Else
                        msCollectionThreadErrors = String.Empty
                    End If
                    msCollectionThreadErrors &= sException
                Catch ex1 As Exception

                End Try

            End Try

            If blnCopiedFilesuccessfully = True Then
                Try
                    ' The handler code is set before StoreFile, which receives the entry's track
                    ' reference as text. A failure here does not affect the copy outcome.
                    If IManageHandler.bIManageActive Then
                        IManageHandler.SetHandlerCode(oAttachmentCollection.sHandlerCode)
                        Call IManageHandler.StoreFile(oEItem.TrackReference.ToString)
                    End If
                Catch ex As Exception

                End Try
            End If

            If blnCopiedFilesuccessfully = False Then
                ' Failure removes the diary step for this diaryID, releases the data object, posts
                ' a status, then throws. The throw ends the loop, so later entries, the Outlook
                ' delete and the temp-folder cleanup are all skipped.
                oEItem.CopyFailed = True
                Try
                    If oEvlavel Is Nothing Then
                        oEvlavel = BL.DBManager.GetGalvoNixObject
                    End If
                    Dim sSQL As String = Globals.GetSQLStatement("DeleteDiaryStep", _
                                                                    oAttachmentCollection.diaryID.ToString())
                    oEvlavel.FillDataSetFromStatementWithoutTransaction(sSQL)
                Catch ex As Exception

                End Try
                KillKHDataObject(oEvlavel)
                oEvlavel = Nothing
                ' Without a stored exception a generic one is thrown. Access-denied errors get
                ' their own status, and all other errors are rethrown unchanged.
                If oCopyException Is Nothing Then
                    If AddinModule.oDispatcher IsNot Nothing Then
                        AddinModule.oDispatcher.Invoke(New setStatusHandler(AddressOf oEItem.SetStatusFileNotExists), DispatcherPriority.Normal)
                    End If
                    Throw New System.Exception("Error copying")
                Else
                    If TypeOf oCopyException Is System.UnauthorizedAccessException Then
                        If AddinModule.oDispatcher IsNot Nothing Then
                            AddinModule.oDispatcher.Invoke(New SetStatusUnauthorisedHandler(AddressOf oEItem.SetStatusUnauthorisedHandler), DispatcherPriority.Normal)
                        End If
                    Else
                        If AddinModule.oDispatcher IsNot Nothing Then
                            AddinModule.oDispatcher.Invoke(New setStatusHandler(AddressOf oEItem.SetStatusFileNotExists), DispatcherPriority.Normal)
                        End If
                    End If

                    Throw oCopyException
                End If
            End If
        Next

        ' Released here only on the normal path; the failure path has already killed it before
        ' throwing.
        If oEvlavel IsNot Nothing Then
            KillKHDataObject(oEvlavel)
            oEvlavel = Nothing
        End If

        If bProcessedAll = True AndAlso oAttachmentCollection.bDeleteAfterProcessing = True Then
            'the email location has been amended so we know we've processed everything in it and may now be able to delete it
            If Not mailObj Is Nothing Then
                If Not String.IsNullOrEmpty(mailObj.EntryID) Then
                    Dim msgFileObj As Outlook.MailItem = Nothing
                    Try
                        ' The item is looked up by EntryID. The Finally releases the COM reference
                        ' whether or not Delete succeeded.
                        msgFileObj = MAPINamespace.GetItemFromID(mailObj.EntryID)
                        If Not msgFileObj Is Nothing Then
                            msgFileObj.Delete()
                        End If
                    Catch ex As Exception
                        'possibly cannot find the file or it may already have been deleted somewhere else
                    Finally
                        If Not msgFileObj Is Nothing Then
                            Try
                                Marshal.ReleaseComObject(msgFileObj)
                            Catch ex As Exception

                            End Try
                        End If
                        msgFileObj = Nothing
                    End Try
                End If
            End If
        End If

        'TT 48376 delete the temporary (or efax) folder we have created if it exists
        If Not String.IsNullOrEmpty(oAttachmentCollection.sTempFolder) Then
            Try
                ' Reached after both full success and recorded partial failure, but not when an
                ' exception was thrown from the loop.
                If Directory.Exists(oAttachmentCollection.sTempFolder) Then
                    Globals.ClearFolder(oAttachmentCollection.sTempFolder, True, 2)
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Runs on the UI thread through a Windows Forms timer used once. It follows the same per-entry
    ''' sequence without extension detection or .msg/.eml conversion, and reports failures with
    ''' modal dialogs instead of queued messages.
    ''' </summary>
    Private Shared Sub dtSaveTheCollection_Tick(sender As Object, e As EventArgs)
        Dim dtTimer As System.Windows.Forms.Timer = Nothing
        Try
            dtTimer = TryCast(sender, System.Windows.Forms.Timer)
        Catch ex As Exception

        End Try

        ' A sender that is not a Windows Forms timer leaves nothing to do, because the collection
        ' travels in the timer's Tag.
        If dtTimer IsNot Nothing Then
            Dim oAttachmentCollection As AttachmentCollection = Nothing

            Dim colAttachments As List(Of AttachmentEntry) = Nothing

            Dim mailObj As KHEmail = Nothing

            Try
                oAttachmentCollection = TryCast(dtTimer.Tag, AttachmentCollection)
            Catch ex As Exception

            End Try

            Try
                ' Stopped and disposed before any work, so the tick cannot fire again while
                ' ShowDialog below is pumping messages.
                dtTimer.Stop()
            Catch ex As Exception

            End Try
            Try
                dtTimer.Dispose()
            Catch ex As Exception

            End Try
            dtTimer = Nothing

            If oAttachmentCollection IsNot Nothing Then

                Dim oEvlavel As GalvoNix.KHData
                Dim sSQL As String

                colAttachments = oAttachmentCollection.colAttachments
                mailObj = oAttachmentCollection.mailObj

                ' Both the entry list and mailObj are needed before the data object is fetched.
                If Not colAttachments Is Nothing AndAlso Not mailObj Is Nothing Then

                    oEvlavel = BL.DBManager.GetGalvoNixObject
                    sSQL = String.Empty

                    For Each oEItem As AttachmentEntry In colAttachments

                        mailObj.DocumentClass = oEItem.ClassCode()

                        ' Add if using general class
                        mailObj.AttachmentType = GetExtension(oEItem.FilePath)

                        mailObj.AttachmentName = CheckString(oEItem.Name)

                        ' Same date rule as the worker path: the file date is used unless the flag
                        ' is set and a mail time string exists.
                        If oAttachmentCollection.bUseMailDateForAllAttachments() = False Or _
                            String.IsNullOrEmpty(oAttachmentCollection.sMailTime) Then

                            mailObj.MailDate = oEItem.ActualFileDate

                        Else
                            mailObj.MailDate = oAttachmentCollection.dtMailDate

                        End If

                        If mailObj.AttachmentName = "" Then
                            mailObj.AttachmentName = "(no name)"
                        End If

                        mailObj.IsMainMailFile = oAttachmentCollection.bHasMainMailFile()

                        Dim sFileText As String = String.Empty
                        Dim filePath As String = oEItem.FilePath

                        If HasCreateDATXML Then
                            sFileText = oEItem.FileText
                        End If


                        ' In this path every entry is registered, whether or not it has an
                        ' extension.
                        mailObj.AttachmentLocation = SaveEmailAttachments(oAttachmentCollection.diaryID, _
                                                                          mailObj, _
                                                                          oAttachmentCollection.objMultiSelectDocFolders, _
                                                                          sFileText, _
                                                                          filePath)

                        oEItem.TrackReference = mailObj.TrackReference
                        ' Only the first entry is marked as the main mail file.
                        oAttachmentCollection.bHasMainMailFile = False

                        Dim blnCopiedFilesuccessfully As Boolean = False
                        Dim oCopyException As Exception = Nothing


                        Try
                            If Not String.IsNullOrEmpty(filePath) Then
                                ' A failed backup copy empties filePath, so the success branch
                                ' below has nothing to delete.
                                System.IO.File.Copy(oEItem.FilePath, filePath)
                            End If
                        Catch ex As Exception
                            filePath = String.Empty
                        End Try

                        Try

                            ' The flag and exception variables are read back as the result of the
                            ' copy.
                            Call NetworkSecurity.FileCopy(oEItem.FilePath, mailObj.TrackReference, 0, blnCopiedFilesuccessfully, oCopyException)

                        Catch ex As Exception
                            'failed to save so need to delete the database entry so it can be collected again
                            blnCopiedFilesuccessfully = False
                            oCopyException = ex

                        End Try

                        If blnCopiedFilesuccessfully = True Then
                            Try
                                ' Unlike the worker path, an IManage failure here turns the entry
                                ' into a failed copy, which deletes the diary step and rethrows.
                                If IManageHandler.bIManageActive Then
                                    IManageHandler.SetHandlerCode(oAttachmentCollection.sHandlerCode)
                                    Call IManageHandler.StoreFile(oEItem.TrackReference.ToString)
                                End If
                            Catch ex As Exception
                                blnCopiedFilesuccessfully = False
                                oCopyException = ex
                            End Try
                        End If

                        If blnCopiedFilesuccessfully = False Then
                            ' The diary step is deleted so the collection can be saved again after
                            ' the failure.
                            oEItem.CopyFailed = True

                            Try
                                If oEvlavel Is Nothing Then
                                    oEvlavel = BL.DBManager.GetGalvoNixObject
                                End If
                                sSQL = Globals.GetSQLStatement("DeleteDiaryStep", _
                                                                  oAttachmentCollection.diaryID.ToString())
                                oEvlavel.FillDataSetFromStatementWithoutTransaction(sSQL)
                            Catch ex As Exception

                            End Try

                            BL.DBManager.KillKHDataObject(oEvlavel)
                            oEvlavel = Nothing

                            If oCopyException Is Nothing Then

                                Dim errorMessage As String = "Error copying " & oEItem.FilePath & " to " & mailObj.AttachmentLocation
                                ' The dialog is given the folder of the target location along with
                                ' the message.
                                Dim oOtherCopyError As New OtherCopyError(Path.GetDirectoryName(mailObj.AttachmentLocation), errorMessage)

                                ' Setting Owner to Outlook's active window handle parents the WPF
                                ' dialog to that window.
                                Dim wih2 As New WindowInteropHelper(oOtherCopyError)
                                wih2.Owner = OLEWindow.GetHwnd(objOutlookApp.ActiveWindow())

                                ' PauseReprocessing is True only while the modal dialog is open,
                                ' and is reset as soon as it closes.
                                EventHandler.PauseReprocessing = True
                                oOtherCopyError.ShowDialog()
                                EventHandler.PauseReprocessing = False
                                oOtherCopyError = Nothing

                                Throw New System.Exception("Error copying")
                            Else

                                If TypeOf oCopyException Is System.UnauthorizedAccessException Then

                                    Dim oNoAccessWarning As New NoAccessWarning(Path.GetDirectoryName(mailObj.AttachmentLocation))

                                    Dim wih2 As New WindowInteropHelper(oNoAccessWarning)
                                    wih2.Owner = OLEWindow.GetHwnd(objOutlookApp.ActiveWindow())

                                    EventHandler.PauseReprocessing = True
                                    oNoAccessWarning.ShowDialog()
                                    EventHandler.PauseReprocessing = False
                                    oNoAccessWarning = Nothing
                                Else
                                    ' The HResult is shown in hex alongside the message, so the
                                    ' caller sees the underlying error code.
                                    Dim errorMessage As String = "Error copying " & oEItem.FilePath & " to " & mailObj.AttachmentLocation & ": " & _
                                                                 ConvertHResultToHexString(oCopyException.HResult) & " - " & oCopyException.Message

                                    Dim oOtherCopyError As New OtherCopyError(Path.GetDirectoryName(mailObj.AttachmentLocation), errorMessage)

                                    Dim wih2 As New WindowInteropHelper(oOtherCopyError)
                                    wih2.Owner = OLEWindow.GetHwnd(objOutlookApp.ActiveWindow())

                                    EventHandler.PauseReprocessing = True
                                    oOtherCopyError.ShowDialog()
                                    EventHandler.PauseReprocessing = False
                                    oOtherCopyError = Nothing
                                End If

                                ' The exception is rethrown after the dialog, which ends
                                ' processing of the remaining entries and skips the temp-folder
                                ' cleanup.
                                Throw oCopyException
                            End If

                        Else
                            Try
                                If Not String.IsNullOrEmpty(filePath) Then
                                    ' On success the backup copy is no longer needed, so it is
                                    ' deleted.
                                    Call GarlaZo.NetworkSecurity.DeleteFileHard(filePath)
                                End If
                            Catch ex As Exception

                            End Try
                            filePath = String.Empty
                        End If
                    Next

                    ' Released once all entries have been saved.
                    If oEvlavel IsNot Nothing Then
                        BL.DBManager.KillKHDataObject(oEvlavel)
                        oEvlavel = Nothing
                    End If

                    'TT 48376 delete the temporary folder we have created if it exists
                    If Not String.IsNullOrEmpty(oAttachmentCollection.sTempFolder) Then
                        Try
                            If Directory.Exists(oAttachmentCollection.sTempFolder) Then
                                Globals.ClearFolder(oAttachmentCollection.sTempFolder, True, 2)
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls the queue of collection threads. At most the head thread is started at a time, and
    ''' each later one starts only after the head has left the states checked below.
    ''' </summary>
    Private Shared Sub mdtLaunchCollectionThread_Tick(sender As Object, e As EventArgs) Handles mdtLaunchCollectionThread.Tick
        ' An empty list on entry stops and disposes the timer without raising ProcessingComplete
        ' or showing errors.
        If moListOfCollectionThreads.Count = 0 Then
            'collection thread has completed
            mdtLaunchCollectionThread.Stop()
            mdtLaunchCollectionThread.Dispose()
            mdtLaunchCollectionThread = Nothing
        Else
            Dim oBulkCollectionThread As System.Threading.Thread = Nothing
            While moListOfCollectionThreads.Count > 0
                oBulkCollectionThread = moListOfCollectionThreads.Item(0)
                ' The head thread is still active, so this tick does nothing more and waits for
                ' the next one.
                If oBulkCollectionThread.ThreadState = System.Threading.ThreadState.Running OrElse _
                    oBulkCollectionThread.ThreadState = System.Threading.ThreadState.SuspendRequested OrElse _
                    oBulkCollectionThread.ThreadState = System.Threading.ThreadState.Suspended OrElse _
                    oBulkCollectionThread.ThreadState = System.Threading.ThreadState.WaitSleepJoin Then

                    Exit Sub
                ElseIf oBulkCollectionThread.ThreadState = System.Threading.ThreadState.Unstarted Then
                    oBulkCollectionThread.Start()
                    Exit Sub
                Else
                    'start the next thread
                    moListOfCollectionThreads.Remove(oBulkCollectionThread)
                End If
            End While

            ' The list became empty during this tick, meaning the last thread has finished and
            ' completion work runs exactly once.
            If moListOfCollectionThreads.Count = 0 Then
                'collection thread has completed
                mdtLaunchCollectionThread.Stop()
                mdtLaunchCollectionThread.Dispose()
                mdtLaunchCollectionThread = Nothing

                AddinModule.ShowUserInfo("Processing is complete", "Email(s) saved to Evlavel")

                RaiseEvent ProcessingComplete()

                '## post in any threadErrorHandlers
                If Not String.IsNullOrEmpty(msCollectionThreadErrors) Then
                    ' The text is copied and the shared field cleared before the blocking MsgBox,
                    ' so errors from a later run start from an empty string.
                    Dim sMessage As String = msCollectionThreadErrors
                    msCollectionThreadErrors = String.Empty

                    MsgBox(sMessage, MsgBoxStyle.Exclamation, "Error saving to Evlavel")
                End If

            End If
        End If
    End Sub
End Class
End Namespace
