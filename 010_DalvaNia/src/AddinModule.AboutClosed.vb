Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports DalvaNia.BL.Interfacing
Imports DalvaNia.BL
Imports Microsoft.Office.Interop
Imports System.Linq
Imports System.IO
Imports System.Security.Cryptography
Imports ComponentLogon
Imports GalvoNix
Imports GarlaZo

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Runs when the about/settings form closes and acts on its state in one of three ways. If
    ''' Uninstall was chosen, it starts the uninstall batch file and quits Outlook. If the form was
    ''' not cancelled, it writes every option back to the subject-line and DAV settings and may
    ''' queue a background apply of save-case changes on a timer. If it was cancelled, it only drops
    ''' the form. Reprocessing is unpaused on every path that does not quit Outlook.
    ''' </summary>
    Private Sub m_fAbout_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_fAbout.Closed

        ' The flag is read from the form before m_fAbout is cleared, so the timer decision further
        ' down does not need the form.
        Dim bApplySaveCaseChanges As Boolean = False


        Try
            ' A failure here is ignored so that closing the form always goes on to the uninstall
            ' or save steps.
            Globals.SetAddinLocation()
        Catch ex As Exception
        End Try

        'clean up common settings
        If m_fAbout.Uninstall Then
            ' Uninstall was already read from the form, so the reference can be dropped before the
            ' uninstall steps begin.
            m_fAbout = Nothing

            Dim sStartPath As String = ""
            Dim iPos As Integer
            Dim sAssemblyName As String = ""

            Try
                'get path of current running dll so then to uninstall can 
                'call the \UninstallUAC.bat command file that will uninstall
                'all components (running the uninstall that has get RUB.bat file 
                'causes problems when in working folder, e.g. desktop. Also need to
                'run in the uac so that it enters its own uninstall routine.
                sAssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()
                ' This guard keeps the IndexOf call below from running on Nothing.
                If String.IsNullOrEmpty(sAssemblyName) Then sAssemblyName = ""
                ' A full assembly name looks like "DalvaNia, Version=..., Culture=...,
                ' PublicKeyToken=...". Cutting at the first comma leaves just "DalvaNia".
                If (sAssemblyName.IndexOf(",")) >= 0 Then
                    sAssemblyName = sAssemblyName.Substring(0, sAssemblyName.IndexOf(","))
                End If

                Dim oUri As New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
                sStartPath = oUri.LocalPath

                'strip off the dll name
                iPos = sStartPath.LastIndexOf("\")
                ' Cuts at the last backslash so only the folder is kept, for example
                ' "C:\Prog\DalvaNia.dll" becomes "C:\Prog". With no backslash the path is left as
                ' it is.
                If iPos >= 0 Then
                    sStartPath = sStartPath.Substring(0, iPos)
                End If

            Catch ex As Exception

            End Try

            ' The folder is looked for in this order: the add-in DLL's folder, then the process's
            ' current directory, then the 32-bit system folder. Each later source is tried only
            ' while the path is still empty.
            If sStartPath = "" Then
                'could not find path to current dll so get the
                'user working folder, e.g. \desktop
                Try
                    sStartPath = System.IO.Directory.GetCurrentDirectory()
                Catch ex As Exception
                    'dont process workingdirectory if null error
                End Try
            End If


            If sStartPath = "" Then
                'still no valid sStartPath, 
                Try
                    ' SpecialFolder.SystemX86 is the 32-bit system directory. Any failure leaves
                    ' the path empty, and the uninstall is then skipped.
                    sStartPath = System.Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)
                Catch ex As Exception
                    sStartPath = ""
                End Try
            End If

            ' Exit Sub is reached only if both the batch start and Outlook.Quit succeed. Any
            ' exception falls through, so reprocessing is unpaused and Outlook stays open.
            If Not sStartPath = "" Then
                'start the uninstall routine, but only if find the path
                '(working path does not work, e.g. \desktop)
                Try
                    Process.Start(sStartPath & "\" & "UninstallUAC.bat")
                    OutlookCode.objOutlookApp.Quit()
                    Exit Sub
                Catch ex As Exception

                End Try
            End If

            ' Reached only when the uninstall could not be started, so the add-in goes back to
            ' normal work.
            EventHandler.PauseReprocessing = False

            Exit Sub
        End If

        ' Cancelled = False means the user accepted the form. Only then are settings written.
        ' Cancelling leaves all stored settings as they were.
        If m_fAbout.Cancelled = False Then

            Dim sSaveSubjectLineOption As String
            Dim sAppendToSubjectLineOption As String

            ' The encoding is inverted for this option: "0" means set the subject line and "1"
            ' means leave it alone. For the append option, "1" means append.
            If m_fAbout.SetSubjectLine = True Then
                sSaveSubjectLineOption = "0"
            Else
                'dont set subject line
                sSaveSubjectLineOption = "1"
            End If

            If m_fAbout.AppendToExistingSubjectLine = True Then
                sAppendToSubjectLineOption = "1"
            Else
                sAppendToSubjectLineOption = "0"
            End If
            Globals.SaveSubjectLineSettings(sSaveSubjectLineOption, m_fAbout.SubjectLine, sAppendToSubjectLineOption)

            'refresh restore question prompt
            If m_fAbout.RestoreQuestionPrompt = True Then
                'force a reload of dav settings to ensure all setttings present since
                'sometimes settings are disappearing - or previous version
                'of dav settings write deletes settings
                DavSettings.LoadDavSettings()
                ' Settings are reloaded before DONTASK is cleared, so the save writes back a full
                ' set and not only this one key. False brings the restore question back.
                DavSettings.SetDavValue("DONTASK", False)
                DavSettings.SaveDavSettings()

            End If

            'write the 1 setting applydatetoattachments
            If m_fAbout.ApplyEmailDateToAllAttachments = True Then
                ' Boolean options are stored as the strings "True" and "False", not as Boolean
                ' values.
                DavSettings.SetDavValue("USEEMAILDATEFORATT", "True")
            Else
                DavSettings.SetDavValue("USEEMAILDATEFORATT", "False")
            End If


            If m_fAbout.GroupEmailToAction = True Then
                DavSettings.SetDavValue("GROUPEMAILTOACTION", "True")
            Else
                DavSettings.SetDavValue("GROUPEMAILTOACTION", "False")
            End If

            If m_fAbout.AutoNavigateCaseDiary = True Then
                DavSettings.SetDavValue("AUTONAVIGATECASEDIARY", "True")
            Else
                DavSettings.SetDavValue("AUTONAVIGATECASEDIARY", "False")
            End If

            If m_fAbout.StripEmailChain = True Then
                DavSettings.SetDavValue("STRIPEMAILCHAIN", "True")
            Else
                DavSettings.SetDavValue("STRIPEMAILCHAIN", "False")
            End If


            ' When all addresses are ignored, local addresses are marked ignored too, whatever the
            ' local checkbox says. The local checkbox counts only when the "all" option is off.
            If m_fAbout.IgnoreAllAddresses = True Then
                DavSettings.SetDavValue("IGNOREALLADDRESSES", "True")
                DavSettings.SetDavValue("IGNORELOCALADDRESSES", "True")
            Else
                DavSettings.SetDavValue("IGNOREALLADDRESSES", "False")
                If m_fAbout.IgnoreLocalAddresses = True Then
                    DavSettings.SetDavValue("IGNORELOCALADDRESSES", "True")
                Else
                    DavSettings.SetDavValue("IGNORELOCALADDRESSES", "False")
                End If
            End If

            If m_fAbout.UncompleteActionsWithFollowon = True Then
                DavSettings.SetDavValue("UncompleteActionsWithFollowon", "True")
            Else
                DavSettings.SetDavValue("UncompleteActionsWithFollowon", "False")
            End If

            If m_fAbout.UncompleteFutureAppointments = True Then
                DavSettings.SetDavValue("UncompleteFutureAppointments", "True")
            Else
                DavSettings.SetDavValue("UncompleteFutureAppointments", "False")
            End If

            If m_fAbout.WarnPotentiallyMissing = True Then
                DavSettings.SetDavValue("WarnPotentiallyMissing", "True")
            Else
                DavSettings.SetDavValue("WarnPotentiallyMissing", "False")
            End If

            If m_fAbout.ConvertToPDF = True Then
                DavSettings.SetDavValue("CONVERTTOPDF", "True")
            Else
                DavSettings.SetDavValue("CONVERTTOPDF", "False")
            End If

            If m_fAbout.IncludeTrackChanges = True Then
                DavSettings.SetDavValue("INCLUDETRACKCHANGES", "True")
            Else
                DavSettings.SetDavValue("INCLUDETRACKCHANGES", "False")
            End If


            ' Checked in priority order: attachments, then options, then case. If none is ticked,
            ' the value falls back to "Save with Options". For the case choice, "Case" is replaced
            ' by the configured label, so a label of "Matter" stores "Save to Matter".
            If m_fAbout.AutoSaveWithAttToCase = True Then
                DavSettings.SetDavValue("AUTOSAVESENTOPTION", "" & "Save with Attachments")
            Else
                If m_fAbout.AutoSaveWithOptions = True Then
                    DavSettings.SetDavValue("AUTOSAVESENTOPTION", "" & "Save with Options")
                Else
                    If m_fAbout.AutoSaveToCase = True Then
                        DavSettings.SetDavValue("AUTOSAVESENTOPTION", "" & "Save to Case".Replace("Case", KHWPFMatSearch.Globals.CaseLabel))
                    Else
                        DavSettings.SetDavValue("AUTOSAVESENTOPTION", "" & "Save with Options")
                    End If
                End If

            End If


            If m_fAbout.IgnoreImages = False Then
                DavSettings.SetDavValue("IGNOREIMAGES", "False")
            Else
                DavSettings.SetDavValue("IGNOREIMAGES", "True")
            End If

            If m_fAbout.IgnoreImagesAtt = False Then
                DavSettings.SetDavValue("IGNOREIMAGESATT", "False")
            Else
                DavSettings.SetDavValue("IGNOREIMAGESATT", "True")
            End If

            If m_fAbout.IgnoreEmbeddedImagesOnly = False Then
                DavSettings.SetDavValue("IGNOREEMBEDDEDIMAGESONLY", "False")
            Else
                DavSettings.SetDavValue("IGNOREEMBEDDEDIMAGESONLY", "True")
            End If

            ' The minimum image width and height are stored as their string form.
            DavSettings.SetDavValue("IIMINWIDTH", m_fAbout.IIMinWidth.ToString)
            DavSettings.SetDavValue("IIMINHEIGHT", m_fAbout.IIMinHeight.ToString)

            If m_fAbout.ReprocessItemsChanges = True Then
                DavSettings.SetDavValue("ReprocessItemsChanges", "True")
            Else
                DavSettings.SetDavValue("ReprocessItemsChanges", "False")
            End If

            If m_fAbout.ShowSaveNotifications = True Then
                DavSettings.SetDavValue("ShowSaveNotifications", "True")
            Else
                DavSettings.SetDavValue("ShowSaveNotifications", "False")
            End If

            If m_fAbout.TurnOffReprocessing = True Then
                DavSettings.SetDavValue("TurnOffReprocessing", "True")
            Else
                DavSettings.SetDavValue("TurnOffReprocessing", "False")
            End If

            If m_fAbout.SaveCaseCode = True Then
                DavSettings.SetDavValue("SAVECASECODE", "True")
            Else
                DavSettings.SetDavValue("SAVECASECODE", "False")
            End If

            If m_fAbout.SaveClientName = True Then
                DavSettings.SetDavValue("SAVECLIENTNAME", "True")
            Else
                DavSettings.SetDavValue("SAVECLIENTNAME", "False")
            End If

            If m_fAbout.SaveCaseDescription = True Then
                DavSettings.SetDavValue("SAVECASEDESCRIPTION", "True")
            Else
                DavSettings.SetDavValue("SAVECASEDESCRIPTION", "False")
            End If


            ' One save writes all the values set above. Reading them on their own would not show
            ' whether they have been persisted yet.
            DavSettings.SaveDavSettings()

            ' Copied into a local variable because m_fAbout is set to Nothing before the timer is
            ' created.
            If m_fAbout.ApplySaveCaseChanges = True Then
                bApplySaveCaseChanges = True
            End If

        End If


        ' Cleared on both the accepted and the cancelled paths, so the next about click builds a
        ' new form.
        m_fAbout = Nothing


        ' The save-case changes are not applied inside this handler. A timer is scheduled so the
        ' work starts after the form has closed.
        If bApplySaveCaseChanges = True Then


            'delay starting processing in background
            If Not IsNothing(dtApplySaveCaseChanges) Then
                Try
                    dtApplySaveCaseChanges.Interval = 1000000
                Catch ex As Exception
                End Try
                Try
                    dtApplySaveCaseChanges.Stop()
                Catch ex As Exception
                End Try
                Try
                    dtApplySaveCaseChanges.Enabled = False
                Catch ex As Exception
                End Try
                Try
                    dtApplySaveCaseChanges = Nothing
                Catch ex As Exception
                End Try
            End If
            Try
                ' A Windows Forms timer ticks on the UI thread, so the apply step starts about 250
                ' ms after this handler has returned.
                dtApplySaveCaseChanges = New System.Windows.Forms.Timer()
                dtApplySaveCaseChanges.Interval = 250
                dtApplySaveCaseChanges.Start()
            Catch ex As Exception
                ' If creating or starting the timer fails, the same teardown leaves the field as
                ' Nothing so no half-built timer stays behind.
                Try
                    dtApplySaveCaseChanges.Interval = 1000000
                Catch ex1 As Exception
                End Try
                Try
                    dtApplySaveCaseChanges.Stop()
                Catch ex1 As Exception
                End Try
                Try
                    dtApplySaveCaseChanges.Enabled = False
                Catch ex1 As Exception
                End Try
                Try
                    dtApplySaveCaseChanges = Nothing
                Catch ex1 As Exception
                End Try
            End Try
        End If

        ' Reprocessing is unpaused on both the accepted and the cancelled paths.
        EventHandler.PauseReprocessing = False


    End Sub

    Private Sub rbExpCheckforUpdates_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles rbExpCheckforUpdates.OnClick
        ' After a required reset, the data layer, logon and security settings are cleared and
        ' logon is tried again. If the Outlook settings cannot then be loaded, the update check is
        ' skipped.
        If DBManager.MustReset() Then
            AzureEmailAddress = String.Empty
            KHData.FullReset(True)
            LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            Try
                ' A logon failure is ignored here. The settings check that follows decides whether
                ' to go on.
                LogonHandler.LogonToEvlavel("KHFramework")
            Catch
            End Try
            If GetGlobalOutlookSettings() = False Then
                Exit Sub
            End If
        End If
        'only check for updates from the ribbon option
        CheckForUpdatesNow()

    End Sub

    ''' <summary>
    ''' The check runs only when the add-in is both network-deployed as an MSI and updatable.
    ''' Otherwise nothing is shown. Any exception is only written to the debug log, and only if
    ''' logging has been started.
    ''' </summary>
    Private Sub CheckForUpdatesNow()
        Try

            If IsMSINetworkDeployed() And IsMSIUpdatable() Then
                ' A non-empty result is what Process.Start is given to launch the update. An empty
                ' result means no update was found.
                Dim sUpdate As String = CheckForMSIUpdates()
                If String.IsNullOrEmpty(sUpdate) = False Then
                    ' Button2 makes "No" the default, so pressing Enter declines the install.
                    ' ServiceNotification shows the box even when Outlook has no active window.
                    If MessageBox.Show("A new version of the add-in was found. Would you like to install the update?", Globals.ApplicationName, _
                        MessageBoxButtons.YesNo, MessageBoxIcon.Information, _
                        MessageBoxDefaultButton.Button2, MessageBoxOptions.ServiceNotification) = Windows.Forms.DialogResult.Yes Then
                        Process.Start(sUpdate)
                    End If

                Else
                    MessageBox.Show("No new updates found for DalvaNia.", Globals.ApplicationName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            Try
                If BL.Debug.Initialised Then
                    BL.Debug.DebugMessage(ErrorTypeEnum.Release, "Error checking For Updates " & ex.Message)
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The update logic lives in CheckForUpdatesNow, so this button and the ribbon option behave
    ''' the same way.
    ''' </summary>
    Private Sub comBtnCheckForUpdates_Click(ByVal sender As System.Object)
        CheckForUpdatesNow()

    End Sub

    ' the plan is to allow folder to apply e.g. case category
    ' wait until timer interval then check what has been pasted
    ' for appointments if single apt is selected
    ' for infoitems, don't check at the moment until find a way
    ' past the paste and find out what has been pasted and what folder has been pasted in.
    Private Sub adxOutlookEvents_ExplorerBeforeItemPaste(sender As Object, e As ADXOlExplorerBeforeItemPasteEventArgs)
        Dim oAppt As Outlook.AppointmentItem = Nothing

        Try
            ' These guards sit in a Try that swallows errors. If a check throws, the next block's
            ' access fails too and that block exits.
            If OutlookCode.objOutlookApp Is Nothing Then
                Exit Sub
            End If
            If OutlookCode.objOutlookApp.ActiveExplorer Is Nothing Then
                Exit Sub
            End If
        Catch
        End Try

        Try
            ' Only a selection of exactly one item is handled. Zero items or several items end the
            ' handler.
            If OutlookCode.objOutlookApp.ActiveExplorer().Selection.Count <> 1 Then
                Exit Sub
            End If
            ' TryCast gives Nothing for anything that is not an appointment, such as a mail item,
            ' so those pastes are ignored.
            oAppt = TryCast(OutlookCode.objOutlookApp.ActiveExplorer.Selection(1), Outlook.AppointmentItem)
            If oAppt Is Nothing Then
                Exit Sub
            End If
        Catch ex As Exception
            ' On an error the appointment reference is dropped before leaving, so it is not held.
            If oAppt Is Nothing = False Then
                Try
                    oAppt = Nothing
                Catch
                End Try
            End If

            Exit Sub
        End Try

        Try
            ' The appointment goes in the timer's Tag because the tick handler has no other way to
            ' reach it. The 300 ms delay gives the paste time to finish before it is checked.
            tmrItemPasted = New Windows.Forms.Timer
            tmrItemPasted.Tag = oAppt
            tmrItemPasted.Interval = 300
            tmrItemPasted.Enabled = True
            tmrItemPasted.Start()

        Catch ex As Exception
            ' If the timer cannot be set up, the Tag and local reference are cleared first. Then
            ' the same push-out, stop, disable and drop teardown runs, each step guarded on its
            ' own.
            If oAppt Is Nothing = False Then
                If tmrItemPasted Is Nothing = False Then
                    tmrItemPasted.Tag = Nothing
                End If
                Try
                    oAppt = Nothing
                Catch
                End Try
            End If
            Try
                If tmrItemPasted Is Nothing = False Then
                    tmrItemPasted.Interval = 1000000
                End If
            Catch
            End Try
            Try
                If tmrItemPasted Is Nothing = False Then
                    tmrItemPasted.Stop()
                End If
            Catch
            End Try

            Try
                If tmrItemPasted Is Nothing = False Then
                    tmrItemPasted.Enabled = False
                End If
            Catch
            End Try

            Try
                If tmrItemPasted Is Nothing = False Then
                    tmrItemPasted = Nothing
                End If
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' bSuccess is set to False at the start and becomes True only when the statement runs without
    ''' an exception. If no data object can be obtained, it stays False.
    ''' </summary>
    Public Shared Sub SuggestedCaseAssociateSelected(ByVal CaseCode As String, ByVal oSug As LorroRix.CaseAssociateSuggestion, ByRef bSuccess As Boolean)
        bSuccess = False
        Dim sSql As String
        Dim oKHData As KHData = DBManager.GetGalvoNixObject
        If Not oKHData Is Nothing Then
            ' The values fill the "AddSuggestedCaseAssociate" template in this order: case code,
            ' suggestion code, key id as text, then suggestion type.
            sSql = GetSQLStatement("AddSuggestedCaseAssociate", {CaseCode, oSug.Code, oSug.KEYID.ToString, oSug.Type})
            Try

                Call oKHData.ExecuteStatement(sSql, True)
                bSuccess = True
            Catch ex As Exception
            End Try
            ' The data object is released after both success and failure, because the Try above
            ' swallows errors.
            DBManager.KillKHDataObject(oKHData)
            oKHData = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Get Case attachments from DB
    ''' </summary>
    ''' <param name="CaseRef">Case Code to filter attachments by</param>
    ''' <param name="TypeList">Types to filter the documents by</param>
    ''' <param name="Classlist">Categories to filter the statement by</param>
    ''' <param name="Sorting">Sorting to apply to the documents</param>
    ''' <returns>List of Case Attachments found</returns>
    ''' <remarks>Result can be empty list if no documents found or error occured</remarks>
    Private Function GetCaseAttachments(ByVal CaseRef As String, ByVal strExcludeMails As String, ByVal strSearch As String, ByVal TypeList As List(Of LorroRix.CaseDocumentType), ByVal Classlist As List(Of LorroRix.DocumentClass), ByVal Sorting As Integer, ByVal sTempFolder As String) As List(Of LorroRix.CaseAttachment)

        ' Returns an empty list when no data object is available, when the query fails, or when
        ' reading any row fails. A partly filled list is never returned.
        Dim res As List(Of LorroRix.CaseAttachment) = New List(Of LorroRix.CaseAttachment)
        Dim att As LorroRix.CaseAttachment
        Dim sSQL As String
        Dim strCat As String
        Dim strType As String
        Dim oDataRows As DataRowCollection
        Dim currentRow As DataRow
        Dim i As Integer
        Dim KHData As KHData = Nothing
        KHData = DBManager.GetGalvoNixObject()
        If KHData Is Nothing Then
            Return res
        End If
        'list of Docclass selected
        strCat = ""
        ' Joins the codes of the selected classes into a quoted, comma-separated list and doubles
        ' any embedded single quote. For example, "A" and "O'B" give 'A', 'O''B'. If none is
        ' selected, the list is an empty string.
        For Each dc As LorroRix.DocumentClass In Classlist
            If dc.Selected = True Then
                If strCat <> "" Then
                    strCat = strCat & ", "
                End If
                strCat = strCat & "'" & dc.Code.Replace("'", "''") & "'"
            End If
        Next
        'list of argument type selected
        strType = ""
        ' Builds the same kind of list from the selected type descriptions, quoted and escaped the
        ' same way.
        For Each dt As LorroRix.CaseDocumentType In TypeList
            If dt.Selected = True Then
                If strType <> "" Then
                    strType = strType & ", "
                End If
                strType = strType & "'" & dt.Description.Replace("'", "''") & "'"
            End If
        Next
        ' The values fill the "GetCaseDocumentList" template in this order: current handler, case,
        ' mail exclusion, search text, type list, class list, sort code.
        sSQL = GetSQLStatement("GetCaseDocumentList", {LogonHandler.sHandler, CaseRef, strExcludeMails, strSearch, strType, strCat, Sorting.ToString})

        Dim oDS As DataSet = Nothing
        Try
            ' A query failure is swallowed. oDS stays Nothing, and the empty list is returned
            ' after cleanup.
            oDS = KHData.FillDataSetFromStatementWithoutTransaction(sSQL)
        Catch
        End Try

        Try
            If Not oDS Is Nothing Then

                oDataRows = GetFirstRowSetFromDS(oDS)

                ' ToLocalTime treats a date of unspecified kind as UTC, so with an Azure database
                ' the stored times are shifted to local time. Other databases show their dates as
                ' they are.
                Dim isAzureDB As Boolean = NetworkSecurity.IsAzureDatabase

                If Not oDataRows Is Nothing Then

                    For i = 0 To oDataRows.Count - 1
                        currentRow = oDataRows(i)
                        att = New LorroRix.CaseAttachment
                        att.ClassDescription = currentRow("CLASSDESCRIPTION").ToString
                        If isAzureDB Then
                            ' The format is a two-digit day, abbreviated month name, four-digit
                            ' year and 24-hour time with seconds.
                            att.DateEntered = Format(CType(currentRow("DATEENTERED"), Date).ToLocalTime, "dd MMM yyyy HH:mm:ss")
                        Else
                            att.DateEntered = Format(currentRow("DATEENTERED"), "dd MMM yyyy HH:mm:ss")
                        End If

                        ' CInt and CStr throw on a DBNull value. A single bad row sends control to
                        ' the Catch, which throws away every row read so far.
                        att.DiaryID = CInt(currentRow("ACTIONID"))
                        att.DocClass = currentRow("DOCCLASS").ToString
                        att.Document = currentRow("DOCUMENT").ToString
                        If isAzureDB Then
                            att.DocumentDate = Format(CType(currentRow("DOCUMENTDATE"), Date).ToLocalTime, "dd MMM yyyy HH:mm:ss")
                        Else
                            att.DocumentDate = Format(currentRow("DOCUMENTDATE"), "dd MMM yyyy HH:mm:ss")
                        End If

                        att.EnteredBy = currentRow("ENTEREDBY").ToString
                        att.Extension = currentRow("Extension").ToString
                        att.FilePath = currentRow("FILEPATH").ToString
                        att.UNCFilePath = currentRow("UNCFILEPATH").ToString
                        Try
                            ' The temp path is the temp folder plus the file name after the last
                            ' backslash. For example, "\\srv\docs\a.pdf" with "C:\Tmp" gives
                            ' "C:\Tmp\a.pdf". With no backslash, LastIndexOf gives -1, the start
                            ' index is 0, and the whole path is used.
                            att.TempFilePath = sTempFolder & "\" & att.FilePath.Substring(att.FilePath.LastIndexOf("\") + 1)
                        Catch ex As Exception
                        End Try
                        att.Name = currentRow("NAME").ToString
                        att.TrackReference = CStr(currentRow("TRACKREFERENCE"))
                        att.TYPE = currentRow("TYPE").ToString
                        att.VerboseType = currentRow("VerboseType").ToString
                        res.Add(att)
                    Next

                End If

            End If

        Catch ex As Exception

            Try
                If BL.Debug.Initialised Then
                    BL.Debug.DebugMessage(ErrorTypeEnum.Release, "8. Error in GetCaseAttachments " & ex.Message)
                End If
            Catch
            End Try

            ' The Finally block still runs before this value is returned, so the dataset and data
            ' object are released on the error path too.
            Return New List(Of LorroRix.CaseAttachment)

        Finally
            ' Cleanup runs on every path through the Try. The early return for a missing data
            ' object comes before the Try, so there is nothing to release in that case.
            If Not oDS Is Nothing Then
                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
            End If
            DBManager.KillKHDataObject(KHData)
            KHData = Nothing
        End Try

        Return res

    End Function


    ''' <summary>
    ''' Quick case associate based on the passed details
    ''' </summary>    
    Public Shared Sub QuickCaseAssociate(ByVal sName As String, ByVal sForename As String, ByVal sSurname As String, ByVal sAddress As String, ByVal sCode As String, ByVal sEmail As String, ByVal sCaseCode As String, ByVal sType As String, ByRef bSuccess As Boolean)

        ' bSuccess is ByRef and is set only after a data object is obtained. If none is available,
        ' the caller's value is left as it was.
        Dim sSQL As String
        Dim parms() As OleDb.OleDbParameter
        Dim oKHData As KHData = DBManager.GetGalvoNixObject

        If Not oKHData Is Nothing Then
            sSQL = "[dbo].[ky_NETSPQuickCaseAssociate]"
            ' OLE DB binds parameters by position and not by name, so this order must match the
            ' stored procedure's parameter order.
            parms = {New OleDb.OleDbParameter("@NAME", sName), New OleDb.OleDbParameter("@FORENAME", sForename), New OleDb.OleDbParameter("@SURNAME", sSurname), New OleDb.OleDbParameter("@ADDRESS", sAddress), New OleDb.OleDbParameter("@CODE", sCode), New OleDb.OleDbParameter("@EMAIL", sEmail), New OleDb.OleDbParameter("@CASECODE", sCaseCode), New OleDb.OleDbParameter("@AssociateType", sType)}
            Try
                oKHData.ExecuteNonQuery(sSQL, parms, True)
                bSuccess = True
            Catch
                bSuccess = False
            End Try
            ' Released after both success and failure, because the Try above catches every error.
            DBManager.KillKHDataObject(oKHData)
        End If
    End Sub

End Class
