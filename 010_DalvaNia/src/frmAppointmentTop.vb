' Shows the case reference, client name and matter description linked to the appointment open in
' an Outlook inspector, in a form hosted by Add-in Express. Load and Activated start a 200 ms
' timer, and its tick waits until the inspector is attached and the form is active before running
' DoLoad once. DoLoad reads the case reference from the appointment's "CaseReference" user
' property. If there is none, it takes the first existing assigned matter, stores that on the item
' and saves it, then fills the labels through SetClientNameAndDescription. While the inspector is
' open, the appointment is held in the shared goEventHandler.CurrentAppt. The close and hide
' handlers release it and replace it with the single selected item when the active explorer is
' showing a folder named "Calendar".
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook


Public Class frmAppointmentTop
    Inherits AddinExpress.OL.ADXOlForm

    ''' <summary>
    ''' Win32 calls used only by tmrBringToFront_Tick to restore and raise the inspector window.
    ''' </summary>
    Private Declare Auto Function IsIconic Lib "user32" (ByVal hWnd As IntPtr) As Boolean
    Private Declare Auto Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Long
    Private Declare Auto Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As IntPtr
    ''' <summary>
    ''' Win32 ShowWindow command that restores a minimized window to its previous size and position.
    ''' </summary>
    Private SW_RESTORE As Integer = 9

    ''' <summary>
    ''' Created lazily by Load or Activated, and set back to Nothing by KillMyTimers so the next
    ''' activation builds a fresh timer. Its Tag holds an fATStartInfo recording when the timer was
    ''' created.
    ''' </summary>
    Private WithEvents dtDoLoad As System.Windows.Forms.Timer

    ''' <summary>
    ''' Polls every 200 ms until the inspector is ready, but gives up after 5 seconds counted from
    ''' timer creation. Restarts in Load or Activated do not reset StartedAt.
    ''' </summary>
    Private Sub dtDoLoad_Tick(sender As Object, e As System.EventArgs) Handles dtDoLoad.Tick
        If (dtDoLoad IsNot Nothing) Then
            If (dtDoLoad.Tag IsNot Nothing) Then
                Dim ATStrobj As fATStartInfo = TryCast(dtDoLoad.Tag, fATStartInfo)
                If (ATStrobj IsNot Nothing) Then
                    ' Example: timer created at 10:00:00, tick at 10:00:06 gives a difference of
                    ' 6, so the timer is killed and DoLoad is never run for this timer.
                    If (DateDiff(DateInterval.Second, ATStrobj.StartedAt, DateTime.Now) > 5) Then
                        KillMyTimers()
                        Return
                    End If
                End If
            End If
        End If
        ' Stopping the timer before DoLoad means a load attempt runs at most once per timer, even
        ' if later ticks are queued.
        If (MyBase.InspectorObj IsNot Nothing) AndAlso (MyBase.Active = True) Then
            KillMyTimers()
            DoLoad()
        End If
    End Sub

    ''' <summary>
    ''' Links the open appointment to a case and shows its details. Every failure is caught and
    ''' logged at level 2, leaving the form's labels as they were.
    ''' </summary>
    Private Sub DoLoad()
        Try
            ' Offline mode skips everything, including the case lookup and the label update.
            If gbOffline = True Then Return

            ' Settings are loaded first because GetDavValue("SAVECASECODE") is read further down.
            Call BL.DavSettings.LoadDavSettings()

            Dim oInspector As Outlook.Inspector = TryCast(MyBase.InspectorObj, Outlook.Inspector)
            goEventHandler.oAI = TryCast(MyBase.InspectorObj, Outlook.Inspector)

            Dim CurrentAppt As AppointmentItem = TryCast(oInspector.CurrentItem, AppointmentItem)

            ' Inspectors showing mail or other non-appointment items stop here.
            If CurrentAppt Is Nothing Then Return

            ' set goEventHandler.CurrentAppt before oInspector is destroyed.
            If (Not goEventHandler Is Nothing) Then
                ' The previously held appointment's COM wrapper is released before being replaced,
                ' so only the current one stays referenced.
                If (Not goEventHandler.CurrentAppt Is Nothing) Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(goEventHandler.CurrentAppt)
                    Catch
                    End Try
                End If
                goEventHandler.CurrentAppt = CurrentAppt
            End If
            ' An empty caseRef means no case is linked; every later step tests for it.
            Dim caseRef As String = String.Empty
            Dim CurUserProP As UserProperties = Nothing
            ' UserProperties can throw on some items; CurUserProP then stays Nothing and the
            ' fallback lookup below still runs.
            Try
                CurUserProP = CurrentAppt.UserProperties
            Catch
            End Try
            If (CurUserProP IsNot Nothing) Then
                Try
                    caseRef = RedemptionCode.CheckString(BL.OutlookCode.GetOProp(CurUserProP, "CaseReference"))
                Catch
                End Try
            End If

            If caseRef = "" Then
                Try

                    ' Only the first matter found is used. With two matches, the first one's
                    ' MatterCode becomes caseRef.
                    Dim ListExistingCasesForAp As LIST(Of LorroRix.AssignedMatter) = BL.OutlookCode.ListExistingCasesForAppointment(CurrentAppt)
                    If (ListExistingCasesForAp.Count > 0) Then
                        caseRef = RedemptionCode.CheckString(ListExistingCasesForAp(0).MatterCode)
                    End If
                    If caseRef <> "" Then
                        If Not CurUserProP Is Nothing Then
                            BL.OutlookCode.AddOptionalUserProps(CurUserProP, caseRef)

                        End If
                        ' Any setting value other than exactly "False", including an empty or
                        ' missing one, causes the case code to be written and the item saved.
                        If (RedemptionCode.CheckString(BL.DavSettings.GetDavValue("SAVECASECODE")) <> "False") Then
                            BL.OutlookCode.AddUserProperty("CaseReference", caseRef, CurUserProP)
                            If Not CurUserProP Is Nothing Then
                                Try
                                    ' The properties collection is released and cleared before
                                    ' Save, so the generic release below skips it.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(CurUserProP)
                                Catch
                                End Try
                                CurUserProP = Nothing
                            End If
                            CurrentAppt.Save()

                        End If
                    End If
                Catch ex As System.Exception
                    BL.Debug.DebugMessage(2, "Error in frmAppointmentTop_Load : " & ex.Message)
                End Try
            End If

            ' Reached with CurUserProP still set when the property was already present or
            ' SAVECASECODE is "False".
            If Not CurUserProP Is Nothing Then
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(CurUserProP)
                Catch
                End Try
                CurUserProP = Nothing
            End If
            ' check saved - if not then save so resync captures the event/appt.
            If (caseRef <> "") Then
                ' Only an unsaved item is saved here. The saved item is then passed alone in a
                ' list to DoAssignAppointments, with False as its third argument.
                If CurrentAppt.Saved = False Then
                    CurrentAppt.Save()
                    Dim CalendarList As New LIST(Of Outlook.AppointmentItem)
                    CalendarList.Add(CurrentAppt)

                    BL.OutlookCode.DoAssignAppointments(CalendarList, caseRef, False)

                End If
            End If

            If caseRef <> "" Then
                SetClientNameAndDescription(caseRef)
            End If

            ' Clearing the local variables drops only these references. The appointment stays
            ' referenced through goEventHandler.CurrentAppt until a close or hide handler releases
            ' it.
            If (Not CurrentAppt Is Nothing) Then
                Try
                    CurrentAppt = Nothing
                Catch ex As System.Exception

                End Try
            End If

            If (Not oInspector Is Nothing) Then
                Try
                    oInspector = Nothing
                Catch ex As System.Exception

                End Try
            End If


        Catch ex As System.Exception
            BL.Debug.DebugMessage(2, "Error in frmAppointmentTop_Load : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Either starts the polling timer or restarts the existing one, so reactivating the inspector
    ''' retries the load within the original 5-second window.
    ''' </summary>
    Private Sub frmAppointmentTop_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If dtDoLoad Is Nothing Then
            Dim ATStart As New fATStartInfo
            ATStart.StartedAt = DateTime.Now
            dtDoLoad = New System.Windows.Forms.Timer()
            dtDoLoad.Tag = ATStart
            dtDoLoad.Interval = 200
            dtDoLoad.Start()
        Else
            dtDoLoad.Stop()
            dtDoLoad.Start()
        End If

    End Sub

    ''' <summary>
    ''' Same timer setup as Activated; whichever event fires first creates the timer.
    ''' </summary>
    Private Sub frmAppointmentTop_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If dtDoLoad Is Nothing Then
            Dim ATStart As New fATStartInfo
            ATStart.StartedAt = DateTime.Now
            dtDoLoad = New System.Windows.Forms.Timer()
            dtDoLoad.Tag = ATStart
            dtDoLoad.Interval = 200
            dtDoLoad.Start()
        Else
            dtDoLoad.Stop()
            dtDoLoad.Start()
        End If


    End Sub

    ''' <summary>
    ''' Friend, so other code can refresh the labels for a given case. The case number label is set
    ''' even when offline, but client and description need the database.
    ''' </summary>
    Friend Sub SetClientNameAndDescription(ByVal caseRef As String)
        'Client Name and Description
        Try
            If Not String.IsNullOrEmpty(caseRef) Then
                Me.lblCaseNumber.Text = caseRef
            End If
            If gbOffline = True Then Return

            ' Every exit path after this call passes keyData to KillKHDataObject, including the
            ' early exits and the exception handler.
            Dim keyData As GalvoNix.KHData = BL.DBManager.GetGalvoNixObject()

            Try
                Dim sStat As String = ""
                ' The SQL text comes from a named statement with caseRef as its argument.
                sStat = Globals.GetSQLStatement("ClientNameAndDescription", caseRef)
                Dim dsData As DataSet = Nothing
                Try
                    ' A failed query is swallowed; dsData stays Nothing and the Else branch just
                    ' frees keyData.
                    dsData = keyData.FillDataSetFromStatementWithoutTransaction(sStat)
                Catch

                End Try
                Dim dr As DataRow = Nothing
                If Not dsData Is Nothing Then
                    ' Each guard below leaves the client and description labels unchanged when the
                    ' result has no table or no rows.
                    If dsData.Tables Is Nothing Then
                        dsData.Dispose()
                        dsData = Nothing
                        BL.DBManager.KillKHDataObject(keyData)
                        Exit Sub
                    End If
                    If dsData.Tables.Count = 0 Then
                        dsData.Dispose()
                        dsData = Nothing
                        BL.DBManager.KillKHDataObject(keyData)
                        Exit Sub
                    End If
                    If dsData.Tables(0).Rows Is Nothing Then
                        dsData.Dispose()
                        dsData = Nothing
                        BL.DBManager.KillKHDataObject(keyData)
                        Exit Sub
                    End If
                    If dsData.Tables(0).Rows.Count = 0 Then
                        dsData.Dispose()
                        dsData = Nothing
                        BL.DBManager.KillKHDataObject(keyData)
                        Exit Sub
                    End If
                    ' Only the first row is shown; CLNAME and Description are trimmed of
                    ' surrounding spaces.
                    dr = dsData.Tables(0).Rows(0)
                    lblClientName.Text = dr("CLNAME").ToString().Trim()
                    lblMatterDescription.Text = dr("Description").ToString().Trim()
                    BL.DBManager.KillKHDataObject(keyData)
                Else
                    BL.DBManager.KillKHDataObject(keyData)
                End If
            Catch ex As System.Exception
                BL.DBManager.KillKHDataObject(keyData)
                BL.Debug.DebugMessage(2, "Error in SetClientNameAndDescription : " & ex.Message)

            End Try

        Catch ex As System.Exception
            BL.Debug.DebugMessage(2, "Error in SetClientNameAndDescription : " & ex.Message)

        Finally

            ' Runs on every path, including the offline Return, and sizes the form to the lower of
            ' the two labels plus 2 pixels. Example: client label ends at 20+15=35 and description
            ' at 20+30=50, so Height becomes 52.
            If (lblClientName.Top + lblClientName.Height) > (lblMatterDescription.Top + lblMatterDescription.Height) Then
                Me.Height = lblClientName.Top + lblClientName.Height + 2
            Else
                Me.Height = lblMatterDescription.Top + lblMatterDescription.Height + 2
            End If

        End Try

    End Sub

    ''' <summary>
    ''' One-shot: the timer disables itself at once, then looks up the inspector's window handle. If
    ''' a handle was found, it restores the window when minimized and brings it to the foreground.
    ''' </summary>
    Private Sub tmrBringToFront_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrBringToFront.Tick
        Dim Phand As New System.IntPtr
        Phand = IntPtr.Zero
        tmrBringToFront.Enabled = False
        Phand = OLEWindow.GetHwnd(Me.InspectorObj)
        Try
            If Phand.ToInt32() <> IntPtr.Zero.ToInt32() Then
                Try
                    If IsIconic(Phand) Then
                        ShowWindow(Phand, SW_RESTORE)

                    End If
                    SetForegroundWindow(Phand)
                Catch ex As System.Exception

                End Try
            End If
        Catch ex2 As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Pushing the interval out, stopping and disabling are each wrapped separately so one failure
    ''' does not skip the others. Setting the field to Nothing makes Load or Activated create a new
    ''' timer with a new start time.
    ''' </summary>
    Private Sub KillMyTimers()
        If (dtDoLoad IsNot Nothing) Then
            Try
                dtDoLoad.Interval = 1000000
            Catch
            End Try
            Try
                dtDoLoad.Stop()
            Catch
            End Try
            Try
                dtDoLoad.Enabled = False
            Catch

            End Try
            Try
                dtDoLoad = Nothing
            Catch
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Releases the appointment this form held in goEventHandler.CurrentAppt. When the active
    ''' explorer is on the folder named "Calendar", it points CurrentAppt at the selected item
    ''' instead.
    ''' </summary>
    Private Sub frmAppointmentTop_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If (Not goEventHandler.CurrentAppt Is Nothing) Then
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(goEventHandler.CurrentAppt)
            Catch
            End Try
            goEventHandler.CurrentAppt = Nothing
        End If
        If Not BL.OutlookCode.objOutlookApp Is Nothing Then
            If Not BL.OutlookCode.objOutlookApp.ActiveExplorer Is Nothing Then
                If Not BL.OutlookCode.objOutlookApp.ActiveExplorer.CurrentFolder Is Nothing Then
                    If goEventHandler IsNot Nothing Then
                        Dim CurrentFldName As String = String.Empty
                        Try
                            CurrentFldName = BL.OutlookCode.objOutlookApp.ActiveExplorer.CurrentFolder.Name
                        Catch
                        End Try

                        If (Not (String.IsNullOrEmpty(CurrentFldName))) Then
                            ' The folder name is compared exactly, so any other name leaves
                            ' CurrentAppt as Nothing.
                            If (CurrentFldName = "Calendar") Then
                                Try
                                    If (Not BL.OutlookCode.objOutlookApp.ActiveExplorer.Selection Is Nothing) Then
                                        ' Only a selection of exactly one item is taken; Outlook's
                                        ' Selection is indexed from 1.
                                        If (BL.OutlookCode.objOutlookApp.ActiveExplorer.Selection.Count = 1) Then
                                            goEventHandler.CurrentAppt = BL.OutlookCode.objOutlookApp.ActiveExplorer.Selection(1)
                                        End If
                                    End If

                                Catch

                                End Try
                            End If
                        End If
                    End If

                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Repeats the FormClosed steps on the Closed event, so the shared appointment is reset
    ''' whichever close event is raised.
    ''' </summary>
    Private Sub frmAppointmentTop_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        If (Not goEventHandler.CurrentAppt Is Nothing) Then
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(goEventHandler.CurrentAppt)
            Catch
            End Try
            goEventHandler.CurrentAppt = Nothing
        End If
        If Not BL.OutlookCode.objOutlookApp Is Nothing Then
            If Not BL.OutlookCode.objOutlookApp.ActiveExplorer Is Nothing Then
                If Not BL.OutlookCode.objOutlookApp.ActiveExplorer.CurrentFolder Is Nothing Then
                    If goEventHandler IsNot Nothing Then
                        Dim CurrentFldName As String = String.Empty
                        Try
                            CurrentFldName = BL.OutlookCode.objOutlookApp.ActiveExplorer.CurrentFolder.Name
                        Catch
                        End Try

                        If (Not (String.IsNullOrEmpty(CurrentFldName))) Then
                            If (CurrentFldName = "Calendar") Then
                                Try
                                    If (Not BL.OutlookCode.objOutlookApp.ActiveExplorer.Selection Is Nothing) Then
                                        If (BL.OutlookCode.objOutlookApp.ActiveExplorer.Selection.Count = 1) Then
                                            goEventHandler.CurrentAppt = BL.OutlookCode.objOutlookApp.ActiveExplorer.Selection(1)
                                        End If
                                    End If

                                Catch

                                End Try
                            End If
                        End If
                    End If

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Repeats the same release-and-reselect steps when Add-in Express hides the form rather than
    ''' closing it. This keeps goEventHandler.CurrentAppt from still holding the item this form
    ''' loaded.
    ''' </summary>
    Private Sub frmAppointmentTop_ADXAfterFormHide(sender As Object, e As AddinExpress.OL.ADXOlForm.ADXAfterFormHideEventArgs) Handles Me.ADXAfterFormHide
        If (Not goEventHandler.CurrentAppt Is Nothing) Then
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(goEventHandler.CurrentAppt)
            Catch
            End Try
            goEventHandler.CurrentAppt = Nothing
        End If
        If Not BL.OutlookCode.objOutlookApp Is Nothing Then
            If Not BL.OutlookCode.objOutlookApp.ActiveExplorer Is Nothing Then
                If Not BL.OutlookCode.objOutlookApp.ActiveExplorer.CurrentFolder Is Nothing Then
                    If goEventHandler IsNot Nothing Then
                        Dim CurrentFldName As String = String.Empty
                        Try
                            CurrentFldName = BL.OutlookCode.objOutlookApp.ActiveExplorer.CurrentFolder.Name
                        Catch
                        End Try

                        If (Not (String.IsNullOrEmpty(CurrentFldName))) Then
                            If (CurrentFldName = "Calendar") Then
                                Try
                                    If (Not BL.OutlookCode.objOutlookApp.ActiveExplorer.Selection Is Nothing) Then
                                        If (BL.OutlookCode.objOutlookApp.ActiveExplorer.Selection.Count = 1) Then
                                            goEventHandler.CurrentAppt = BL.OutlookCode.objOutlookApp.ActiveExplorer.Selection(1)
                                        End If
                                    End If

                                Catch

                                End Try
                            End If
                        End If
                    End If

                End If

            End If
        End If
    End Sub
End Class
