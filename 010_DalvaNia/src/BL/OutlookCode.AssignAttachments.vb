Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports System.Xml
Imports LorroRix
Imports GalvoNix
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace BL
    Partial Friend Class OutlookCode

        ''' <summary>
        ''' Files the given attachment items, mail items and read receipts into one case's diary.
        ''' Each item is saved to its own temp folder and listed as entries, optionally shown in the
        ''' document picker, then imported as one or several diary entries. Returns False when the
        ''' matter can't be found, the user cancels, or a step fails, and True once every item has
        ''' been gone through. strCurrentAction holds the last step reached, and bDeleteMail returns
        ''' the delete choice of the last item. Every early exit first releases oKHData and stops
        ''' and drops the picker window's timers.
        ''' </summary>
        Public Shared Function DoAssignAttachments(ByVal oOwnerWindow As System.Windows.Window, ByVal hOwnerHwnd As IntPtr, ByVal sSentItem As String, ByVal oMailItems As List(Of AttachmentObject), ByVal oItems As List(Of AttachmentObject), ByVal oReadReceipts As List(Of AttachmentObject), ByVal sSelectedMatter As String, ByVal sSelectedActionCode As String, ByVal bUseAutoSaveSentOptions As Boolean, ByVal bForSend As Boolean, ByVal nControlTag As Integer, ByRef strCurrentAction As String, ByRef bDeleteMail As Boolean) As Boolean

            ' Holds the cursor that was showing before the wait cursor is set in the
            ' options-dialog path. It stays Nothing in every other path. So the restore at the end
            ' of each mail item only acts after that dialog ran, and it is reset there for the
            ' next item.
            Dim oCursor As System.Windows.Forms.Cursor = Nothing
            ' Set only by the follow-on lookup below. It is worked out once per call, from the
            ' action chosen on entry. Before every mail-item import, single or multiple, it then
            ' forces bSetComplete to False.
            Dim bHasFollowOnActions As Boolean = False
            ' The data object is taken before any check so that each exit path has one to release.
            ' It is released before each import and fetched again when the next mail item or read
            ' receipt starts, so it is not the same object for the whole call.
            Dim oKHData As GalvoNix.KHData = DBManager.GetGalvoNixObject()

            Dim tStartTicks As Long = DateTime.Now.Ticks

            Dim sSelectedMatterName As String
            Dim sSelectedMatterDesc As String

            Dim oRDOAtts As Object = Nothing
            Dim oAtts As Outlook.Attachments = Nothing
            Dim oRDOAtt As Object = Nothing
            Dim nCntr As Integer
            Dim sFinalPath As String
            Dim sEmailId As String
            ' Starts empty and is replaced by the run timestamp below. Every per-item folder name
            ' is this stem plus "_" and a running number.
            Dim sTempFolder As String = ""
            ' Running item number shared by mail items and read receipts. It only feeds the folder
            ' suffix, so the first item of the call lands in the stem's "_1" folder.
            Dim nFilesSaved As Integer
            Dim sSavePath As String
            Dim sActualFileName As String
            ' Rebuilt for each item. It collects the entries for the picker or the filter, and it
            ' is what the import functions receive. After the picker closes, it is replaced by the
            ' picker's own list.
            Dim keepAttachments As List(Of AttachmentEntry)
            ' Stays Nothing unless GetMatterNumber is called and fills it. It is handed unchanged
            ' to both mail-item import functions.
            Dim xml As System.Xml.XmlDocument = Nothing
            ' Nothing until the first entry needs it. After that, every entry of every item in the
            ' call shares the same list.
            Dim colDocumentClasses As List(Of DocumentClass) = Nothing
            Dim colDefaultWorktypes As List(Of WorkType)
            Dim colDefaultAttWorktypes As List(Of WorkType)
            Dim colTemplateActions As List(Of TemplateAction)
            Dim colTemplateActionsAtts As List(Of TemplateAction)
            Dim oAType As AttachmentEntry
            Dim oTAction As TemplateAction
            Dim oTWorktype As WorkType
            Dim bSavedOK As Boolean
            Dim sErrMsg As String
            Dim sMessage As String
            Dim nAttachments As Integer
            Dim sDefaultWorkTypeActionCode As String
            Dim sDefaultWorkTypeWorkType As String
            Dim sSelectedWorkType As String
            Dim sDefaultWorkTypeAttWorkType As String = String.Empty
            Dim sDefaultWorkTypeAttActionCode As String = String.Empty
            Dim sCurrentHandler As String
            Dim sCurrentTeam As String
            Dim sEntryID As String = String.Empty
            Dim sFromAddress As String
            Dim sTo As String = String.Empty
            Dim sCC As String = String.Empty
            Dim sBCC As String = String.Empty
            Dim sEmailSubject As String = String.Empty
            Dim sEmailBody As String = String.Empty
            Dim dReceivedDate As Date
            Dim dSentDate As Date
            Dim bPostOnly As Boolean
            Dim nTimeToPost As Integer
            Dim bUseFileDate As Boolean
            Dim bSingleAction As Boolean
            Dim bSetComplete As Boolean
            Dim bSetGenerated As Boolean
            Dim sFileReference As String
            Dim dSelDate As DateTime
            ' Mode for the whole call, taken from AUTOSAVESENTOPTION or forced by nControlTag: 1
            ' for save to case, 2 for save with attachments, 3 for save with options. It is set
            ' before the loops and never changed by them, so every item and receipt takes the same
            ' branch. Only 1 and 3 are tested below, so 2 and the default 0 behave alike.
            Dim nWithOptions As Integer
            Dim sAutoSentOption As String = ""
            Dim nSelectedItemCount As Integer
            Dim dsClass As DataSet
            Dim drClass As DataRow
            Dim sSubjectTest As String = ""
            Dim Q1 As AssignToCaseQuestion
            Dim bIgnoreImages As Boolean
            Dim bIgnoreEmbeddedImagesOnly As Boolean
            Dim iIIMinWidth As Integer
            Dim iIIMinHeight As Integer
            Dim bStripEmailMailChain As Boolean
            Dim bUseEmailDateForActualFileName As Boolean
            Dim bGroupEmailToAction As Boolean
            Dim bChainStripped As Boolean
            Dim bAllowAssignToClosed As Boolean
            Dim strOriginalSubject As String = String.Empty
            Dim nCntr2 As Integer
            Dim SaveQuestion As frmSaveEmailQuestion
            Dim oReportItem As Outlook.ReportItem
            Dim sAttachments As String

            ' strCurrentAction is ByRef, so the caller can read the last step name even when the
            ' function returns early.
            strCurrentAction = "Prepare to assign"
            Dim objAList As List(Of Object)
            ' oAtt is declared at function level. The copy loops over oItems and oMailItems and
            ' the main filing loop all use it, and after the main loop it still refers to the last
            ' item processed.
            Dim oAtt As AttachmentObject
            Try
                ' Any exception here ends the call before the item lists are looked at.
                Globals.SetAddinLocation()
            Catch ex As Exception
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                MsgBox("Error preparing assignment" & vbNewLine & strCurrentAction & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & vbNewLine & vbNewLine & ex.Message, vbExclamation, "Cannot assign")
                Return False
            End Try

            strCurrentAction = "Get Selected Matter"
            Try
                ' Only the local copy changes, since the parameter is ByVal. The caller's string
                ' is untouched.
                sSelectedMatter = CheckString(sSelectedMatter)
            Catch ex As Exception
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                MsgBox("Error getting selected matter" & vbNewLine & strCurrentAction & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & vbNewLine & vbNewLine & ex.Message, vbExclamation, "Cannot assign")
                Return False
            End Try

            strCurrentAction = "Get Temp Root"
            Try
                ' The run timestamp, to the second, is the stem of every item folder name in this
                ' call.
                sTempFolder = Format(Now, "yyyyMMddHHmmss")
            Catch ex As Exception
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                MsgBox(strCurrentAction & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & vbNewLine & vbNewLine & ex.Message, vbExclamation, "Cannot assign")
                Return False
            End Try

            nSelectedItemCount = 0

            Try

                ' A Nothing list is treated as a caller error. After the usual release of the data
                ' object and picker timers, the call ends with False and no message.
                If oItems Is Nothing Then
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If
                    Return False
                End If

                If oReadReceipts Is Nothing Then
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If
                    Return False
                End If
                ' The total counts attachment items, read receipts and, when given, extra mail
                ' items. oItems and oReadReceipts must not be Nothing; oMailItems may be.
                nSelectedItemCount = oItems.Count + oReadReceipts.Count
                If oMailItems IsNot Nothing Then
                    nSelectedItemCount += oMailItems.Count
                End If
            Catch ex As Exception
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                MsgBox("Nothing to assign - 001 - Please try again", vbInformation, "Cannot assign")
                Return False
            End Try

            ' Example: oItems and oReadReceipts both empty with oMailItems Nothing give 0 + 0 = 0,
            ' so the user sees the 002 message.
            If nSelectedItemCount = 0 Then 'the calling code should not have allowed for selected emails below zero

                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                MsgBox("Nothing to assign - 002 - Please try again", vbInformation, "Cannot assign")
                Return False

            End If

            strCurrentAction = "Get Handler From Login"
            Dim oCurrentHandler As DataRow = Nothing
            Dim oCurrentHandlerT As DataSet = Nothing

            Try
                ' The handler code and team are looked up once and kept in shared fields for later
                ' calls. No matching row, or a failed query, is shown to the user as a login
                ' failure.
                If String.IsNullOrEmpty(msCurrentHandlerCode) Then
                    sMessage = Globals.GetSQLStatement("GetHandlerFromLogin", IOManager.GetHandlerLogon())
                    oCurrentHandlerT = oKHData.FillDataSetFromStatementWithoutTransaction(sMessage)
                    oCurrentHandler = oCurrentHandlerT.Tables(0).Rows(0)
                    msCurrentHandlerCode = oCurrentHandler("CODE").ToString
                    msCurrentHandlerTeam = oCurrentHandler("TEAM").ToString
                End If
                sCurrentHandler = msCurrentHandlerCode
                sCurrentTeam = msCurrentHandlerTeam
            Catch ex As Exception
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If

                Try
                    ' The failure step name is recorded so the caller can tell this exit apart
                    ' from the other False returns.
                    strCurrentAction = "Get Handler From Login Failed"
                Catch
                End Try
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                MsgBox("Login to Evlavel failed." & vbNewLine & vbNewLine & "Please log on the the main Evlavel application before you use this functionality." & vbNewLine & vbNewLine & "Please Note: If Evlavel gives you the option to link your login to your Windows ID, please check this option before using the Outlook Integration.", vbExclamation, "Cannot login to Evlavel")
                Return False
            Finally
                ' This Finally also runs after the Catch's Return. The dataset is therefore
                ' disposed on both the success path and the failure path.
                If oCurrentHandlerT IsNot Nothing Then
                    Try
                        oCurrentHandlerT.Dispose()
                    Catch
                    End Try
                    oCurrentHandlerT = Nothing
                End If
            End Try

            strCurrentAction = "Get ""Allow Assign To Closed"""
            ' The flag is only passed to the matter picker. A preselected matter is not checked
            ' against it in this function.
            bAllowAssignToClosed = AllowAssignToClosed(oKHData)

            strCurrentAction = "Get Email Action"

            ' When either cached value is missing, the action code is seeded before GetEmailAction
            ' is called, and the local copies take the cached values only when it returns True.
            ' When both are already cached, the local copies take them directly.
            If msDefaultAttWorktype Is Nothing Or msDefaultAttActionCode Is Nothing Then

                ' The shared code field is overwritten with this fixed value before the lookup. If
                ' GetEmailAction returns False, the local copies stay String.Empty while the
                ' shared field keeps the fixed value. The next call repeats the lookup whenever
                ' either shared field is still Nothing.
                msDefaultAttActionCode = "ADMKD"

                If GetEmailAction(oKHData, msDefaultAttWorktype, msDefaultAttActionCode) = True Then
                    sDefaultWorkTypeAttWorkType = msDefaultAttWorktype
                    sDefaultWorkTypeAttActionCode = msDefaultAttActionCode
                End If

            Else
                sDefaultWorkTypeAttWorkType = msDefaultAttWorktype
                sDefaultWorkTypeAttActionCode = msDefaultAttActionCode
            End If

            ' Unlike the attachment block, this one has no Else. The copies into the local
            ' variables happen unconditionally a few lines down, so after a failed lookup the
            ' locals hold whatever the shared fields hold.
            If msDefaultWorktype Is Nothing Or msDefaultActionCode Is Nothing Then

                msDefaultActionCode = "EMI"

                If GetEmailAction(oKHData, msDefaultWorktype, msDefaultActionCode) = True Then
                    sDefaultWorkTypeWorkType = msDefaultWorktype
                    sDefaultWorkTypeActionCode = msDefaultActionCode
                End If

            End If

            ' An empty action code from the caller falls back to "EMI" before the comparison
            ' below. A failed attachment lookup leaves the attachment code empty, so it can never
            ' match.
            If String.IsNullOrEmpty(sSelectedActionCode) Then
                sSelectedActionCode = "EMI"
            End If

            ' If the chosen action is the attachment action, the mail defaults switch to the
            ' attachment work type and action. Because shared fields change, this also holds for
            ' later calls.
            If sSelectedActionCode = sDefaultWorkTypeAttActionCode Then
                msDefaultWorktype = sDefaultWorkTypeAttWorkType
                msDefaultActionCode = msDefaultAttActionCode
            End If

            ' From here on, these two locals, not the shared fields, drive the mail work type
            ' list, the mail action list and the mail's own entry.
            sDefaultWorkTypeWorkType = msDefaultWorktype
            sDefaultWorkTypeActionCode = msDefaultActionCode

            strCurrentAction = "Check for follow on actions"
            ' When this setting is on and the selected action has follow-on actions, the diary
            ' entries are never set complete, whatever the user chose.
            If DavSettings.GetDavValue("UncompleteActionsWithFollowon") = "True" Then

                'check for followon actions to selected action
                Dim drFollowOn As DataRow = Nothing
                Dim dsFollowOn As DataSet = Nothing
                Try

                    ' The follow-on query is keyed only on the action code, not on the matter. Any
                    ' returned row counts, while a Nothing dataset, no table or no rows leave the
                    ' flag False.
                    sMessage = Globals.GetSQLStatement("FollowOnActions", sSelectedActionCode)
                    dsFollowOn = oKHData.FillDataSetFromStatementWithoutTransaction(sMessage)
                    If dsFollowOn IsNot Nothing Then
                        If dsFollowOn.Tables IsNot Nothing Then
                            If dsFollowOn.Tables.Count > 0 Then
                                If dsFollowOn.Tables(0).Rows IsNot Nothing Then
                                    If dsFollowOn.Tables(0).Rows.Count > 0 Then
                                        bHasFollowOnActions = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                Catch ex As Exception
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    MsgBox("Error in DoAssignAttachments, GetEmailAction: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                    Return False
                Finally
                    If dsFollowOn IsNot Nothing Then
                        Try
                            dsFollowOn.Dispose()
                        Catch
                        End Try
                        dsFollowOn = Nothing
                    End If
                End Try
            End If

            strCurrentAction = "Get Document Classes"
            drClass = Nothing
            dsClass = Nothing

            strCurrentAction = "Check Subject"
            Try

                sSubjectTest = ""

                ' sSubjectTest joins all trimmed subjects, each after a "-": subjects "A" and "B "
                ' give "-A-B". In this function it is only passed to GetMatterNumber.
                For Each oAttSItem In oItems
                    ' For an attachment item the Redemption subject wins. The original mail's
                    ' subject is used only when there is no Redemption object, and an item with
                    ' neither adds nothing to the joined text.
                    If oAttSItem.oRDOItem Is Nothing Then

                        If oAttSItem.oOrgMailItem IsNot Nothing Then

                            sSubjectTest = sSubjectTest & "-" & CheckString(oAttSItem.oOrgMailItem.Subject).Trim

                        End If

                    Else

                        sSubjectTest = sSubjectTest & "-" & CheckString(oAttSItem.oRDOItem.Subject).Trim

                    End If
                Next

                For Each oAttRR In oReadReceipts
                    ' Each read receipt entry must carry a report item. If one does not, the
                    ' exception lands in the Catch below and the call ends with the
                    ' checking-subject message.
                    sSubjectTest = sSubjectTest & "-" & CheckString(oAttRR.oReportItem.Subject).Trim
                Next

                If oMailItems IsNot Nothing Then
                    For Each oAttMI In oMailItems
                        sSubjectTest = sSubjectTest & "-" & CheckString(oAttMI.oMailItem.Subject).Trim
                    Next
                End If

            Catch ex As Exception
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                MsgBox("Error checking subject" & vbNewLine & strCurrentAction & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & vbNewLine & vbNewLine & ex.Message, vbExclamation, "Cannot assign")
                Return False
            End Try

            Dim bAutoNavToCaseDiary As Boolean = DavSettings.GetDavValue("AUTONAVIGATECASEDIARY") = "True"

            ' Each of these three settings must read exactly "True"; any other text, including a
            ' missing value, turns it off. The strip and email-date values are only starting
            ' points, because the picker, the save question or auto-save replaces them per item.
            If DavSettings.GetDavValue("STRIPEMAILCHAIN") = "True" Then
                bStripEmailMailChain = True
            Else
                bStripEmailMailChain = False
            End If

            If DavSettings.GetDavValue("USEEMAILDATEFORATT") = "True" Then
                bUseEmailDateForActualFileName = True
            Else
                bUseEmailDateForActualFileName = False
            End If

            ' Only the Redemption user-property scan reads this flag. The Outlook link lookup
            ' reads the setting again by itself.
            If DavSettings.GetDavValue("GROUPEMAILTOACTION") = "True" Then
                bGroupEmailToAction = True
            Else
                bGroupEmailToAction = False
            End If

            ' --- Get actual name for existing matter case code
            strCurrentAction = "Get Selected Matter"
            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Start selecting Matter")
            If String.IsNullOrEmpty(sSelectedMatter) Then
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "   No preselected matter")
            Else
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "   Preselected matter: " & sSelectedMatter)
            End If
            ' With a preselected matter nothing is asked of the user here. xml stays Nothing,
            ' because GetMatterNumber is not called.
            If sSelectedMatter <> "" Then

                ' A preselected matter skips the matter picker. nControlTag = 2 always forces mode
                ' 3, the options dialog. Otherwise the mode comes from AUTOSAVESENTOPTION, but
                ' only when auto-save options are used. When they aren't, nWithOptions keeps its
                ' default of 0: attachments are still saved and the save question path is taken.
                sSelectedMatterName = sSelectedMatter
                If nControlTag = 2 Then
                    nWithOptions = 3
                Else
                    If bUseAutoSaveSentOptions Then
                        sAutoSentOption = DavSettings.GetDavValue("AUTOSAVESENTOPTION")

                        If sAutoSentOption = "Save with Attachments" Then
                            ' Mode 2 is never tested by name below, so it takes the same path as
                            ' the default 0: attachments are listed and the picker is not shown.
                            nWithOptions = 2
                        ElseIf sAutoSentOption = "Save with Options" Then
                            nWithOptions = 3
                        ElseIf sAutoSentOption = "Save to Case".Replace("Case", KHWPFMatSearch.Globals.CaseLabel) Or sAutoSentOption = "Save to Case" Then
                            ' Example: with a case label of "Matter", both "Save to Matter" and
                            ' the literal "Save to Case" select mode 1.
                            nWithOptions = 1
                        Else
                            ' Any other value, including an empty setting, falls back to the
                            ' options dialog rather than to saving without it.
                            nWithOptions = 3
                        End If
                    End If
                End If
            Else

                Try
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "   Call GetMatterNumber")
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "       Before Call, nControlTag = " & nControlTag.ToString)
                    Dim tStart As Long = DateTime.Now.Ticks
                    ' Without a preselected matter the user picks one. The joined subjects are
                    ' passed in, and nWithOptions and xml are logged after the call.
                    sSelectedMatterName = WDManager.GetMatterNumber(oOwnerWindow, hOwnerHwnd, sSubjectTest, bAllowAssignToClosed, nControlTag, nWithOptions, xml)
                    Dim tEnd As Long = DateTime.Now.Ticks
                    ' The name is passed through CheckString before it is tested for emptiness and
                    ' logged.
                    sSelectedMatterName = CheckString(sSelectedMatterName)
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "       After Call, nControlTag = " & nControlTag.ToString)
                    If String.IsNullOrEmpty(sSelectedMatterName) Then
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "       sMatter is empty")
                    Else
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "       sMatter = " & sSelectedMatterName)
                    End If
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "       nWithOptions = " & nWithOptions.ToString)

                Catch ex As Exception
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "   Call to GetMatterNumber Failed")
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "       " & ex.Message)
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    MsgBox("Error in DoAssignAttachments, GetMatterNumber: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                    Return False
                End Try

            End If

            ' An empty result here means no matter was chosen; the call ends with False and no
            ' message.
            If sSelectedMatterName = "" Then
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                Return False
            End If

            ' Any value other than "False", including a missing one, turns the image filter on.
            If DavSettings.GetDavValue("IGNOREIMAGES") = "False" Then
                bIgnoreImages = False
            Else
                bIgnoreImages = True
            End If
            If DavSettings.GetDavValue("IGNOREEMBEDDEDIMAGESONLY") = "False" Then
                bIgnoreEmbeddedImagesOnly = False
            Else
                bIgnoreEmbeddedImagesOnly = True
            End If

            ' Minimum image size used by the image filter. An empty or overflowing value gives
            ' 1000. Val reads the leading number and rounding goes away from zero: "640.5" gives
            ' 641. Text with no leading number gives 0, which keeps every image.
            If String.IsNullOrEmpty(DavSettings.GetDavValue("IIMINWIDTH")) Then
                iIIMinWidth = 1000
            Else
                Try
                    iIIMinWidth = CInt(Math.Round(Val(DavSettings.GetDavValue("IIMINWIDTH")), 0, MidpointRounding.AwayFromZero))
                Catch
                    iIIMinWidth = 1000
                End Try
            End If

            ' Height takes the same fallbacks as width: an empty or overflowing setting gives
            ' 1000, and text with no leading number gives 0.
            If String.IsNullOrEmpty(DavSettings.GetDavValue("IIMINHEIGHT")) Then
                iIIMinHeight = 1000
            Else
                Try
                    iIIMinHeight = CInt(Math.Round(Val(DavSettings.GetDavValue("IIMINHEIGHT")), 0, MidpointRounding.AwayFromZero))
                Catch
                    iIIMinHeight = 1000
                End Try
            End If

            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 1")
            strCurrentAction = "Get Client Name and Description"
            Dim drMatter As DataRow = Nothing
            Dim dsMatter As DataSet = Nothing
            Try

                ' The description shown in the picker is built from the first row only: trimmed
                ' client name, " / ", trimmed description. Example: "C1 " and " D1" give "C1 /
                ' D1". Any further rows are ignored.
                sMessage = Globals.GetSQLStatement("ClientNameAndDescription", sSelectedMatterName)
                dsMatter = oKHData.FillDataSetFromStatementWithoutTransaction(sMessage)

                sSelectedMatterDesc = ""
                If dsMatter IsNot Nothing Then
                    If dsMatter.Tables IsNot Nothing Then
                        If dsMatter.Tables.Count > 0 Then
                            If dsMatter.Tables(0).Rows IsNot Nothing Then
                                If dsMatter.Tables(0).Rows.Count > 0 Then
                                    drMatter = dsMatter.Tables(0).Rows(0)
                                    sSelectedMatterDesc = drMatter("CLNAME").ToString.Trim & " / " & drMatter("Description").ToString.Trim
                                End If
                            End If
                        End If
                    End If
                End If

                ' A matter with no client and description row counts as not found. The call then
                ' ends with False and no message.
                If sSelectedMatterDesc = "" Then
                    sSelectedMatterName = ""
                End If

            Catch ex As Exception
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 2 error getting matter description " & vbNewLine & ex.Message)
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                MsgBox("Error in DoAssignAttachments, ClientNameAndDescription: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Return False
            Finally
                If dsMatter IsNot Nothing Then
                    Try
                        dsMatter.Dispose()
                    Catch
                    End Try
                    dsMatter = Nothing
                End If
            End Try

            If sSelectedMatterName = "" Then
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 3 smatter is false")
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If

                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                Return False
            End If

            strCurrentAction = "Default Work Type"
            drClass = Nothing
            dsClass = Nothing
            Try

                ' The matter's own default work type is read first, because both work type lists
                ' below are queried with it as their second argument.
                sMessage = Globals.GetSQLStatement("DefaultWorkType", sSelectedMatterName)
                dsClass = oKHData.FillDataSetFromStatementWithoutTransaction(sMessage)
                ' The matter must have a default work type row. Without one, Rows(0) throws and
                ' the call ends with an error message.
                drClass = dsClass.Tables(0).Rows(0)
                sSelectedWorkType = drClass("CSWKTCODE")
                dsClass.Dispose()

            Catch ex As Exception
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 4 worktype error " & vbNewLine & ex.Message)
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                MsgBox("Error in DoAssignAttachments, DefaultWorkType: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Return False
            Finally
                If dsClass IsNot Nothing Then
                    Try
                        dsClass.Dispose()
                    Catch
                    End Try
                    dsClass = Nothing
                End If
            End Try

            strCurrentAction = "List Default Worktypes"
            drClass = Nothing
            dsClass = Nothing
            colDefaultWorktypes = New System.Collections.Generic.List(Of WorkType)
            Try
                ' The mail list is keyed on the mail default work type and, below, the attachment
                ' list on the attachment work type, both together with the matter's work type.
                ' Each row with a non-empty code becomes one entry, in query order.
                sMessage = Globals.GetSQLStatement("WorkTypes", sDefaultWorkTypeWorkType, sSelectedWorkType)
                dsClass = oKHData.FillDataSetFromStatementWithoutTransaction(sMessage)
                For nCntr = 0 To dsClass.Tables(0).Rows.Count - 1
                    drClass = dsClass.Tables(0).Rows(nCntr)
                    ' Rows with an empty WKCODE are left out of the work type list.
                    If drClass("WKCODE") <> "" Then
                        oTWorktype = New WorkType
                        oTWorktype.WKCODE = drClass("WKCODE")
                        oTWorktype.WKDESC = drClass("WKDESC")
                        colDefaultWorktypes.Add(oTWorktype)
                    End If
                Next

            Catch ex As Exception
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 5 list worktypes error " & vbNewLine & ex.Message)
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                MsgBox("Error in DoAssignAttachments, WorkTypes: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Return False
            Finally
                If dsClass IsNot Nothing Then
                    Try
                        dsClass.Dispose()
                    Catch
                    End Try
                    dsClass = Nothing
                End If
            End Try

            drClass = Nothing
            dsClass = Nothing
            colDefaultAttWorktypes = New System.Collections.Generic.List(Of WorkType)
            Try
                ' The same list for attachments, built from the attachment work type.
                sMessage = Globals.GetSQLStatement("WorkTypes", sDefaultWorkTypeAttWorkType, sSelectedWorkType)
                dsClass = oKHData.FillDataSetFromStatementWithoutTransaction(sMessage)
                For nCntr = 0 To dsClass.Tables(0).Rows.Count - 1
                    drClass = dsClass.Tables(0).Rows(nCntr)
                    If drClass("WKCODE") <> "" Then
                        oTWorktype = New WorkType
                        oTWorktype.WKCODE = drClass("WKCODE")
                        oTWorktype.WKDESC = drClass("WKDESC")
                        colDefaultAttWorktypes.Add(oTWorktype)
                    End If
                Next

            Catch ex As Exception
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 6" & vbNewLine & ex.Message)
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                MsgBox("Error in DoAssignAttachments, WorkTypes: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Return False
            Finally
                If dsClass IsNot Nothing Then
                    Try
                        dsClass.Dispose()
                    Catch
                    End Try
                    dsClass = Nothing
                End If
            End Try

            strCurrentAction = "TemplateActions"
            drClass = Nothing
            dsClass = Nothing
            colTemplateActions = New System.Collections.Generic.List(Of TemplateAction)
            Try

                sMessage = Globals.GetSQLStatement("SelectActionCodes", sSelectedMatterName, sDefaultWorkTypeWorkType, "")
                dsClass = oKHData.FillDataSetFromStatementWithoutTransaction(sMessage)
                ' With no action codes for the matter, a single empty entry keeps the list from
                ' being empty. Otherwise the default action comes first, then the rest in query
                ' order, with empty codes skipped. Example: rows X, EMI, empty and Y with default
                ' EMI give EMI, X, Y.
                If dsClass.Tables(0).Rows.Count = 0 Then
                    oTAction = New TemplateAction
                    oTAction.ActionCode = ""
                    oTAction.Desc = ""
                    colTemplateActions.Add(oTAction)
                End If

                For nCntr = 0 To dsClass.Tables(0).Rows.Count - 1
                    drClass = dsClass.Tables(0).Rows(nCntr)
                    ' A default code that appears in several rows is added once per row, so
                    ' duplicates sit together at the front. A default code that appears in no row
                    ' leaves the list starting with the other codes.
                    If drClass("ACTIONCODE") = sDefaultWorkTypeActionCode Then
                        oTAction = New TemplateAction
                        oTAction.ActionCode = drClass("ACTIONCODE")
                        oTAction.Desc = drClass("DESC")
                        colTemplateActions.Add(oTAction)
                    End If
                Next

                For nCntr = 0 To dsClass.Tables(0).Rows.Count - 1
                    drClass = dsClass.Tables(0).Rows(nCntr)
                    Select Case drClass("ACTIONCODE")
                        Case "", sDefaultWorkTypeActionCode
                        Case Else
                            oTAction = New TemplateAction
                            oTAction.ActionCode = drClass("ACTIONCODE")
                            oTAction.Desc = drClass("DESC")
                            colTemplateActions.Add(oTAction)
                    End Select
                Next

            Catch ex As Exception
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 7" & vbNewLine & ex.Message)
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                MsgBox("Error in DoAssignAttachments, SelectActionCodes: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Return False
            Finally
                If dsClass IsNot Nothing Then
                    Try
                        dsClass.Dispose()
                    Catch
                    End Try
                    dsClass = Nothing
                End If
            End Try
            drClass = Nothing
            dsClass = Nothing
            ' Built like the mail list, but attachment entries take this one. A matter can
            ' therefore offer different actions for the mail file and for its attachments.
            colTemplateActionsAtts = New System.Collections.Generic.List(Of TemplateAction)
            Try

                sMessage = Globals.GetSQLStatement("SelectActionCodes", sSelectedMatterName, sDefaultWorkTypeAttWorkType, "")
                dsClass = oKHData.FillDataSetFromStatementWithoutTransaction(sMessage)
                ' Same ordering rule for attachments, using the attachment default action.
                If dsClass.Tables(0).Rows.Count = 0 Then
                    oTAction = New TemplateAction
                    oTAction.ActionCode = ""
                    oTAction.Desc = ""
                    colTemplateActionsAtts.Add(oTAction)
                End If

                For nCntr = 0 To dsClass.Tables(0).Rows.Count - 1
                    drClass = dsClass.Tables(0).Rows(nCntr)
                    If drClass("ACTIONCODE") = sDefaultWorkTypeAttActionCode Then
                        oTAction = New TemplateAction
                        oTAction.ActionCode = drClass("ACTIONCODE")
                        oTAction.Desc = drClass("DESC")
                        colTemplateActionsAtts.Add(oTAction)
                    End If
                Next

                For nCntr = 0 To dsClass.Tables(0).Rows.Count - 1
                    drClass = dsClass.Tables(0).Rows(nCntr)
                    Select Case drClass("ACTIONCODE")
                        Case "", sDefaultWorkTypeAttActionCode
                        Case Else
                            oTAction = New TemplateAction
                            oTAction.ActionCode = drClass("ACTIONCODE")
                            oTAction.Desc = drClass("DESC")
                            colTemplateActionsAtts.Add(oTAction)
                    End Select
                Next

            Catch ex As Exception
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 8" & vbNewLine & ex.Message)
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
                MsgBox("Error in DoAssignAttachments, SelectActionCodes: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Return False
            Finally
                If dsClass IsNot Nothing Then
                    Try
                        dsClass.Dispose()
                    Catch
                    End Try
                    dsClass = Nothing
                End If
            End Try

            Dim tClearTempStart As Long = DateTime.Now.Ticks
            Dim tClearTempTime As Long = DateTime.Now.Ticks
            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 9 clear temp files")
            strCurrentAction = "clear temp files"
            Try
                Dim subdirectoryEntries() As String = Nothing
                Try
                    ' Every subfolder of the temp folder is cleared before this run saves
                    ' anything. This also covers folders left by mail items of earlier runs, since
                    ' a mail item's folder is not cleared after its import. Failures are ignored
                    ' so that one locked file doesn't stop the filing.
                    subdirectoryEntries = Directory.GetDirectories(Globals.EvlavelTempFolderPath)
                Catch ex As Exception
                End Try
                If subdirectoryEntries IsNot Nothing Then
                    For Each subdirectory In subdirectoryEntries
                        If System.IO.Directory.Exists(subdirectory.ToString) Then
                            Try
                                Globals.ClearFolder(subdirectory.ToString, True, 2)
                            Catch
                            End Try
                        End If
                    Next subdirectory
                End If
            Catch ex As Exception
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 10 clear temp files" & vbNewLine & ex.Message)
            End Try
            tClearTempTime = DateTime.Now.Ticks
            Dim tClearTempEnd As Long = DateTime.Now.Ticks
            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 11 clear temp files")

            ' --- Iterate through the Outlook collection of selected items
            strCurrentAction = "Process Items - Start"
            nFilesSaved = 0

            If oItems Is Nothing Then
                strCurrentAction = "Process Items - oItems Is Nothing!"
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 12 oitems is nothing")
            End If

            ' The two lists are copied into one list so that a single loop files both kinds. An
            ' exception while copying is only logged; the loop then files the items copied so far.
            objAList = New List(Of Object)
            If oItems IsNot Nothing Then
                Try
                    For Each oAtt In oItems
                        objAList.Add(oAtt)
                    Next
                Catch ex As Exception
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 13 error iterating through oItems" & vbNewLine & ex.Message)
                End Try
            End If
            If oMailItems IsNot Nothing Then
                Try
                    For Each oAtt In oMailItems
                        objAList.Add(oAtt)
                    Next
                Catch ex As Exception
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 14 error iterating through oMailItems" & vbNewLine & ex.Message)
                End Try
            End If

            ' Attachment items and mail items are filed in one pass, oItems first and then
            ' oMailItems. Read receipts follow in their own loop.
            For Each oAtt In objAList

                ' SaveFailed is reset for each item. It is set only when a single-entry import
                ' fails.
                oAtt.SaveFailed = False
                ' On the first pass the object fetched at the top is still live. On later passes
                ' the previous item's import has released it, so a fresh one is taken here.
                If oKHData Is Nothing Then
                    oKHData = DBManager.GetGalvoNixObject()
                End If

                Dim oRDOMail As Object = Nothing
                Dim oOLMail As Outlook.MailItem = Nothing
                Dim sSentStamp As String = String.Empty
                Dim sMessageHash As String = String.Empty
                Dim sCaseReference As String = String.Empty
                Dim sSiteGuid As String = String.Empty
                Dim oMLP As Outlook.PropertyAccessor = Nothing
                ' The original mail's accessor is preferred over the mail item's. An item with
                ' neither gives no accessor, and every property read below is then skipped.
                Try
                    If oAtt.oOrgMailItem IsNot Nothing Then
                        oMLP = oAtt.oOrgMailItem.PropertyAccessor
                    ElseIf oAtt.oMailItem IsNot Nothing Then
                        oMLP = oAtt.oMailItem.PropertyAccessor
                    End If
                Catch ex As Exception
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 14 error getting Property Accessor" & vbNewLine & ex.Message)
                End Try

                Try
                    If oMLP IsNot Nothing Then

                        ' Each custom property is read under its X- prefixed name first, then
                        ' under the bare name.
                        sSiteGuid = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                        If String.IsNullOrEmpty(sSiteGuid) Then
                            sSiteGuid = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                        End If
                    End If
                Catch ex As Exception
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 15 error getting Site Guid" & vbNewLine & ex.Message)
                End Try

                ' An item with no stored site GUID is treated as coming from this site. Sent
                ' stamp, message hash and case reference are read only for items of this site; for
                ' other sites they stay empty.
                If String.IsNullOrEmpty(sSiteGuid) Then
                    sSiteGuid = SiteGuid
                End If

                If sSiteGuid = SiteGuid Then
                    Try
                        If oMLP IsNot Nothing Then
                            sSentStamp = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                            If String.IsNullOrEmpty(sSentStamp) Then
                                sSentStamp = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                            End If
                        End If
                    Catch ex As Exception
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 16 error getting Sent Stamp" & vbNewLine & ex.Message)
                    End Try

                    Try
                        If oMLP IsNot Nothing Then
                            sMessageHash = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                            If String.IsNullOrEmpty(sMessageHash) Then
                                sMessageHash = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                            End If
                        End If
                    Catch ex As Exception
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 17 error getting Message Hashcode" & vbNewLine & ex.Message)
                    End Try

                    Try
                        If oMLP IsNot Nothing Then
                            sCaseReference = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                            If String.IsNullOrEmpty(sCaseReference) Then
                                sCaseReference = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                            End If
                        End If
                    Catch ex As Exception
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 18 error getting Message CaseReference" & vbNewLine & ex.Message)
                    End Try

                End If

                ' The property accessor is released here; a fresh one is fetched for the link
                ' lookup.
                If oMLP IsNot Nothing Then
                    Try
                        Marshal.ReleaseComObject(oMLP)
                    Catch
                    End Try
                    oMLP = Nothing
                End If

                ' oRDOMail is Nothing for items that came without a Redemption object. In that
                ' case the reads further down go to the Outlook item.
                oRDOMail = oAtt.oRDOItem

                ' The item's own mail object is preferred; the original mail is used only when
                ' there is none.
                oOLMail = oAtt.oMailItem
                If oOLMail Is Nothing Then
                    If oAtt.oOrgMailItem IsNot Nothing Then
                        oOLMail = oAtt.oOrgMailItem
                        'original mail item can come through for read recipts because on encrypted mail it's a use of recipients
                    End If
                End If

                ' Zero means no link. The Redemption user-property scan can set it, and the
                ' Outlook property lookup below can replace it.
                Dim nLinkID As Integer = 0
                Dim oDecEmail As Object = Nothing

                If oRDOMail IsNot Nothing Then
                    ' A Redemption object whose type name contains "encrypted" must be decrypted.
                    ' If that fails, the whole call returns False at once with no message, and the
                    ' items after this one are not processed.
                    If TypeName(oRDOMail).ToString.ToLower.Contains("encrypted") Then
                        Try
                            oDecEmail = oRDOMail.GetDecryptedMessage()
                        Catch ex As Exception
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 19 error getting Redemption Decrypted Message" & vbNewLine & ex.Message)
                        End Try
                        If oDecEmail Is Nothing Then
                            If EventHandler.oSDTA IsNot Nothing Then
                                Try
                                    EventHandler.oSDTA.KillMyTimers()
                                Catch
                                End Try
                                EventHandler.oSDTA = Nothing
                            End If
                            DBManager.KillKHDataObject(oKHData)
                            oKHData = Nothing
                            Return False
                        End If
                    End If

                End If

                ' The scan reads the user properties of the Redemption object itself, not those of
                ' the decrypted copy.
                Dim oDecEmailUserProps As Object = Nothing
                If oRDOMail IsNot Nothing Then
                    Try
                        oDecEmailUserProps = oRDOMail.UserProperties
                    Catch ex As Exception
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 20 error getting Redemption User Properties" & vbNewLine & ex.Message)
                    End Try
                    If oDecEmailUserProps IsNot Nothing Then

                        ' The count is read once before the scan. An empty collection skips the
                        ' loop, and the collection is still released afterwards.
                        Dim i As Integer = oDecEmailUserProps.Count
                        Dim x As Integer = 0
                        Dim oDecEmailUserProp As Object = Nothing

                        ' User properties are indexed from 1, so x is raised before Item is read.
                        ' The scan stops at the first property named LinkToActionId. Its value is
                        ' taken only when auto-save options and email grouping are both on.
                        While (x < i)
                            x = x + 1
                            oDecEmailUserProp = Nothing
                            Try
                                oDecEmailUserProp = oDecEmailUserProps.Item(x)
                            Catch
                            End Try

                            If oDecEmailUserProp IsNot Nothing Then

                                Try
                                    If oDecEmailUserProp.Name = "LinkToActionId" Then
                                        If bUseAutoSaveSentOptions And bGroupEmailToAction Then
                                            Try
                                                ' A value that can't be converted leaves nLinkID at
                                                ' 0, the value it had before the scan.
                                                nLinkID = oDecEmailUserProp.Value
                                            Catch
                                            End Try
                                        End If
                                        Exit While
                                    End If
                                Catch
                                End Try
                                Try
                                    Marshal.ReleaseComObject(oDecEmailUserProp)
                                Catch
                                End Try
                                oDecEmailUserProp = Nothing
                            End If
                        End While

                        Try
                            Marshal.ReleaseComObject(oDecEmailUserProps)
                        Catch
                        End Try

                    End If
                    Try
                        oDecEmailUserProps = Nothing
                    Catch
                    End Try
                End If

                ' This lookup runs whether or not a Redemption object exists. If it finds no link
                ' text, nLinkID keeps what the user-property scan gave. If it finds some, the
                ' value worked out below replaces it.
                If oOLMail IsNot Nothing Then

                    oMLP = Nothing
                    Try
                        oMLP = oOLMail.PropertyAccessor
                    Catch ex As Exception
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 20 error getting Property Accessor" & vbNewLine & ex.Message)
                    End Try
                    Dim sLinkToActionId As String = String.Empty
                    Dim sSGuid As String = String.Empty

                    If oMLP IsNot Nothing Then

                        Try
                            If CheckString(DavSettings.GetDavValue("GROUPEMAILTOACTION")) = "True" Then
                                sLinkToActionId = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-LinkToActionId}")
                                If String.IsNullOrEmpty(sLinkToActionId) Then
                                    sLinkToActionId = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/LinkToActionId}")
                                End If
                                ' When no link property is stored on the item, the LinkToActionID
                                ' on the SendTop form of the active inspector is used. Any failure
                                ' there leaves the value empty.
                                If String.IsNullOrEmpty(sLinkToActionId) Then
                                    Try
                                        If objOutlookApp.ActiveInspector IsNot Nothing Then
                                            ' The form's ID is used as text even when it is 0. "0"
                                            ' is not empty, so the diary lookup still runs, but
                                            ' CInt gives back 0 and the item ends up unlinked
                                            ' either way.
                                            Dim nLinkingActionId As Integer = CType(AddinModule.GetADXForm("SendTop").GetForm(objOutlookApp.ActiveInspector), frmSendTop).LinkToActionID
                                            sLinkToActionId = nLinkingActionId.ToString()
                                        End If
                                    Catch
                                    End Try
                                End If
                            End If

                        Catch ex As Exception
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 21 error getting LinkToActionID" & vbNewLine & ex.Message)
                        End Try
                    End If

                    If Not String.IsNullOrEmpty(sLinkToActionId) Then

                        If oMLP IsNot Nothing Then
                            Try
                                sSGuid = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                                If String.IsNullOrEmpty(sSGuid) Then
                                    sSGuid = GetStringProperty(oMLP, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                                End If
                            Catch ex As Exception
                                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 22 error getting SiteGuid" & vbNewLine & ex.Message)
                            End Try
                        End If

                        nLinkID = 0

                        ' A link is followed only when the message carries no site GUID, or
                        ' carries this site's GUID. nLinkID is set back to zero when the diary
                        ' entry with that ActionID belongs to a different case than the selected
                        ' matter.
                        If String.IsNullOrEmpty(sSGuid) Or sSGuid = SiteGuid Then

                            Try
                                ' Text that is not a whole number leaves nLinkID at 0, and the
                                ' query below then looks up ActionID 0.
                                nLinkID = CInt(sLinkToActionId)
                            Catch
                            End Try
                            Dim dsDiaryEntry As DataSet = Nothing
                            Dim drDiaryEntry As DataRow = Nothing
                            Try
                                Dim sSQL As String
                                sSQL = "SELECT [DIA].[CASECODE] FROM [dbo].[diary] [DIA] WHERE [DIA].[ActionID] = " & nLinkID.ToString.Trim
                                dsDiaryEntry = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                                ' If no diary row matches, Rows(0) throws and drDiaryEntry stays
                                ' Nothing, so the parsed ID is kept unchanged. Only a row that
                                ' belongs to another case clears it.
                                drDiaryEntry = dsDiaryEntry.Tables(0).Rows(0)
                            Catch
                            End Try

                            If drDiaryEntry IsNot Nothing Then
                                Try
                                    ' The stored case code is trimmed before the comparison, while
                                    ' the selected matter name is compared as CheckString left it.
                                    ' Example: a stored "M1 " matches a selected "M1", while a
                                    ' stored "M2" sets nLinkID back to 0.
                                    If drDiaryEntry("CASECODE").ToString.Trim <> sSelectedMatterName Then
                                        nLinkID = 0
                                    End If
                                Catch ex As Exception
                                End Try
                            End If

                            If dsDiaryEntry IsNot Nothing Then
                                Try
                                    dsDiaryEntry.Dispose()
                                Catch
                                End Try
                                dsDiaryEntry = Nothing
                            End If
                            drDiaryEntry = Nothing

                        End If

                    End If

                    If oMLP IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(oMLP)
                        Catch
                        End Try
                        oMLP = Nothing
                    End If

                End If

                ' nFilesSaved counts items, not files.
                nFilesSaved = nFilesSaved + 1
                ' Each item gets its own folder in the form yyyyMMddHHmmss_1, yyyyMMddHHmmss_2 and
                ' so on. The running number also counts read receipts, so their folders never
                ' reuse a mail item's name.
                sEmailId = sTempFolder & "_" & nFilesSaved.ToString
                Dim sSenderAddress As String = String.Empty
                Dim sAddressTo As String = String.Empty
                Dim sCCTo As String = String.Empty
                Dim sBCCTo As String = String.Empty

                ' Both the Outlook item and the Redemption object are passed. The sender and
                ' recipient strings are copied into the item's From, To, CC and BCC just below.
                GetEmailInfo(oOLMail, oRDOMail, sSenderAddress, sAddressTo, sCCTo, sBCCTo)

                If oRDOMail Is Nothing And oOLMail Is Nothing Then
                    strCurrentAction = "Process Items - Item number " & nFilesSaved.ToString & " Is Nothing!"
                End If

                strCurrentAction = "Process Items - Check Entry ID"
                ' Here and below, the Redemption object is used whenever there is one, and the
                ' Outlook item only otherwise.
                If oRDOMail IsNot Nothing Then
                    If oRDOMail.EntryID Is Nothing Then
                        sEntryID = ""
                    Else
                        Try
                            sEntryID = oRDOMail.EntryID.ToString
                        Catch ex As Exception
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 23 error getting Entry ID" & vbNewLine & ex.Message)
                        End Try
                    End If
                ElseIf oOLMail IsNot Nothing Then
                    If oOLMail.EntryID Is Nothing Then
                        sEntryID = ""
                    Else
                        Try
                            sEntryID = oOLMail.EntryID.ToString
                        Catch ex As Exception
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 24 error getting Entry ID" & vbNewLine & ex.Message)
                        End Try
                    End If
                End If

                sFromAddress = sSenderAddress
                sTo = sAddressTo
                sCC = sCCTo
                sBCC = sBCCTo

                strCurrentAction = "Process Items - Get Subject"
                ' An empty subject becomes String.Empty without going through CheckString.
                If oRDOMail IsNot Nothing Then
                    If String.IsNullOrEmpty(oRDOMail.Subject) Then
                        sEmailSubject = String.Empty
                    Else
                        sEmailSubject = CheckString(oRDOMail.Subject)
                    End If
                ElseIf oOLMail IsNot Nothing Then
                    If String.IsNullOrEmpty(oOLMail.Subject) Then
                        sEmailSubject = String.Empty
                    Else
                        sEmailSubject = CheckString(oOLMail.Subject)
                    End If
                End If

                strCurrentAction = "Process Items - Get Received Time"
                If oRDOMail IsNot Nothing Then
                    Try
                        dReceivedDate = oRDOMail.ReceivedTime
                        ' A received time whose OLE Automation value is 94998 or more is replaced
                        ' by SentOn. If either property throws, 1900-01-01 is stored instead. That
                        ' date is the marker later used to leave the Sent attribute out of a
                        ' not-saved record.
                        If dReceivedDate.ToOADate >= 94998# Then
                            dReceivedDate = oRDOMail.SentOn
                        End If
                    Catch
                        dReceivedDate = CDate("1900-01-01")
                    End Try
                ElseIf oOLMail IsNot Nothing Then
                    Try
                        dReceivedDate = oOLMail.ReceivedTime
                        If dReceivedDate.ToOADate >= 94998# Then
                            dReceivedDate = oOLMail.SentOn
                        End If
                    Catch
                        dReceivedDate = CDate("1900-01-01")
                    End Try
                End If

                strCurrentAction = "Process Items - Get Sent On"
                If oRDOMail IsNot Nothing Then
                    Try
                        ' SentOn has its own fallback, separate from the received date. Either one
                        ' can hold the 1900-01-01 marker while the other holds a real date.
                        dSentDate = oRDOMail.SentOn
                    Catch
                        dSentDate = CDate("1900-01-01")
                    End Try
                ElseIf oOLMail IsNot Nothing Then
                    Try
                        dSentDate = oOLMail.SentOn
                    Catch
                        dSentDate = CDate("1900-01-01")
                    End Try
                End If

                strCurrentAction = "Process Items - Get Body"
                ' The decrypted body is preferred over the Redemption and Outlook bodies.
                If oDecEmail IsNot Nothing Then
                    If String.IsNullOrEmpty(oDecEmail.Body) Then
                        sEmailBody = String.Empty
                    Else
                        sEmailBody = CheckString(oDecEmail.Body)
                    End If
                ElseIf oRDOMail IsNot Nothing Then
                    If String.IsNullOrEmpty(oRDOMail.Body) Then
                        sEmailBody = String.Empty
                    Else
                        sEmailBody = CheckString(oRDOMail.Body)
                    End If
                ElseIf oOLMail IsNot Nothing Then
                    If String.IsNullOrEmpty(oOLMail.Body) Then
                        sEmailBody = String.Empty
                    Else
                        sEmailBody = CheckString(oOLMail.Body)
                    End If
                End If

                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 25")
                ' Reading Attachments here only checks that the item can be read; a failure ends
                ' the whole call with a message. The collection is let go right after and is
                ' fetched again further down.
                If oRDOMail IsNot Nothing Then
                    Try
                        oRDOAtts = oRDOMail.Attachments
                    Catch ex As Exception
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 26 error getting Redemption Attachments" & vbNewLine & ex.Message)
                        If EventHandler.oSDTA IsNot Nothing Then
                            Try
                                EventHandler.oSDTA.KillMyTimers()
                            Catch
                            End Try
                            EventHandler.oSDTA = Nothing
                        End If
                        DBManager.KillKHDataObject(oKHData)
                        oKHData = Nothing
                        MsgBox("Error in DoAssignAttachments, Iterating Through Items: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                        Return False
                    End Try
                ElseIf oOLMail IsNot Nothing Then
                    Try
                        oAtts = oOLMail.Attachments
                    Catch ex As Exception
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 27 error getting Attachments" & vbNewLine & ex.Message)
                        If EventHandler.oSDTA IsNot Nothing Then
                            Try
                                EventHandler.oSDTA.KillMyTimers()
                            Catch
                            End Try
                            EventHandler.oSDTA = Nothing
                        End If
                        DBManager.KillKHDataObject(oKHData)
                        oKHData = Nothing
                        MsgBox("Error in DoAssignAttachments, Iterating Through Items: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                        Return False
                    End Try
                End If
                ' The Redemption collection reference is simply dropped here; only the Outlook
                ' collection below needs releasing.
                oRDOAtts = Nothing
                If oAtts IsNot Nothing Then
                    Try
                        Marshal.ReleaseComObject(oAtts)
                    Catch
                    End Try
                    Try
                        oAtts = Nothing
                    Catch
                    End Try
                End If

                ' Any folder already there under this name is cleared before it is created again.
                sEmailId = Globals.EvlavelTempFolderPath & "\" & sEmailId
                Try
                    If Not String.IsNullOrEmpty(sEmailId) Then
                        If System.IO.Directory.Exists(sEmailId) Then
                            Globals.ClearFolder(sEmailId, True, 2)
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' --- Create a temp subfolder to hold the saved mail attachments
                sErrMsg = ""
                Try
                    ' A create failure is kept in sErrMsg and is not shown. The existence check
                    ' below decides whether the item can go on.
                    Directory.CreateDirectory(sEmailId)
                Catch ex As Exception
                    sErrMsg = ex.Message
                End Try
                Try
                    ' The folder must exist after the create. If it doesn't, the call ends with
                    ' False, and the create error only goes to the debug output.
                    bSavedOK = Directory.Exists(sEmailId)

                Catch ex As Exception
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If

                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    MsgBox("Error in DoAssignAttachments, Checking Temp Folder: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                    Return False
                End Try

                If bSavedOK = False Then

                    If sErrMsg <> "" Then
                        System.Diagnostics.Debug.Print(sErrMsg)
                    End If
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If

                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    Return False
                End If

                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 27")

                ' The flags and collection references are reset before the attachment collections
                ' are fetched for real below.
                bSavedOK = False

                sErrMsg = ""

                oRDOAtts = Nothing

                If oAtts IsNot Nothing Then
                    Try
                        Marshal.ReleaseComObject(oAtts)
                    Catch
                    End Try
                    Try
                        oAtts = Nothing
                    Catch
                    End Try
                End If

                strCurrentAction = "Check Item Entry ID"
                Dim bEntryIDMoved As Boolean = False

                ' An item whose EntryID is an empty string is moved before its attachments are
                ' read. bEntryIDMoved then makes it be moved on again once they have been fetched.
                If oRDOMail IsNot Nothing AndAlso oRDOMail.EntryID IsNot Nothing AndAlso String.IsNullOrEmpty(oRDOMail.EntryID.ToString()) = True Then
                    Try
                        oRDOMail.Move(RedemptionCode.g_rdSession.GetDefaultFolder(6))
                        bEntryIDMoved = True
                    Catch ex As Exception
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 28 error moving Redemption Item" & vbNewLine & ex.Message)
                    End Try
                End If

                strCurrentAction = "Check Item Store ID"

                strCurrentAction = "Get Redemption Object"

                Try
                    If oRDOMail IsNot Nothing Then

                        oRDOAtts = Nothing

                        If oRDOMail IsNot Nothing Then
                            ' A non-zero nLinkID means the message links to an existing diary
                            ' action in the selected matter. Its attachments are then not read,
                            ' and only the message file is listed.
                            If nLinkID = 0 Then
                                If oDecEmail IsNot Nothing Then
                                    Try
                                        oRDOAtts = oDecEmail.Attachments
                                    Catch ex As Exception
                                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 29 error getting decrypted Redemption Item Attachments" & vbNewLine & ex.Message)
                                    End Try
                                Else
                                    Try
                                        oRDOAtts = oRDOMail.Attachments
                                    Catch ex As Exception
                                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 30 error getting Redemption Item Attachments" & vbNewLine & ex.Message)
                                    End Try
                                End If
                            End If
                        End If
                    ElseIf oOLMail IsNot Nothing Then
                        If oAtts IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oAtts)
                            Catch
                            End Try
                            Try
                                oAtts = Nothing
                            Catch
                            End Try
                        End If
                        If oOLMail IsNot Nothing Then
                            ' As for Redemption items, a linked message lists only its own file,
                            ' not its attachments.
                            If nLinkID = 0 Then
                                Try
                                    oAtts = oOLMail.Attachments
                                Catch ex As Exception
                                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 31 error getting Item Attachments" & vbNewLine & ex.Message)
                                End Try
                            End If
                        End If
                    End If

                    ' Failures while reading attachments are only logged, so bSavedOK is normally
                    ' True here. The item then goes on with no attachments listed.
                    bSavedOK = True

                    If bEntryIDMoved Then

                        If oRDOMail IsNot Nothing Then
                            Try
                                oRDOMail.Move(RedemptionCode.g_rdSession.GetDefaultFolder(3))
                            Catch ex As Exception
                                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 32 error moving Redemption Item" & vbNewLine & ex.Message)
                            End Try

                        ElseIf oOLMail IsNot Nothing Then
                            Try
                                oOLMail.Move(DeletedItemsFolder)
                            Catch ex As Exception
                                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 33 error moving Item" & vbNewLine & ex.Message)
                            End Try
                        End If

                    End If

                Catch ex As Exception
                    sErrMsg = ex.Message
                End Try
                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 34")

                strCurrentAction = "Check Item errors"
                If bSavedOK = False Then

                    If oAtts IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(oAtts)
                        Catch
                        End Try
                        Try
                            oAtts = Nothing
                        Catch
                        End Try
                    End If

                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If

                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing

                    ' Shows the message of whatever failed in the block above. The item's folder
                    ' is cleared and the call ends.
                    MsgBox(sErrMsg)
                    Try
                        If Not String.IsNullOrEmpty(sEmailId) Then
                            If System.IO.Directory.Exists(sEmailId) Then
                                Globals.ClearFolder(sEmailId, True, 2)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    Return False

                End If

                strCurrentAction = "Check Item Attachments"
                keepAttachments = New System.Collections.Generic.List(Of AttachmentEntry)
                ' nCntr starts at 1000001 so that ToString.Substring(1) gives a six-digit,
                ' zero-padded prefix: 1000001 gives "000001", 1000002 gives "000002". The mail's
                ' own .msg always takes "000001". Each listed attachment takes the next number, so
                ' names stay unique inside the item's folder and sort in the order they were
                ' saved.
                nCntr = 1000001
                bSavedOK = False
                sFinalPath = ""
                sSavePath = ""
                sActualFileName = ""
                Try
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 35")

                    sFinalPath = nCntr.ToString.Substring(1)

                    If oRDOMail IsNot Nothing Then
                        sActualFileName = Globals.MakeFilePathEvenSafer(ClearIllegalChars(CheckString(oRDOMail.Subject)))
                    ElseIf oOLMail IsNot Nothing Then
                        sActualFileName = Globals.MakeFilePathEvenSafer(ClearIllegalChars(CheckString(oOLMail.Subject)))
                    End If

                    ' Subject-based names are cut to 80 characters, then trimmed; a blank result
                    ' falls back to "message". Example: a 95-character subject gives its first 80
                    ' characters, trimmed, saved as "000001" + name + ".msg".
                    If sActualFileName.Length > 80 Then
                        sActualFileName = sActualFileName.Substring(0, 80)
                    End If
                    sActualFileName = sActualFileName.Trim
                    If String.IsNullOrEmpty(sActualFileName) Then
                        sActualFileName = "message"
                    End If
                    sActualFileName = sActualFileName & ".msg"
                    sFinalPath = sFinalPath.Trim
                    ' Prefix and name are joined with no separator. Example: subject "Invoice"
                    ' saves as "000001Invoice.msg" inside the item folder.
                    sSavePath = sEmailId & "\" & sFinalPath & sActualFileName

                    strCurrentAction = "Save Item Attachment"

                    If oRDOMail IsNot Nothing Then

                        Try
                            Try
                                ' Any earlier copy is made writable and deleted. If the existence
                                ' check itself throws, the code waits one second and the second
                                ' attempt below tries again.
                                If File.Exists(sSavePath) Then
                                    Try
                                        File.SetAttributes(sSavePath, FileAttributes.Normal)
                                    Catch
                                    End Try
                                    Try
                                        File.Delete(sSavePath)
                                    Catch
                                    End Try
                                End If
                            Catch
                                Try
                                    System.Threading.Thread.Sleep(1000)
                                Catch
                                End Try
                            End Try
                            ' The second attempt runs whether or not the first one succeeded, so a
                            ' file that survived the first delete gets one more try before SaveAs
                            ' is called.
                            Try
                                If File.Exists(sSavePath) Then
                                    Try
                                        File.SetAttributes(sSavePath, FileAttributes.Normal)
                                    Catch
                                    End Try
                                    Try
                                        File.Delete(sSavePath)
                                    Catch
                                    End Try
                                End If
                            Catch
                            End Try
                            ' When a decrypted copy exists, that copy is what gets saved.
                            If oDecEmail IsNot Nothing Then
                                oDecEmail.SaveAs(sSavePath, 3)
                            Else
                                oRDOMail.SaveAs(sSavePath, 3)
                            End If
                        Catch ex As Exception
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 36 error moving Item" & vbCrLf & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                            MsgBox("Error saving Mail Item 1: " & vbNewLine & sSavePath & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & vbNewLine & vbNewLine & ex.Message)
                        End Try

                    ElseIf oOLMail IsNot Nothing Then

                        Try
                            Try
                                If File.Exists(sSavePath) Then
                                    Try
                                        File.SetAttributes(sSavePath, FileAttributes.Normal)
                                    Catch
                                    End Try
                                    Try
                                        File.Delete(sSavePath)
                                    Catch
                                    End Try
                                End If
                            Catch
                                Try
                                    System.Threading.Thread.Sleep(1000)
                                Catch
                                End Try
                            End Try

                            ' A caller-supplied file path replaces Outlook's own save. The file is
                            ' copied over any existing copy and Outlook's SaveAs is not called. A
                            ' failed copy shows the save error message below.
                            If Not String.IsNullOrEmpty(sSentItem) Then
                                'We do not want to pick up the body params from OlMAIL as these will be incorrect, and we won't save them anyway
                                File.Copy(sSentItem, sSavePath, True)

                            Else

                                Try
                                    If File.Exists(sSavePath) Then
                                        Try
                                            File.SetAttributes(sSavePath, FileAttributes.Normal)
                                        Catch
                                        End Try
                                        Try
                                            File.Delete(sSavePath)
                                        Catch
                                        End Try
                                    End If
                                Catch
                                End Try

                                Dim sPlainTextBody As String = String.Empty
                                Dim sBodyHTML As String = String.Empty
                                Dim sTempPath As String = String.Empty

                                ' Outlook writes the message in MSG format, and GetMessageBody
                                ' then reads the saved file back.
                                oOLMail.SaveAs(sSavePath, Outlook.OlSaveAsType.olMSG)

                                LanneVan.Pose.GetMessageBody(sSavePath, True, sPlainTextBody, sBodyHTML, sTempPath)

                            End If
                        Catch ex As Exception
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 37 error moving Item" & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                            MsgBox("Error saving Mail Item 1: " & vbNewLine & sSavePath & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & vbNewLine & vbNewLine & ex.Message)
                        End Try
                    End If
                    ' When the sender address has no "@", the saved .msg is read back. Its sender
                    ' address is used if that one does contain an "@".
                    If sFromAddress.IndexOf("@") < 0 Then
                        Dim rdoMsg As MsgReader.MsgReader
                        rdoMsg = Nothing
                        Try
                            ' The reader is used only to find a sender address. Any load failure
                            ' leaves the address as it was.
                            rdoMsg = New MsgReader.MsgReader
                            rdoMsg.NoLDAP(True)
                            rdoMsg.LoadFile(sSavePath)
                        Catch
                            If rdoMsg IsNot Nothing Then rdoMsg = Nothing
                        End Try
                        If rdoMsg IsNot Nothing Then
                            Try
                                If rdoMsg.SenderAddress.IndexOf("@") > -1 Then
                                    sFromAddress = rdoMsg.SenderAddress
                                End If
                            Catch
                            End Try
                        End If
                        rdoMsg = Nothing
                    End If

                    strOriginalSubject = String.Empty

                    Dim sNewBody As String = String.Empty
                    If oRDOMail IsNot Nothing Then
                        strOriginalSubject = CheckString(oRDOMail.Subject)
                        ' The HTML body read here is used only for the gmail-div test below. The
                        ' stored body text changes only if the converter succeeds.
                        sNewBody = CheckString(oRDOMail.HTMLBody)
                    ElseIf oOLMail IsNot Nothing Then
                        strOriginalSubject = CheckString(oOLMail.Subject)
                        sNewBody = CheckString(oOLMail.HTMLBody)
                    End If

                    strCurrentAction = "Check Item Email Chain Strip"
                    bChainStripped = False
                    ' Once the setting is on, bChainStripped is set whether or not anything was
                    ' changed. FixEmailIssues runs only when RE:, FW: or fwd: appears anywhere in
                    ' the subject, not just at its start (case ignored), or when the HTML body
                    ' holds a gmail div. On success the body text becomes the converter's output.
                    If bStripEmailMailChain = True Then
                        bChainStripped = True
                        If strOriginalSubject.IndexOf("RE:", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Or strOriginalSubject.IndexOf("FW:", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Or strOriginalSubject.IndexOf("fwd:", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Or sNewBody.IndexOf("<div class=""gmail", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                            Dim thisMsg As LanneVan.ConverterResult = LanneVan.Pose.FixEmailIssues(sSavePath, False, True)
                            If thisMsg.Response = LanneVan.Pose.ConverterResponse.ok Then sEmailBody = thisMsg.Data
                        End If
                        Try
                            If oRDOMail Is Nothing Then
                                ' The Outlook item is saved back here only for received mail, not
                                ' while sending.
                                If oOLMail IsNot Nothing AndAlso bForSend = False Then
                                    oOLMail.Save()
                                End If
                            End If
                        Catch ex As Exception
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 40 error Saving Mailitem" & vbNewLine & ex.Message)
                        End Try
                    End If

                    ' After the mail file, nCntr is 1000002, so the first listed attachment gets
                    ' the prefix "000002".
                    nCntr = nCntr + 1
                    ' bSavedOK is set even when the SaveAs above failed and was only reported to
                    ' the user. Further on, the FileInfo length check is what keeps a missing or
                    ' empty file out of the list.
                    bSavedOK = True
                Catch ex As Exception
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 41 error Saving Mailitem" & vbNewLine & ex.Message)
                End Try

                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 41")
                strCurrentAction = "Add Item Attachment To List"
                If bSavedOK = True Then
                    Try
                        oAType = New AttachmentEntry
                        oAType.Selected = True
                        oAType.CaseCode = sSelectedMatterName
                        ' SaveName is the prefixed file name inside the folder, while Name keeps
                        ' the raw subject for display.
                        oAType.SaveName = sFinalPath & sActualFileName
                        If oRDOMail IsNot Nothing Then
                            oAType.Name = CheckString(oRDOMail.Subject)
                        ElseIf oOLMail IsNot Nothing Then
                            oAType.Name = CheckString(oOLMail.Subject)
                        End If

                        ' Document classes are loaded once, on first use, and reused for every
                        ' later entry and item; the first class is the default. An empty list
                        ' makes Item(0) throw, so the entry is not added.
                        If colDocumentClasses Is Nothing Then colDocumentClasses = ListDocumentClassesForMatter(sSelectedMatterName, oKHData)

                        oAType.ClassCode = colDocumentClasses.Item(0).Code
                        oAType.ClassDescription = colDocumentClasses.Item(0).Description
                        ' The mail's own entry is dated by the received date worked out above,
                        ' which may be SentOn or the 1900-01-01 marker.
                        oAType.ActualFileDate = dReceivedDate
                        oAType.FilePath = sSavePath
                        oAType.Type = GetExtension(sSavePath)
                        oAType.VerboseType = GetVerboseType(oAType.Type)
                        oAType.colDocumentClasses = colDocumentClasses
                        ' The mail's entry gets the mail work types, the mail action list and the
                        ' mail default action. Attachment entries below get the attachment ones.
                        oAType.colWorkTypes = colDefaultWorktypes
                        oAType.colTemplateActions = colTemplateActions
                        oAType.ActionCode = sDefaultWorkTypeActionCode
                        oAType.ActionWorkType = sDefaultWorkTypeWorkType
                        ' Later steps find the mail's own file by this flag: the picker check, the
                        ' single-entry subject rule and the TrackReference write-back all look for
                        ' it.
                        oAType.IsMainMailFile = True
                        oAType.OriginalSubject = strOriginalSubject
                        ' With nControlTag = 2, the mail's own entry starts unselected.
                        If nControlTag = 2 Then
                            oAType.Selected = False
                        End If
                        ' Entries whose file is empty or can't be read are never listed.
                        Try
                            Dim f1 As FileInfo = New FileInfo(sSavePath)
                            If f1.Length > 0 Then
                                keepAttachments.Add(oAType)
                            End If
                        Catch
                        End Try
                    Catch ex As Exception
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 42 error adding attachment" & vbNewLine & ex.Message)

                    End Try
                End If
                sAttachments = String.Empty
                strCurrentAction = "Checking whether WithOptions was selected or not."

                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "DoAssignAttachments " & strCurrentAction)
                ' Attachments are skipped only when auto-save options are in use and the mode is 1
                ' (save to case). In every other mode they are saved and listed.
                If (bUseAutoSaveSentOptions = False) Or (nWithOptions <> 1) Then

                    If oRDOAtts Is Nothing Then
                        strCurrentAction = "check RDO Atts"
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "DoAssignAttachments - oRDOAtts is nothing " & strCurrentAction)
                    End If
                    If oRDOAtts IsNot Nothing Then

                        If oRDOAtts.Count = 0 Then
                            strCurrentAction = "check RDO Atts"
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "DoAssignAttachments - oRDOAtts.Count = 0 " & strCurrentAction)
                        End If
                        ' oRDOAtts comes from the decrypted copy when there is one, so encrypted
                        ' mail lists its decrypted attachments. It is Nothing for linked messages
                        ' and for items without a Redemption object.
                        For Each oRDOAtt In oRDOAtts

                            sFinalPath = nCntr.ToString.Substring(1)
                            bSavedOK = False
                            strCurrentAction = "Save Item Attachment To File"
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "DoAssignAttachments " & strCurrentAction)
                            Dim sAttFileName As String = String.Empty
                            Try

                                ' The file name is cut to its last path part before it is joined
                                ' to the folder and the prefix.
                                sAttFileName = AttachmentFileName(oRDOAtt.FileName)
                                sSavePath = sEmailId & "\" & sFinalPath & sAttFileName
                                Dim sExt As String = System.IO.Path.GetExtension(sAttFileName)
                                ' Caps the whole path at 200 characters by cutting the attachment
                                ' name and keeping its extension. Example: a 60-character
                                ' folder-and-prefix part plus ".pdf" leaves 200 - 4 - 60 = 136
                                ' characters of name, giving 200 in all. If the folder-and-prefix
                                ' part alone leaves no room, Substring throws, bSavedOK stays
                                ' False and the attachment is skipped.
                                If sSavePath.Length > 200 Then
                                    sSavePath = sEmailId & "\" & sFinalPath & sAttFileName.Substring(0, 200 - sExt.Length - (sEmailId & "\" & sFinalPath).Length) & sExt
                                End If

                                oRDOAtt.SaveAsFile(sSavePath)

                                ' sAttachments collects the raw file names separated by ", ", for
                                ' example "a.pdf, b.png". It is used only in a not-saved record.
                                If Not String.IsNullOrEmpty(sAttachments) Then sAttachments = sAttachments & ", "
                                sAttachments = sAttachments & oRDOAtt.FileName

                                bSavedOK = True
                            Catch ex As Exception
                                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "DoAssignAttachments error saveasfile " & strCurrentAction & vbNewLine & ex.Message)
                            End Try

                            If bSavedOK = True Then
                                Try
                                    Dim bNotForDocList As Boolean = False
                                    oAType = New AttachmentEntry
                                    oAType.Selected = True
                                    oAType.CaseCode = sSelectedMatterName
                                    oAType.SaveName = sFinalPath & sAttFileName

                                    ' The display name comes from the attachment's own FileName
                                    ' through GetFileName, not from the shortened save name.
                                    oAType.Name = GetFileName(oRDOAtt.FileName)

                                    If colDocumentClasses Is Nothing Then colDocumentClasses = ListDocumentClassesForMatter(sSelectedMatterName, oKHData)
                                    oAType.ClassCode = colDocumentClasses.Item(0).Code
                                    oAType.ClassDescription = colDocumentClasses.Item(0).Description
                                    ' Redemption attachments are dated by their own
                                    ' LastModificationTime.
                                    oAType.ActualFileDate = oRDOAtt.LastModificationTime
                                    oAType.FilePath = sSavePath
                                    oAType.Type = GetExtension(sSavePath)
                                    oAType.VerboseType = GetVerboseType(oAType.Type)
                                    oAType.colDocumentClasses = colDocumentClasses
                                    oAType.colWorkTypes = colDefaultAttWorktypes
                                    oAType.colTemplateActions = colTemplateActionsAtts
                                    oAType.ActionCode = sDefaultWorkTypeAttActionCode
                                    oAType.ActionWorkType = sDefaultWorkTypeAttWorkType
                                    oAType.IsMainMailFile = False
                                    oAType.OriginalSubject = strOriginalSubject
                                    ' The image filter applies only to attachment entries, never
                                    ' to the mail's own file.
                                    If bIgnoreImages = True Then
                                        ' With the embedded-only setting, any attachment that has
                                        ' a ContentID is unselected outright, whatever its type.
                                        ' Every other image file still goes through the size test.
                                        If bIgnoreEmbeddedImagesOnly = True And oRDOAtt.ContentID IsNot Nothing Then
                                            bNotForDocList = True
                                        Else
                                            ' The size test depends on GetVerboseType returning
                                            ' exactly "Image File". Any other type text skips it
                                            ' and the entry stays selected.
                                            If oAType.VerboseType = "Image File" Then
                                                Dim bmTest As Bitmap = Nothing
                                                Try
                                                    bmTest = New Bitmap(sSavePath)
                                                    ' An image is unselected only when both sides are
                                                    ' under the limits. With 1000 by 1000 limits, 800 by
                                                    ' 1200 stays selected and 800 by 900 does not.
                                                    ' Unselected entries stay in the list, and a file
                                                    ' that can't be loaded as a bitmap stays selected.
                                                    If bmTest.Height < iIIMinHeight And bmTest.Width < iIIMinWidth Then
                                                        bNotForDocList = True
                                                    End If
                                                    Try
                                                        bmTest.Dispose()
                                                    Catch
                                                    End Try
                                                Catch ex As Exception
                                                    If bmTest IsNot Nothing Then
                                                        Try
                                                            bmTest.Dispose()
                                                        Catch
                                                        End Try
                                                    End If

                                                End Try
                                            End If
                                        End If
                                    End If

                                    If bNotForDocList = True Then
                                        oAType.Selected = False
                                    End If
                                    Try
                                        Dim f1 As FileInfo = New FileInfo(sSavePath)
                                        If f1.Length > 0 Then
                                            keepAttachments.Add(oAType)
                                        End If
                                    Catch
                                    End Try
                                    ' nCntr rises even when the saved file was empty and not
                                    ' listed, so its prefix is used up. It does not rise when
                                    ' building the entry throws.
                                    nCntr = nCntr + 1

                                Catch ex As Exception
                                    strCurrentAction = "check RDO Atts"
                                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "DoAssignAttachments - error processing image " & strCurrentAction & vbNewLine & ex.Message)
                                End Try
                            End If
                        Next
                    End If
                    If oAtts Is Nothing Then
                        strCurrentAction = "Checking oAtts"
                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "DoAssignAttachments oAtts is nothing! " & strCurrentAction)
                    End If
                    If oAtts IsNot Nothing Then

                        ' The count is taken once, and the loop below walks indexes 1 to that
                        ' count.
                        nAttachments = oAtts.Count

                        nCntr2 = 0

                        Dim oOLAtt As Outlook.Attachment = Nothing
                        If nAttachments = 0 Then
                            strCurrentAction = "Checking oAtts"
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "DoAssignAttachments oAtts.Count = 0! " & strCurrentAction)
                        End If
                        While nCntr2 < nAttachments

                            ' Any error for one attachment, including a failed index read, is
                            ' swallowed by the bare Catch of this Try. The attachment is released
                            ' in Finally and the loop moves on.
                            Try
                                ' Outlook attachment indexes start at 1.
                                oOLAtt = oAtts(nCntr2 + 1)
                                sFinalPath = nCntr.ToString.Substring(1)
                                bSavedOK = False
                                Dim sAttFileName As String = String.Empty

                                ' OLE attachments and type 7 are not saved or listed. nCntr only
                                ' rises for entries that were handled, so the prefixes stay
                                ' consecutive.
                                If Not (oOLAtt.Type = Outlook.OlAttachmentType.olOLE) And Not (oOLAtt.Type = 7) Then
                                    sAttFileName = AttachmentFileName(oOLAtt.FileName)
                                    sSavePath = sEmailId & "\" & sFinalPath & sAttFileName
                                    Dim sExt As String = System.IO.Path.GetExtension(sAttFileName)
                                    ' Same 200-character cap as the Redemption loop. A throw here
                                    ' lands in the outer Catch and skips only this attachment.
                                    If sSavePath.Length > 200 Then sSavePath = sEmailId & "\" & sFinalPath & sAttFileName.Substring(0, 200 - sExt.Length - (sEmailId & "\" & sFinalPath).Length) & sExt

                                    ' The name goes into sAttachments before the save, so a failed
                                    ' save still shows up in a not-saved record. The Redemption
                                    ' loop adds names only after saving.
                                    If Not String.IsNullOrEmpty(sAttachments) Then sAttachments = sAttachments & ", "
                                    sAttachments = sAttachments & oOLAtt.FileName
                                    strCurrentAction = "Save Item Attachment To File"

                                    Try
                                        oOLAtt.SaveAsFile(sSavePath)
                                        bSavedOK = True
                                        ' The file stays in the folder but is not listed. Example:
                                        ' an extension-less attachment read as
                                        ' "application/octet-stream" is dropped, while one read as
                                        ' any other MIME type is kept.
                                        If String.IsNullOrEmpty(sExt) Then

                                            'we have found that there is a mime encoding error in PDFs with no extension

                                            Dim sMime As String = GarlaZo.NetworkSecurity.GetMimeFromFile(sSavePath)

                                            If sMime = "application/octet-stream" Then
                                                bSavedOK = False
                                            End If

                                        End If

                                    Catch ex As Exception
                                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "DoAssignAttachments error! " & strCurrentAction & vbNewLine & ex.Message)

                                    End Try
                                End If

                                If bSavedOK = True Then
                                    Try
                                        Dim bNotForDocList As Boolean = False
                                        oAType = New AttachmentEntry
                                        oAType.Selected = True
                                        oAType.CaseCode = sSelectedMatterName
                                        oAType.SaveName = sFinalPath & sAttFileName
                                        ' The display name is taken from the attachment's FileName
                                        ' through GetFileName.
                                        oAType.Name = GetFileName(oOLAtt.FileName)

                                        If colDocumentClasses Is Nothing Then colDocumentClasses = ListDocumentClassesForMatter(sSelectedMatterName, oKHData)
                                        oAType.ClassCode = colDocumentClasses.Item(0).Code
                                        oAType.ClassDescription = colDocumentClasses.Item(0).Description
                                        ' Outlook attachments take the message's
                                        ' LastModificationTime as their file date; Redemption
                                        ' attachments use their own.
                                        oAType.ActualFileDate = oOLMail.LastModificationTime
                                        oAType.FilePath = sSavePath
                                        oAType.Type = GetExtension(sSavePath)
                                        oAType.VerboseType = GetVerboseType(oAType.Type)
                                        oAType.colDocumentClasses = colDocumentClasses
                                        oAType.colWorkTypes = colDefaultAttWorktypes
                                        oAType.colTemplateActions = colTemplateActionsAtts
                                        oAType.ActionCode = sDefaultWorkTypeAttActionCode
                                        oAType.ActionWorkType = sDefaultWorkTypeAttWorkType
                                        oAType.IsMainMailFile = False
                                        ' The Outlook path decides embedding with
                                        ' IsAttachmentEmbedded, while the Redemption path tests
                                        ' ContentID. The result is also stored on the entry.
                                        oAType.IsEmbedded = IsAttachmentEmbedded(oOLAtt)
                                        oAType.OriginalSubject = strOriginalSubject
                                        If bIgnoreImages = True Then
                                            If oAType.IsEmbedded = True And bIgnoreEmbeddedImagesOnly = True Then
                                                bNotForDocList = True
                                            Else
                                                If oAType.VerboseType = "Image File" Then
                                                    Dim bmTest As Bitmap = Nothing
                                                    Try
                                                        bmTest = New Bitmap(sSavePath)
                                                        If bmTest.Height < iIIMinHeight And bmTest.Width < iIIMinWidth Then
                                                            bNotForDocList = True
                                                        End If
                                                        Try
                                                            bmTest.Dispose()
                                                        Catch
                                                        End Try
                                                    Catch ex As Exception
                                                        If bmTest IsNot Nothing Then
                                                            Try
                                                                bmTest.Dispose()
                                                            Catch
                                                            End Try
                                                        End If
                                                    End Try

                                                End If
                                            End If
                                        End If

                                        If bNotForDocList = True Then
                                            oAType.Selected = False
                                        End If
                                        Try
                                            Dim f1 As FileInfo = New FileInfo(sSavePath)
                                            If f1.Length > 0 Then
                                                keepAttachments.Add(oAType)
                                            End If
                                        Catch
                                        End Try
                                        nCntr = nCntr + 1
                                    Catch ex As Exception
                                        strCurrentAction = "check RDO Atts"
                                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "DoAssignAttachments - error processing image (2) " & strCurrentAction & vbNewLine & ex.Message)
                                    End Try
                                End If
                            Catch
                            Finally
                                If oOLAtt IsNot Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(oOLAtt)
                                    Catch
                                    End Try
                                    oOLAtt = Nothing
                                End If
                            End Try
                            ' The index advances outside the Try, so an attachment that throws
                            ' can't stall the loop.
                            nCntr2 = nCntr2 + 1
                        End While

                    End If
                End If

                ' The collection is released whichever path the attachment step took, before any
                ' dialog is shown.
                If oAtts IsNot Nothing Then
                    Try
                        Marshal.ReleaseComObject(oAtts)
                    Catch
                    End Try
                    Try
                        oAtts = Nothing
                    Catch
                    End Try
                End If

                strCurrentAction = "Check Assignment Question"
                ' The saved answers are reloaded for every item, separately for sending and
                ' receiving.
                Q1 = DavSettings.InitialiseQuestion(bForSend)

                ' Mode 3 shows the document picker. The GetCurrentMatter handler and
                ' msSelectedCaseCode give its grid the selected matter, and PauseReprocessing
                ' stays True while the dialog is open. Both are undone right after ShowDialog.
                If nWithOptions = 3 Then
                    AddHandler KHDocumentClassControls.DocumentClassSelectGrid.GetCurrentMatter, AddressOf GetSelectedCaseCode
                    msSelectedCaseCode = sSelectedMatterName
                    EventHandler.PauseReprocessing = True
                    ' The picker is kept in a shared field so that every exit path in this
                    ' function can stop its timers. A new one is created for each item.
                    EventHandler.oSDTA = New frmSelectDocumentsToAssign(bForSend)
                    With EventHandler.oSDTA
                        .UseDocFolders = False
                        .CaseCode = sSelectedMatterName
                        .CaseDesc = sSelectedMatterDesc
                        ' The list is handed to the picker. After it closes, the picker's
                        ' colAttachments is read back as the final list.
                        .colAttachments = keepAttachments
                        ' The dialog opens with file dates on and today's date. The saved answers
                        ' fill its other choices, with the delete choice going to the sent or
                        ' received flag depending on bForSend.
                        .UseFileDate = True

                        .SingleAction = Q1.SaveAsSingleAction
                        .SetComplete = Q1.AssignAsCompleteAction
                        .SetGenerated = Q1.SetActionsGenerated
                        .StripEmailChain = Q1.StripEmailChain
                        .ApplyEmailDateToAllAttachments = Q1.ApplyEmailDateToAllAttachments
                        If bForSend Then
                            .DeleteSentMailAfterSaving = Q1.ShouldDeleteEmail
                        Else
                            .DeleteReceivedMailAfterSaving = Q1.ShouldDeleteEmail
                        End If
                        .DiaryDescription = ""
                        .SelectedDate = Date.Now

                        Try
                            If oOwnerWindow IsNot Nothing Then
                                ' A WPF owner window, when one is given, is used in place of the
                                ' raw handle.
                                CType(EventHandler.oSDTA, System.Windows.Window).Owner = oOwnerWindow
                            Else
                                ' Without a WPF owner, the dialog is tied to the given window
                                ' handle instead. A failure here only loses the owner.
                                Dim wih As System.Windows.Interop.WindowInteropHelper = New System.Windows.Interop.WindowInteropHelper(EventHandler.oSDTA)

                                wih.Owner = hOwnerHwnd
                            End If
                        Catch
                        End Try
                        .ShowDialog()
                        RemoveHandler KHDocumentClassControls.DocumentClassSelectGrid.GetCurrentMatter, AddressOf GetSelectedCaseCode
                        EventHandler.PauseReprocessing = False
                        ' Cancelling records why the email wasn't filed and ends the whole call.
                        ' Later items and read receipts are then not processed.
                        If .Cancelled = True Then
                            Dim sHash2 As String = String.Empty
                            ' The hash key is computed from the subject followed directly by the
                            ' body, with nothing between them. Example: subject "Hi" and body
                            ' "Text" hash the text "HiText".
                            sHash2 = sEmailSubject
                            sHash2 = sHash2 & sEmailBody
                            sHash2 = Globals.GetHashKey(sHash2)

                            If EventHandler.oSDTA IsNot Nothing Then
                                Try
                                    EventHandler.oSDTA.KillMyTimers()
                                Catch
                                End Try
                                EventHandler.oSDTA = Nothing
                            End If

                            ' The not-saved record is one MSG element. It holds Hash (of subject
                            ' plus body), Sent as yyyyMMdd HH:mm:ss (left out for the 1900-01-01
                            ' marker), Subject, Body, the attachment names, CaseCode, the handler
                            ' as By, and Reason. A failure to store it is ignored.
                            Dim xmlReason As New System.Xml.XmlDocument
                            Dim xmlEl As System.Xml.XmlElement
                            Dim xmlAtt As System.Xml.XmlAttribute
                            xmlEl = xmlReason.CreateElement("MSG")
                            xmlReason.AppendChild(xmlEl)
                            xmlAtt = xmlReason.CreateAttribute("Hash")
                            xmlAtt.Value = sHash2
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            If dSentDate <> CDate("1900-01-01") Then
                                xmlAtt = xmlReason.CreateAttribute("Sent")
                                xmlAtt.Value = dSentDate.ToString("yyyyMMdd HH:mm:ss")
                                xmlEl.Attributes.SetNamedItem(xmlAtt)
                            End If
                            xmlAtt = xmlReason.CreateAttribute("Subject")
                            xmlAtt.Value = sEmailSubject
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("Body")
                            xmlAtt.Value = sEmailBody
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("Attachments")
                            xmlAtt.Value = sAttachments
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("CaseCode")
                            xmlAtt.Value = sSelectedMatterName
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("By")
                            xmlAtt.Value = sCurrentHandler
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("Reason")
                            xmlAtt.Value = "User Cancelled from Select Documents to Assign (Save with Options)"
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            ' The whole MSG element is passed as its outer XML text to the
                            ' SaveReasonForNotSaving statement.
                            sMessage = Globals.GetSQLStatement("SaveReasonForNotSaving", xmlReason.OuterXml)
                            Try
                                oKHData.ExecuteStatement(sMessage, True)
                            Catch
                            End Try
                            ' The data object is released only after the record is written, since
                            ' the statement runs on it.
                            DBManager.KillKHDataObject(oKHData)
                            oKHData = Nothing
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "User Cancelled from Select Documents to Assign (Save with Options) " & strOriginalSubject)

                            ' The item's folder is cleared so that none of the cancelled item's
                            ' files stay in the temp area.
                            Try
                                If Not String.IsNullOrEmpty(sEmailId) Then
                                    If System.IO.Directory.Exists(sEmailId) Then
                                        Globals.ClearFolder(sEmailId, True, 2)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            Return False
                        End If
                        ' An empty list after the dialog means the user deselected everything. The
                        ' reason is recorded here and the exit follows below.
                        If .colAttachments.Count = 0 Then
                            Dim sHash2 As String = String.Empty
                            sHash2 = sEmailSubject
                            sHash2 = sHash2 & sEmailBody
                            sHash2 = Globals.GetHashKey(sHash2)

                            Dim xmlReason As New System.Xml.XmlDocument
                            Dim xmlEl As System.Xml.XmlElement
                            Dim xmlAtt As System.Xml.XmlAttribute
                            xmlEl = xmlReason.CreateElement("MSG")
                            xmlReason.AppendChild(xmlEl)
                            xmlAtt = xmlReason.CreateAttribute("Hash")
                            xmlAtt.Value = sHash2
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            If dSentDate <> CDate("1900-01-01") Then
                                xmlAtt = xmlReason.CreateAttribute("Sent")
                                xmlAtt.Value = dSentDate.ToString("yyyyMMdd HH:mm:ss")
                                xmlEl.Attributes.SetNamedItem(xmlAtt)
                            End If
                            xmlAtt = xmlReason.CreateAttribute("Subject")
                            xmlAtt.Value = sEmailSubject
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("Body")
                            xmlAtt.Value = sEmailBody
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("Attachments")
                            xmlAtt.Value = sAttachments
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("CaseCode")
                            xmlAtt.Value = sSelectedMatterName
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("By")
                            xmlAtt.Value = sCurrentHandler
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("Reason")
                            xmlAtt.Value = "User Deselected all Documents from Select Documents to Assign (Save with Options)"
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            sMessage = Globals.GetSQLStatement("SaveReasonForNotSaving", xmlReason.OuterXml)
                            Try
                                oKHData.ExecuteStatement(sMessage, True)
                            Catch
                            End Try
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "User Deselected all Documents from Select Documents to Assign (Save with Options) " & strOriginalSubject)
                        Else
                            ' bNoMainDoc becomes True only when the mail's own entry is still
                            ' listed and selected. While it stays False a reason is recorded, but
                            ' filing still goes on with the chosen attachments.
                            Dim bNoMainDoc As Boolean = False
                            For Each oAttEntry In .colAttachments
                                If oAttEntry.IsMainMailFile = True Then
                                    If oAttEntry.Selected = True Then
                                        bNoMainDoc = True
                                    End If
                                End If
                            Next

                            If bNoMainDoc = False Then
                                Dim sHash2 As String = String.Empty
                                sHash2 = sEmailSubject
                                sHash2 = sHash2 & sEmailBody
                                sHash2 = Globals.GetHashKey(sHash2)

                                Dim xmlReason As New System.Xml.XmlDocument
                                Dim xmlEl As System.Xml.XmlElement
                                Dim xmlAtt As System.Xml.XmlAttribute
                                xmlEl = xmlReason.CreateElement("MSG")
                                xmlReason.AppendChild(xmlEl)
                                xmlAtt = xmlReason.CreateAttribute("Hash")
                                xmlAtt.Value = sHash2
                                xmlEl.Attributes.SetNamedItem(xmlAtt)
                                If dSentDate <> CDate("1900-01-01") Then
                                    xmlAtt = xmlReason.CreateAttribute("Sent")
                                    xmlAtt.Value = dSentDate.ToString("yyyyMMdd HH:mm:ss")
                                    xmlEl.Attributes.SetNamedItem(xmlAtt)
                                End If
                                xmlAtt = xmlReason.CreateAttribute("Subject")
                                xmlAtt.Value = sEmailSubject
                                xmlEl.Attributes.SetNamedItem(xmlAtt)
                                xmlAtt = xmlReason.CreateAttribute("Body")
                                xmlAtt.Value = sEmailBody
                                xmlEl.Attributes.SetNamedItem(xmlAtt)
                                xmlAtt = xmlReason.CreateAttribute("Attachments")
                                xmlAtt.Value = sAttachments
                                xmlEl.Attributes.SetNamedItem(xmlAtt)
                                xmlAtt = xmlReason.CreateAttribute("CaseCode")
                                xmlAtt.Value = sSelectedMatterName
                                xmlEl.Attributes.SetNamedItem(xmlAtt)
                                xmlAtt = xmlReason.CreateAttribute("By")
                                xmlAtt.Value = sCurrentHandler
                                xmlEl.Attributes.SetNamedItem(xmlAtt)
                                xmlAtt = xmlReason.CreateAttribute("Reason")
                                xmlAtt.Value = "User Deselected Main Mail Document from Select Documents to Assign (Save with Options)"
                                xmlEl.Attributes.SetNamedItem(xmlAtt)
                                sMessage = Globals.GetSQLStatement("SaveReasonForNotSaving", xmlReason.OuterXml)
                                Try
                                    oKHData.ExecuteStatement(sMessage, True)
                                Catch
                                End Try
                                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "User Deselected Main Mail Document from Select Documents to Assign (Save with Options) " & strOriginalSubject)
                            End If

                        End If
                        ' With nothing left to file, the item's folder is cleared and the call
                        ' ends with False.
                        If .colAttachments.Count = 0 Then
                            DBManager.KillKHDataObject(oKHData)
                            oKHData = Nothing
                            If EventHandler.oSDTA IsNot Nothing Then
                                Try
                                    EventHandler.oSDTA.KillMyTimers()
                                Catch
                                End Try
                                EventHandler.oSDTA = Nothing
                            End If
                            Try
                                If Not String.IsNullOrEmpty(sEmailId) Then
                                    If System.IO.Directory.Exists(sEmailId) Then
                                        Globals.ClearFolder(sEmailId, True, 2)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            Return False
                        End If
                        ' A wait cursor shows from here until this item is finished; the earlier
                        ' cursor is put back at the end of the loop.
                        oCursor = System.Windows.Forms.Cursor.Current
                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        ' From here the dialog's answers replace the settings read earlier,
                        ' including chain stripping and the delete choice.
                        keepAttachments = .colAttachments
                        ' File dates and the selected date come from the dialog only on this path.
                        ' The other paths always turn file dates off and use SentOn.
                        bUseFileDate = .UseFileDate

                        dSelDate = .SelectedDate
                        bSingleAction = .SingleAction
                        bStripEmailMailChain = .StripEmailChain
                        bUseEmailDateForActualFileName = .ApplyEmailDateToAllAttachments
                        bSetComplete = .SetComplete
                        bSetGenerated = .SetGenerated
                        ' bForSend picks which of the dialog's two delete flags becomes this
                        ' item's choice.
                        If bForSend Then
                            bDeleteMail = .DeleteSentMailAfterSaving
                        Else
                            bDeleteMail = .DeleteReceivedMailAfterSaving
                        End If
                        sFileReference = .DiaryDescription
                        ' Only the dialog sets these two. The mode is fixed for the whole call, so
                        ' outside mode 3 they keep their initial False and 0 for every item.
                        bPostOnly = .PostTime
                        nTimeToPost = .TimeToPost
                        If .RetainSelection Then
                            ' Keeping the selection copies the dialog's final choices into the
                            ' question, which ProcessQuestion then stores.
                            Q1.RetainAnswers = True
                            Q1.AssignAsCompleteAction = bSetComplete
                            Q1.SaveAsSingleAction = bSingleAction
                            Q1.SetActionsGenerated = bSetGenerated
                            'if we are connected to google email account we do not allow delete emails after save responses to be set.
                            Dim bIsGoogleMailAccount As Boolean = False
                            Try
                                ' Only a single account whose display name is "google workspace"
                                ' (case ignored) counts. In that case the delete choice is not
                                ' kept.
                                If objOutlookApp.Session.Accounts.Count = 1 AndAlso objOutlookApp.Session.Accounts(1).DisplayName.ToLower = "google workspace" Then
                                    bIsGoogleMailAccount = True
                                End If
                            Catch
                            End Try
                            If bIsGoogleMailAccount = False Then
                                Q1.ShouldDeleteEmail = bDeleteMail
                            End If
                            Q1.ApplyEmailDateToAllAttachments = bUseEmailDateForActualFileName
                            Q1.StripEmailChain = bStripEmailMailChain
                            DavSettings.ProcessQuestion(Q1, bForSend)
                        End If
                    End With
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If

                Else ' If nWithOptions = 3 Then

                    ' The loop runs backwards so that RemoveAt doesn't shift entries still to be
                    ' checked. Without the dialog, unselected entries, such as filtered images,
                    ' are left out.
                    For nCntr2 = keepAttachments.Count To 1 Step -1
                        If keepAttachments(nCntr2 - 1).Selected = False Then
                            keepAttachments.RemoveAt(nCntr2 - 1)
                        End If
                    Next

                    ' Auto-save always files one completed, not generated action, dated by SentOn,
                    ' and never deletes the mail. Only chain stripping and the email-date option
                    ' come from the saved answers.
                    If bUseAutoSaveSentOptions = True Then
                        bUseFileDate = False
                        If oRDOMail IsNot Nothing Then
                            ' When the item has both objects, SentOn is read from the Redemption
                            ' object.
                            dSelDate = oRDOMail.SentOn
                        ElseIf oOLMail IsNot Nothing Then
                            dSelDate = oOLMail.SentOn
                        End If
                        bSingleAction = True
                        bStripEmailMailChain = Q1.StripEmailChain
                        bUseEmailDateForActualFileName = Q1.ApplyEmailDateToAllAttachments
                        bSetComplete = True
                        bSetGenerated = False
                        bDeleteMail = False
                        sFileReference = ""
                    Else

                        Dim tStartPrepSave As Long = DateTime.Now.Ticks

                        ' The question is asked until the user chooses not to be asked again. A
                        ' False dialog result ends the whole call.
                        If Q1.DoNotAskAgain = False Then
                            SaveQuestion = New frmSaveEmailQuestion(KHWPFMatSearch.Globals.CaseLabel)
                            ' Reprocessing is paused only while the question is open, and it is
                            ' resumed on both outcomes.
                            EventHandler.PauseReprocessing = True
                            SaveQuestion.Answers = Q1
                            If SaveQuestion.ShowDialog() = False Then
                                EventHandler.PauseReprocessing = False
                                DBManager.KillKHDataObject(oKHData)
                                oKHData = Nothing
                                Try
                                    If Not String.IsNullOrEmpty(sEmailId) Then
                                        If System.IO.Directory.Exists(sEmailId) Then
                                            Globals.ClearFolder(sEmailId, True, 2)
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                                Return False
                            End If
                            EventHandler.PauseReprocessing = False
                            ' The dialog's answers replace Q1 and are stored before they are used
                            ' below.
                            Q1 = SaveQuestion.Answers

                            DavSettings.ProcessQuestion(Q1, bForSend)

                        End If

                        ' The question path always turns file dates off and dates the entries by
                        ' SentOn, whatever was answered.
                        bUseFileDate = False
                        If oRDOMail IsNot Nothing Then
                            dSelDate = oRDOMail.SentOn
                        ElseIf oOLMail IsNot Nothing Then
                            dSelDate = oOLMail.SentOn
                        End If
                        bSingleAction = Q1.SaveAsSingleAction
                        bSetComplete = Q1.AssignAsCompleteAction
                        bSetGenerated = Q1.SetActionsGenerated
                        bDeleteMail = Q1.ShouldDeleteEmail
                        bStripEmailMailChain = Q1.StripEmailChain
                        bUseEmailDateForActualFileName = Q1.ApplyEmailDateToAllAttachments
                        sFileReference = ""

                    End If
                End If

                ' The picker reference is cleared after both branches, so the next item starts
                ' without one.
                If EventHandler.oSDTA IsNot Nothing Then
                    Try
                        EventHandler.oSDTA.KillMyTimers()
                    Catch
                    End Try
                    EventHandler.oSDTA = Nothing
                End If

                Dim tStartStripEmailChain2 As Long = DateTime.Now.Ticks

                strCurrentAction = "Strip Email Chain Part II"
                ' Second chain-strip pass, for answers that changed the setting. If stripping is
                ' now on but the first pass didn't run, it is applied to the "000001" mail file.
                ' If stripping was switched off after it ran, the mail is written out again over
                ' that file.
                If bStripEmailMailChain = True Then
                    If bChainStripped = False Then
                        ' The path is rebuilt exactly as in the first save, so it names the same
                        ' .msg file.
                        sFinalPath = "000001"
                        If oRDOMail IsNot Nothing Then
                            sActualFileName = Globals.MakeFilePathEvenSafer(ClearIllegalChars(CheckString(oRDOMail.Subject)))
                        ElseIf oOLMail IsNot Nothing Then
                            sActualFileName = Globals.MakeFilePathEvenSafer(ClearIllegalChars(CheckString(oOLMail.Subject)))
                        End If

                        If sActualFileName.Length > 80 Then sActualFileName = sActualFileName.Substring(0, 80)
                        sActualFileName = sActualFileName.Trim
                        If String.IsNullOrEmpty(sActualFileName) Then sActualFileName = "message"
                        sActualFileName = sActualFileName & ".msg"
                        sSavePath = sEmailId & "\" & sFinalPath & sActualFileName

                        strOriginalSubject = String.Empty
                        Dim sNewBody2 As String = String.Empty
                        If oRDOMail IsNot Nothing Then
                            strOriginalSubject = CheckString(oRDOMail.Subject)
                            sNewBody2 = CheckString(oRDOMail.HTMLBody)
                        ElseIf oOLMail IsNot Nothing Then
                            strOriginalSubject = CheckString(oOLMail.Subject)
                            sNewBody2 = CheckString(oOLMail.HTMLBody)
                        End If

                        bChainStripped = False
                        If bStripEmailMailChain = True Then
                            bChainStripped = True
                            ' This pass tests the same markers as the first one. The different
                            ' spelling of "Fwd:" makes no difference, because the test ignores
                            ' case.
                            If strOriginalSubject.IndexOf("RE:", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Or strOriginalSubject.IndexOf("FW:", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Or strOriginalSubject.IndexOf("Fwd:", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Or sNewBody2.IndexOf("<div class=""gmail", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                                Dim thisMsg As LanneVan.ConverterResult = LanneVan.Pose.FixEmailIssues(sSavePath, False, True)
                                If thisMsg.Response = LanneVan.Pose.ConverterResponse.ok Then sEmailBody = thisMsg.Data
                            End If
                            Try
                                If oRDOMail Is Nothing Then
                                    If oOLMail IsNot Nothing Then
                                        ' Unlike the first pass, this save of the Outlook item
                                        ' happens whether sending or receiving.
                                        oOLMail.Save()
                                    End If
                                End If
                            Catch ex As Exception
                                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 47 error saving Item" & vbNewLine & ex.Message)
                            End Try
                        End If
                    End If
                Else
                    If bChainStripped = True Then
                        sFinalPath = "000001"

                        If oRDOMail IsNot Nothing Then
                            sActualFileName = Globals.MakeFilePathEvenSafer(ClearIllegalChars(CheckString(oRDOMail.Subject)))
                        ElseIf oOLMail IsNot Nothing Then
                            sActualFileName = Globals.MakeFilePathEvenSafer(ClearIllegalChars(CheckString(oOLMail.Subject)))
                        End If
                        If sActualFileName.Length > 80 Then sActualFileName = sActualFileName.Substring(0, 80)
                        sActualFileName = sActualFileName.Trim
                        If String.IsNullOrEmpty(sActualFileName) Then sActualFileName = "message"
                        sActualFileName = sActualFileName & ".msg"
                        sSavePath = sEmailId & "\" & sFinalPath & sActualFileName

                        ' Kill throws when the file isn't there; that is ignored.
                        Try
                            ' The old file is deleted first so that the item can be written again
                            ' under the same name.
                            Kill(sSavePath)
                        Catch ex As Exception

                        End Try

                        If oRDOMail IsNot Nothing Then
                            ' A Redemption item is saved again in place. The body text goes back
                            ' to the decrypted or Redemption plain body, replacing the converter's
                            ' output.
                            oRDOMail.SaveAs(sSavePath, 3)
                            If oDecEmail IsNot Nothing Then
                                sEmailBody = CheckString(oDecEmail.Body)
                            Else
                                sEmailBody = CheckString(oRDOMail.Body)
                            End If
                        ElseIf oOLMail IsNot Nothing Then

                            Try
                                oOLMail.Save()
                            Catch ex As Exception
                                Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 48 error saving Item" & vbNewLine & ex.Message)
                            End Try
                            Try
                                ' Outlook's own save is tried first. Whether that or the fallback
                                ' works, the body is then reset from the Outlook item.
                                oOLMail.SaveAs(sSavePath, Outlook.OlSaveAsType.olMSG)
                            Catch ex1 As Exception
                                ' If Outlook can't write the file, the saved copy at sSentItem is
                                ' used when it exists. Otherwise the user is told.
                                Try
                                    If Not String.IsNullOrEmpty(sSentItem) Then

                                        If System.IO.File.Exists(sSentItem) Then

                                            System.IO.File.Copy(sSentItem, sSavePath)
                                        Else

                                            MsgBox("An error occurred processing this item - 44:" & vbNewLine & vbNewLine & ex1.Message, vbExclamation, "Cannot proceed")
                                            'If we are processing a sent email and there is no sent item then something is wrong
                                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 44 error saving Item" & vbNewLine & ex1.Message)
                                        End If

                                    Else
                                        MsgBox("An error occurred processing this item - 43:" & vbNewLine & vbNewLine & ex1.Message, vbExclamation, "Cannot proceed")
                                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 43 error saving Item" & vbNewLine & ex1.Message)
                                    End If
                                Catch ex2 As Exception
                                    MsgBox("An error occurred processing this item - 42:" & vbNewLine & vbNewLine & ex1.Message, vbExclamation, "Cannot proceed")
                                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 42 error saving Item" & vbNewLine & ex1.Message)
                                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 45 error saving Item" & vbNewLine & ex2.Message)
                                End Try

                            End Try
                            sEmailBody = CheckString(oOLMail.Body)
                        End If
                    End If
                End If

                Dim tStartImportDiary As Long = DateTime.Now.Ticks

                ' The data object is released before the import and is fetched again for the
                ' next item or before the read receipts.
                If bSingleAction = True Then

                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing

                    strCurrentAction = "Import Diary Entry"
                    If keepAttachments Is Nothing Then
                        sEmailSubject = String.Empty
                        sEmailBody = String.Empty
                    Else
                        ' Records whether the mail's own file is still among the entries after the
                        ' picker or the filter.
                        Dim bMainDocCounter As Boolean = False

                        For Each oDocEntry In keepAttachments
                            If oDocEntry.IsMainMailFile = True Then
                                bMainDocCounter = True
                            End If
                        Next

                        ' When the mail's own file isn't among the entries, the subject becomes
                        ' the first entry's name and the body lists every name, one per line.
                        ' Example: entries a.pdf and b.docx give subject "a.pdf" and body "a.pdf",
                        ' a new line, "b.docx".
                        If bMainDocCounter = False Then
                            sEmailSubject = String.Empty
                            sEmailBody = String.Empty
                            For Each oNum In keepAttachments
                                If String.IsNullOrEmpty(sEmailSubject) Then sEmailSubject = CheckString(oNum.Name)
                                If String.IsNullOrEmpty(sEmailBody) Then
                                    sEmailBody = CheckString(oNum.Name)
                                Else
                                    sEmailBody = sEmailBody & vbNewLine & CheckString(oNum.Name)
                                End If
                            Next
                        End If
                    End If
                    ' Follow-on actions override the complete choice.
                    If bHasFollowOnActions Then
                        bSetComplete = False
                    End If
                    strCurrentAction = "Do AssignAttachments call ImportAsSingleDiaryEntry"
                    ' Only this import receives nLinkID and the item's folder path. The
                    ' multiple-entry import gets the auto-save flag instead.
                    If ImportAsSingleDiaryEntry(oRDOMail, oDecEmail, oOLMail, xml, keepAttachments, sEntryID, sFromAddress, sTo, _
                              sCC, sBCC, sEmailSubject, sEmailBody, dSentDate, dReceivedDate, dSelDate, _
                              sCurrentHandler, sCurrentTeam, bSetComplete, bUseFileDate, bUseEmailDateForActualFileName, bSetGenerated, sFileReference, _
                              bForSend, nLinkID, sSentStamp, sMessageHash, sCaseReference, sEmailId, bDeleteMail, bPostOnly, nTimeToPost, strCurrentAction) = True Then
                        ' On success, the case code and TrackReference of the mail's own entry are
                        ' written back to the item. On failure the item is flagged SaveFailed,
                        ' which later blocks deletion.
                        For Each oDocEntry In keepAttachments
                            If oDocEntry.IsMainMailFile = True Then
                                If String.IsNullOrEmpty(oDocEntry.CaseCode) = False Then
                                    oAtt.CaseReference = oDocEntry.CaseCode
                                End If
                                ' TrackReference is copied from the mail's own entry to the item's
                                ' attachment object. The case code is copied only when the entry
                                ' has one.
                                oAtt.oAtt.TrackReference = oDocEntry.TrackReference
                            End If
                        Next
                    Else
                        oAtt.SaveFailed = True
                    End If

                    strCurrentAction = "Do AssignAttachments AFTER call ImportAsSingleDiaryEntry"

                Else
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing

                    strCurrentAction = "Import Diary Entries"
                    If bHasFollowOnActions Then
                        bSetComplete = False
                    End If
                    ' A failed import flags the item SaveFailed, which later blocks deletion.
                    If ImportAsMultipleDiaryEntries(oRDOMail, oDecEmail, oOLMail, xml, keepAttachments, sEntryID, sFromAddress, sTo, _
                              sCC, sBCC, sEmailSubject, sEmailBody, dSentDate, dReceivedDate, dSelDate, _
                              sCurrentHandler, sCurrentTeam, bSetComplete, bUseFileDate, bUseEmailDateForActualFileName, bSetGenerated, sFileReference, _
                              bUseAutoSaveSentOptions, sSentStamp, sMessageHash, sCaseReference, bDeleteMail, bPostOnly, nTimeToPost) = False Then
                        oAtt.SaveFailed = True
                    End If
                    ' The TrackReference copy runs whether the import succeeded or not.
                    For Each oDocEntry In keepAttachments
                        If oDocEntry.IsMainMailFile = True Then
                            oAtt.oAtt.TrackReference = oDocEntry.TrackReference
                        End If
                    Next

                End If
                strCurrentAction = "DoAssignAttachments - cleanup code"
                Try

                    ' This save-back applies only to items without a Redemption object.
                    If oRDOMail Is Nothing Then
                        If oOLMail IsNot Nothing Then

                            If oAtt Is Nothing Then
                                Try
                                    ' While sending, the Outlook item is not saved back here.
                                    If bForSend = False Then
                                        oOLMail.Save()
                                    End If
                                Catch ex As Exception
                                End Try

                            Else

                                ' When filing failed for a mail that exists only as an Outlook
                                ' item, the active inspector is closed once and its changes
                                ' discarded. AlreadyClosed prevents a second close.
                                If oAtt.SaveFailed Then
                                    If oAtt.AlreadyClosed = False Then
                                        oAtt.AlreadyClosed = True
                                        If objOutlookApp IsNot Nothing Then
                                            If objOutlookApp.ActiveInspector IsNot Nothing Then
                                                CType(objOutlookApp.ActiveInspector, Microsoft.Office.Interop.Outlook._Inspector).Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                                            End If
                                        End If
                                    End If
                                Else
                                    Try
                                        If bForSend = False Then
                                            oOLMail.Save()
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If

                            End If
                        End If
                    End If

                    ' Mail is deleted only after a successful filing, when deletion was chosen and
                    ' assignments are not threaded.
                    If oAtt.SaveFailed = False Then
                        ' bDeleteMail is the item's final choice from the dialog, the question or
                        ' auto-save, and auto-save never deletes.
                        If bDeleteMail = True And Globals.ThreadedAssignments = False Then

                            If oRDOMail IsNot Nothing Then

                                Try
                                    ' The item's stored EntryID, not the sEntryID read earlier,
                                    ' decides whether the message is reopened before it is
                                    ' deleted.
                                    If String.IsNullOrEmpty(oAtt.sEntryID) = False Then

                                        Try
                                            Marshal.ReleaseComObject(oRDOMail)
                                        Catch ex As Exception
                                        End Try

                                        ' The Redemption object is reopened from the stored
                                        ' EntryID, and that item is the one deleted.
                                        oRDOMail = RedemptionCode.g_rdSession.GetMessageFromID(oAtt.sEntryID)
                                        oRDOMail.Delete(1)
                                    Else
                                        oRDOMail.Delete(1)
                                    End If
                                Catch ex As Exception
                                    ' Errors with this HRESULT, or whose text says the item was
                                    ' already moved or deleted, are not shown. Any other failure
                                    ' is reported, and the filing still stands.
                                    If ex.HResult <> &H8004010F Then
                                        If ex.Message.IndexOf("already moved or deleted", 0, StringComparison.InvariantCultureIgnoreCase) < 0 Then
                                            MsgBox("You have chosen to delete emails after saving them to Evlavel" & vbNewLine & _
                                                           "but Outlook does not allow this." & vbNewLine & vbNewLine & _
                                                           "The email has not been deleted" & vbNewLine & vbNewLine & _
                                                           "The selected item(s) will still be saved to Evlavel" & vbNewLine & vbNewLine & _
                                                           Globals.ConvertHResultToHexString(ex.HResult) & ": " & ex.Message, MsgBoxStyle.Information, "Cannot delete email")
                                        End If
                                    End If
                                End Try
                            ElseIf oOLMail IsNot Nothing Then
                                Try
                                    ' If the delete fails and the item has a stored EntryID, the
                                    ' message is fetched again from the Outlook session and
                                    ' deleted once more. Without a stored ID, the first failure is
                                    ' not reported.
                                    oOLMail.Delete()
                                Catch ex As Exception
                                    If String.IsNullOrEmpty(oAtt.sEntryID) = False Then
                                        Try
                                            Marshal.ReleaseComObject(oOLMail)
                                            oOLMail = TryCast(objOutlookApp.Session.GetItemFromID(oAtt.sEntryID), Outlook.MailItem)
                                            If oOLMail IsNot Nothing Then
                                                Try
                                                    oOLMail.Delete()
                                                Catch ex1 As Exception
                                                    If ex1.HResult <> &H8004010F Then
                                                        If ex1.Message.IndexOf("already moved or deleted", 0, StringComparison.InvariantCultureIgnoreCase) < 0 Then
                                                            MsgBox("You have chosen to delete emails after saving them to Evlavel" & vbNewLine & _
                                                                "but Outlook does not allow this." & vbNewLine & vbNewLine & _
                                                                "The email has not been deleted" & vbNewLine & vbNewLine & _
                                                                "The selected item(s) will still be saved to Evlavel" & vbNewLine & vbNewLine & _
                                                                Globals.ConvertHResultToHexString(ex1.HResult) & ": " & ex1.Message, MsgBoxStyle.Information, "Cannot delete email")
                                                        End If
                                                    End If
                                                End Try
                                            End If

                                        Catch ex1 As Exception
                                            If ex1.HResult <> &H8004010F Then
                                                If ex1.Message.IndexOf("already moved or deleted", 0, StringComparison.InvariantCultureIgnoreCase) < 0 Then
                                                    MsgBox("You have chosen to delete emails after saving them to Evlavel" & vbNewLine & _
                                                        "but Outlook does not allow this." & vbNewLine & vbNewLine & _
                                                        "The email has not been deleted" & vbNewLine & vbNewLine & _
                                                        "The selected item(s) will still be saved to Evlavel" & vbNewLine & vbNewLine & _
                                                        Globals.ConvertHResultToHexString(ex1.HResult) & ": " & ex1.Message, MsgBoxStyle.Information, "Cannot delete email")
                                                End If
                                            End If
                                        End Try

                                    End If
                                End Try

                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' An unexpected error in this cleanup is shown, but the loop goes on to the
                    ' next item.
                    MsgBox("An error occurred processing this item - 46a:" & vbNewLine & vbNewLine & ex.Message, vbExclamation, "Cannot proceed")
                    Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "Checkpoint 46a error saving Item" & vbNewLine & ex.Message)
                End Try

                If oCursor IsNot Nothing Then
                    System.Windows.Forms.Cursor.Current = oCursor
                    oCursor = Nothing
                End If

            Next

            For Each oReader In oReadReceipts
                ' The data object is fetched again for each read receipt because filing an item
                ' releases it.
                If oKHData Is Nothing Then
                    oKHData = DBManager.GetGalvoNixObject()
                End If
                ' Each receipt entry supplies its report item, and only that object is used for
                ' the receipt.
                oReportItem = oReader.oReportItem

                ' Read receipts continue the running count, so each takes its own folder.
                nFilesSaved = nFilesSaved + 1
                sEmailId = sTempFolder & "_" & nFilesSaved.ToString
                sFromAddress = String.Empty

                ' The report's EntryID is read before the report is saved, and this value is what
                ' the receipt import receives.
                sEntryID = oReportItem.EntryID.ToString

                Dim oRDO As Object = Nothing
                Dim sStID As String = ""

                ' The report item is saved before it is opened in Redemption; errors are ignored.
                Try
                    CheckString(oReportItem.Body)
                    oReportItem.Save()
                Catch ex2 As Exception
                End Try

                Try
                    ' When the parent folder gives no StoreID, or reading it fails, the message is
                    ' opened by EntryID alone.
                    sStID = oReportItem.Parent.StoreID
                Catch ex3 As Exception
                End Try

                ' Opened by EntryID, with the store ID when the parent folder gives one.
                Try
                    If sStID = "" Then
                        oRDO = RedemptionCode.g_rdSession.GetMessageFromID(sEntryID)
                    Else
                        oRDO = RedemptionCode.g_rdSession.GetMessageFromID(sEntryID, sStID)
                    End If
                Catch ex As Exception
                End Try

                If oRDO Is Nothing Then
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If
                    MsgBox("Error in DoAssignAttachments, Iterating Through Items: " & vbNewLine & vbNewLine & "The read receipt could not be opened.")
                    Return False
                End If

                Dim sRptAddress As String = String.Empty
                Dim sRptAddressTo As String = String.Empty
                Dim sRptCCTo As String = String.Empty
                Dim sRptBCCTo As String = String.Empty

                Dim oRpt As Outlook.MailItem = Nothing
                ' No Outlook mail item is passed, so the addresses come from the Redemption object
                ' only.
                GetEmailInfo(oRpt, oRDO, sRptAddress, sRptAddressTo, sRptCCTo, sRptBCCTo)
                ' The sender comes from the report's SMTP address when Redemption gives none,
                ' gives one without "@", or when the subject contains "delivered". Otherwise the
                ' Redemption address is used.
                If String.IsNullOrEmpty(sRptAddress) Then
                    sFromAddress = GetSMTPAddress(oReportItem)
                    sFromAddress = CheckString(sFromAddress)
                ElseIf sRptAddress.IndexOf("@") < 0 Then
                    sFromAddress = GetSMTPAddress(oReportItem)
                    sFromAddress = CheckString(sFromAddress)
                ElseIf CheckString(oReportItem.Subject).IndexOf("delivered", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    sFromAddress = GetSMTPAddress(oReportItem)
                    sFromAddress = CheckString(sFromAddress)
                Else
                    sFromAddress = sRptAddress
                End If
                sTo = sRptAddressTo
                sCC = sRptCCTo
                sBCC = sRptBCCTo

                sEmailSubject = CheckString(oReportItem.Subject)
                ' Unlike mail items, these dates come straight from the Redemption object, with no
                ' 1900-01-01 fallback and no SentOn substitution.
                dReceivedDate = oRDO.ReceivedTime
                dSentDate = oRDO.SentOn

                sEmailBody = CheckString(oRDO.Body)

                ' The reference is dropped here; later steps read the report item itself.
                oRDO = Nothing

                Try

                    ' Attachments are read only to check access; a failure ends the call.
                    Dim oRptAtts As Outlook.Attachments = oReportItem.Attachments

                Catch ex4 As Exception
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If
                    MsgBox("Error in DoAssignAttachments, Iterating Through Items: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex4.HResult) & " - " & ex4.Message)
                    Return False
                End Try

                ' As for mail items, the folder name is joined to the temp root and any older
                ' folder of that name is cleared.
                sEmailId = Globals.EvlavelTempFolderPath & "\" & sEmailId

                Try
                    If Not String.IsNullOrEmpty(sEmailId) Then
                        If System.IO.Directory.Exists(sEmailId) Then
                            Globals.ClearFolder(sEmailId, True, 2)
                        End If
                    End If
                Catch ex As Exception
                End Try

                sErrMsg = ""
                Try
                    Directory.CreateDirectory(sEmailId)
                Catch ex As Exception
                    sErrMsg = ex.Message
                End Try

                Try
                    bSavedOK = Directory.Exists(sEmailId)
                Catch ex As Exception
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If
                    MsgBox("Error in DoAssignAttachments, Checking Temp Folder: " & vbNewLine & vbNewLine & Globals.ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                    Return False
                End Try

                If bSavedOK = False Then
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If

                    If sErrMsg <> "" Then System.Diagnostics.Debug.Print(sErrMsg)

                    Return False
                End If
                bSavedOK = False

                sErrMsg = ""

                oRDOAtts = Nothing

                ' A report item with no EntryID is saved first.
                If oReportItem.EntryID Is Nothing Then
                    oReportItem.Save()
                End If

                sStID = ""
                Try

                    sStID = oReportItem.Parent.StoreID

                Catch ex As Exception
                End Try

                Try

                    ' The results of these opens are not kept and any failure is ignored, so this
                    ' step doesn't stop the receipt.
                    Try
                        If sStID = "" Then
                            Dim rdoMailTest1 As Object = RedemptionCode.g_rdSession.GetMessageFromID(oReportItem.EntryID)
                        Else
                            Dim rdoMailTest2 As Object = RedemptionCode.g_rdSession.GetMessageFromID(oReportItem.EntryID, sStID)
                        End If
                    Catch ex As Exception
                    End Try

                    oRDOAtts = Nothing
                    bSavedOK = True

                Catch ex6 As Exception
                    sErrMsg = ex6.Message
                End Try

                If bSavedOK = False Then
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If
                    MsgBox(sErrMsg)
                    Try
                        If Not String.IsNullOrEmpty(sEmailId) Then
                            If System.IO.Directory.Exists(sEmailId) Then
                                Globals.ClearFolder(sEmailId, True, 2)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    Return False

                End If

                keepAttachments = New System.Collections.Generic.List(Of AttachmentEntry)
                nCntr = 1000001
                bSavedOK = False
                sFinalPath = ""
                sSavePath = ""
                sActualFileName = ""
                Try
                    ' The receipt's own file also takes the prefix "000001".
                    sFinalPath = nCntr.ToString.Substring(1)

                    ' Unlike the mail path, this name is not trimmed and has no fallback. Example:
                    ' an empty subject gives "000001.rtf".
                    sActualFileName = Globals.MakeFilePathEvenSafer(ClearIllegalChars(CheckString(oReportItem.Subject)))

                    If sActualFileName.Length > 80 Then sActualFileName = sActualFileName.Substring(0, 80)
                    ' Read receipts are filed as .rtf, not .msg.
                    sActualFileName = sActualFileName & ".rtf"
                    sSavePath = sEmailId & "\" & sFinalPath & sActualFileName

                    ' Every attachment is removed from the report item before it is saved as RTF,
                    ' so the .rtf holds the report alone. Remove(1) is repeated because the
                    ' collection shrinks each time. This changes the item itself, which is saved
                    ' again after the import.
                    Try
                        While oReportItem.Attachments.Count > 0
                            oReportItem.Attachments.Remove(1)
                        End While
                        oReportItem.SaveAs(sSavePath, Microsoft.Office.Interop.Outlook.OlSaveAsType.olRTF)
                    Catch ex As Exception
                    End Try

                    ' bSavedOK is set even if the RTF save failed inside the inner Try. The length
                    ' check below then keeps a missing or empty file out of the list.
                    nCntr = nCntr + 1
                    bSavedOK = True
                Catch ex As Exception
                End Try
                If bSavedOK = True Then
                    Try
                        oAType = New AttachmentEntry
                        oAType.Selected = True
                        oAType.CaseCode = sSelectedMatterName
                        oAType.SaveName = sFinalPath & sActualFileName
                        oAType.Name = CheckString(oReportItem.Subject)
                        If colDocumentClasses Is Nothing Then colDocumentClasses = ListDocumentClassesForMatter(sSelectedMatterName, oKHData)
                        oAType.ClassCode = colDocumentClasses.Item(0).Code
                        oAType.ClassDescription = colDocumentClasses.Item(0).Description
                        oAType.ActualFileDate = dReceivedDate
                        oAType.FilePath = sSavePath
                        oAType.Type = GetExtension(sSavePath)
                        oAType.VerboseType = GetVerboseType(oAType.Type)
                        oAType.colDocumentClasses = colDocumentClasses
                        oAType.colWorkTypes = colDefaultWorktypes
                        ' The receipt entry uses the mail work types, the mail action list and the
                        ' mail default action, like a mail's own file.
                        oAType.colTemplateActions = colTemplateActions
                        oAType.ActionCode = sDefaultWorkTypeActionCode
                        oAType.ActionWorkType = sDefaultWorkTypeWorkType
                        oAType.IsMainMailFile = True
                        ' The receipt's subject is stored as its original subject.
                        oAType.OriginalSubject = sEmailSubject
                        If nControlTag = 2 Then
                            oAType.Selected = False
                        End If

                        Try
                            Dim f1 As FileInfo = New FileInfo(sSavePath)
                            If f1.Length > 0 Then
                                keepAttachments.Add(oAType)
                            End If
                        Catch
                        End Try

                    Catch ex As Exception
                    End Try
                End If
                ' Same rule as for mail items: attachments are listed unless auto-save options are
                ' on with mode 1.
                If (bUseAutoSaveSentOptions = False) Or (nWithOptions <> 1) Then
                    If oRDOAtts IsNot Nothing Then

                        For Each oRDOAtt In oRDOAtts

                            sFinalPath = nCntr.ToString.Substring(1)

                            Dim sAttFileName As String = AttachmentFileName(oRDOAtt.FileName)
                            sSavePath = sEmailId & "\" & sFinalPath & sAttFileName
                            Dim sExt As String = System.IO.Path.GetExtension(sAttFileName)
                            If sSavePath.Length > 200 Then
                                sSavePath = sEmailId & "\" & sFinalPath & sAttFileName.Substring(0, 200 - sExt.Length - (sEmailId & "\" & sFinalPath).Length) & sExt
                            End If
                            bSavedOK = False

                            Try
                                oRDOAtt.SaveAsFile(sSavePath)

                                bSavedOK = True
                            Catch ex As Exception
                            End Try

                            If bSavedOK = True Then
                                Try
                                    Dim bNotForDocList As Boolean = False
                                    oAType = New AttachmentEntry
                                    oAType.Selected = True
                                    oAType.CaseCode = sSelectedMatterName
                                    oAType.SaveName = sFinalPath & sAttFileName

                                    oAType.Name = GetFileName(oRDOAtt.FileName)

                                    If colDocumentClasses Is Nothing Then colDocumentClasses = ListDocumentClassesForMatter(sSelectedMatterName, oKHData)
                                    oAType.ClassCode = colDocumentClasses.Item(0).Code
                                    oAType.ClassDescription = colDocumentClasses.Item(0).Description
                                    oAType.ActualFileDate = oRDOAtt.LastModificationTime
                                    oAType.FilePath = sSavePath
                                    oAType.Type = GetExtension(sSavePath)
                                    oAType.VerboseType = GetVerboseType(oAType.Type)
                                    oAType.colDocumentClasses = colDocumentClasses
                                    oAType.colWorkTypes = colDefaultAttWorktypes
                                    oAType.colTemplateActions = colTemplateActionsAtts
                                    oAType.ActionCode = sDefaultWorkTypeAttActionCode
                                    oAType.ActionWorkType = sDefaultWorkTypeAttWorkType
                                    oAType.IsMainMailFile = False
                                    oAType.OriginalSubject = sEmailSubject
                                    If bIgnoreImages = True Then
                                        If bIgnoreEmbeddedImagesOnly = True And oRDOAtt.ContentID IsNot Nothing Then
                                            bNotForDocList = True
                                        Else
                                            If oAType.VerboseType = "Image File" Then
                                                Dim bmTest As Bitmap = Nothing
                                                Try
                                                    bmTest = New Bitmap(sSavePath)
                                                    If bmTest.Height < iIIMinHeight And bmTest.Width < iIIMinWidth Then
                                                        bNotForDocList = True
                                                    End If
                                                    Try
                                                        bmTest.Dispose()
                                                    Catch
                                                    End Try
                                                Catch ex As Exception
                                                    If bmTest IsNot Nothing Then
                                                        Try
                                                            bmTest.Dispose()
                                                        Catch
                                                        End Try
                                                    End If

                                                End Try
                                            End If
                                        End If
                                    End If

                                    If bNotForDocList = True Then
                                        oAType.Selected = False
                                    End If
                                    Try
                                        Dim f1 As FileInfo = New FileInfo(sSavePath)
                                        If f1.Length > 0 Then
                                            keepAttachments.Add(oAType)
                                        End If
                                    Catch
                                    End Try
                                    nCntr = nCntr + 1
                                Catch ex As Exception
                                End Try
                            End If

                        Next
                    End If
                End If

                Q1 = DavSettings.InitialiseQuestion(bForSend)
                ' Unlike the mail picker, this one is given no delete defaults. Reprocessing is
                ' paused only after its properties are set.
                If nWithOptions = 3 Then
                    msSelectedCaseCode = sSelectedMatterName
                    AddHandler KHDocumentClassControls.DocumentClassSelectGrid.GetCurrentMatter, AddressOf GetSelectedCaseCode

                    EventHandler.oSDTA = New frmSelectDocumentsToAssign(bForSend)
                    With EventHandler.oSDTA
                        .UseDocFolders = False
                        .CaseCode = sSelectedMatterName
                        .CaseDesc = sSelectedMatterDesc
                        .colAttachments = keepAttachments
                        .UseFileDate = True
                        .SingleAction = Q1.SaveAsSingleAction
                        .SetComplete = Q1.AssignAsCompleteAction
                        .SetGenerated = Q1.SetActionsGenerated
                        .StripEmailChain = Q1.StripEmailChain
                        .ApplyEmailDateToAllAttachments = Q1.ApplyEmailDateToAllAttachments
                        .DiaryDescription = ""
                        .SelectedDate = Date.Now
                        EventHandler.PauseReprocessing = True
                        Try
                            If oOwnerWindow IsNot Nothing Then
                                CType(EventHandler.oSDTA, System.Windows.Window).Owner = oOwnerWindow
                            Else
                                Dim wih As System.Windows.Interop.WindowInteropHelper = New System.Windows.Interop.WindowInteropHelper(EventHandler.oSDTA)

                                wih.Owner = hOwnerHwnd
                            End If
                        Catch
                        End Try
                        .ShowDialog()
                        RemoveHandler KHDocumentClassControls.DocumentClassSelectGrid.GetCurrentMatter, AddressOf GetSelectedCaseCode
                        EventHandler.PauseReprocessing = False

                        ' A cancel records the reason with an empty attachment list, clears the
                        ' receipt's folder and ends the call.
                        If .Cancelled = True Then
                            Dim sHash2 As String = String.Empty
                            sHash2 = sEmailSubject
                            sHash2 = sHash2 & sEmailBody
                            sHash2 = Globals.GetHashKey(sHash2)

                            If EventHandler.oSDTA IsNot Nothing Then
                                Try
                                    EventHandler.oSDTA.KillMyTimers()
                                Catch
                                End Try
                                EventHandler.oSDTA = Nothing
                            End If

                            Dim xmlReason As New System.Xml.XmlDocument
                            Dim xmlEl As System.Xml.XmlElement
                            Dim xmlAtt As System.Xml.XmlAttribute
                            xmlEl = xmlReason.CreateElement("MSG")
                            xmlReason.AppendChild(xmlEl)
                            xmlAtt = xmlReason.CreateAttribute("Hash")
                            xmlAtt.Value = sHash2
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            If dSentDate <> CDate("1900-01-01") Then
                                xmlAtt = xmlReason.CreateAttribute("Sent")
                                xmlAtt.Value = dSentDate.ToString("yyyyMMdd HH:mm:ss")
                                xmlEl.Attributes.SetNamedItem(xmlAtt)
                            End If
                            xmlAtt = xmlReason.CreateAttribute("Subject")
                            xmlAtt.Value = sEmailSubject
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("Body")
                            xmlAtt.Value = sEmailBody
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("Attachments")
                            xmlAtt.Value = ""
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("CaseCode")
                            xmlAtt.Value = sSelectedMatterName
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("By")
                            xmlAtt.Value = sCurrentHandler
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            xmlAtt = xmlReason.CreateAttribute("Reason")
                            xmlAtt.Value = "User Cancelled from Select Documents to Assign (Save with Options)"
                            xmlEl.Attributes.SetNamedItem(xmlAtt)
                            sMessage = Globals.GetSQLStatement("SaveReasonForNotSaving", xmlReason.OuterXml)
                            Try
                                oKHData.ExecuteStatement(sMessage, True)
                            Catch
                            End Try
                            DBManager.KillKHDataObject(oKHData)
                            oKHData = Nothing

                            Try
                                If Not String.IsNullOrEmpty(sEmailId) Then
                                    If System.IO.Directory.Exists(sEmailId) Then
                                        Globals.ClearFolder(sEmailId, True, 2)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try

                            Return False
                        End If
                        ' For receipts, deselecting everything or the report's own file only goes
                        ' to the debug output. No not-saved record is stored.
                        If .colAttachments.Count = 0 Then
                            Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "User Deselected all Documents from Select Documents to Assign (Save with Options) " & strOriginalSubject)
                        Else
                            For Each oAttEntry In .colAttachments
                                If oAttEntry.IsMainMailFile = True Then
                                    If oAttEntry.Selected = False Then
                                        Debug.DebugMessage(DebugLevels.MemoryAndPerformance, "User Deselected Main Mail Document from Select Documents to Assign (Save with Options) " & strOriginalSubject)
                                    End If
                                End If
                            Next

                        End If
                        ' As for mail, an empty list clears the folder and ends the call with
                        ' False.
                        If .colAttachments.Count = 0 Then
                            DBManager.KillKHDataObject(oKHData)
                            oKHData = Nothing
                            If EventHandler.oSDTA IsNot Nothing Then
                                Try
                                    EventHandler.oSDTA.KillMyTimers()
                                Catch
                                End Try
                                EventHandler.oSDTA = Nothing
                            End If
                            Try
                                If Not String.IsNullOrEmpty(sEmailId) Then
                                    If System.IO.Directory.Exists(sEmailId) Then
                                        Globals.ClearFolder(sEmailId, True, 2)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            Return False
                        End If
                        keepAttachments = .colAttachments
                        bUseFileDate = .UseFileDate

                        dSelDate = .SelectedDate
                        bSingleAction = .SingleAction
                        bStripEmailMailChain = .StripEmailChain
                        bUseEmailDateForActualFileName = .ApplyEmailDateToAllAttachments
                        bSetComplete = .SetComplete
                        bSetGenerated = .SetGenerated
                        If bForSend Then
                            bDeleteMail = .DeleteSentMailAfterSaving
                        Else
                            bDeleteMail = .DeleteReceivedMailAfterSaving
                        End If
                        sFileReference = .DiaryDescription
                        If .RetainSelection Then
                            Q1.RetainAnswers = True
                            Q1.AssignAsCompleteAction = bSetComplete
                            Q1.SaveAsSingleAction = bSingleAction
                            Q1.SetActionsGenerated = bSetGenerated
                            ' Here the delete choice is kept without the single Google Workspace
                            ' account check used for mail items.
                            Q1.ShouldDeleteEmail = bDeleteMail
                            Q1.StripEmailChain = bStripEmailMailChain
                            Q1.ApplyEmailDateToAllAttachments = bUseEmailDateForActualFileName
                            DavSettings.ProcessQuestion(Q1, bForSend)
                        End If
                    End With
                    If EventHandler.oSDTA IsNot Nothing Then
                        Try
                            EventHandler.oSDTA.KillMyTimers()
                        Catch
                        End Try
                        EventHandler.oSDTA = Nothing
                    End If

                Else ' If nWithOptions = 3 Then

                    ' Unselected entries are removed backwards, as for mail items.
                    For nCntr2 = keepAttachments.Count To 1 Step -1
                        If keepAttachments(nCntr2 - 1).Selected = False Then
                            keepAttachments.RemoveAt(nCntr2 - 1)
                        End If
                    Next

                    If bUseAutoSaveSentOptions = True Then
                        bUseFileDate = False
                        ' A read receipt is dated by its SentOn whether auto-save or the question
                        ' decides.
                        dSelDate = dSentDate
                        bSingleAction = True
                        bStripEmailMailChain = Q1.StripEmailChain
                        bUseEmailDateForActualFileName = Q1.ApplyEmailDateToAllAttachments
                        bSetComplete = True
                        bSetGenerated = False
                        bDeleteMail = False
                        sFileReference = ""
                    Else

                        ' Same question flow as for mail items. A False result clears the
                        ' receipt's folder and ends the call.
                        If Q1.DoNotAskAgain = False Then
                            SaveQuestion = New frmSaveEmailQuestion(KHWPFMatSearch.Globals.CaseLabel)
                            SaveQuestion.Answers = Q1
                            EventHandler.PauseReprocessing = True
                            If SaveQuestion.ShowDialog() = False Then
                                EventHandler.PauseReprocessing = False
                                DBManager.KillKHDataObject(oKHData)
                                oKHData = Nothing
                                Try
                                    If Not String.IsNullOrEmpty(sEmailId) Then
                                        If System.IO.Directory.Exists(sEmailId) Then
                                            Globals.ClearFolder(sEmailId, True, 2)
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                                Return False
                            End If
                            EventHandler.PauseReprocessing = False
                            Q1 = SaveQuestion.Answers
                            DavSettings.ProcessQuestion(Q1, bForSend)
                        End If

                        bUseFileDate = False
                        dSelDate = dSentDate
                        bSingleAction = Q1.SaveAsSingleAction
                        bSetComplete = Q1.AssignAsCompleteAction
                        bSetGenerated = Q1.SetActionsGenerated
                        bDeleteMail = Q1.ShouldDeleteEmail
                        bStripEmailMailChain = Q1.StripEmailChain
                        bUseEmailDateForActualFileName = Q1.ApplyEmailDateToAllAttachments
                        sFileReference = ""
                    End If
                End If

                ' For receipts, only the .msg path is rebuilt when stripping is on; no converter
                ' runs on a receipt.
                If bStripEmailMailChain = True Then
                    If bChainStripped = False Then
                        sFinalPath = "000001"

                        sActualFileName = Globals.MakeFilePathEvenSafer(ClearIllegalChars(CheckString(oReportItem.Subject)))

                        If sActualFileName.Length > 80 Then sActualFileName = sActualFileName.Substring(0, 80)
                        sActualFileName = sActualFileName & ".msg"
                        sSavePath = sEmailId & "\" & sFinalPath & sActualFileName
                    End If
                Else
                    ' When bChainStripped is set, the report item is saved and written out as a
                    ' .msg under the "000001" name, and the body text is reloaded from it.
                    If bChainStripped = True Then
                        sFinalPath = "000001"

                        sActualFileName = Globals.MakeFilePathEvenSafer(ClearIllegalChars(CheckString(oReportItem.Subject)))
                        If sActualFileName.Length > 80 Then sActualFileName = sActualFileName.Substring(0, 80)
                        sActualFileName = sActualFileName & ".msg"
                        sSavePath = sEmailId & "\" & sFinalPath & sActualFileName
                        Try
                            Kill(sSavePath)
                        Catch ex As Exception
                        End Try
                        oReportItem.Save()
                        oReportItem.SaveAs(sSavePath, Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSG)
                        sEmailBody = CheckString(oReportItem.Body)

                    End If
                End If

                ' Tracks whether the receipt import succeeded; only a successful import allows the
                ' deletion below.
                Dim bReceiptFiled As Boolean = False
                If bSingleAction = True Then
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    ' Receipt imports receive neither the link ID nor the item's folder path.
                    bReceiptFiled = ImportReadReceiptAsSingleDiaryEntry(oReportItem, keepAttachments, sEntryID, sFromAddress, sTo, _
                              sCC, sBCC, sEmailSubject, sEmailBody, dSentDate, dReceivedDate, dSelDate, _
                              sCurrentHandler, sCurrentTeam, bSetComplete, bUseFileDate, bUseEmailDateForActualFileName, bSetGenerated, sFileReference)
                Else
                    DBManager.KillKHDataObject(oKHData)
                    oKHData = Nothing
                    bReceiptFiled = ImportReadReceiptAsMultipleDiaryEntries(oReportItem, keepAttachments, sEntryID, sFromAddress, sTo, _
                              sCC, sBCC, sEmailSubject, sEmailBody, dSentDate, dReceivedDate, dSelDate, _
                              sCurrentHandler, sCurrentTeam, bSetComplete, bUseFileDate, bUseEmailDateForActualFileName, bSetGenerated, sFileReference)
                End If
                Try

                    ' The report item is saved after the import. The removal of its attachments,
                    ' made before the RTF save, is kept.
                    oReportItem.Save()
                    ' Like mail items, a read receipt is deleted only when deletion was chosen and
                    ' it was filed; unlike them, with no threaded-assignment check, and errors are
                    ' ignored.
                    If bDeleteMail = True And bReceiptFiled Then
                        oReportItem.Delete()
                    End If
                Catch ex As Exception
                End Try
                Try

                    ' A read receipt's folder is cleared once it has been imported.
                    If Not String.IsNullOrEmpty(sEmailId) Then
                        If System.IO.Directory.Exists(sEmailId) Then
                            Globals.ClearFolder(sEmailId, True, 2)
                        End If
                    End If
                Catch ex As Exception
                End Try

            Next
            ' After both loops, the picker and the data object are released once more before True
            ' is returned.
            If EventHandler.oSDTA IsNot Nothing Then
                Try
                    EventHandler.oSDTA.KillMyTimers()
                Catch
                End Try
                EventHandler.oSDTA = Nothing
            End If
            DBManager.KillKHDataObject(oKHData)
            oKHData = Nothing
            ' True means every item was gone through. Failed single-entry filings of mail items
            ' are carried by their SaveFailed flags.
            Return True

        End Function

        ''' <summary>
        ''' Keeps only the file-name part, so the save lands directly in the item folder:
        ''' "dir\a.pdf" gives "a.pdf". Nothing and "" come back unchanged. On .NET Framework a name
        ''' with invalid path characters throws here, and the caller then skips that attachment.
        ''' </summary>
        Private Shared Function AttachmentFileName(ByVal sFileName As String) As String
            If String.IsNullOrEmpty(sFileName) Then Return sFileName
            ' Path.GetFileName keeps the text after the last directory or volume separator.
            ' Example: "x/y.txt" gives "y.txt".
            Return Path.GetFileName(sFileName)
        End Function

    End Class
End Namespace
