Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports AddinExpress.MSO

Imports Microsoft.Office
Imports Microsoft.Office.Core

Imports Microsoft.Office.Interop
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Interop.PowerPoint

Imports System.Windows.Input
Imports TelleVia
Imports GalvoNix
Imports KHCaseDocs
Imports GarlaZo
Imports LanneVan
Imports System.IO
Imports KHConnectionChecker

Partial Public Class AddinModule
    Inherits ADXAddinModule

    ' The one and only CaseDoc object. Created when an Excel, Word or PowerPoint document is opened i.e. added to
    ' the desktop.


#Region " PowerPoint is Closing "

    ''' <summary>
    ''' Decides whether a closing presentation must be saved back to the store. It also releases the
    ''' checkout and cancels the close whenever authentication, connection or saving fails.
    ''' </summary>
    Private Sub AdxPowerPointAppEvents1_PresentationBeforeClose(ByVal sender As Object, ByVal e As AddinExpress.MSO.ADXPowerPointPresentationBeforeCloseEventArgs)
        Dim osPresentation As PowerPoint.Presentation = Nothing
        Dim nCheckInVersion As Integer = 0
        Dim bTempFilename As Boolean = False
        Dim bEvlavelFilename As Boolean = False
        Dim sFullName As String = String.Empty
        Dim sDocType As String = String.Empty
        Dim sSCWPFolder As String = String.Empty
        Dim nCaseID As Integer = 0
        Dim sFilename As String = String.Empty

        ' Start of ThisPresentation_PresentationClose method. This is run when PowerPoint fires its PresentationClose event.
        Try
            osPresentation = TryCast(e.Presentation, PowerPoint.Presentation)
            If osPresentation Is Nothing Then
                e.Cancel = True
                Return
            End If

            ' Stop the add-in running when the presentation is temp. presentation.
            ' A temporary presentation is used to allow the full setup of the add-in in instances when there is no
            ' currently open file, in which case PowerPoint does not itself create a presentation.
            Try
                If osPresentation IsNot CObj(osPresentation.Application).ActivePresentation Then
                    e.Cancel = True
                    Return
                End If
            Catch
            End Try

            If Not osPresentation Is Nothing Then
                Dim osCustomDataProperties As Object = Nothing
                Dim osCustomDataProperty As Object = Nothing
                Dim nIndex As Integer = 0
                Try
                    'PowerPoint does not have a "DocumentClosing" event so we check to see if there is an
                    'orphaned checked-out document before we close. If there is one we check it back in.
                    osCustomDataProperties = osPresentation.CustomDocumentProperties
                    nIndex = 0
                    With osCustomDataProperties
                        For nIndex = 1 To .Count
                            Try
                                osCustomDataProperty = .item(nIndex)
                                If osCustomDataProperty.Name = "EvlavelTrackReference" Then Exit For

                                If Not osCustomDataProperty Is Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(osCustomDataProperty)
                                    Catch
                                    End Try
                                    osCustomDataProperty = Nothing
                                End If
                            Catch
                                If Not osCustomDataProperty Is Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(osCustomDataProperty)
                                    Catch
                                    End Try
                                    osCustomDataProperty = Nothing
                                End If
                            End Try
                        Next
                    End With

                    ' Only a matching EvlavelTrackReference property survives the loop, because
                    ' every other property is released and cleared as soon as it is checked.
                    ' Without a match, nCaseID stays 0 and sFullName stays empty, and those are
                    ' the values UndoCheckout receives below.
                    If Not osCustomDataProperty Is Nothing Then
                        nCaseID = osCustomDataProperty.Value
                        sFullName = osPresentation.FullName
                    End If
                Catch
                Finally
                    If Not osCustomDataProperty Is Nothing Then
                        Try
                            Marshal.ReleaseComObject(osCustomDataProperty)
                        Catch ex As Exception
                        End Try
                        osCustomDataProperty = Nothing
                    End If
                    If Not osCustomDataProperties Is Nothing Then
                        Try
                            Marshal.ReleaseComObject(osCustomDataProperties)
                        Catch ex As Exception
                        End Try
                        osCustomDataProperties = Nothing
                    End If
                End Try
            End If

            ' If already saved then check the doc back in (undo checkout) and return.
            If osPresentation.Saved Then
                CaseDoc.UndoCheckout(nCaseID, sFullName)
                Return
            End If

            sFilename = osPresentation.FullName
            sDocType = "POWERPOINT"
        Catch
            Return
        End Try

        Dim sDir As String = String.Empty
        Try
            sDir = Path.GetDirectoryName(sFilename)
        Catch ex As Exception
            sDir = String.Empty
        End Try

        ' Any path that is not under the local store folders counts as bTempFilename and closes
        ' without the store prompt. For example, %LOCALAPPDATA%\Evlavel\POWERPOINT\deck.pptx
        ' stays False, while a UNC path or D:\Shared\deck.pptx sets it True.
        If String.IsNullOrEmpty(sDir) Then
            bTempFilename = True
        ElseIf sFilename.IndexOf("\\") = 0 Then
            bTempFilename = True
        ElseIf sFilename.IndexOf(":\") >= 0 Then
            ' The comparison must give 0, meaning the path begins with the local application data
            ' folder, ignoring case.
            If sFilename.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                bTempFilename = True
            ElseIf sFilename.IndexOf("\Evlavel\") < 0 Then
                bTempFilename = True
            ElseIf sFilename.IndexOf("\" & sDocType & "\") < 0 Then
                If sFilename.IndexOf("\AzurePrecedents\") < 0 Then
                    If sFilename.IndexOf("\MoveActionTemp\") < 0 Then
                        bTempFilename = True
                    End If
                End If
            End If
        End If


        If Not bTempFilename Then

            sSCWPFolder = Globals.SCWPFolder
            ' The length check stops Substring from throwing on paths shorter than the SCWP
            ' folder.
            If sFilename.Length >= sSCWPFolder.Length Then
                If sFilename.Substring(0, sSCWPFolder.Length).ToLower = sSCWPFolder.ToLower Then
                    bEvlavelFilename = True
                End If
            End If

        End If

        'raise the SaveDocument event first.
        If Not osPresentation.Saved = MsoTriState.msoTrue AndAlso (Not bTempFilename Or bEvlavelFilename) Then
            ' Save dialog appears
            Dim bHasValidAuthenticationToken As Boolean = False
            Me.CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bHasValidAuthenticationToken)
            If bHasValidAuthenticationToken = False Then
                e.Cancel = True
                Return
            End If
            If Not CheckConnectionValid(moCaseDoc, HostApplication) Then
                If MsgBox("Close this presentation without saving?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Close anyway?") = MsgBoxResult.Yes Then
                    tpPPClose = New Timer
                    tpPPClose.Interval = 10
                    tpPPClose.Start()
                End If
                ' The close is cancelled whichever button is pressed. On Yes, a new 10 ms
                ' tpPPClose timer is started, and this event returns before the timer fires.
                e.Cancel = True
                Return
            End If

            Dim osWantToSave As WantToSave
            Dim osResult As WantToSave.WantToSaveResult
            Dim sName As String = "this presentation"
            Try
                sName = osPresentation.Name
            Catch
            End Try

            ' Just in case the active presentation has changed since we started preparation.
            If Not osPresentation Is osPresentation.Application.ActivePresentation Then
                e.Cancel = True
                Return
            End If

            osWantToSave = New WantToSave
            osWantToSave.Text = osWantToSave.Text.Replace("%01", "Powerpoint")
            osWantToSave.Label1.Text = osWantToSave.Label1.Text.Replace("%01", sName)
            osWantToSave.ShowDialog()
            ' Result is read before Dispose, because the form is not used after that.
            osResult = osWantToSave.Result
            Try
                osWantToSave.Dispose()
            Catch
            End Try
            osWantToSave = Nothing
            Select Case osResult
                Case WantToSave.WantToSaveResult.Cancel
                    e.Cancel = True
                    Return
                Case WantToSave.WantToSaveResult.DoNotSave
                    Try
                        ' Marking the presentation saved stops PowerPoint from showing its own
                        ' save prompt during the close that continues.
                        osPresentation.Saved = MsoTriState.msoTrue
                        CaseDoc.UndoCheckout(nCaseID, sFullName)
                    Catch
                    End Try
                    Exit Select
                Case WantToSave.WantToSaveResult.Save
                    ' We are here meaning that the user has clicked on the save button
                    'Call Drag out function to check out the document from the server if it's a Evlavel document 
                    Dim bSaveHasValidAuthenticationToken As Boolean = False
                    ' Authentication and the connection are checked again after the dialog closes.
                    ' Any failure keeps the presentation open.
                    Me.CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bSaveHasValidAuthenticationToken)
                    If bSaveHasValidAuthenticationToken = False Then
                        e.Cancel = True
                        Return
                    End If
                    If Not CheckConnectionValid(moCaseDoc, HostApplication) Then
                        e.Cancel = True
                        Return
                    End If

                    If bEvlavelFilename Then
                        ' Each save gets its own folder, %LOCALAPPDATA%\Evlavel\POWERPOINT\Temp\
                        ' followed by a 32-character GUID with the dashes removed. This keeps
                        ' repeated saves of the same file name from colliding.
                        Dim sTempFolder As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sDocType, "Temp", System.Guid.NewGuid.ToString.Replace("-", ""))
                        Try
                            System.IO.Directory.CreateDirectory(sTempFolder)
                        Catch
                        End Try
                        sTempFolder = System.IO.Path.Combine(sTempFolder, CaseDoc.GetUnversionedFilename(sFilename))
                        ' This saves ActivePresentation, which was checked above to be
                        ' osPresentation.
                        Dim osDoc As PowerPoint.Presentation = TryCast(Me.HostApplication, PowerPoint.Application).ActivePresentation
                        osDoc.SaveAs(sTempFolder, PpSaveAsFileType.ppSaveAsDefault, MsoTriState.msoTriStateMixed)
                        sFilename = sTempFolder
                    End If

                    If Not moCaseDoc.SaveDocument(nCheckInVersion, String.Empty) Then
                        e.Cancel = True
                        Dim osDoc As PowerPoint.Presentation = TryCast(Me.HostApplication, PowerPoint.Application).ActivePresentation
                        ' The close stays cancelled and the presentation is marked unsaved, so a
                        ' later close asks again.
                        osDoc.Saved = MsoTriState.msoFalse
                        Return
                    Else
                        'open the saved to Evlavel message
                        Try
                            Dim sm As New frmSaved(250)
                            sm.ShowDialog()
                        Catch
                        End Try
                        ' Each clean-up step has its own Try, so a failure in one does not skip
                        ' the others.
                        Try
                            CaseDoc.UndoCheckout(nCaseID, sFullName)
                        Catch
                        End Try
                        Try
                            ClearAutoSaveBackup(sFullName)
                        Catch
                        End Try
                        Try
                            ClearBackupRecovery(sFullName)
                        Catch
                        End Try
                        Exit Select
                    End If
            End Select
        End If

    End Sub

#End Region

#Region "  Restrict Save a Copy function for Excel added through keyboard short cuts "


    ''' <summary>
    ''' F12 is added as a keyboard short cut to restrict Save a Copy function in Excel 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Private Sub AdxKeyboardShortcut1_Action(ByVal sender As Object)

        Try

            Dim objExcel As Excel.Application = TryCast(Me.HostApplication, Excel.Application)
            ' When the host is not Excel, objExcel is Nothing and the call throws into the empty
            ' Catch, so the shortcut does nothing.
            objExcel.CommandBars.ExecuteMso("FileSave")

        Catch ex As Exception

        End Try

    End Sub

#End Region

    Private Sub UpdateWordTags()
        ' Called by Evlavel ribbon tab to Update Word Document Tags on the fly.

        ' This method is called by the "Update Tags" button on the Evlavel tab when Word has focus.
        ' It can be used to:
        ' 1. Repair the existing document e.g. in Norwegian, where quote marks may have been replaced, or
        ' 2. Change tags from old format to NetDocs format e.g. from #BuyerName# to {CLIENT1NAME}.

        Dim sErrors As String = String.Empty
        Dim objWord As Word.Application = Nothing
        Dim objWordDoc As Word.Document = Nothing

        Try


            objWord = TryCast(Me.HostApplication, Word.Application)    'The tags aren't updated from Add and Open Document event because the progressdialog breaks when it is called from Word. 
            If objWord IsNot Nothing Then
                If objWord.ActiveDocument IsNot Nothing Then
                    objWordDoc = objWord.ActiveDocument
                End If
            End If

            If objWordDoc IsNot Nothing Then
                ' If the document is readonly then the tags can not be programatically fixed. Set a warning message.
                Try
                    If objWordDoc.ReadOnly = True Then
                        MsgBox("Your file is Read Only. In order to use this functionality you must first save it locally to your PC and then save it to Evlavel.", MsgBoxStyle.Exclamation, "Cannot Proceed")
                        ' Exit Sub still runs the Finally, so the document reference is released.
                        Exit Sub
                    End If
                Catch ex As Exception
                End Try

                ' The caret position is put back after the tags are rewritten. A value of -1 means
                ' it could not be read, and the caret is left wherever the update put it.
                Dim lPos As Integer = -1

                Try
                    lPos = objWord.Selection.Start
                Catch ex As Exception
                End Try

                CaseDoc.UpdateWordTags(objWordDoc)

                Try
                    If lPos > -1 Then
                        objWord.Selection.SetRange(lPos, lPos)
                    End If
                Catch ex As Exception
                End Try

            End If

        Catch
        Finally

            If objWordDoc IsNot Nothing Then

                Try
                    Marshal.ReleaseComObject(objWordDoc)
                Catch
                End Try

                objWordDoc = Nothing

            End If

            ' Only the local reference is cleared. The Word.Application object is the add-in's
            ' HostApplication, and releasing its wrapper would break later uses of
            ' HostApplication.
            If objWord IsNot Nothing Then
                objWord = Nothing
            End If
        End Try

    End Sub

    Private Sub btnWordUpdateTags_OnClick(sender As Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean)
        UpdateWordTags()
    End Sub

    ''' <summary>
    ''' Copies store documents opened in Word into a new Temp working folder. It then reads their
    ''' store properties, retrying on a timer when the first read fails.
    ''' </summary>
    Private Sub AdxWordAppEvents1_DocumentOpen(ByVal sender As Object, ByVal hostObj As Object)
        ' Handle Evlavel documents in the same manner as other client formats.
        Dim bEvlavelFile As Boolean = False
        Dim sSCWPFolder As String = String.Empty
        Dim sFullName As String = String.Empty
        Dim sPath As String = String.Empty
        Dim sNewPath As String = String.Empty

        If Not hostObj Is Nothing Then
            Try

                sFullName = hostObj.FullName
                sPath = sFullName

                ' Add a list of 'allowed' paths that include the AzurePrecedents root directory,
                ' to ensure that Azure documents maybe dumped in this directory any additional
                ' configurable sub folders (such as 'Banks' or 'Insurance, if that's really what
                ' they send us) wil be supported automatically without requiring any software
                ' upgrades.
                Dim bTempFilename As Boolean = False
                Dim sDocType = "WINWORD"
                Dim sDir As String = String.Empty
                Try
                    sDir = Path.GetDirectoryName(sPath)
                Catch ex As Exception
                    sDir = String.Empty
                End Try

                If String.IsNullOrEmpty(sDir) Then
                    bTempFilename = True
                ElseIf sPath.IndexOf("\\") = 0 Then
                    bTempFilename = True
                ElseIf sPath.IndexOf(":\") >= 0 Then
                    If sPath.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                        bTempFilename = True
                    ElseIf sPath.IndexOf("\Evlavel\") < 0 Then
                        bTempFilename = True
                    ElseIf sPath.IndexOf("\" & sDocType & "\") < 0 Then
                        If sPath.IndexOf("\AzurePrecedents\") < 0 Then
                            If sPath.IndexOf("\MoveActionTemp\") < 0 Then
                                bTempFilename = True
                            End If
                        End If
                    End If
                End If


                'Drag out should happen when the open normal is used manually from windows explorer normal click
                'Drag out should not happen when the open click is done normally. The word word add in click is to be used for this.
                If Not bTempFilename Then

                    sSCWPFolder = SCWPFolder()

                    '********************************************************************************************************  
                    sNewPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sDocType, "Temp", System.Guid.NewGuid.ToString.Replace("-", ""))
                    If sPath.Length >= sSCWPFolder.Length Then
                        If sPath.Substring(0, sSCWPFolder.Length).ToLower = sSCWPFolder.ToLower Then
                            bEvlavelFile = True
                        End If
                    End If

                    If bEvlavelFile Then
                        Dim sNewFile As String = sNewPath
                        Try
                            System.IO.Directory.CreateDirectory(sNewFile)
                        Catch
                        End Try
                        sNewFile = System.IO.Path.Combine(sNewFile, CaseDoc.GetUnversionedFilename(sPath))
                        ' A .doc file is closed unsaved, copied to the new path and reopened from
                        ' the copy. Other formats are re-saved to the new path by Word, so the
                        ' open document moves there.
                        If System.IO.Path.GetExtension(sPath).ToLower <> ".doc" Then
                            CType(hostObj, Word.Document).SaveAs2(sNewFile)
                        Else
                            Try
                                CType(hostObj, Word.Document).Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                            Catch
                            End Try
                            Marshal.ReleaseComObject(hostObj)
                            NetworkSecurity.FileCopy(sPath, sNewFile)

                            ' hostObj now refers to the reopened copy, so the property lookup
                            ' below reads the copy and not the released original.
                            hostObj = CType(Me.HostApplication, Word.Application).Documents.Open(sNewFile)
                        End If
                        sPath = sNewFile
                    End If

                End If
            Catch ex As Exception
            End Try
            '********************************************************************************************************

        End If

        ' sNewPath is set only when the path passed the store-path checks, so other documents
        ' skip property retrieval entirely. A path starting with sNewPath means the document was
        ' just moved into its new Temp folder.
        If Not String.IsNullOrEmpty(sNewPath) Then
            If sPath.IndexOf(sNewPath, 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                Try
                    If Not RetrieveEvlavelDocProperties(hostObj, sFullName) Then
                        Dim RKPParams As New RetrieveEvlavelPropertiesClass
                        RKPParams.FullName = sFullName
                        RKPParams.Attempt = 5
                        ' The parameters travel in the timer's Tag, and each open gets its own
                        ' timer. The first tick comes after 1000 ms.
                        Dim oTimer As New Windows.Forms.Timer With {.Tag = RKPParams}
                        AddHandler oTimer.Tick, AddressOf mtGetEvlavelProperties_Tick
                        oTimer.Interval = 1000
                        oTimer.Start()
                    End If
                Catch
                End Try
            Else
                sNewPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "MoveActionTemp")
                If sPath.IndexOf(sNewPath, 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                    Try
                        ' This is a move action, the properties are retrieved using just the filename.
                        sFullName = Path.GetFileName(sFullName)
                        Dim RKPParams As New RetrieveEvlavelPropertiesClass
                        RKPParams.FullName = sFullName
                        RKPParams.Attempt = 5
                        Dim oTimer As New Windows.Forms.Timer With {.Tag = RKPParams}
                        AddHandler oTimer.Tick, AddressOf mtGetEvlavelProperties_Tick
                        oTimer.Interval = 1000
                        oTimer.Start()
                    Catch
                    End Try
                End If
            End If

        End If

    End Sub

End Class
