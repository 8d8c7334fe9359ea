' Decides what happens when Word is about to close a document: it picks which close attempts to
' cancel, prompts for unsaved case documents, and either saves through the case-document layer or
' discards changes. The Word DocumentBeforeClose handler reads a tracking index from a custom
' document property, uses the file's path to classify the document, and then asks the user through
' a WantToSave dialog. The shared timestamp mdtLastBeforeClose ties repeated close events
' together, so a close that fires again within a second of a prompt or reactivation is cancelled.
' A separate one-shot timer handler, for an Excel host, either shows the application again or
' quits it.
Imports AddinExpress.MSO
Imports KHCommonControls.SharedProc
Imports KHCommonControls
Imports EvlavelObjectsForImportByKHCOntrols.cApliVar
Imports System.IO

Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports TelleVia
Imports KHDocumentSelector
Imports GarlaZo
Imports System.Net.Mail
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule


    ''' <summary>
    ''' One-shot timer. Its Tick handler stops it, disposes it and clears it, so the handler's body
    ''' runs once for each timer that is assigned and started.
    ''' </summary>
    Private WithEvents tpExcelQuit As System.Windows.Forms.Timer

    ''' <summary>
    ''' Shared stamp of the last time the close handler showed a prompt, reactivated a window or
    ''' finished a save. Its default value (Nothing) means no stamp yet. Any close arriving within a
    ''' second of the stamp is cancelled.
    ''' </summary>
    Private Shared mdtLastBeforeClose As Date

    ''' <summary>
    ''' Handles Word's before-close event. A saved document has its checkout undone and closes. An
    ''' unsaved document inside the case temp area gets a Save / Don't save / Cancel prompt. Other
    ''' unsaved documents fall through untouched, so Word's own close behaviour applies.
    ''' </summary>
    Private Sub AdxWordAppEvents1_DocumentBeforeClose(sender As Object, e As ADXHostBeforeActionEventArgs)
        Dim oWordDoc As Microsoft.Office.Interop.Word.Document
        Dim oCommandBar As Microsoft.Office.Core.CommandBar

        Dim lDocumentID As Integer
        Dim bInTempLocation = False
        Dim bCreatingNewFileFromExisting As Boolean = False

        Dim sTempFilename As String = String.Empty
        Dim sOriginalFilename As String = String.Empty
        Dim sScwFolder As String = String.Empty
        Dim iEvlavelTrackChangeXMLIndex As Integer = 0
        Dim sTrackChangeFilename As String = String.Empty


        Try
            ' A host object that is not a Word document cannot be handled, so its close is
            ' cancelled outright.
            oWordDoc = TryCast(e.HostObject, Microsoft.Office.Interop.Word.Document)
            If oWordDoc Is Nothing Then
                e.Cancel = True
                Exit Sub
            Else
                ' this isn't actually applying to word documents so much as emails
                Try
                    ' When Word closes a document that is not the active one and that has unsaved
                    ' changes, its window is restored and activated and the close is refused. Any
                    ' error while checking this is ignored and handling continues.
                    If Not oWordDoc Is oWordDoc.Application.ActiveDocument Then
                        If Not oWordDoc.Saved Then
                            If oWordDoc.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMinimize Then
                                oWordDoc.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateNormal
                                oWordDoc.Activate()
                            End If
                            e.Cancel = True
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception

                End Try

                ' Example: stamp at 10:00:00.2 and a new close at 10:00:00.9 gives a DateDiff of
                ' 0, so the close is cancelled. The same close one second or more later goes
                ' ahead.
                If Not mdtLastBeforeClose = Nothing Then
                    If DateDiff(DateInterval.Second, mdtLastBeforeClose, Date.Now()) < 1 Then
                        e.Cancel = True
                        Exit Sub
                    End If
                End If

                If Not oWordDoc Is Nothing Then
                    Dim oCustomDocumentProperties As Object = Nothing
                    Dim oObject As Object = Nothing

                    Try
                        oCustomDocumentProperties = oWordDoc.CustomDocumentProperties

                        ' The COM property collection is 1-based, so i is incremented before
                        ' item(i) and visits 1 to Count. Every property that does not match is
                        ' released and set to Nothing. After the loop, oObject is therefore
                        ' non-Nothing only when the tracking property was found.
                        Dim i As Integer = 0
                        Dim iCount As Integer = oCustomDocumentProperties.Count()
                        Do While i < iCount
                            i = i + 1
                            Try
                                oObject = oCustomDocumentProperties.item(i)
                                If oObject.Name = "EvlavelTrackReference" Then
                                    Exit Do
                                End If

                                If oObject IsNot Nothing Then
                                    Try
                                        Runtime.InteropServices.Marshal.ReleaseComObject(oObject)
                                    Catch ex As Exception
                                    End Try
                                    oObject = Nothing
                                End If

                            Catch ex As Exception
                                If oObject IsNot Nothing Then
                                    Try
                                        Runtime.InteropServices.Marshal.ReleaseComObject(oObject)
                                    Catch ex1 As Exception
                                    End Try
                                    oObject = Nothing
                                End If
                            End Try
                        Loop
                        ' the Property may not have been found so check oObject is not nothing
                        If Not oObject Is Nothing Then
                            ' With no tracking property, the index stays 0 and the filename stays
                            ' empty, and these defaults are what UndoCheckout receives later.
                            iEvlavelTrackChangeXMLIndex = oObject.Value
                            sTrackChangeFilename = oWordDoc.FullName()
                        End If
                    Catch ex As Exception

                    Finally
                        ' Releases the found property only after its Value has been read. Both COM
                        ' references are dropped whether or not the lookup failed.
                        If oObject IsNot Nothing Then
                            Try
                                Runtime.InteropServices.Marshal.ReleaseComObject(oObject)
                            Catch exobject As Exception
                            End Try
                            oObject = Nothing
                        End If
                        If oCustomDocumentProperties IsNot Nothing Then
                            Try
                                Runtime.InteropServices.Marshal.ReleaseComObject(oCustomDocumentProperties)
                            Catch exobjectp As Exception
                            End Try
                            oCustomDocumentProperties = Nothing
                        End If
                    End Try

                End If

                ' A saved document needs no prompt. Every path in this branch exits the handler,
                ' so none of the temp-location logic below runs for it.
                If oWordDoc.Saved = True Then
                    KHCaseDocs.CaseDoc.UndoCheckout(iEvlavelTrackChangeXMLIndex, sTrackChangeFilename)

                    If oWordDoc.Application.Documents.Count() = 1 Then
                        ' Keep-running path: applies only to the last open document, when no reset
                        ' is pending, the user setting is the text "True", and a process named
                        ' KHFramework runs in this session. The handler then hides Word and closes
                        ' the document itself. It cancels the original close so Word is not quit
                        ' along with the last document.
                        If Globals.MustReset() = False AndAlso GetUserSetting("KeepWordRunning", "False") = "True" Then
                            Dim processes() As Process = Process.GetProcessesByName("KHFramework")

                            For i As Integer = 0 To processes.Length - 1
                                If processes(i).SessionId = Process.GetCurrentProcess().SessionId Then

                                    oWordDoc.Application.Visible() = False

                                    Try
                                        oWordDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                    Catch ex As Exception

                                    End Try

                                    Try
                                        If Not Me Is Nothing AndAlso Not Me.HostApplication Is Nothing AndAlso _
                                            Not TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Documents Is Nothing Then
                                            ' Word is shown again only if documents remain after
                                            ' the manual close. Otherwise it stays running but
                                            ' hidden.
                                            If TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Documents.Count > 0 Then
                                                TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Visible() = True
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try

                                    e.Cancel = True


                                    Exit For
                                End If
                            Next

                        End If
                    End If
                    Exit Sub
                Else
                    ' Only unsaved documents reach here. "WINWORD" is the folder segment used both
                    ' in the temp-path test and in the save-as path built below.
                    sTempFilename = oWordDoc.FullName()
                    sOriginalFilename = "WINWORD"
                End If
            End If
        Catch ex As Exception
            ' Any unexpected error in the checks above ends the handler without setting Cancel, so
            ' Word proceeds with its normal close.
            Exit Sub
        End Try


        ' is it a temp file?
        sScwFolder = String.Empty
        Try
            ' GetDirectoryName throws on an invalid path. The folder is then treated as empty,
            ' which the test below classes as outside the temp area.
            sScwFolder = System.IO.Path.GetDirectoryName(sTempFilename)
        Catch exFileName As Exception
            sScwFolder = String.Empty
        End Try

        ' bInTempLocation ends up True when the file is outside the case temp area. A path with no
        ' folder, such as an unsaved new document, counts as outside. A path stays False only if
        ' it starts with LocalApplicationData and contains \Evlavel\ plus one of \WINWORD\,
        ' \AzurePrecedents\ or \MoveActionTemp\. For example,
        ' <LocalAppData>\Evlavel\WINWORD\x\a.docx stays False.
        If String.IsNullOrEmpty(sScwFolder) Then
            bInTempLocation = True
        Else

            If sTempFilename.IndexOf("\\") = 0 Then
                ' if starts with two backslash then it is a network location, and not a temp file
                bInTempLocation = True
            ElseIf sTempFilename.IndexOf(":\") >= 0 Then

                ' Prefix test: the full path must begin with the local application-data folder,
                ' compared case-insensitively at index 0.
                If Not sTempFilename.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    ' doesn't contain local user profile data, so not a temp file
                    bInTempLocation = True
                Else
                    If Not sTempFilename.IndexOf("\Evlavel\") >= 0 Then
                        ' doesn't contain Evlavel
                        bInTempLocation = True
                    Else
                        If Not sTempFilename.IndexOf("\" + sOriginalFilename + "\") >= 0 AndAlso Not sTempFilename.IndexOf("\AzurePrecedents\") >= 0 AndAlso Not sTempFilename.IndexOf("\MoveActionTemp\") >= 0 Then
                            ' doesn't look like a temp folder
                            bInTempLocation = True
                        End If
                    End If
                End If

            End If
        End If

        ' Checks only files already inside the temp area. The length test keeps Substring from
        ' throwing when the path is shorter than the SCWP folder. Example: with SCWP folder
        ' "C:\X\SCWP", the file "c:\x\scwp\a.docx" matches case-insensitively and is flagged as a
        ' copy from an existing document.
        If bInTempLocation = False Then
            sScwFolder = Globals.SCWPFolder()
            If sTempFilename.Length() >= sScwFolder.Length() Then
                If sTempFilename.Substring(0, sScwFolder.Length()).ToLower() = sScwFolder.ToLower() Then
                    bCreatingNewFileFromExisting = True
                End If
            End If
        End If

        ' bCreatingNewFileFromExisting can only be True when bInTempLocation is False. The test
        ' therefore amounts to "unsaved and inside the temp area".
        If oWordDoc.Saved = False AndAlso (bInTempLocation = False Or bCreatingNewFileFromExisting = True) Then
            ' handle normally

            Dim bCheckAzureAuth As Boolean = False
            ' The flag passed in is read afterwards as the result of the authentication check.
            ' When it is False, this block is skipped and the user is still prompted below.
            Call CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bCheckAzureAuth)
            If bCheckAzureAuth Then
                If CheckConnectionValid(moCaseDoc, Me.HostApplication) = False Then
                    ' With the connection invalid, the user may discard changes. The document is
                    ' then closed directly, and Word is quit if it was the last document or made
                    ' visible otherwise. In every outcome the original close is cancelled, because
                    ' either it has already been done by hand or the user kept the document open.
                    If MsgBox("Close this document without saving?", vbYesNo + vbQuestion, "Close anyway?") = vbYes Then
                        If oWordDoc.Application.Documents.Count() = 1 Then
                            Try
                                oWordDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                            Catch ex As Exception
                            End Try
                            Try
                                TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                            Catch ex As Exception
                            End Try
                        Else
                            Try
                                oWordDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                            Catch ex As Exception
                            End Try
                            If TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Visible = False Then
                                TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Visible = True
                            End If
                        End If
                    End If
                    e.Cancel = True
                    Exit Sub
                End If
            End If

                Dim iQuestionResult As WantToSave.WantToSaveResult
                Dim sTitleText As String = "this document"

                Try
                    sTitleText = oWordDoc.Name()
                Catch ex As Exception

                End Try

                ' A minimized document is restored and the close cancelled rather than prompting
                ' over a hidden window. The stamp makes a close that repeats within a second
                ' cancel as well.
                Try
                    If oWordDoc.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateMinimize Then
                        oWordDoc.ActiveWindow.WindowState = Microsoft.Office.Interop.Word.WdWindowState.wdWindowStateNormal
                        oWordDoc.Activate()
                        e.Cancel = True
                        mdtLastBeforeClose = Date.Now()
                        Exit Sub
                    End If
                Catch ex As Exception
                End Try


                ' The prompt is shown only for the active document. Otherwise that document is
                ' brought forward and the close cancelled, so the user sees which file the
                ' question refers to.
                If oWordDoc IsNot oWordDoc.Application.ActiveDocument Then
                    If oWordDoc.ActiveWindow.WindowState = Word.WdWindowState.wdWindowStateMinimize Then
                        oWordDoc.ActiveWindow.WindowState = Word.WdWindowState.wdWindowStateNormal
                    End If
                    oWordDoc.Activate()
                    e.Cancel = True
                    mdtLastBeforeClose = Date.Now()
                    Exit Sub
                End If


                Dim oWantToSave As New WantToSave
                ' "%01" in the caption is replaced with "Word" and in the label with the document
                ' name, or "this document" if the name could not be read.
                oWantToSave.Text = oWantToSave.Text.Replace("%01", "Word")
                oWantToSave.Label1.Text = oWantToSave.Label1.Text.Replace("%01", sTitleText)
                ' Stamped both before and after the modal dialog. Close events Word raises while
                ' the dialog is open, or within a second after it closes, then hit the one-second
                ' guard and are cancelled.
                mdtLastBeforeClose = Date.Now()
                oWantToSave.ShowDialog()
                mdtLastBeforeClose = Date.Now()
                iQuestionResult = oWantToSave.Result()

                Try
                    oWantToSave.Dispose()
                Catch ex As Exception
                End Try
                oWantToSave = Nothing

                ' The dialog may have changed focus. The document is reactivated and its window
                ' brought to the front, and DoEvents lets Word process the activation messages in
                ' between.
                If Not oWordDoc Is oWordDoc.Application.ActiveDocument Then
                    oWordDoc.Activate()
                    Try
                        System.Windows.Forms.Application.DoEvents()
                    Catch ex As Exception
                    End Try
                    OLEWindow.BringToFore(oWordDoc.ActiveWindow)
                    Try
                        System.Windows.Forms.Application.DoEvents()
                    Catch ex As Exception
                    End Try
                End If


                Select Case iQuestionResult
                    ' Cancel keeps the document open.
                    Case WantToSave.WantToSaveResult.Cancel
                        e.Cancel = True
                    Case WantToSave.WantToSaveResult.DoNotSave
                        Try
                            ' Marking the document saved stops Word from asking its own save
                            ' question once the close continues.
                            oWordDoc.Saved = True

                            ' undo checkout
                            KHCaseDocs.CaseDoc.UndoCheckout(iEvlavelTrackChangeXMLIndex, sTrackChangeFilename)

                            ' delete any autosave doc
                            Try
                                ClearAutoSaveBackup(sTrackChangeFilename)
                            Catch exAutoSave As Exception
                            End Try

                            Try
                                ' see if there is an existing backup.
                                ClearBackupRecovery(sTrackChangeFilename)
                            Catch exBackup As Exception
                            End Try


                            ' Same keep-running handling as for saved documents. Here Word is
                            ' hidden only when this is the last document, and the reset check is
                            ' not made.
                            If GetUserSetting("KeepWordRunning", "False") = True Then
                                Dim processes() As Process = Process.GetProcessesByName("KHFramework")

                                For i As Integer = 0 To processes.Length - 1
                                    If processes(i).SessionId = Process.GetCurrentProcess().SessionId Then

                                        If oWordDoc.Application.Documents.Count() = 1 Then
                                            oWordDoc.Application.Visible() = False
                                        End If

                                        Try
                                            oWordDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                        Catch ex As Exception
                                        End Try

                                        Try
                                            If Not Me Is Nothing AndAlso Not Me.HostApplication Is Nothing AndAlso _
                                                Not TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Documents Is Nothing Then
                                                If TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Documents.Count > 0 Then
                                                    TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Visible() = True
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try

                                        e.Cancel = True
                                        Exit For
                                    End If
                                Next
                            End If

                        Catch ex As Exception
#If DEBUG Then
                            ' In debug builds the error propagates. Otherwise the handler stamps
                            ' the time and lets the close continue.
                            Throw
#End If
                            mdtLastBeforeClose = Date.Now()
                        End Try
                    Case WantToSave.WantToSaveResult.Save
                        Dim bCheckAzureAuth2 As Boolean = False
                        ' Unlike the earlier check, a False authentication flag here cancels the
                        ' close, as does an invalid connection. The document then stays open with
                        ' its changes.
                        Call CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bCheckAzureAuth2)
                        If bCheckAzureAuth2 = False Then
                            e.Cancel = True
                            Exit Sub
                        End If
                        If CheckConnectionValid(moCaseDoc, Me.HostApplication) = False Then
                            e.Cancel = True
                            Exit Sub
                        End If


                        ' A copy from the SCWP folder is first saved as a new file. It goes under
                        ' LocalApplicationData\Evlavel\WINWORD\Temp\<32 hex digits from a new
                        ' Guid>\ and takes the unversioned name. This way, saving never writes
                        ' over the source.
                        If bCreatingNewFileFromExisting = True Then
                            ' saving a copy from an existing document, so first we need to do a save as
                            Dim sNewFilename As String
                            ' The folder name is a new Guid with its dashes removed, giving a
                            ' fresh folder for each save.
                            sNewFilename = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sOriginalFilename, "Temp", Guid.NewGuid().ToString().Replace("-", ""))
                            Try
                                System.IO.Directory.CreateDirectory(sNewFilename)
                            Catch exCreateFolder As Exception
                            End Try

                            sNewFilename = System.IO.Path.Combine(sNewFilename, KHCaseDocs.CaseDoc.GetUnversionedFilename(sTempFilename))
                            ' ActiveDocument is the document being closed, because the steps above
                            ' refuse to prompt unless it is active.
                            TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.SaveAs2(sNewFilename)
                            sTempFilename = sNewFilename
                        End If

                        ' On a failed save the close is cancelled and the document marked unsaved
                        ' again. The next close attempt will then prompt once more instead of
                        ' losing the changes.
                        If moCaseDoc.SaveDocument(lDocumentID, String.Empty) = False Then
                            e.Cancel = True
                            TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.Saved = False
                        Else
                            ' show saved message
                            Try
                                Dim oSaved As KHCaseDocs.frmSaved
                                ' Shows the saved notice. Any error from it is ignored so the
                                ' close is not held up.
                                oSaved = New KHCaseDocs.frmSaved(250)
                                oSaved.ShowDialog()
                            Catch exSaved As Exception
                            End Try

                            ' undo checkout
                            Try
                                ' After a successful save, the checkout, autosave copy and
                                ' backup-recovery file are cleared for the tracked filename. Each
                                ' step swallows its own errors so one failure does not stop the
                                ' others. The event is not cancelled, so Word goes on to close the
                                ' document.
                                KHCaseDocs.CaseDoc.UndoCheckout(iEvlavelTrackChangeXMLIndex, sTrackChangeFilename)
                            Catch exTrackChanges As Exception
                            End Try

                            ' delete any autosave doc
                            Try
                                ClearAutoSaveBackup(sTrackChangeFilename)
                            Catch exAutoSave As Exception
                            End Try


                            Try
                                ' see if there is an existing backup.
                                ClearBackupRecovery(sTrackChangeFilename)
                            Catch exBackup As Exception
                            End Try


                        End If

                        ' The stamp stops a close event that follows right after the save from
                        ' prompting a second time.
                        mdtLastBeforeClose = Date.Now()

                End Select
        End If

    End Sub

    ''' <summary>
    ''' Fires once after an Excel close is deferred. It discards the timer first so later ticks
    ''' cannot repeat this work.
    ''' </summary>
    Private Sub tpExcelQuit_Tick(sender As Object, e As EventArgs) Handles tpExcelQuit.Tick

        If Not tpExcelQuit Is Nothing Then
            Try
                tpExcelQuit.Stop()
            Catch ex As Exception
            End Try
            Try
                tpExcelQuit.Dispose()
            Catch ex As Exception
            End Try
            tpExcelQuit = Nothing
        End If


        Try
            ' A hidden Excel that still has workbooks is made visible instead of quit. Otherwise
            ' it is quit, whether it is visible or has no workbooks.
            If Not HostApplication.Visible AndAlso HostApplication.Workbooks.Count > 0 Then
                HostApplication.Visible = True
            Else
                Try
                    HostApplication.quit()
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
            ' If the host's state cannot be read, quitting is attempted anyway, and any error from
            ' that is ignored.
            Try
                HostApplication.quit()
            Catch exQuit As Exception
            End Try
        End Try

    End Sub

End Class
