' Shortly after add-in startup, scans the current user's Evlavel Recovery folder once for leftover
' documents and lets the user reopen or clear them in the current Office host. The startup handler
' creates a 100 ms timer and, when auto-save is enabled, an auto-save timer. The first tick
' subscribes to CaseDoc.SetFileAsTrackReference and slows the timer to 4 s. The next tick disposes
' the timer and runs the scan: files older than 14 days are deleted, the rest are filtered by host
' extensions, and the user is prompted. Word recoveries are moved through the clipboard into a
' tracked or new document. Excel and PowerPoint recoveries are opened from a copy in a sibling
' Recovered folder.
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports System.IO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop


Partial Public Class AddinModule
    Inherits ADXAddinModule

#Region "Timers"


    ''' <summary>
    ''' Runs as a two-step handshake driven by the timer field, then a one-time scan. The first
    ''' successful tick only registers the event handler. The following tick tears the timer down
    ''' and scans the folder.
    ''' </summary>
    Private Sub mtCheckRecoveryFiles_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mtCheckRecoveryFiles.Tick
        If mtCheckRecoveryFiles IsNot Nothing Then
            ' First phase: the subscription is retried on every tick until it succeeds, and the
            ' scan below is not reached before then.
            If mbSetFileAsTrackReferenceHandlerSet = False Then
                Try
                    AddHandler KHCaseDocs.CaseDoc.SetFileAsTrackReference, AddressOf SetFileAsTrackReference
                Catch
                    ' The subscription failed, so the timer keeps running at its current interval
                    ' and the next tick tries again.
                    Return
                End Try
                mbSetFileAsTrackReferenceHandlerSet = True
                ' After subscribing, the scan waits one more tick. For example, 100 ms to the
                ' first tick plus 4000 ms gives the scan at about 4.1 s after startup.
                mtCheckRecoveryFiles.Interval = 4000
                Return
            Else
                ' The timer is stopped, disposed and cleared before the scan. Without this, the
                ' message boxes below would leave the timer free to fire again and re-enter this
                ' handler.
                Try
                    mtCheckRecoveryFiles.Stop()
                Catch
                End Try
                Try
                    mtCheckRecoveryFiles.Dispose()
                Catch ex As Exception
                End Try
                mtCheckRecoveryFiles = Nothing
            End If
        End If
        Try
            ' There is no point scanning without a host to open files in. An exception from this
            ' check is swallowed and the scan continues.
            If Me.HostApplication Is Nothing Then Return
        Catch
        End Try

        ' Get local app data
        Dim sAppData As String = String.Empty
        Dim sRecoveryFolder As String = String.Empty
        Dim sBackupFolder As String = String.Empty
        Try


            ' Resolves to LocalAppData\Evlavel\Recovery for the current user. A missing folder, or
            ' any exception from the path lookup, ends the tick with nothing to recover.
            sAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            sRecoveryFolder = Path.Combine(sAppData, "Evlavel", "Recovery")

            If Directory.Exists(sRecoveryFolder) = False Then Return

            sBackupFolder = sRecoveryFolder & "Backup"

        Catch
            Return
        End Try

        ' At most one flag can be true. When none is, the extension filters below are skipped and
        ' every surviving file counts, but the Open branch later returns before showing a dialog.
        Dim bWord As Boolean = (TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application)
        Dim bExcel As Boolean = (TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application)
        Dim bPower As Boolean = (TypeOf Me.HostApplication Is Microsoft.Office.Interop.PowerPoint.Application)

        Dim bFilesFound As Boolean = False

        ' run backup on seperate thread
        Dim tRecoveryCheck As New System.Threading.Thread(AddressOf mtHandleRecoveryFiles)
        ' The apartment must be set before Start because it cannot be changed once the thread
        ' runs. The thread runs alongside the folder listing below, and nothing here waits for it.
        tRecoveryCheck.SetApartmentState((System.Threading.ApartmentState.STA))
        tRecoveryCheck.Start()

        ' Starts as an empty array, so a failed listing yields no files and no prompt.
        Dim sFiles() As String = {}
        Try
            If Directory.Exists(sRecoveryFolder) Then
                sFiles = Directory.GetFiles(sRecoveryFolder)
            End If
        Catch ex As Exception
        End Try

        ' Each file is first aged out, then filtered by host. Clearing sFile only marks this entry
        ' as not counting; the sFiles array, which the Cancel branch reuses, keeps every path.
        For Each sFile As String In sFiles

            Try

                If File.Exists(sFile) Then

                    ' A file whose last write is more than 14 days old is deleted and not offered.
                    ' For example, a file last written 15 days ago has a cutoff one day in the
                    ' past.
                    If File.GetLastWriteTime(sFile).AddDays(14) < Date.Now Then
                        GarlaZo.NetworkSecurity.DeleteFileHard(sFile)
                        sFile = String.Empty
                    End If

                Else
                    sFile = String.Empty
                End If
            Catch ex As Exception
                ' A file that vanished, cannot be inspected or cannot be deleted is treated as
                ' absent.
                sFile = String.Empty
            End Try


            If String.IsNullOrEmpty(sFile) = False Then

                ' Get file extension 
                Dim sExt As String = String.Empty
                Try
                    ' Lowering the extension makes the comparison case-insensitive. A failure
                    ' leaves sExt empty, which matches no list and drops the file when the host is
                    ' known.
                    sExt = Path.GetExtension(sFile).ToLower
                Catch
                End Try
                ' Only documents the current host can open count toward the prompt: .doc, .docx
                ' and .rtf for Word, .xls, .xlsx and .csv for Excel, .ppt and .pptx for
                ' PowerPoint.
                If bWord Then
                    If (sExt = ".doc" Or sExt = ".docx" Or sExt = ".rtf") = False Then
                        sFile = String.Empty
                    End If

                ElseIf bExcel Then
                    If (sExt = ".xls" Or sExt = ".xlsx" Or sExt = ".csv") = False Then
                        sFile = String.Empty
                    End If

                ElseIf bPower Then
                    If (sExt = ".ppt" Or sExt = ".pptx") = False Then
                        sFile = String.Empty
                    End If

                End If

            End If

            If String.IsNullOrEmpty(sFile) = False Then
                bFilesFound = True
            End If


        Next

        ' Yes falls to Case Else and opens a file picker. No leaves every file in place. Cancel
        ' offers to clear the folder.
        If bFilesFound Then
            Select Case MsgBox("We found one or more documents in your Evlavel Recovery folder. Do you wish to open one of these documents?",
                               vbYesNoCancel + MsgBoxStyle.Question,
                               "We Recovered unsaved Evlavel Documents")

                Case MsgBoxResult.No
                    Return

                Case MsgBoxResult.Cancel
                    If MsgBox("Remove all documents from your Evlavel Recovery Folder?", vbYesNo, "Clear Evlavel Recovery Folder") = MsgBoxResult.Yes Then


                        ' Repeats the age check, then deletes only files whose extension matches
                        ' the current host, so another Office host's recoveries stay for that
                        ' host. Paths already deleted in the first pass fail File.Exists and are
                        ' skipped.
                        For Each sFile As String In sFiles

                            Try

                                If File.Exists(sFile) Then

                                    If File.GetLastWriteTime(sFile).AddDays(14) < Date.Now Then
                                        GarlaZo.NetworkSecurity.DeleteFileHard(sFile)
                                        sFile = String.Empty
                                    End If

                                Else
                                    sFile = String.Empty
                                End If
                            Catch ex As Exception
                                sFile = String.Empty
                            End Try


                            If String.IsNullOrEmpty(sFile) = False Then

                                ' Get file extension 
                                Dim sExt As String = String.Empty
                                Try
                                    sExt = Path.GetExtension(sFile).ToLower
                                Catch
                                End Try


                                ' With no recognised host none of these branches run, and nothing
                                ' beyond aged files is removed.
                                If bWord Then
                                    If (sExt = ".doc" Or sExt = ".docx" Or sExt = ".rtf") Then
                                        Try
                                            GarlaZo.NetworkSecurity.DeleteFileHard(sFile)
                                        Catch
                                        End Try

                                    End If
                                ElseIf bExcel Then
                                    If (sExt = ".xls" Or sExt = ".xlsx" Or sExt = ".csv") Then
                                        Try
                                            GarlaZo.NetworkSecurity.DeleteFileHard(sFile)
                                        Catch
                                        End Try

                                    End If
                                ElseIf bPower Then
                                    If (sExt = ".ppt" Or sExt = ".pptx") Then
                                        Try
                                            GarlaZo.NetworkSecurity.DeleteFileHard(sFile)
                                        Catch
                                        End Try

                                    End If


                                End If

                            End If

                        Next


                    End If


                Case Else

                    ' Open file dialog
                    Dim oFD As OpenFileDialog = Nothing
                    Try
                        oFD = New OpenFileDialog
                        oFD.CheckPathExists = True
                        ' File existence is not checked and the name starts as *.*, so a typed
                        ' name that does not exist comes back as is. Opening it then fails and is
                        ' reported by one of the error boxes below.
                        oFD.CheckFileExists = False
                        oFD.InitialDirectory = sRecoveryFolder
                        oFD.FileName = "*.*"
                        If bWord Then
                            oFD.Filter = "Word Documents|*.docx;*.doc;*.rtf"
                        ElseIf bExcel Then
                            oFD.Filter = "Excel Spreadsheets|*.xlsx;*.xls;*.csv"
                        ElseIf bPower Then
                            oFD.Filter = "PowerPoint Presentations|*.pptx;*.ppt"
                        Else
                            ' No host type matched, so there is nothing to open the file in;
                            ' Finally still disposes the dialog.
                            Return
                        End If

                        Dim sNewFile As String = String.Empty

                        If oFD.ShowDialog = Windows.Forms.DialogResult.OK Then

                            ' Get the file
                            sNewFile = oFD.FileName

                        Else
                            Return
                        End If

                        If String.IsNullOrEmpty(sNewFile) Then
                            Return
                        End If

                        ' check if file is a evlavel document
                        Dim iDocListItemID As Integer = 0
                        If bWord Then


                            ' Open file temporary to read custom properties
                            Dim oDoc As Microsoft.Office.Interop.Word.Document
                            ' The recovery file is opened only to copy its whole content to the
                            ' clipboard and to read its EvlavelTrackReference property. It is
                            ' then closed without saving, and the content is pasted into the real
                            ' target.
                            oDoc = TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Documents.Open(sNewFile)
                            oDoc.Select()
                            TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Selection().Copy()
                            Dim oCDPS As Object = Nothing
                            Dim oCDP As Object = Nothing
                            Try
                                oCDPS = oDoc.CustomDocumentProperties
                                oCDP = oCDPS.Item("EvlavelTrackReference")
                                ' The property value is converted to Integer implicitly. A missing
                                ' or non-numeric value throws, which is swallowed here and leaves
                                ' the ID at 0.
                                iDocListItemID = oCDP.Value
                            Catch
                            Finally
                                ' Both property wrappers are released in Finally, even when the
                                ' lookup throws, so no references to them outlive this block.
                                If oCDP IsNot Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(oCDP)
                                    Catch ex As Exception
                                    End Try
                                    oCDP = Nothing
                                End If
                                If oCDPS IsNot Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(oCDPS)
                                    Catch ex As Exception
                                    End Try
                                    oCDPS = Nothing
                                End If
                            End Try
                            Try
                                ' Closing without saving leaves the recovery file unmodified; its
                                ' content now lives only on the clipboard.
                                oDoc.Close(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                            Catch
                            End Try
                            Try
                                Marshal.ReleaseComObject(oDoc)
                            Catch
                            End Try
                            Dim oLi As KHDocumentSelector.DSDocumentListItem = Nothing
                            ' The Integer is used as a condition. Any non-zero ID opens the linked
                            ' list item, and the resulting ActiveDocument becomes the paste
                            ' target; with 0 a new blank document is the target.
                            If iDocListItemID Then

                                ' Get LI object from database and register it
                                oLi = KHDocumentSelector.DSDocumentListItem.GetDocument(iDocListItemID)
                                OpenWordDocumentFromListItem(oLi)
                                oDoc = TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument()

                            Else
                                oDoc = TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Documents.Add()

                            End If
                            oDoc.Activate()
                            oDoc.Select()
                            ' Pastes over the target's whole content, because Select on a Document
                            ' selects its contents. The clipboard is then cleared, so whatever the
                            ' user had copied earlier is lost.
                            TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Selection().Paste()
                            System.Windows.Forms.Clipboard.Clear()

                            Marshal.ReleaseComObject(oDoc)
                            oDoc = Nothing
                            Try
                                ' The recovery file is deleted only after the paste. Any earlier
                                ' exception jumps to the outer Catch and leaves the file in the
                                ' folder for another attempt.
                                GarlaZo.NetworkSecurity.DeleteFileHard(sNewFile)
                            Catch
                            End Try

                        ElseIf bExcel Then

                            ' For example, LocalAppData\Evlavel\Recovery gives
                            ' LocalAppData\Evlavel\Recovered.
                            Dim sRecoveredFolder As String = Path.Combine(Path.GetDirectoryName(sRecoveryFolder), "Recovered") ' folder permanent temporary files will be saved to, so they don't get backed up
                            ' The folder is created on demand; a failure here is reported by the
                            ' outer Catch.
                            If Directory.Exists(sRecoveredFolder) = False Then
                                Directory.CreateDirectory(sRecoveredFolder)
                            End If
                            Dim oFile As Excel.Workbook = Nothing
                            Try
                                Try
                                    ' open file in 'recovered folder' so it doesn't need to saved
                                    File.Copy(sNewFile, Path.Combine(sRecoveredFolder, Path.GetFileName(sNewFile)), True)
                                    ' The copy overwrites any file of the same name in Recovered.
                                    ' The workbook is opened from that copy, so the original in
                                    ' Recovery can be deleted while the workbook stays open.
                                    oFile = TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).Workbooks.Open(Path.Combine(sRecoveredFolder, Path.GetFileName(sNewFile)))
                                    oFile.Activate()
                                    ' Deletion comes last, so if the copy or the open throws, the
                                    ' original stays in Recovery.
                                    GarlaZo.NetworkSecurity.DeleteFileHard(sNewFile)
                                Catch ex As Exception
                                    MsgBox("The recovered document could not be opened." & vbNewLine & vbNewLine & ex.Message, vbExclamation, "Evlavel Recovery")
                                End Try
                            Finally
                                If oFile IsNot Nothing Then
                                    Try
                                        ' Only the .NET wrapper is released; the workbook itself
                                        ' stays open in Excel for the user.
                                        Marshal.ReleaseComObject(oFile)
                                    Catch
                                    End Try
                                    oFile = Nothing
                                End If
                            End Try

                            Try
                                ' The warning appears only when the original is gone, meaning the
                                ' copy was opened and the delete succeeded. After a failed copy or
                                ' open the file still exists, and only the error box is shown.
                                If File.Exists(sNewFile) = False Then
                                    MsgBox("WARNING" & vbNewLine & vbNewLine & _
                                            "We opened a recovery copy of this file. It was not saved successfully to Evlavel the last time you worked on it." & vbNewLine & vbNewLine & _
                                            "We recommend that, before doing anything else, you first save this document to Evlavel or save it to Evlavel using the ""Save to Evlavel"" button as a new version of an existing document.", vbInformation, "You opened a recovered document")
                                End If
                            Catch
                            End Try

                        ElseIf bPower Then

                            ' Follows the same flow as the Excel branch, using a PowerPoint
                            ' presentation instead of a workbook.
                            Dim sRecoveredFolder As String = Path.Combine(Path.GetDirectoryName(sRecoveryFolder), "Recovered") ' folder permanent temporary files will be saved to, so they don't get backed up
                            If Directory.Exists(sRecoveredFolder) = False Then
                                Directory.CreateDirectory(sRecoveredFolder)
                            End If
                            Dim oFile As PowerPoint.Presentation = Nothing
                            Try
                                Try
                                    ' open file in 'recovered folder' so it doesn't need to saved
                                    File.Copy(sNewFile, Path.Combine(sRecoveredFolder, Path.GetFileName(sNewFile)), True)
                                    oFile = TryCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).Presentations.Open(Path.Combine(sRecoveredFolder, Path.GetFileName(sNewFile)))
                                    ' PowerPoint's Windows collection is 1-based, so this
                                    ' activates the first window of the opened presentation.
                                    oFile.Windows(1).Activate()
                                    GarlaZo.NetworkSecurity.DeleteFileHard(sNewFile)
                                Catch ex As Exception
                                    MsgBox("The recovered document could not be opened." & vbNewLine & vbNewLine & ex.Message, vbExclamation, "Evlavel Recovery")
                                End Try
                            Finally
                                If oFile IsNot Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(oFile)
                                    Catch
                                    End Try
                                    oFile = Nothing
                                End If
                            End Try

                            Try
                                If File.Exists(sNewFile) = False Then
                                    MsgBox("WARNING" & vbNewLine & vbNewLine & _
                                            "We opened a recovery copy of this file. It was not saved successfully to Evlavel the last time you worked on it." & vbNewLine & vbNewLine & _
                                            "We recommend that, before doing anything else, you first save this document to Evlavel or save it to Evlavel using the ""Save to Evlavel"" button as a new version of an existing document.", vbInformation, "You opened a recovered document")
                                End If
                            Catch
                            End Try

                        End If

                    Catch ex As Exception
                        ' Catches anything the branches do not handle themselves, such as a
                        ' failing Word open or paste, and reports it rather than letting it escape
                        ' the timer event.
                        MsgBox("The recovered document could not be opened." & vbNewLine & vbNewLine & ex.Message, vbExclamation, "Evlavel Recovery")
                    Finally
                        If oFD IsNot Nothing Then
                            Try
                                ' Reached on every exit path, including the early Returns after
                                ' the dialog is created.
                                oFD.Dispose()
                            Catch
                            End Try
                            oFD = Nothing
                        End If
                    End Try

            End Select
        End If

    End Sub
    ''' <summary>
    ''' Runs once the host has finished loading the add-in. It starts the recovery timer and, when
    ''' auto-save is enabled, sets up the auto-save timer.
    ''' </summary>
    Private Sub AddinModule_AddinStartupComplete(sender As System.Object, e As System.EventArgs) Handles Me.AddinStartupComplete

        ' getting DH on dispatcher's thread
        oDH = New KHCaseDocs.DispatcherHost()
        mtCheckRecoveryFiles = New Timer
        ' The short interval makes the first tick come soon after startup. The tick handler raises
        ' it to 4000 ms once its event subscription succeeds.
        mtCheckRecoveryFiles.Interval = 100
        mtCheckRecoveryFiles.Start()

        AddHandler KHCaseDocs.CaseDoc.AutoSaveSettingChanged, AddressOf AutoSaveSettingChanged
        If KHCaseDocs.CaseDoc.AutoSave <> KHCaseDocs.CaseDoc.AutoSaveSettings.None Then
            Try
                ' Any existing auto-save timer is stopped and disposed before it is replaced, so
                ' two auto-save timers never run at once.
                If mtAutoSaveTimer IsNot Nothing Then
                    Try
                        mtAutoSaveTimer.Stop()
                    Catch
                    End Try
                    Try
                        mtAutoSaveTimer.Dispose()
                    Catch
                    End Try
                    mtAutoSaveTimer = Nothing
                End If
                mtAutoSaveTimer = New Timer()
                ' AutoSaveInterval is in minutes; for example, 5 gives 5 * 60000 = 300000 ms. An
                ' exception while creating or starting the timer is swallowed, and auto-save then
                ' does not run.
                mtAutoSaveTimer.Interval = KHCaseDocs.CaseDoc.AutoSaveInterval * 60000
                mtAutoSaveTimer.Start()
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Shows the About form modally, passing the host application together with this assembly's
    ''' product name and version string.
    ''' </summary>
    Public Sub About()
        Dim frm As New KHCaseDocs.frmAbout(Me.HostApplication, My.Application.Info.ProductName, My.Application.Info.Version.ToString)
        frm.ShowDialog()
    End Sub

End Class
