Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports DalvaNia.BL
Imports KHAzureFunctions
Imports GarlaZo
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word

Partial Public Class EventHandler

    ''' <summary>
    ''' Raised by moSentItems_ItemAdd whenever Outlook adds an item to the watched Sent Items
    ''' collection. It carries no arguments, so subscribers must find the new item themselves.
    ''' Because the event is Shared, handlers attach to the class rather than to one EventHandler
    ''' instance.
    ''' </summary>
    Public Shared Event SentItemAdded()
    ''' <summary>
    ''' Signature for the CheckInbox event. It has no parameters, so a handler is told only that a
    ''' check is due, not which item caused it.
    ''' </summary>
    Public Delegate Sub CheckInboxEventHandler()
    ''' <summary>
    ''' Raised only from mtInboxMonitor_Tick, and only when all of these hold: a database connection
    ''' has been confirmed, moInbox is hooked, reprocessing is not paused, the user is not
    ''' composing, and the TurnOffReprocessing DAV value is not "True".
    ''' </summary>
    Public Shared Event CheckInbox As CheckInboxEventHandler

    ''' <summary>
    ''' Shared flag that serialises received-item processing. ProcessNextReceivedItem,
    ''' ProcessReceivedItem and dtProcessInboxItem_Tick raise it while an item is handled, and
    ''' mtInboxMonitor_Tick and dtProcessInboxItem_Tick skip their work while it is True. Because it
    ''' is Shared, a pause set through one instance pauses them all.
    ''' </summary>
    Private Shared m_bPauseReprocessing As Boolean = False
    ''' <summary>
    ''' Plain wrapper over m_bPauseReprocessing. ProcessNextReceivedItem raises it but leaves it
    ''' raised when it keeps a too-recent item queued; dtProcessInboxItem_Tick, which calls it,
    ''' lowers the flag again afterwards.
    ''' </summary>
    Public Shared Property PauseReprocessing() As Boolean
        Get
            Return m_bPauseReprocessing
        End Get
        Set(Value As Boolean)
            m_bPauseReprocessing = Value
        End Set
    End Property

    ''' <summary>
    ''' Logging callback. Null or empty source and message are normalised to empty text. The line is
    ''' written at debug level 2 as "Source: &lt;source&gt; - &lt;message&gt;", and " - error:
    ''' &lt;exception message&gt;" is appended only when an exception object is supplied.
    ''' </summary>
    Public Shared Sub AskedToLog(sSource As String, sMessage As String, ex As Exception)
        If String.IsNullOrEmpty(sSource) Then
            sSource = String.Empty
        End If
        If String.IsNullOrEmpty(sMessage) Then
            sMessage = String.Empty
        End If
        If ex Is Nothing Then
            Debug.DebugMessage(2, "Source: " + sSource + " - " + sMessage)
        Else
            Debug.DebugMessage(2, "Source: " + sSource + " - " + sMessage + " - error: " + ex.Message)
        End If
    End Sub

    ''' <summary>
    ''' Shared WithEvents field. Assigning a form instance here wires its GetDocFolderTree and
    ''' WorkTypeChanged events to the Shared handlers below; assigning a different instance moves
    ''' that wiring to the new form.
    ''' </summary>
    Public Shared WithEvents oSDTA As LorroRix.frmSelectDocumentsToAssign

    'Event handlers for Outlook events
    Public WithEvents moSentItems As Microsoft.Office.Interop.Outlook.Items
    ''' <summary>
    ''' Outlook item collections whose events are handled through Handles clauses, so the handlers
    ''' follow whatever Items object is assigned to each field. moSentItems feeds
    ''' moSentItems_ItemAdd. moInbox feeds moInbox_ItemAdd. mtInboxMonitor_Tick treats a Nothing
    ''' moInbox as "no inbox hooked" and then only pumps the processing timer.
    ''' </summary>
    Public WithEvents moDeletedItems As Microsoft.Office.Interop.Outlook.Items
    Public WithEvents moInbox As Microsoft.Office.Interop.Outlook.Items
    ''' <summary>
    ''' Inspector events whose Close is handled by oAI_Close, which writes the active appointment's
    ''' details back to its linked diary action.
    ''' </summary>
    Public WithEvents oAI As Microsoft.Office.Interop.Outlook.InspectorEvents_10_Event
    ''' <summary>
    ''' Appointment whose BeforeDelete is handled by CurrentAppt_BeforeDelete. Only this one
    ''' assigned appointment is watched; replacing the field moves the handler to the new item.
    ''' </summary>
    Public WithEvents CurrentAppt As Microsoft.Office.Interop.Outlook.AppointmentItem

    ''' <summary>
    ''' Shared WithEvents add-attachments form. Assigning an instance wires its DocPreview,
    ''' GetDocFolderTree, AttachDocument and CriteriaChanged events to the Shared handlers here.
    ''' m_fAddCaseAtt_AttachDocument also reads the form's oMailItem, InspectorObj and msTempFolder,
    ''' so those must be set before the form raises AttachDocument.
    ''' </summary>
    Public Shared WithEvents m_fAddCaseAtt As LorroRix.AddCaseAttachmentsFmw = Nothing
    ''' <summary>
    ''' Shared WithEvents open-documents form. Its DocPreview, GetDocFolderTree and CriteriaChanged
    ''' events share handlers with the add form. Its StartOpeningDocuments and OpenDocument events
    ''' build the moDocumentsToOpen queue that OpenSelectedDocuments later walks.
    ''' </summary>
    Public Shared WithEvents m_fOpenCaseAtt As LorroRix.OpenCaseAttachmentsFmw = Nothing

    Public Shared moLinksAdded As frmSendTopLinksAdded 'Used to tell the system that we've added File Sharing Links to the body of the email to stop the Top Links System duplicating the Case Reference text

    ''' <summary>
    ''' Paths of the .msg copies written by GetSentItemReady. One path is appended per successful
    ''' save, and each path sits in its own SentItemsTempFolder\&lt;EntryID&gt; folder with the
    ''' fixed name email.msg.
    ''' </summary>
    Public moSentItemsToProcess As New List(Of String)

    ''' <summary>
    ''' 100 ms processing timer. CheckInboxItemTimer creates it only while
    ''' ItemToProcessObject.ReceivedItemsToProcess has entries and disposes it once the queue is
    ''' empty. Being WithEvents, each new instance is wired to dtProcessInboxItem_Tick without
    ''' AddHandler.
    ''' </summary>
    Private WithEvents dtProcessInboxItem As Timer

    Public Shared moSentMessages As New List(Of SentMessage)

    ''' <summary>
    ''' Restarts the inbox monitor at 5 seconds whether or not it was running. Because
    ''' mtInboxMonitor is WithEvents, assigning the new Timer hooks mtInboxMonitor_Tick
    ''' automatically. Any old timer is stopped and disposed first, so two monitors never tick at
    ''' once. The interval then doubles after each tick: 5 s, 10 s, 20 s, 40 s, and 80 s from then
    ''' on.
    ''' </summary>
    Public Sub SpeedupInboxMonitor()
        If mtInboxMonitor IsNot Nothing Then
            Try
                ' Stop and Dispose each sit in their own Try, so a failure in one still lets the
                ' other run and the field is still cleared.
                mtInboxMonitor.Stop()
            Catch

            End Try
            Try
                mtInboxMonitor.Dispose()
            Catch

            End Try
            mtInboxMonitor = Nothing
        End If
        mtInboxMonitor = New Windows.Forms.Timer
        mtInboxMonitor.Interval = 5000
        mtInboxMonitor.Start()
    End Sub

    ''' <summary>
    ''' One-shot 10 second delay before StartInboxMonitor runs; mtDelayStartInboxMonitor_Tick
    ''' disposes this timer on its first tick. Any pending delay is thrown away first, so calling
    ''' this again restarts the 10 seconds instead of stacking two delays.
    ''' </summary>
    Public Sub DelayStartInboxMonitor()
        If mtDelayStartInboxMonitor IsNot Nothing Then
            Try
                mtDelayStartInboxMonitor.Stop()
            Catch

            End Try
            Try
                mtDelayStartInboxMonitor.Dispose()
            Catch

            End Try
            mtDelayStartInboxMonitor = Nothing
        End If
        mtDelayStartInboxMonitor = New Windows.Forms.Timer
        mtDelayStartInboxMonitor.Interval = 10000
        mtDelayStartInboxMonitor.Start()
    End Sub

    ''' <summary>
    ''' Starts the monitor at 20 seconds only when none exists. Unlike SpeedupInboxMonitor, it
    ''' leaves a running monitor alone, including any backed-off interval it has reached. From here
    ''' the ticks come at 20 s, then 40 s, then every 80 s.
    ''' </summary>
    Public Sub StartInboxMonitor()
        If mtInboxMonitor Is Nothing Then
            mtInboxMonitor = New Windows.Forms.Timer
            mtInboxMonitor.Interval = 20000
            mtInboxMonitor.Start()
        End If
    End Sub

    ''' <summary>
    ''' Tears the monitor down. No further CheckInbox events are raised until StartInboxMonitor or
    ''' SpeedupInboxMonitor builds a new one.
    ''' </summary>
    Public Sub StopInboxMonitor()
        If mtInboxMonitor IsNot Nothing Then
            Try
                mtInboxMonitor.Stop()
            Catch

            End Try
            Try
                mtInboxMonitor.Dispose()
            Catch

            End Try
            mtInboxMonitor = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Periodic monitor that drives the reconnect check and the CheckInbox event. Its Interval
    ''' doubles per tick while under 60000 ms, capping at 80000 ms, and SpeedupInboxMonitor resets
    ''' it to 5000.
    ''' </summary>
    Private WithEvents mtInboxMonitor As Timer
    ''' <summary>
    ''' One-shot delay timer. Its tick disposes it and then starts mtInboxMonitor, unless
    ''' DBManager.MustReset is set.
    ''' </summary>
    Private WithEvents mtDelayStartInboxMonitor As Timer

    ''' <summary>
    ''' Pending delayed "checked" marks keyed by Outlook EntryID, so there is at most one timer per
    ''' item. An entry is removed when its timer fires or when ProcessReceivedItem handles that item
    ''' first and cancels the timer.
    ''' </summary>
    Private Shared moDelayReceivedItemCheckedTimers As New Dictionary(Of String, Timer)
    ''' <summary>
    ''' Queue of documents the open form asked to open. It stays Nothing until StartOpeningDocuments
    ''' or the first OpenDocument event creates it.
    ''' </summary>
    Private Shared moDocumentsToOpen As List(Of LorroRix.DocumentToOpen) = Nothing

    ''' <summary>
    ''' Monitor tick, in three stages. It probes the database and falls back to the delayed restart
    ''' on failure. It then backs off the interval and, while no connection has been confirmed, runs
    ''' a test query. Finally it either pumps the processing timer or raises CheckInbox. The whole
    ''' tick is skipped while another tick's connection attempt has EstablishingConnection set.
    ''' </summary>
    Private Sub mtInboxMonitor_Tick(sender As Object, e As EventArgs) Handles mtInboxMonitor.Tick
        If Not DBManager.EstablishingConnection Then
            Dim oData As GalvoNix.KHData = Nothing
            Try
                ' Building a KHData is the availability probe. A nonzero KHErrorCode and a thrown
                ' exception get the same treatment. The Finally disposes the probe object on every
                ' path, including the Exit Sub inside Try and Catch, because Finally runs on Exit
                ' Sub.
                oData = New GalvoNix.KHData
                If oData.KHErrorCode <> 0 Then
                    If mtInboxMonitor IsNot Nothing Then
                        Try
                            mtInboxMonitor.Stop()
                        Catch

                        End Try
                        Try
                            mtInboxMonitor.Dispose()
                        Catch

                        End Try
                        mtInboxMonitor = Nothing
                    End If
                    If mtDelayStartInboxMonitor IsNot Nothing Then
                        Try
                            mtDelayStartInboxMonitor.Stop()
                        Catch

                        End Try
                        Try
                            mtDelayStartInboxMonitor.Dispose()
                        Catch

                        End Try
                        mtDelayStartInboxMonitor = Nothing
                    End If
                    ' Same restart as DelayStartInboxMonitor, written inline. The monitor stays
                    ' off for 10 seconds, then mtDelayStartInboxMonitor_Tick recreates it at 20
                    ' seconds, so a database outage retries about every 30 seconds.
                    mtDelayStartInboxMonitor = New Windows.Forms.Timer
                    mtDelayStartInboxMonitor.Interval = 10000
                    mtDelayStartInboxMonitor.Start()
                    Exit Sub
                End If
            Catch
                If mtInboxMonitor IsNot Nothing Then
                    Try
                        mtInboxMonitor.Stop()
                    Catch

                    End Try
                    Try
                        mtInboxMonitor.Dispose()
                    Catch

                    End Try
                    mtInboxMonitor = Nothing
                End If

                If mtDelayStartInboxMonitor IsNot Nothing Then
                    Try
                        mtDelayStartInboxMonitor.Stop()
                    Catch

                    End Try
                    Try
                        mtDelayStartInboxMonitor.Dispose()
                    Catch

                    End Try
                    mtDelayStartInboxMonitor = Nothing
                End If
                mtDelayStartInboxMonitor = New Windows.Forms.Timer
                mtDelayStartInboxMonitor.Interval = 10000
                mtDelayStartInboxMonitor.Start()
                Exit Sub
            Finally
                If oData IsNot Nothing Then
                    oData.Dispose()
                End If
                oData = Nothing
            End Try

            If mtInboxMonitor IsNot Nothing Then
                Try
                    ' Backoff: the interval doubles only while below 60000. From 20000 it goes to
                    ' 40000 and then 80000, where it stays. From 5000 it passes 10000, 20000 and
                    ' 40000 on the way to 80000.
                    If mtInboxMonitor.Interval < 60000 Then
                        mtInboxMonitor.Interval = mtInboxMonitor.Interval * 2
                    End If
                    ' The test query runs only until DBManager records a successful connection.
                    ' EstablishingConnection stays True for the whole attempt, so a tick arriving
                    ' meanwhile exits at the top. The Finally below clears it on every exit,
                    ' including the Exit Sub after the warning.
                    If Not DBManager.SuccessfulConnectionEstablished Then
                        ' The doubling above has already run, so Interval is at least 10000 here
                        ' for monitors started by any of the methods above, and this test passes
                        ' on every tick that reaches it.
                        If mtInboxMonitor.Interval > 5000 Then
                            DBManager.EstablishingConnection = True
                            Dim oKHDataObject As GalvoNix.KHData = Nothing
                            Try
                                oKHDataObject = DBManager.GetGalvoNixObject()
                            Catch

                            End Try
                            If oKHDataObject IsNot Nothing Then
                                Dim bSuccessfullyConnected As Boolean = False
                                Dim oDS As DataSet = Nothing
                                Try
                                    Try
                                        ' Round-trip test: it counts as success only when the
                                        ' first row's "success" column equals 1. An exception, a
                                        ' missing table or an empty result leaves
                                        ' bSuccessfullyConnected False.
                                        oDS = oKHDataObject.FillDataSetFromStatementWithoutTransaction("select 1 as [success]")
                                        If oDS.Tables(0).Rows(0)("success") = 1 Then
                                            bSuccessfullyConnected = True
                                        End If
                                    Catch

                                    End Try
                                Finally
                                    If oDS IsNot Nothing Then
                                        Try
                                            oDS.Dispose()
                                        Catch

                                        End Try
                                        oDS = Nothing
                                    End If
                                End Try
                                If bSuccessfullyConnected Then
                                    DBManager.SuccessfulConnectionEstablished = True
                                End If
                                Try
                                    oKHDataObject.Dispose()
                                Catch

                                End Try
                                oKHDataObject = Nothing
                                ' On a failed test the user is warned and the tick ends. The
                                ' monitor keeps running, so each later tick that reaches this
                                ' point retries and warns again. If GetGalvoNixObject returned
                                ' Nothing, neither the flag nor the warning changes and the tick
                                ' falls through with nothing to do.
                                If Not bSuccessfullyConnected Then
                                    AddinModule.ShowUserInfo("Cannot connect to Evlavel", "You appear to have lost your network or internet connection. Please correct this issue. You will not be able to use your Evlavel software while this issue persists.")
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                Catch

                Finally
                    DBManager.EstablishingConnection = False
                End Try
            End If
            If DBManager.SuccessfulConnectionEstablished Then
                ' With no inbox collection hooked, the processing timer is still synchronised with
                ' the queue, so items already queued keep being processed.
                If moInbox Is Nothing Then
                    CheckInboxItemTimer()

                    Debug.DebugMessage(1, "Inbox Monitor - No moInbox")
                    Exit Sub
                Else
                    ' While paused or composing, CheckInbox is not raised, but CheckInboxItemTimer
                    ' still runs so the 100 ms processing timer matches the queue. On the normal
                    ' path below, CheckInboxItemTimer is not called.
                    If PauseReprocessing Then
                        CheckInboxItemTimer()
                        Exit Sub
                    ElseIf OutlookCode.IsComposing Then
                        CheckInboxItemTimer()
                        Exit Sub
                    End If

                    ' The comparison is against the exact text "True". Any other value, including
                    ' an empty one, lets CheckInbox be raised.
                    If DavSettings.GetDavValue("TurnOffReprocessing") <> "True" Then
                        RaiseEvent CheckInbox()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tick handler for the timers made by DelayReceivedItemChecked; the timer's Tag carries the
    ''' EntryID. The timer is one-shot: it is detached, stopped, disposed and removed from the
    ''' dictionary before the item is looked up, so a failed lookup is never retried.
    ''' </summary>
    Private Shared Sub DoDelayedReceivedItemChecked(sender As Object, e As EventArgs)
        Dim oTimer As Timer = Nothing
        Try
            oTimer = TryCast(sender, Timer)
        Catch

        End Try
        If oTimer IsNot Nothing Then
            RemoveHandler oTimer.Tick, AddressOf DoDelayedReceivedItemChecked

            Dim sEntryID As String = String.Empty
            Try
                sEntryID = CStr(oTimer.Tag)
            Catch

            End Try

            Try
                oTimer.Stop()
            Catch

            End Try
            Try
                oTimer.Dispose()
            Catch

            End Try
            oTimer = Nothing
            Try
                ' Removal is keyed on the Tag text. This works because DelayReceivedItemChecked
                ' stored the same string as both the Tag and the dictionary key.
                moDelayReceivedItemCheckedTimers.Remove(sEntryID)
            Catch

            End Try

            Dim oItem As Object = Nothing
            Try
                ' The item is fetched again by EntryID instead of being held during the delay. If
                ' it has been moved or deleted meanwhile, oItem stays Nothing and nothing is
                ' marked.
                oItem = OutlookCode.MAPINamespace.GetItemFromID(sEntryID)
            Catch

            End Try

            If oItem IsNot Nothing Then
                SetReceivedItemChecked(oItem)
            End If

            Try
                ' Marshal.ReleaseComObject throws on Nothing; the empty Catch absorbs that case
                ' when the lookup found no item.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oItem)
            Catch

            End Try
            oItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Schedules SetReceivedItemChecked for one item. Empty IDs are ignored, and so are IDs that
    ''' already have a pending timer, so a second call before the first tick does nothing. In
    ''' Exchange online mode the mark runs on the next 1 ms tick; otherwise it waits 2 seconds.
    ''' </summary>
    Private Shared Sub DelayReceivedItemChecked(sEntryID As String)
        If Not String.IsNullOrEmpty(sEntryID) AndAlso Not moDelayReceivedItemCheckedTimers.ContainsKey(sEntryID) Then
            Dim oNewTimer As New Timer
            oNewTimer.Tag = sEntryID
            AddHandler oNewTimer.Tick, AddressOf DoDelayedReceivedItemChecked
            If OutlookCode.ConnectionMode = Outlook.OlExchangeConnectionMode.olOnline Then
                oNewTimer.Interval = 1
            Else
                oNewTimer.Interval = 2000
            End If
            moDelayReceivedItemCheckedTimers.Add(sEntryID, oNewTimer)
            oNewTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Marks an item by setting the text user property "ReceivedItemChecked" to "1" and saving.
    ''' Find comes before Add, so repeated calls overwrite the one property rather than adding
    ''' duplicates. Both COM references are released and set to Nothing inside the success branch,
    ''' so the cleanup blocks at the end act only when no property could be found or added.
    ''' </summary>
    Private Shared Sub SetReceivedItemChecked(ByRef oItem As Object)
        Dim oUserProps As Outlook.UserProperties = Nothing

        Try
            oUserProps = oItem.UserProperties
        Catch

        End Try
        If oUserProps IsNot Nothing Then

            Dim oUserProp As Outlook.UserProperty = Nothing


            Try
                oUserProp = oUserProps.Find("ReceivedItemChecked")
            Catch

            End Try
            If oUserProp Is Nothing Then
                oUserProp = oUserProps.Add("ReceivedItemChecked", Outlook.OlUserPropertyType.olText)
            End If

            If oUserProp IsNot Nothing Then
                oUserProp.Value = "1"
                Try
                    If oUserProp IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProp)
                    End If
                Catch

                End Try
                oUserProp = Nothing
                If oUserProps IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                    Catch

                    End Try
                End If
                oUserProps = Nothing
                Dim bReadReqRequested As Boolean = False
                Try
                    bReadReqRequested = CBool(oItem.ReadReceiptRequested)
                Catch

                End Try
                Try
                    ' Save persists the new property together with any unsaved changes on the same
                    ' item. ProcessReceivedItem relies on this to store the user properties
                    ' ProcessInboxItem set just before. A failed save is absorbed, so the mark can
                    ' be lost without notice.
                    oItem.Save()
                Catch

                End Try
            End If

            ' Cleanup for the path where neither Find nor Add produced a property; on the success
            ' path both references are already Nothing.
            If oUserProp IsNot Nothing Then
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProp)
                Catch

                End Try
                oUserProp = Nothing
            End If

            If oUserProps IsNot Nothing Then
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                Catch

                End Try
            End If
            oUserProps = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Keeps dtProcessInboxItem in step with the received queue. An empty queue stops, disposes and
    ''' clears the timer. A non-empty queue with no timer creates one at 100 ms, wired through
    ''' WithEvents. An existing timer is never replaced, so calling this on every tick costs little.
    ''' </summary>
    Private Sub CheckInboxItemTimer()

        If ItemToProcessObject.ReceivedItemsToProcess.Count = 0 Then
            If dtProcessInboxItem IsNot Nothing Then
                Try
                    dtProcessInboxItem.Stop()
                Catch

                End Try
                Try
                    dtProcessInboxItem.Dispose()
                Catch

                End Try
                dtProcessInboxItem = Nothing
            End If
        Else
            If dtProcessInboxItem Is Nothing Then
                dtProcessInboxItem = New Windows.Forms.Timer
                dtProcessInboxItem.Interval = 100
                dtProcessInboxItem.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when an inspector closes. It acts only when the active inspector's current item is an
    ''' appointment, and it skips unsaved appointments, so a discarded edit writes nothing back to
    ''' the diary.
    ''' </summary>
    Private Sub oAI_Close() Handles oAI.Close
        Dim hilightedAppt As Outlook.AppointmentItem = Nothing
        Try
            hilightedAppt = TryCast(OutlookCode.objOutlookApp.ActiveInspector.CurrentItem, Outlook.AppointmentItem)
        Catch ex As Exception

        End Try

        If hilightedAppt IsNot Nothing Then
            Try
                If Not hilightedAppt.Saved Then
                    Exit Sub
                End If
            Catch
                If hilightedAppt IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(hilightedAppt)
                    Catch

                    End Try
                    hilightedAppt = Nothing
                End If
                Exit Sub
            End Try

            ' Completion flag written with the update. It is 1 only when the current user is the
            ' organiser, no reminder is set, and UncompleteFutureAppointments is not "True". For
            ' example, organiser plus no reminder plus the setting "False" gives 1, while a set
            ' reminder or another organiser gives 0.
            Dim bSetComplete As Integer
            If hilightedAppt.Organizer = OutlookCode.olUsername Then

                'have organizer so use their set task preferences
                If hilightedAppt.ReminderSet Then
                    bSetComplete = 0
                Else
                    If DavSettings.GetDavValue("UncompleteFutureAppointments") <> "True" Then
                        bSetComplete = 1
                    Else
                        bSetComplete = 0
                    End If

                End If
            Else
                bSetComplete = 0
            End If

            ' A zero action ID, including when GetAppointmentActionID throws, means no linked
            ' diary action is updated. The send status returned by reference is not consulted
            ' here.
            Dim oldAppointmentActionID As Integer = 0
            Dim nAppointmentSendStatus As Integer = 0
            Try
                oldAppointmentActionID = Globals.GetAppointmentActionID(hilightedAppt, nAppointmentSendStatus)

            Catch

            End Try
            If oldAppointmentActionID <> 0 Then
                Dim strSQL As String

                ' The UpdateAppointment statement takes the linked entry ID, the start time
                ' converted to UTC and formatted "yyyyMMdd HH:mm:ss", the cleaned body and
                ' subject, the attendee lists, the location, the duration in whole minutes and the
                ' completion flag. A 09:00 to 10:30 appointment gives "90". A failed query is
                ' ignored.
                strSQL = Globals.GetSQLStatement("UpdateAppointment", OutlookCode.GetAppointmentKHEntryID(hilightedAppt), Format(Globals.GetUTCTime(hilightedAppt.Start), "yyyyMMdd HH:mm:ss"), Format(Globals.GetUTCTime(hilightedAppt.Start), "yyyyMMdd HH:mm:ss"), RedemptionCode.CheckString(hilightedAppt.Body), hilightedAppt.Organizer, hilightedAppt.RequiredAttendees, hilightedAppt.OptionalAttendees, RedemptionCode.CheckString(hilightedAppt.Subject), hilightedAppt.Location, DateAndTime.DateDiff(DateInterval.Minute, hilightedAppt.Start, hilightedAppt.End).ToString, bSetComplete.ToString)

                Try
                    DBManager.ExecuteQuery(strSQL)

                Catch ex As Exception

                End Try
            End If
        End If


    End Sub

    ''' <summary>
    ''' Doubles single quotes so text can sit inside a T-SQL string literal, and turns Nothing into
    ''' empty text. For example, O'Neil becomes O''Neil.
    ''' </summary>
    Private Shared Function SqlStringLiteral(sValue As String) As String
        Return If(sValue, String.Empty).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Deletes a diary action and then its stored files. The attachment rows are read before
    ''' ky_NETAADelete runs, and files are removed only after the procedure answers "true", so a
    ''' refused delete leaves every file in place. Returned text: "0" with no data object, "False"
    ''' when the attachment query gives no dataset, "Unknown Error" on an empty answer, "True" on
    ''' success, otherwise the procedure's own text.
    ''' </summary>
    Public Shared Function DeleteAction(nActionID As Integer) As String
        Dim oData As GalvoNix.KHData = Nothing
        Try
            oData = DBManager.GetGalvoNixObject
        Catch

        End Try
        If oData Is Nothing Then
            Return 0
        End If
        Dim oDS As DataSet = Nothing

        ' The attachment fetch passes oData.CurrentHandlerCode, while the delete call below passes
        ' IOManager.GetHandlerCode(); both are sent as 10-character VarChar parameters.
        Dim oParam1 As New OleDb.OleDbParameter("@DIARYID", OleDb.OleDbType.Integer)
        oParam1.Value = nActionID
        Dim oParam2 As New OleDb.OleDbParameter("@Handler", OleDb.OleDbType.VarChar, 10)
        oParam2.Value = oData.CurrentHandlerCode
        Dim params() As System.Data.OleDb.OleDbParameter = {oParam1, oParam2}
        Try
            oDS = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETCCFetchDiaryAttachments2]", params)
        Catch

        End Try
        If oDS Is Nothing Then
            Try
                oData.Dispose()
            Catch

            End Try
            oData = Nothing
            Return False
        End If

        Dim colDiaryItemAtts As New List(Of DiaryItemAtt)
        If oDS IsNot Nothing Then
            ' Only the first table is read. Each row supplies MatterUniqueID, TRACKREFERENCE and
            ' FILEPATH, which the two cleanup branches use to locate files on disk or blob names.
            If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                For Each oDR As DataRow In oDS.Tables(0).Rows
                    Dim oDiaryItAt As New DiaryItemAtt
                    oDiaryItAt.MatterUniqueID = oDR("MatterUniqueID")
                    oDiaryItAt.TrackReference = oDR("TRACKREFERENCE")
                    oDiaryItAt.FilePath = CStr(oDR("FILEPATH"))

                    colDiaryItemAtts.Add(oDiaryItAt)
                Next
            End If
            Try
                oDS.Dispose()
            Catch

            End Try
            oDS = Nothing
        End If

        oParam1 = New OleDb.OleDbParameter("@ACTIONID", OleDb.OleDbType.Integer)
        oParam1.Value = nActionID
        oParam2 = New OleDb.OleDbParameter("@HANDLERCODE", OleDb.OleDbType.VarChar, 10)
        oParam2.Value = IOManager.GetHandlerCode()
        params = {oParam1, oParam2}

        Dim sOutcome As String = String.Empty
        Try
            ' The procedure's scalar is turned into trimmed text and compared case-insensitively
            ' with "true" below. An exception or a null scalar leaves sOutcome empty, which
            ' produces "Unknown Error".
            sOutcome = oData.ExecuteScalar("[dbo].[ky_NETAADelete]", params, True).ToString.Trim
        Catch ex As Exception

        End Try
        Try
            oData.Dispose()
        Catch

        End Try
        oData = Nothing

        If String.IsNullOrEmpty(sOutcome) Then
            Return "Unknown Error"
        ElseIf sOutcome.ToLower = "true" Then
            ' File-system branch. For each attachment it removes the main file, then the
            ' "<path>_mirrorpath" folder, then the numbered versions. Each step has its own Try,
            ' so one failure does not stop the others.
            If Not NetworkSecurity.UseAzureBlobStorage Then
                For Each oDiaryItAt In colDiaryItemAtts
                    Try
                        If NetworkSecurity.FileExists(oDiaryItAt.FilePath) Then
                            NetworkSecurity.DeleteFileHard(oDiaryItAt.FilePath)
                        End If
                    Catch

                    End Try
                    Try
                        If NetworkSecurity.DirectoryExists(oDiaryItAt.FilePath + "_mirrorpath") Then
                            NetworkSecurity.DirectoryDelete(oDiaryItAt.FilePath + "_mirrorpath", True)
                        End If
                    Catch

                    End Try
                    ' Version names insert "_V<n>" before the extension: \\srv\docs\4512.docx
                    ' gives 4512_V1.docx, 4512_V2.docx and so on. The loop deletes each one it
                    ' finds and stops at the first number that does not exist, so versions after a
                    ' gap are left in place. A failed delete still moves on to the next number.
                    Dim nVersion As Integer = 1
                    Dim sNewFilePath As String = Path.Combine(Path.GetDirectoryName(oDiaryItAt.FilePath), Path.GetFileNameWithoutExtension(oDiaryItAt.FilePath) + "_V" + nVersion.ToString + Path.GetExtension(oDiaryItAt.FilePath))
                    Try
                        Do While NetworkSecurity.FileExists(sNewFilePath)
                            Try
                                NetworkSecurity.DeleteFileHard(sNewFilePath)
                            Catch

                            End Try
                            nVersion += 1
                            sNewFilePath = Path.Combine(Path.GetDirectoryName(oDiaryItAt.FilePath), Path.GetFileNameWithoutExtension(oDiaryItAt.FilePath) + "_V" + nVersion.ToString + Path.GetExtension(oDiaryItAt.FilePath))
                        Loop
                    Catch ex As Exception

                    End Try
                Next
            Else
                ' Blob storage branch. The same three kinds of file are addressed by blob names
                ' built from MatterUniqueID and TrackReference; only the extension is taken from
                ' FilePath.
                For Each oDiaryItAt In colDiaryItemAtts
                    ' For matter 77, track reference 4512 and a FilePath ending ".docx", the blob
                    ' is "77\4512.docx" in the client folder. It is deleted only when the
                    ' existence check returns ErrorCode 0.
                    Dim sNewAttachmentFile As String = oDiaryItAt.MatterUniqueID.ToString + "\" + oDiaryItAt.TrackReference.ToString + Path.GetExtension(oDiaryItAt.FilePath)
                    Try
                        If AzureFunctions.DocumentExistsInAzure(sNewAttachmentFile, NetworkSecurity.AzureBlobStorageClientFolder).ErrorCode = 0 Then
                            AzureFunctions.DeleteAzureDocument(sNewAttachmentFile, NetworkSecurity.AzureBlobStorageClientFolder)
                        End If
                    Catch

                    End Try
                    Dim sNewMirrorFilesLocation As String = oDiaryItAt.MatterUniqueID.ToString.Trim + "\"
                    sNewMirrorFilesLocation += oDiaryItAt.TrackReference.ToString.Trim + "\"
                    Dim nPage As Integer = 1
                    ' Page numbers are zero-padded to four digits by adding 10000 and dropping the
                    ' first character. Page 1 gives "10001", then "0001", then
                    ' "77\4512\Page_0001.png". The padding holds for pages 1 to 9999.
                    Dim sNewMirrorPage As String = sNewMirrorFilesLocation + "Page_" + (10000 + nPage).ToString.Substring(1) + ".png"
                    Do While AzureFunctions.DocumentExistsInAzure(sNewMirrorPage, NetworkSecurity.AzureBlobStorageBriefMirrors).ErrorCode = 0
                        Dim nRetry As Integer = 10
                        Dim oDeleteResult As KHAzureFunctions.AzureResult = Nothing
                        oDeleteResult = AzureFunctions.DeleteAzureDocument(sNewMirrorPage, NetworkSecurity.AzureBlobStorageBriefMirrors)
                        ' Each delete is retried up to 10 more times, 200 ms apart, which blocks
                        ' the calling thread for up to about 2 seconds per blob. The page counter
                        ' advances whether or not the delete succeeded, and the outer loop stops
                        ' at the first page that does not exist.
                        Do While nRetry > 0 And oDeleteResult.ErrorCode <> 0
                            Threading.Thread.Sleep(200)
                            nRetry -= 1
                            oDeleteResult = AzureFunctions.DeleteAzureDocument(sNewMirrorPage, NetworkSecurity.AzureBlobStorageBriefMirrors)
                        Loop
                        If nRetry < 10 Then
                            Dim eAzureError As KHAzureFunctions.AzureResult.AzureResultCode = oDeleteResult.ErrorCode
                        End If
                        nPage += 1
                        sNewMirrorPage = sNewMirrorFilesLocation + "Page_" + (10000 + nPage).ToString.Substring(1) + ".png"
                    Loop
                    Dim nVersion As Integer = 1
                    ' Version blobs are "77\4512_V1.docx", "77\4512_V2.docx" and so on in the
                    ' versions folder. They follow the same retry and stop-at-first-gap rule as
                    ' the mirror pages.
                    sNewAttachmentFile = oDiaryItAt.MatterUniqueID.ToString + "\" + oDiaryItAt.TrackReference.ToString + "_V" + nVersion.ToString + Path.GetExtension(oDiaryItAt.FilePath)
                    Do While AzureFunctions.DocumentExistsInAzure(sNewAttachmentFile, NetworkSecurity.AzureBlobStorageClientVersionsFolder).ErrorCode = 0
                        Dim nRetry As Integer = 10
                        Dim oDeleteResult As KHAzureFunctions.AzureResult = Nothing
                        oDeleteResult = AzureFunctions.DeleteAzureDocument(sNewAttachmentFile, NetworkSecurity.AzureBlobStorageClientVersionsFolder)
                        Do While nRetry > 0 And oDeleteResult.ErrorCode <> 0
                            Threading.Thread.Sleep(200)
                            nRetry -= 1
                            oDeleteResult = AzureFunctions.DeleteAzureDocument(sNewAttachmentFile, NetworkSecurity.AzureBlobStorageClientVersionsFolder)
                        Loop
                        If nRetry < 10 Then
                            Dim eAzureError As KHAzureFunctions.AzureResult.AzureResultCode = oDeleteResult.ErrorCode
                        End If
                        nVersion += 1
                        sNewAttachmentFile = oDiaryItAt.MatterUniqueID.ToString + "\" + oDiaryItAt.TrackReference.ToString + "_V" + nVersion.ToString + Path.GetExtension(oDiaryItAt.FilePath)
                    Loop
                Next
            End If
            ' "True" is returned once cleanup has run, even if individual file or blob deletions
            ' failed, since those failures are absorbed.
            Return "True"
        Else
            Return sOutcome
        End If

    End Function

    ''' <summary>
    ''' Runs before the watched appointment is deleted. It acts only on saved appointments organised
    ''' by the current user that have a linked diary action. Cancel is never set, so the Outlook
    ''' delete always goes ahead; only the diary side changes.
    ''' </summary>
    Private Sub CurrentAppt_BeforeDelete(ByVal Item As Object, ByRef Cancel As Boolean) Handles CurrentAppt.BeforeDelete
        Dim oAppointment As Outlook.AppointmentItem = Nothing
        Try
            oAppointment = TryCast(Item, Outlook.AppointmentItem)
        Catch ex As Exception
            'Do nothing, probably wasn't an appointment item
        End Try
        If oAppointment IsNot Nothing AndAlso oAppointment.Saved AndAlso oAppointment.Organizer = OutlookCode.olUsername Then
            Dim bSetComplete As Integer = 1 'should actually be based on whether DAV setting
            Dim oldAppointmentActionID As Integer = 0

            Dim sOldAppointmentActionEntryID As String

            Dim nAppointmentSendStatus As Integer = 0
            oldAppointmentActionID = Globals.GetAppointmentActionID(oAppointment, nAppointmentSendStatus)

            If oldAppointmentActionID <> 0 Then

                sOldAppointmentActionEntryID = String.Empty
                Try
                    sOldAppointmentActionEntryID = OutlookCode.GetAppointmentKHEntryID(oAppointment)
                Catch

                End Try

                ' Defaults to No, so when the send status is nonzero the user is not asked: the
                ' action is kept and updated with the completion flag 1. Yes removes it through
                ' DeleteAction, whose returned text is not checked.
                Dim result As MsgBoxResult = MsgBoxResult.No
                If nAppointmentSendStatus = 0 Then
                    result = MsgBox("Do you want to remove the action from the Evlavel Diary?", MsgBoxStyle.YesNo, "Deleting appointment")
                End If
                If result = MsgBoxResult.No Then

                    Dim strSQL As String
                    strSQL = Globals.GetSQLStatement("UpdateAppointment", sOldAppointmentActionEntryID, Format(Globals.GetUTCTime(oAppointment.Start), "yyyyMMdd HH:mm:ss"), Format(Globals.GetUTCTime(oAppointment.Start), "yyyyMMdd HH:mm:ss"), RedemptionCode.CheckString(oAppointment.Body), oAppointment.Organizer, oAppointment.RequiredAttendees, oAppointment.OptionalAttendees, RedemptionCode.CheckString(oAppointment.Subject), oAppointment.Location, DateAndTime.DateDiff(DateInterval.Minute, oAppointment.Start, oAppointment.End).ToString, bSetComplete.ToString)
                    Try
                        DBManager.ExecuteQuery(strSQL)

                    Catch ex As Exception

                    End Try
                Else
                    DeleteAction(oldAppointmentActionID)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Timer tick handler that is not bound by a Handles clause. It detaches itself from the
    ''' sending timer and stops it on the first call, so it runs once per timer. The timer's Tag
    ''' must hold the subject of the sent message to look for.
    ''' </summary>
    Private Sub dtEncryptedSentItemHandler_Tick(sender As Object, e As EventArgs)
        Dim oTimer As Timer = Nothing
        Dim sSubject As String = String.Empty
        Try
            oTimer = TryCast(sender, Timer)
        Catch

        End Try
        If oTimer IsNot Nothing Then
            Try
                sSubject = TryCast(oTimer.Tag, String)
            Catch

            End Try
            Try
                RemoveHandler oTimer.Tick, AddressOf dtEncryptedSentItemHandler_Tick
            Catch

            End Try
            Try
                oTimer.Interval = 1000000
            Catch

            End Try
            Try
                oTimer.Stop()
            Catch

            End Try
            Try
                oTimer.Enabled = False
            Catch

            End Try
            Try
                oTimer = Nothing
            Catch

            End Try
        End If

        If Not String.IsNullOrEmpty(sSubject) Then
            Dim oSIF As Outlook.MAPIFolder = OutlookCode.SentItemsFolder
            ' Builds an exact-match subject filter, doubling both single and double quotes. The
            ' subject O'Brien "Q1" becomes [Subject] = 'O''Brien ""Q1""'.
            Dim sFilter As String = "[Subject] = '" + Replace(Replace(sSubject, "'", "''"), """", """""") + "'"
            Dim oSIFItems As Outlook.Items = oSIF.Items
            Dim oItem As Object = oSIFItems.Find(sFilter)
            Do While oItem IsNot Nothing
                Dim oMail As Outlook.MailItem = Nothing
                Try
                    oMail = TryCast(oItem, Outlook.MailItem)
                Catch

                End Try
                If oMail IsNot Nothing Then
                    Try
                        ' For each matching Outlook mail, the same filter is run on the RDO
                        ' session's folder. The first match whose type name contains "encrypted"
                        ' and which yields a decrypted message is passed to
                        ' OutlookCode.HandleSentRDOItem, and the inner search ends. The inner
                        ' search starts over for every outer match.
                        Dim oRDOFolder As Object = RedemptionCode.g_rdSession.GetDefaultFolder(5) 'Selected sent items folder.
                        Dim oRDOItems As Object = oRDOFolder.Items
                        Dim oRDOItem As Object = oRDOItems.Find(sFilter)

                        Do While oRDOItem IsNot Nothing
                            Dim oDecryptedItem As Object = Nothing
                            If (oRDOItem IsNot Nothing) AndAlso (TypeName(oRDOItem).ToString.ToLower.Contains("encrypted")) Then
                                Try
                                    oDecryptedItem = oRDOItem.GetDecryptedMessage
                                Catch

                                End Try
                            End If
                            If oDecryptedItem IsNot Nothing Then
                                OutlookCode.HandleSentRDOItem(oDecryptedItem)
                                Exit Do
                            Else
                                oRDOItem = oRDOItems.FindNext
                            End If
                        Loop
                    Catch

                    End Try
                End If
                Try
                    ' A failure in FindNext ends the outer loop by setting oItem to Nothing.
                    oItem = oSIFItems.FindNext
                Catch
                    oItem = Nothing
                End Try
            Loop
        End If
    End Sub

    Public Sub New()
        'This will save a little time later on when we come to use the DAV settings
        DavSettings.LoadDavSettings()

    End Sub

    ''' <summary>
    ''' Handles DocPreview from both forms by recording a "Previewed for Attach To Email" access
    ''' entry. The batch checks sys.objects for the procedure (type 'P') and runs it through dynamic
    ''' EXEC, so a database without that procedure runs nothing and raises no error.
    ''' </summary>
    Private Shared Sub m_fAddCaseAtt_DocPreview(nTrackReference As Integer) Handles m_fAddCaseAtt.DocPreview, m_fOpenCaseAtt.DocPreview
        Dim sSQL As String = String.Empty

        sSQL += vbCrLf + "IF EXISTS"
        sSQL += vbCrLf + "  (SELECT TOP 1 1"
        sSQL += vbCrLf + "     FROM SYS.[objects] [SO]"
        sSQL += vbCrLf + "    WHERE [SO].[name] = 'ky_NETSPDocumentAccess'"
        sSQL += vbCrLf + "      AND [SO].[type] = 'P')"
        sSQL += vbCrLf + "  BEGIN"
        sSQL += vbCrLf + "    DECLARE @COMMAND VARCHAR(MAX)"
        sSQL += If(vbCrLf, "") + ""
        sSQL += vbCrLf + "    SET @COMMAND = 'EXEC [dbo].[ky_NETSPDocumentAccess] %01, ''%02'', ''%03'''"
        sSQL += If(vbCrLf, "") + ""
        sSQL += vbCrLf + "    EXEC(@COMMAND)"
        sSQL += vbCrLf + "  END"
        ' The handler code sits inside a literal nested in another literal, so each quote is
        ' quadrupled. O'Neil becomes O''''Neil in the batch, O''Neil inside @COMMAND, and O'Neil
        ' when EXEC runs. A Nothing handler becomes empty text, and the track reference goes in as
        ' a bare number.
        sSQL = sSQL.Replace("%01", nTrackReference.ToString).Replace("%02", If(ComponentLogon.LogonHandler.sHandler, String.Empty).Replace("'", "''''")).Replace("%03", "Previewed for Attach To Email")

        Dim oKHData As GalvoNix.KHData = DBManager.GetGalvoNixObject
        If oKHData IsNot Nothing Then
            Try
                oKHData.ExecuteStatement(sSQL, True)
            Catch

            End Try
            ' Released through DBManager.KillKHDataObject rather than Dispose. Any error from the
            ' statement itself is ignored.
            DBManager.KillKHDataObject(oKHData)
            oKHData = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shared handler for all three forms. It fills the caller's ByRef dataset with the
    ''' GetMatterDocFolderTree result for the matter. On any failure oDS keeps whatever the caller
    ''' passed in, and the caller owns disposing what comes back.
    ''' </summary>
    Private Shared Sub oSDTA_GetDocFolderTree(sMatter As String, ByRef oDS As DataSet) Handles oSDTA.GetDocFolderTree, m_fAddCaseAtt.GetDocFolderTree, m_fOpenCaseAtt.GetDocFolderTree
        Try
            Dim sSQL As String = Globals.GetSQLStatement("GetMatterDocFolderTree", sMatter)
            Dim oKHData As GalvoNix.KHData = DBManager.GetGalvoNixObject
            If oKHData IsNot Nothing Then
                Try
                    oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                Catch

                End Try
                DBManager.KillKHDataObject(oKHData)
                oKHData = Nothing
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the template-action list for the entry's case code and work type. A query with no
    ''' rows yields one blank entry, so the list is not empty after a successful query, and rows
    ''' with an empty ACTIONCODE are skipped. On an exception the handler logs and returns before
    ''' the assignment, leaving the entry's previous list in place; with no data object or dataset,
    ''' an empty list is assigned.
    ''' </summary>
    Private Shared Sub oSDTA_WorkTypeChanged(oAttachmentEntry As LorroRix.AttachmentEntry) Handles oSDTA.WorkTypeChanged
        Dim oKHData As GalvoNix.KHData = Nothing
        Dim oDS As DataSet = Nothing
        Dim oDR As DataRow
        Dim sSQL As String
        Dim colTemplateActions As New List(Of LorroRix.TemplateAction)
        Try
            sSQL = Globals.GetSQLStatement("SelectActionCodes", oAttachmentEntry.CaseCode, oAttachmentEntry.ActionWorkType, "")
            oKHData = DBManager.GetGalvoNixObject
            If oKHData IsNot Nothing Then
                Try
                    oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                Catch

                End Try
                If oDS IsNot Nothing Then
                    Dim oTemplateAction As LorroRix.TemplateAction
                    If oDS.Tables(0).Rows.Count = 0 Then
                        oTemplateAction = New LorroRix.TemplateAction
                        oTemplateAction.ActionCode = ""
                        oTemplateAction.Desc = ""
                        colTemplateActions.Add(oTemplateAction)
                    End If
                    For nCount As Integer = 0 To oDS.Tables(0).Rows.Count - 1
                        oDR = oDS.Tables(0).Rows(nCount)
                        If oDR("ACTIONCODE") <> "" Then
                            oTemplateAction = New LorroRix.TemplateAction
                            oTemplateAction.ActionCode = CStr(oDR("ACTIONCODE"))
                            oTemplateAction.Desc = CStr(oDR("DESC"))
                            colTemplateActions.Add(oTemplateAction)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Debug.DebugMessage(2, "1. Error in WorkTypeChanged " + ex.Message)
            Exit Sub
        Finally
            If oDS IsNot Nothing Then
                Try
                    oDS.Dispose()
                Catch

                End Try
                oDS = Nothing
            End If
            DBManager.KillKHDataObject(oKHData)
            oKHData = Nothing
        End Try
        oAttachmentEntry.colTemplateActions = colTemplateActions
    End Sub

    ''' <summary>
    ''' New inbox item. When the user's own address contains one particular mail domain, every
    ''' "[EXTERNAL]" in the subject is removed (case-sensitive) and the mail saved, so "[EXTERNAL]
    ''' Re: Invoice" becomes "Re: Invoice". The monitor is then restarted at 5 seconds so the next
    ''' check comes soon.
    ''' </summary>
    Private Sub moInbox_ItemAdd(Item As Object) Handles moInbox.ItemAdd
        'Code to ensure external email doesn't have the "[EXTERNAL]" text
        If OutlookCode.MyOwnEmailAddress.IndexOf("@parentcompany.example", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
            Try
                Dim oMail As Outlook.MailItem = TryCast(Item, Outlook.MailItem)
                If oMail IsNot Nothing AndAlso oMail.Subject.IndexOf("[EXTERNAL]") >= 0 Then
                    oMail.Subject = oMail.Subject.Replace("[EXTERNAL]", "").Trim
                    oMail.Save()
                End If
            Catch

            End Try
        End If

        SpeedupInboxMonitor()
    End Sub

    ''' <summary>
    ''' Core of the three overloads. It saves a copy of the sent message as email.msg in a fresh
    ''' folder named after the EntryID under Globals.SentItemsTempFolder and queues that path in
    ''' moSentItemsToProcess. It returns True only when the save succeeded. An empty EntryID or an
    ''' unusable temp folder path returns False before anything is written.
    ''' </summary>
    Private Function GetSentItemReady(RDOItem As Object, Item As Outlook.MailItem, EntryID As String, bJustSentOnly As Boolean) As Boolean
        Dim sEntryID As String = String.Empty

        Try
            sEntryID = EntryID
        Catch

        End Try
        If String.IsNullOrEmpty(sEntryID) Then
            Return False
        End If

        ' The recency filter applies only when an Outlook MailItem is supplied; RDO-only calls
        ' skip it. A message needs a readable SentOn, a day difference of zero, and at most 10
        ' minutes' age. Sent at 09:52 and checked at 10:00 is 8 minutes and accepted; sent at
        ' 09:45 is 15 minutes and rejected.
        If bJustSentOnly AndAlso Item IsNot Nothing Then
            'first we need to find out whether this message was sent today, this week or this month.   If it was not sent today then ignore
            Dim dtSentOn As Date = Date.MinValue
            Try
                dtSentOn = Item.SentOn
            Catch
                dtSentOn = Date.MinValue
            End Try
            If dtSentOn = Date.MinValue Then
                Return False
            End If

            Dim lDateDiff As Long = DateDiff(DateInterval.Day, dtSentOn, Date.Today)
            If lDateDiff > 0 Then
                'do nothing.... sent more than one day ago
                Return False
            End If

            Dim lMinuteDiff As Long = DateDiff(DateInterval.Minute, dtSentOn, Date.Now)
            If lMinuteDiff > 10 Then
                'do nothing.... sent more than 10 minutes ago
                Return False
            End If
        End If

        'Need to get the EntryID of this to create a folder in temp location
        Dim sSentItemsTempFolder As String = String.Empty
        Try
            ' One folder per EntryID keeps the copies of different messages apart. An existing
            ' folder is removed and recreated empty, and email.msg's attributes are first reset to
            ' Normal so a read-only copy cannot block its deletion.
            sSentItemsTempFolder = IO.Path.Combine(CStr(Globals.SentItemsTempFolder), sEntryID)
        Catch

        End Try
        If String.IsNullOrEmpty(sSentItemsTempFolder) Then
            Return False
        End If

        Dim bSentItemsTemmpFolderExists As Boolean = False
        Try
            bSentItemsTemmpFolderExists = IO.Directory.Exists(sSentItemsTempFolder)
        Catch

        End Try
        If bSentItemsTemmpFolderExists Then
            Try
                Try
                    If IO.File.Exists(IO.Path.Combine(sSentItemsTempFolder, "email.msg")) Then
                        IO.File.SetAttributes(IO.Path.Combine(sSentItemsTempFolder, "email.msg"), IO.FileAttributes.Normal)
                        IO.File.Delete(IO.Path.Combine(sSentItemsTempFolder, "email.msg"))
                    End If
                Catch

                End Try
                NetworkSecurity.DirectoryDelete(sSentItemsTempFolder, True, True)
                bSentItemsTemmpFolderExists = False
            Catch

            End Try
        End If
        If Not bSentItemsTemmpFolderExists Then
            Try
                IO.Directory.CreateDirectory(sSentItemsTempFolder)
                bSentItemsTemmpFolderExists = True
            Catch

            End Try
        End If

        Dim bSavedItem As Boolean = False
        ' The RDO object is saved only when no MailItem is given; otherwise Outlook's SaveAs
        ' writes MSG format. If both are Nothing, the call on Item throws, the Catch absorbs it
        ' and False is returned. Each success appends the path again, so two calls for one EntryID
        ' queue the same path twice.
        If Item Is Nothing And RDOItem IsNot Nothing Then
            Try
                With RDOItem
                    .SaveAs(IO.Path.Combine(sSentItemsTempFolder, "email.msg"), Type:=3)
                End With
                moSentItemsToProcess.Add(IO.Path.Combine(sSentItemsTempFolder, "email.msg"))
                bSavedItem = True
            Catch

            End Try
        Else
            Try
                Item.SaveAs(IO.Path.Combine(sSentItemsTempFolder, "email.msg"), Outlook.OlSaveAsType.olMSG)
                moSentItemsToProcess.Add(IO.Path.Combine(sSentItemsTempFolder, "email.msg"))
                bSavedItem = True
            Catch

            End Try
        End If
        If bSavedItem Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Overload for RDO-only items. The caller supplies the EntryID, and no recency filter is
    ''' applied.
    ''' </summary>
    Public Function GetSentItemReady(RDOItem As Object, EntryID As String, bJustSentOnly As Boolean) As Boolean
        Return GetSentItemReady(RDOItem, Nothing, EntryID, bJustSentOnly)
    End Function

    ''' <summary>
    ''' Overload for Outlook mail. The EntryID is read from the item; if it is empty, a new GUID
    ''' names the folder instead, so the save still happens in a unique place. The recency filter
    ''' applies when requested.
    ''' </summary>
    Public Function GetSentItemReady(Item As Outlook.MailItem, bJustSentOnly As Boolean) As Boolean
        Dim sEntryID As String = String.Empty
        Try
            sEntryID = Item.EntryID
        Catch

        End Try
        If String.IsNullOrEmpty(sEntryID) Then
            sEntryID = Guid.NewGuid.ToString
        End If
        Return GetSentItemReady(Nothing, Item, sEntryID, bJustSentOnly)
    End Function

    ''' <summary>
    ''' Only forwards the Outlook event as the Shared SentItemAdded; the added item is not examined
    ''' here.
    ''' </summary>
    Private Sub moSentItems_ItemAdd(Item As Object) Handles moSentItems.ItemAdd
        RaiseEvent SentItemAdded()
    End Sub

    ''' <summary>
    ''' One-shot: the timer disposes itself first, so it fires once, then the monitor starts at 20
    ''' seconds unless DBManager.MustReset is set. StartInboxMonitor does not replace a monitor that
    ''' is already running.
    ''' </summary>
    Private Sub mtDelayStartInboxMonitor_Tick(sender As Object, e As EventArgs) Handles mtDelayStartInboxMonitor.Tick
        If mtDelayStartInboxMonitor IsNot Nothing Then
            Try
                mtDelayStartInboxMonitor.Stop()
            Catch

            End Try
            Try
                mtDelayStartInboxMonitor.Dispose()
            Catch

            End Try
            mtDelayStartInboxMonitor = Nothing
        End If
        If Not DBManager.MustReset Then
            StartInboxMonitor()
        End If
    End Sub

    ''' <summary>
    ''' Attaches or links one case document to a mail, in this order. It logs the access, finds the
    ''' mail and builds the recipient list, and tries to get a file-sharing link. It then takes one
    ''' of four routes: the PDF route attaches and returns; option 0 attaches a renamed copy; any
    ''' other option inserts a link; and with no mail item the file is attached to the active
    ''' inspector's item.
    ''' </summary>
    Private Shared Sub m_fAddCaseAtt_AttachDocument(nTrackReference As Integer, nDocFolderID As Integer, strFilePath As String, strFileUNCPath As String, strDocument As String, strExtension As String, bConvertToPDF As Boolean, bIncludeTrackChanges As Boolean, nLinkToFileOption As Integer, bRemoveTrackReference As Boolean) Handles m_fAddCaseAtt.AttachDocument
        Dim oMail As Outlook.MailItem = Nothing
        Dim oAttachments As Outlook.Attachments = Nothing
        Dim oInspector As Outlook.Inspector = Nothing
        Dim colAttachments As Outlook.Attachments = Nothing
        Dim bAttach As Boolean
        Dim sTempFldr As String
        Dim sDocument As String = String.Empty
        Dim sCurrentNumber As String
        Dim sDocLink As String = String.Empty
        Dim sSQL As String = String.Empty

        sSQL += vbCrLf + "IF EXISTS"
        sSQL += vbCrLf + "  (SELECT TOP 1 1"
        sSQL += vbCrLf + "     FROM SYS.[objects] [SO]"
        sSQL += vbCrLf + "    WHERE [SO].[name] = 'ky_NETSPDocumentAccess'"
        sSQL += vbCrLf + "      AND [SO].[type] = 'P')"
        sSQL += vbCrLf + "  BEGIN"
        sSQL += vbCrLf + "    DECLARE @COMMAND VARCHAR(MAX)"
        sSQL += If(vbCrLf, "") + ""
        sSQL += vbCrLf + "    SET @COMMAND = 'EXEC [dbo].[ky_NETSPDocumentAccess] %01, ''%02'', ''%03'''"
        sSQL += If(vbCrLf, "") + ""
        sSQL += vbCrLf + "    EXEC(@COMMAND)"
        sSQL += vbCrLf + "  END"
        ' Same nested-literal quoting as in DocPreview, with the action text "Attached to Email".
        ' This runs before anything is attached, so the access is logged even when the attachment
        ' later fails.
        sSQL = sSQL.Replace("%01", nTrackReference.ToString).Replace("%02", If(ComponentLogon.LogonHandler.sHandler, String.Empty).Replace("'", "''''")).Replace("%03", "Attached to Email")

        Try
            Dim oData As GalvoNix.KHData = DBManager.GetGalvoNixObject
            If oData Is Nothing Then
                'No database, nothing to do
            Else
                Try
                    oData.ExecuteStatement(sSQL, True)
                Catch

                End Try
                DBManager.KillKHDataObject(oData)
                oData = Nothing
            End If
        Catch

        End Try

        'Code to attach selected documents to an outlook email message
        Try
            ' The form's oMailItem is preferred, and the active inspector's current item is the
            ' fallback. A cast failure in either Try leaves oMail Nothing, which sends the work to
            ' the inspector-attachments branch at the end.
            oMail = CType(m_fAddCaseAtt.oMailItem, Outlook.MailItem)
        Catch

        End Try
        If oMail Is Nothing Then
            Try
                oMail = OutlookCode.objOutlookApp.ActiveInspector.CurrentItem

            Catch

            End Try
        End If

        Dim oRecips As New List(Of KHFileShare.FileShareRecipient)
        If oMail IsNot Nothing Then
            For Each oMailRecip In oMail.Recipients
                Dim oRecip As New KHFileShare.FileShareRecipient
                Try
                    oRecip.Email = OutlookCode.GetRecipientSMTPAddress(oMailRecip)
                Catch ex As Exception

                End Try
                Dim sRecAdd As String = String.Empty
                Try
                    sRecAdd = CType(oMailRecip, Outlook.Recipient).Name
                    If sRecAdd.IndexOf(" ") > -1 Then
                        oRecip.FirstName = sRecAdd.Substring(0, sRecAdd.IndexOf(" "))
                        oRecip.LastName = sRecAdd.Substring(sRecAdd.IndexOf(" ") + 1)
                    ElseIf sRecAdd.IndexOf("@") > -1 Then
                        oRecip.FirstName = sRecAdd.Substring(0, sRecAdd.IndexOf("@"))
                        oRecip.LastName = sRecAdd.Substring(sRecAdd.IndexOf("@") + 1)
                    Else
                        oRecip.FirstName = "Unknown"
                        oRecip.LastName = "Unknown"
                    End If
                    If String.IsNullOrEmpty(oRecip.LastName) Then
                        oRecip.LastName = "Unknown"
                    End If
                Catch ex As Exception

                End Try
                If Not String.IsNullOrEmpty(oRecip.Email) Then
                    oRecips.Add(oRecip)
                End If
            Next
            ' Link option 2 for a document inside a file-sharing folder. The
            ' ky_NETSPFileSharingGetDocumentInfo procedure, run only if it exists, returns the
            ' server details, credentials and remote document ID, and only the first row is used.
            If nLinkToFileOption = 2 AndAlso nDocFolderID <> 0 Then
                sSQL = String.Empty

                sSQL += vbCrLf + "IF EXISTS"
                sSQL += vbCrLf + "  (SELECT TOP 1 1"
                sSQL += vbCrLf + "     FROM SYS.[objects] [SO]"
                sSQL += vbCrLf + "    WHERE [SO].[name] = 'ky_NETSPFileSharingGetDocumentInfo'"
                sSQL += vbCrLf + "      AND [SO].[type] = 'P')"
                sSQL += vbCrLf + "  BEGIN"
                sSQL += vbCrLf + "    DECLARE @COMMAND VARCHAR(MAX)"
                sSQL += If(vbCrLf, "") + ""
                sSQL += vbCrLf + "    SET @COMMAND = 'EXEC [dbo].[ky_NETSPFileSharingGetDocumentInfo] %01, %02, ''%03'''"
                sSQL += If(vbCrLf, "") + ""
                sSQL += vbCrLf + "    EXEC(@COMMAND)"
                sSQL += vbCrLf + "  END"
                ' The folder ID and track reference go in as bare numbers; the handler code gets
                ' the same quadrupled quoting as above.
                sSQL = sSQL.Replace("%01", nDocFolderID.ToString).Replace("%02", nTrackReference.ToString).Replace("%03", If(ComponentLogon.LogonHandler.sHandler, String.Empty).Replace("'", "''''"))

                Dim ods As DataSet = Nothing
                Dim oData As GalvoNix.KHData = DBManager.GetGalvoNixObject
                If oData IsNot Nothing Then
                    Try
                        ods = oData.FillDataSetFromStatementWithoutTransaction(sSQL)
                    Catch ex As Exception
                        Debug.DebugMessage(2, "error getting document info: " + ex.Message)
                    End Try
                    Dim bData As Boolean = False
                    If ods IsNot Nothing AndAlso ods.Tables IsNot Nothing AndAlso ods.Tables.Count > 0 AndAlso ods.Tables(0).Rows IsNot Nothing AndAlso ods.Tables(0).Rows.Count > 0 Then
                        bData = True
                    End If
                    If bData Then
                        Dim odr As DataRow = ods.Tables(0).Rows(0)
                        Dim oFS As KHFileShare.FileShare = Nothing
                        ' A cached FileShare keyed by ServerName is reused when present; otherwise
                        ' a disconnected share is built from the row using the decrypted client
                        ' credentials. The GetAuthorisationKey handler is attached only around
                        ' that call and removed on both the success and failure paths, so handlers
                        ' do not pile up across calls.
                        If KHFileShare.FileShareHandler.FileShares.ContainsKey(CStr(odr("ServerName"))) Then
                            oFS = KHFileShare.FileShareHandler.FileShares.Item(CStr(odr("ServerName")))
                        End If
                        If oFS Is Nothing Then
                            'add a fileshare item without a connection
                            Try
                                AddHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                                oFS = KHFileShare.FileShareHandler.GetDisconnectedFileShare(CStr(odr("Server")),
                                                                       CStr(odr("ServerDomain")),
                                                                       CStr(odr("ServerName")),
                                                                           CStr(odr("ServerType")), CInt(odr("ServerTypeID")), CStr(odr("SiteID")),
                                                                           Encryption.Decrypt(CStr(odr("ClientID"))),
                                                                           Encryption.Decrypt(CStr(odr("ClientSecret"))))
                                RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                            Catch ex As Exception
                                Debug.DebugMessage(2, "Error getting disconnected fileshare: " + ex.Message)
                                RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                            End Try
                        End If
                        ' A share without a connection is killed and discarded. An expired
                        ' connection is refilled from the row and logged in again. The share is
                        ' dropped if the login fails, or if the connection is still missing or
                        ' still expired afterwards.
                        If oFS IsNot Nothing AndAlso oFS.FileShareConnection Is Nothing Then
                            Try
                                oFS.Kill()
                            Catch

                            End Try
                            oFS = Nothing
                        End If
                        If oFS IsNot Nothing AndAlso oFS.FileShareConnection IsNot Nothing Then
                            If oFS.FileShareConnection.Expired Then
                                AddHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                                oFS.FileShareConnection.ClientID = Encryption.Decrypt(CStr(odr("ClientID")))
                                oFS.FileShareConnection.ClientSecret = Encryption.Decrypt(CStr(odr("ClientSecret")))
                                oFS.FileShareConnection.Domain = CStr(odr("ServerDomain"))
                                oFS.FileShareConnection.Hostname = CStr(odr("Server"))
                                oFS.FileShareConnection.Username = Encryption.Decrypt(CStr(odr("UserId")))
                                oFS.FileShareConnection.Password = Encryption.Decrypt(CStr(odr("Password")))
                                oFS.FileShareConnection.ProxyPort = CInt(odr("ProxyPort"))
                                oFS.FileShareConnection.ProxyType = CInt(odr("ProxyType"))
                                oFS.FileShareConnection.ProxyServer = CStr(odr("ProxyServer"))
                                oFS.FileShareConnection.SiteID = CStr(odr("SiteID"))
                                If Not oFS.FileShareConnection.Login Then
                                    Debug.DebugMessage(2, "oFS.FileShareConnection.Login failed")
                                    Try
                                        oFS.Kill()
                                    Catch

                                    End Try
                                    oFS = Nothing
                                End If
                                If oFS IsNot Nothing Then
                                    If oFS.FileShareConnection Is Nothing Then
                                        Try
                                            oFS.Kill()
                                        Catch

                                        End Try
                                        oFS = Nothing
                                    ElseIf oFS.FileShareConnection.Expired Then
                                        Try
                                            oFS.Kill()
                                        Catch

                                        End Try
                                        oFS = Nothing
                                    End If
                                End If
                                RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                            End If
                        End If
                        If oFS IsNot Nothing Then
                            Dim oFile As KHFileShare.iKHShareFile = Nothing
                            Try
                                ' The remote file is looked up by FileSharingDocumentID and a link
                                ' is created for the recipients. An empty link warns the user, and
                                ' the code later falls back to the network path or khlaunchdoc
                                ' link below.
                                oFile = oFS.FileShareConnection.GetFile(CStr(odr("FileSharingDocumentID")))
                            Catch ex As Exception
                                Debug.DebugMessage(2, "GetFile failed for Document: " + odr("FileSharingDocumentID") + vbCrLf + ex.Message)
                            End Try
                            If oFile IsNot Nothing Then
                                Try
                                    sDocLink = oFile.KHCreateLink(oRecips)
                                Catch ex As Exception
                                    Debug.DebugMessage(2, "Create Link failed: " + ex.Message)
                                End Try
                                If String.IsNullOrEmpty(sDocLink) Then
                                    Dim sMessage As String = "File Sharing Link was not created"
                                    sMessage += vbCrLf + "Please check that:"
                                    sMessage += vbCrLf + "1) This file and the Folder in which it resides are Shared"
                                    sMessage += vbCrLf + "2) You have the authority to create a File Sharing Link to this file"
                                    MsgBox(sMessage + vbCrLf + vbCrLf + "A link to the File's network location was created instead. Please remove this link if you are sending the message to a third party outside your organisation.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Cannot create File Sharing link")
                                    sMessage += vbCrLf + "File: " + oFile.KHFileName + ", id: " + oFile.KHFileId
                                    sMessage += vbCrLf + "Folder: " + oFile.KHParentId
                                    Debug.DebugMessage(2, sMessage)
                                Else
                                    ' The LinksAdded flag is set only when a real file-sharing
                                    ' link was created.
                                    If moLinksAdded IsNot Nothing Then
                                        moLinksAdded.LinksAdded = True
                                    End If
                                End If
                            Else
                                Debug.DebugMessage(2, "oFile is nothing")
                            End If
                        End If

                    Else
                        Debug.DebugMessage(2, "No data for: " + sSQL)
                    End If
                    ' The dataset and data object are released whether or not a row was found.
                    If ods IsNot Nothing Then
                        ods.Dispose()
                    End If
                    ods = Nothing
                    DBManager.KillKHDataObject(oData)
                    oData = Nothing
                End If
            End If

            ' Second attempt when option 2 still has no link and file sharing is enabled. The
            ' query picks the first non-retired server, ordered by id, whose CollabMatter is
            ' empty, and prefers the handler's own credentials over the admin ones.
            If nLinkToFileOption = 2 AndAlso FileSharingGlobals.FileSharingEnabled AndAlso String.IsNullOrEmpty(sDocLink) Then
                sSQL = String.Empty
                sSQL += vbCrLf + "IF EXISTS"
                sSQL += vbCrLf + "  (SELECT TOP 1 1"
                sSQL += vbCrLf + "     FROM SYS.[objects] [SO]"
                sSQL += vbCrLf + "    WHERE [SO].[name] = 'FileSharingServers'"
                sSQL += vbCrLf + "      AND [SO].[type] = 'U')"
                sSQL += vbCrLf + "BEGIN"
                sSQL += vbCrLf + "  EXEC('    SELECT TOP 1"
                sSQL += vbCrLf + "           [FSS].[Name]                    AS [ServerName],"
                sSQL += vbCrLf + "           [FSS].[Server]                  AS [Server],"
                sSQL += vbCrLf + "           [FSS].[Domain]                  AS [ServerDomain],"
                sSQL += vbCrLf + "           [FSST].[TypeName]               AS [ServerType],"
                sSQL += vbCrLf + "           [FSS].[TypeId]                  AS [ServerTypeID],"
                sSQL += vbCrLf + "           [FSS].[SiteID]                  AS [SiteID],"
                sSQL += vbCrLf + "           [FSS].[ClientID]                AS [ClientID],"
                sSQL += vbCrLf + "           [FSS].[ClientSecret]            AS [ClientSecret],"
                sSQL += vbCrLf + "           ISNULL([FSH].[UserId],"
                sSQL += vbCrLf + "                  [FSS].[AdminUserId])     AS [UserId],"
                sSQL += vbCrLf + "           ISNULL([FSH].[Password],"
                sSQL += vbCrLf + "                  [FSS].[AdminPassword])   AS [Password],"
                sSQL += vbCrLf + "           [FSS].[ProxyType]               AS [ProxyType],"
                sSQL += vbCrLf + "           [FSS].[ProxyPort]               AS [ProxyPort],"
                sSQL += vbCrLf + "           [FSS].[ProxyServer]             AS [ProxyServer]"
                sSQL += vbCrLf + "      FROM [dbo].[FileSharingServers] [FSS]"
                sSQL += vbCrLf + "           INNER JOIN [dbo].[FileSharingServerTypes] [FSST]"
                sSQL += vbCrLf + "                   ON [FSST].[id] = [FSS].[TypeId]"
                sSQL += vbCrLf + "           LEFT OUTER JOIN [dbo].[FileSharingHandlers] [FSH]"
                sSQL += vbCrLf + "                        ON [FSH].[FileSharingServersID] = [FSS].[id]"
                ' The handler code is substituted inside the EXEC('...') literal, so its quotes
                ' are quadrupled like the other dynamic calls. For the same reason, the
                ' empty-string test on the next lines is written as doubled quotes.
                sSQL += vbCrLf + "                       AND [FSH].[FileSharingHandlerCode] = ''%01''"
                sSQL += vbCrLf + "     WHERE [FSS].[Retired] = 0"
                sSQL += vbCrLf + "       AND ISNULL([FSS].[CollabMatter], '''') = ''''"
                sSQL += vbCrLf + "  ORDER BY [FSS].[id]')"
                sSQL += vbCrLf + "END"
                sSQL = sSQL.Replace("%01", ComponentLogon.LogonHandler.sHandler.Replace("'", "''''"))

                Dim ods As DataSet = Nothing
                Dim oData As GalvoNix.KHData = DBManager.GetGalvoNixObject
                If oData IsNot Nothing Then
                    Try
                        ods = oData.FillDataSetFromStatementWithoutTransaction(sSQL)
                    Catch ex As Exception
                        Debug.DebugMessage(2, "error getting File Box: " + ex.Message)
                    End Try
                    If ods IsNot Nothing Then
                        Dim bData As Boolean = False
                        If ods.Tables IsNot Nothing AndAlso ods.Tables.Count > 0 AndAlso ods.Tables(0).Rows IsNot Nothing AndAlso ods.Tables(0).Rows.Count > 0 Then
                            bData = True
                        End If
                        If bData Then
                            Dim odr As DataRow = ods.Tables(0).Rows(0)
                            Dim oFS As KHFileShare.FileShare = Nothing
                            If KHFileShare.FileShareHandler.FileShares.ContainsKey(CStr(odr("ServerName"))) Then
                                oFS = KHFileShare.FileShareHandler.FileShares.Item(CStr(odr("ServerName")))
                            End If
                            If oFS Is Nothing Then
                                'add a fileshare item without a connection
                                Try
                                    AddHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                                    oFS = KHFileShare.FileShareHandler.GetDisconnectedFileShare(CStr(odr("Server")),
                                                                       CStr(odr("ServerDomain")),
                                                                       CStr(odr("ServerName")),
                                                                           CStr(odr("ServerType")), CInt(odr("ServerTypeID")), CStr(odr("SiteID")),
                                                                           Encryption.Decrypt(CStr(odr("ClientID"))),
                                                                           Encryption.Decrypt(CStr(odr("ClientSecret"))))
                                    RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                                Catch ex As Exception
                                    Debug.DebugMessage(2, "Error getting disconnected fileshare: " + ex.Message)
                                    RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                                End Try
                            End If

                            If oFS IsNot Nothing AndAlso oFS.FileShareConnection Is Nothing Then
                                Try
                                    oFS.Kill()
                                Catch

                                End Try
                                oFS = Nothing
                            End If
                            If oFS IsNot Nothing AndAlso oFS.FileShareConnection IsNot Nothing Then
                                If oFS.FileShareConnection.Expired Then
                                    AddHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                                    oFS.FileShareConnection.ClientID = Encryption.Decrypt(CStr(odr("ClientID")))
                                    oFS.FileShareConnection.ClientSecret = Encryption.Decrypt(CStr(odr("ClientSecret")))
                                    oFS.FileShareConnection.Domain = CStr(odr("ServerDomain"))
                                    oFS.FileShareConnection.Hostname = CStr(odr("Server"))
                                    oFS.FileShareConnection.Username = Encryption.Decrypt(CStr(odr("UserId")))
                                    oFS.FileShareConnection.Password = Encryption.Decrypt(CStr(odr("Password")))
                                    oFS.FileShareConnection.ProxyPort = CInt(odr("ProxyPort"))
                                    oFS.FileShareConnection.ProxyType = CInt(odr("ProxyType"))
                                    oFS.FileShareConnection.ProxyServer = CStr(odr("ProxyServer"))
                                    oFS.FileShareConnection.SiteID = CStr(odr("SiteID"))
                                    If Not oFS.FileShareConnection.Login Then
                                        Debug.DebugMessage(2, "oFS.FileShareConnection.Login failed")
                                        Try
                                            oFS.Kill()
                                        Catch

                                        End Try
                                        oFS = Nothing
                                    End If
                                    If oFS IsNot Nothing Then
                                        If oFS.FileShareConnection Is Nothing Then
                                            Try
                                                oFS.Kill()
                                            Catch

                                            End Try
                                            oFS = Nothing
                                        ElseIf oFS.FileShareConnection.Expired Then
                                            Try
                                                oFS.Kill()
                                            Catch

                                            End Try
                                            oFS = Nothing
                                        End If
                                    End If
                                    RemoveHandler KHFileShare.FileShareHandler.GetAuthorisationKey, AddressOf FileSharingGlobals.GetShareAuthorisationKey
                                End If
                            End If

                            If oFS IsNot Nothing Then
                                Dim oFolder As KHFileShare.iKHShareFolder = Nothing
                                Try
                                    ' Looks in the share's "box" folder for a file with the same
                                    ' name. A match whose remote modification time equals the
                                    ' local last-write time to the second (both formatted
                                    ' "yyyyMMddHHmmss") is reused for the link. A same-named file
                                    ' with any other time is deleted from the share.
                                    oFolder = oFS.FileShareConnection.GetFolder("box") 'get the root folder for the mailbox
                                Catch

                                End Try
                                If oFolder IsNot Nothing Then
                                    Dim colFLFS As List(Of KHFileShare.iKHShareFile) = Nothing
                                    Try
                                        colFLFS = oFolder.KHFiles
                                    Catch
                                        colFLFS = New List(Of KHFileShare.iKHShareFile)
                                    End Try
                                    For Each oFLFS In colFLFS
                                        If oFLFS.KHFileName = System.IO.Path.GetFileName(strFilePath) Then
                                            If oFLFS.KHModificationDate.ToString("yyyyMMddHHmmss") = NetworkSecurity.FileGetLastWriteTime(strFileUNCPath).ToString("yyyyMMddHHmmss") Then
                                                Try
                                                    sDocLink = oFLFS.KHCreateLink(oRecips)
                                                    If moLinksAdded IsNot Nothing Then
                                                        moLinksAdded.LinksAdded = True
                                                    End If
                                                    ' Exit For sits inside the Try, so if creating the
                                                    ' link throws, the scan moves on to the next file of
                                                    ' that name.
                                                    Exit For
                                                Catch

                                                End Try
                                            Else
                                                oFLFS.KHDelete()
                                            End If
                                        End If
                                    Next
                                    If String.IsNullOrEmpty(sDocLink) Then
                                        If oFolder.KHCanUpload Then
                                            Dim bDoLoop As Boolean = True
                                            Dim sTempUploadFolder As String = System.IO.Path.Combine(Globals.EvlavelTempFolderPath, "FileShareUploads")
                                            Dim sTempUploadFile As String = String.Empty
                                            If Not NetworkSecurity.DirectoryExists(sTempUploadFolder) Then
                                                NetworkSecurity.DirectoryCreate(sTempUploadFolder)
                                            End If
                                            sTempUploadFile = System.IO.Path.Combine(sTempUploadFolder, System.IO.Path.GetFileName(strFileUNCPath))
                                            If NetworkSecurity.FileExists(sTempUploadFile) Then
                                                NetworkSecurity.DeleteFileHard(sTempUploadFile)
                                            End If
                                            If Not NetworkSecurity.FileExists(sTempUploadFile) Then
                                                bDoLoop = True
                                                If bDoLoop Then
                                                    NetworkSecurity.FileCopy(nTrackReference, 0, sTempUploadFile)
                                                End If
                                            End If
                                            If bDoLoop AndAlso NetworkSecurity.FileExists(sTempUploadFile) Then
                                                sDocLink = oFS.FileShareConnection.UploadFile("box", sTempUploadFile, System.IO.Path.GetFileName(strFileUNCPath), System.IO.Path.GetFileName(strFileUNCPath))(0).KHCreateLink(oRecips)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        Try
                            ods.Dispose()
                        Catch

                        End Try
                    End If
                    ods = Nothing
                    DBManager.KillKHDataObject(oData)
                    oData = Nothing
                End If
            End If

            'Code to attach selected documents to an outlook email message
            If oMail IsNot Nothing Then
                ' The PDF route runs whatever the link option is. When it succeeds it attaches the
                ' file and leaves the method, so no link is inserted and no option-0 copy is made.
                If bConvertToPDF Then

                    Dim strFile As String = ""
                    Dim strExt As String = String.Empty
                    Try
                        strFile = strFilePath
                        Try
                            strExt = IO.Path.GetExtension(strFile)
                        Catch

                        End Try

                        ' The attachment name is the cleaned document name, plus "_" and the track
                        ' reference unless bRemoveTrackReference is set. Files already ending
                        ' ".pdf" skip conversion but still get the new name. The converter writes
                        ' its output into the source file's own directory.
                        If strFile <> "" Then
                            Dim strFileName1 As String = OutlookCode.ClearIllegalChars(RedemptionCode.CheckString(strDocument))
                            If Not bRemoveTrackReference Then
                                strFileName1 &= "_" & nTrackReference.ToString
                            End If
                            If strExt.ToLower <> ".pdf" Then
                                'Convert to pdf to output the pdf in the same directory as the document
                                Try
                                    Dim oConverterResult As LanneVan.ConverterResult = LanneVan.Pose.ConvertToPDF(strFile, System.IO.Path.GetDirectoryName(strFile), bIncludeTrackChanges)
                                    If oConverterResult.Response = LanneVan.Pose.ConverterResponse.ok Then
                                        strFile = oConverterResult.ConvertedFile
                                        strExt = System.IO.Path.GetExtension(oConverterResult.ConvertedFile)
                                    Else
                                        Dim sData As String = String.Empty
                                        Try
                                            sData = oConverterResult.Data.ToString
                                            sData = "; " + sData
                                        Catch ex As Exception

                                        End Try
                                        ' On a converter error, strFile and its extension stay as
                                        ' they were, so the original document is attached under
                                        ' the new name.
                                        MsgBox("An unexpected Error occurred converting the file to PDF" + vbCrLf + vbCrLf + "The original file will be attached instead" + vbCrLf + vbCrLf + "Error: " + oConverterResult.Response.ToString + sData, MsgBoxStyle.Exclamation, "Cannot convert this document to PDF")
                                    End If
                                Catch ex As Exception
                                    MsgBox("An unexpected Error occurred converting the file to PDF" + vbCrLf + vbCrLf + "The original file will be attached instead" + vbCrLf + vbCrLf + "Error: " + ex.Message, MsgBoxStyle.Exclamation, "Cannot convert this document to PDF")
                                End Try
                            End If

                            ' For example, strDocument "Letter to client", track reference 4512
                            ' and converted file "C:\Temp\x9.pdf" give "C:\Temp\Letter to
                            ' client_4512.pdf". The copy overwrites an existing file; if the copy
                            ' fails, the file is attached under its temporary name.
                            strFileName1 = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(strFile), strFileName1 + strExt)
                            'We need to make sure to make a copy of this PDF file and rename it so we don't attach a temporary filename
                            If strFileName1 <> strFile Then
                                Try
                                    NetworkSecurity.FileCopy(strFile, strFileName1, True)
                                    strFile = strFileName1
                                Catch

                                End Try
                            End If
                            oMail.Attachments.Add(strFile)
                            ' The return happens only when the path was not empty; an empty path
                            ' falls through to the normal attach below.
                            Exit Sub


                        End If
                    Catch ex As Exception
                        ' An exception anywhere in the PDF block asks the user, with No as the
                        ' default button. Yes falls through to attach the original document; No
                        ' leaves the mail unchanged.
                        If MsgBox("Cannot convert file to PDF. Do you want to attach the original document instead?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "Cannot convert") = MsgBoxResult.No Then
                            Exit Sub
                        End If

                    End Try

                End If
            End If

        End If

        ' No mail item: the inspector comes from the form's InspectorObj, or else the active
        ' inspector. Its current item's Attachments collection is used by the final branch.
        If oMail Is Nothing Then
            Try
                oInspector = TryCast(m_fAddCaseAtt.InspectorObj, Outlook.Inspector)
                If oInspector Is Nothing Then
                    oInspector = OutlookCode.objOutlookApp.ActiveInspector
                End If
                If oInspector IsNot Nothing Then
                    colAttachments = oInspector.CurrentItem.Attachments
                End If
            Catch ex As Exception
            End Try
        End If

        If oMail IsNot Nothing Then

            ' Option 0 attaches a renamed copy rather than the stored file itself.
            If nLinkToFileOption = 0 Then

                oAttachments = oMail.Attachments

                bAttach = False

                ' Starts as the original UNC path and is replaced by the temp copy only if the
                ' whole copy block below succeeds.
                Dim strFileUNCPath2 As String = strFileUNCPath

                Dim sAttachmentError As String = String.Empty
                Try 'create a copy of the attached file 
                    sTempFldr = m_fAddCaseAtt.msTempFolder

                    ' The temp folder must not be empty: Substring(-1) would throw, skipping the
                    ' copy so the original UNC path is attached.
                    If sTempFldr.Substring(sTempFldr.Length - 1) <> "\" Then
                        sTempFldr &= "\"
                    End If

                    sDocument = OutlookCode.ClearIllegalChars(RedemptionCode.CheckString(strDocument))
                    sTempFldr &= sDocument
                    sCurrentNumber = ""

                    ' The number is the text after the last "_" or "\", whichever comes later, up
                    ' to its first ".". "\\srv\docs\Matter_1234.docx" and "\\srv\docs\1234.docx"
                    ' both give "1234". With no "." the second Substring throws and the whole tail
                    ' is kept.
                    Try
                        Dim nPos1 As Integer = strFileUNCPath.LastIndexOf("_")
                        Dim nPos2 As Integer = strFileUNCPath.LastIndexOf("\")
                        If nPos2 > nPos1 Then
                            nPos1 = nPos2
                        End If

                        sCurrentNumber = strFileUNCPath.Substring(nPos1 + 1)
                        sCurrentNumber = sCurrentNumber.Substring(0, sCurrentNumber.IndexOf("."))
                    Catch ex As Exception

                    End Try
                    ' With bRemoveTrackReference the copy is named "Letter.docx"; otherwise it is
                    ' "Letter_1234.docx", and sDocument gains the same suffix for use as the SMTP
                    ' display name.
                    If bRemoveTrackReference Then
                        sTempFldr &= "." & strExtension
                    Else
                        sTempFldr &= "_" + sCurrentNumber & "." & strExtension
                        sDocument = sDocument & "_" + sCurrentNumber
                    End If
                    'lets try and delete this first
                    Try
                        If NetworkSecurity.FileExists(sTempFldr) Then
                            NetworkSecurity.DeleteFileHard(sTempFldr)
                        End If
                    Catch

                    End Try
                    ' The document is copied by track reference into the temp path, after any
                    ' earlier copy with that name has been deleted.
                    NetworkSecurity.FileCopy(nTrackReference, 0, sTempFldr)

                    Dim sExt As String = String.Empty
                    Try
                        sExt = IO.Path.GetExtension(sTempFldr).ToLower
                        ' A .msg whose content is detected as text/plain is renamed to .eml and
                        ' then converted back to a real .msg below.
                        If sExt = ".msg" Then
                            If NetworkSecurity.GetMimeFromFile(sTempFldr) = "text/plain" Then
                                Dim sNewFile As String = String.Empty
                                Try
                                    sNewFile = IO.Path.Combine(IO.Path.GetDirectoryName(sTempFldr), IO.Path.GetFileNameWithoutExtension(sTempFldr) + ".eml")
                                    IO.File.Copy(sTempFldr, sNewFile, True)
                                    IO.File.Delete(sTempFldr)
                                    sTempFldr = sNewFile
                                    sExt = ".eml"
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                        If sExt = ".eml" Then
                            Dim sEMLPath As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(sTempFldr), System.IO.Path.GetFileNameWithoutExtension(sTempFldr) + ".msg")

                            Try
                                ' Despite its name, sEMLPath holds the .msg path. An existing .msg
                                ' last accessed before the .eml is deleted before converting.
                                If System.IO.File.Exists(sEMLPath) AndAlso
                                        System.IO.File.GetLastAccessTime(sEMLPath) < System.IO.File.GetLastAccessTime(sTempFldr) Then
                                    NetworkSecurity.DeleteFileHard(sEMLPath)
                                End If
                            Catch

                            End Try

                            ' If conversion succeeds the converted .msg is attached; otherwise the
                            ' .eml is.
                            Dim oResult As LanneVan.ConverterResult = LanneVan.Pose.ConvertToMSG(sTempFldr, System.IO.Path.GetDirectoryName(sTempFldr))
                            If oResult.Response = LanneVan.Pose.ConverterResponse.ok Then
                                sTempFldr = oResult.ConvertedFile
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                    strFileUNCPath2 = sTempFldr
                Catch ex As Exception

                End Try
                Try
                    ' With several accounts or none, a plain Add is used. With exactly one account
                    ' the store type decides: SMTP stores pass sDocument as the display name,
                    ' while Exchange and unknown stores use a plain Add.
                    If OutlookCode.objOutlookApp.Session.Accounts.Count > 1 Then
                        oAttachments.Add(strFileUNCPath2)
                    ElseIf OutlookCode.objOutlookApp.Session.Accounts.Count = 0 Then
                        oAttachments.Add(strFileUNCPath2)
                    Else
                        Select Case OutlookCode.AccountType
                            Case RedemptionCode.rdoStoreType.olSmtp
                                oAttachments.Add(strFileUNCPath2, 1, , sDocument)
                            Case RedemptionCode.rdoStoreType.olExchange
                                oAttachments.Add(strFileUNCPath2)
                            Case RedemptionCode.rdoStoreType.olUnknown
                                oAttachments.Add(strFileUNCPath2)
                        End Select
                    End If
                    bAttach = True
                Catch ex As Exception
                    Debug.DebugMessage(2, "Attachment add failed :- " & ex.Message)
                    Try
                        sAttachmentError = ex.Message
                    Catch

                    End Try
                End Try
                ' Retry when the first Add failed. A fresh copy is made whose name always carries
                ' the number suffix, without the .msg/.eml handling. If making the copy fails,
                ' strFilePath itself is attached.
                If bAttach = False Then
                    strFileUNCPath2 = strFilePath

                    Try 'create a copy of the attached file 
                        sTempFldr = m_fAddCaseAtt.msTempFolder
                        If sTempFldr.Substring(sTempFldr.Length - 1) <> "\" Then
                            sTempFldr &= "\"
                        End If
                        sTempFldr &= OutlookCode.ClearIllegalChars(RedemptionCode.CheckString(strDocument))
                        sCurrentNumber = ""
                        Try
                            Dim nPos1 As Integer = strFileUNCPath.LastIndexOf("_")
                            Dim nPos2 As Integer = strFileUNCPath.LastIndexOf("\")
                            If nPos2 > nPos1 Then
                                nPos1 = nPos2
                            End If

                            sCurrentNumber = strFileUNCPath.Substring(nPos1 + 1)
                            sCurrentNumber = sCurrentNumber.Substring(0, sCurrentNumber.IndexOf("."))
                        Catch ex As Exception

                        End Try

                        sTempFldr &= "_" + sCurrentNumber & "." & strExtension
                        'lets try and delete this first
                        Try
                            If NetworkSecurity.FileExists(sTempFldr) Then
                                NetworkSecurity.DeleteFileHard(sTempFldr)
                            End If
                        Catch

                        End Try
                        NetworkSecurity.FileCopy(nTrackReference, 0, sTempFldr)
                        strFileUNCPath2 = sTempFldr
                    Catch ex As Exception

                    End Try
                    Try
                        oAttachments.Add(strFileUNCPath2)
                        bAttach = True
                    Catch ex As Exception
                        Debug.DebugMessage(2, "Attachment add failed :- " & ex.Message)
                        Try
                            sAttachmentError = ex.Message
                        Catch

                        End Try
                    End Try

                End If
                GC.Collect()
                ' The failure message names the track reference and file, with the captured
                ' exception text or a default "cannot be found" line.
                If bAttach = False Then
                    Dim sMessage As String = "Track Reference: " + nTrackReference.ToString + ", File Name: "
                    Try
                        sMessage += IO.Path.GetFileName(strFilePath)
                    Catch

                    End Try
                    If Not String.IsNullOrEmpty(sAttachmentError) Then
                        sMessage += vbCrLf + vbCrLf + sAttachmentError
                    Else
                        sMessage += vbCrLf + vbCrLf + "File cannot be found or accessed."
                    End If
                    MsgBox("Cannot attach file: " + sMessage, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Cannot attach file")
                    Exit Sub
                End If

            Else
                ' Link route, for any option other than 0. It checks for the KHLaunchDoc key under
                ' HKEY_CLASSES_ROOT in the 64-bit registry view. If the key is missing, the user
                ' is offered instructions and no link is inserted.
                Dim bKHLaunchDocRegistered As Boolean = False
                Dim oKHLaunchDocRegistered As Microsoft.Win32.RegistryKey = Nothing
                Dim oClassesRootKey As Microsoft.Win32.RegistryKey = Nothing
                Try
                    oClassesRootKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.ClassesRoot, Microsoft.Win32.RegistryView.Registry64)
                    If oClassesRootKey IsNot Nothing Then
                        oKHLaunchDocRegistered = oClassesRootKey.OpenSubKey("KHLaunchDoc")
                    End If
                Catch
                    oKHLaunchDocRegistered = Nothing
                Finally
                    If oClassesRootKey IsNot Nothing Then
                        Try
                            oClassesRootKey.Dispose()
                        Catch

                        End Try
                        oClassesRootKey = Nothing
                    End If
                End Try
                If oKHLaunchDocRegistered Is Nothing Then
                    Dim sFileName As String = RedemptionCode.CheckString(strFilePath)
                    Try
                        sFileName = IO.Path.GetFileName(strFilePath)
                    Catch ex As Exception
                        sFileName = strFilePath
                    End Try
                    If MsgBox("Cannot create link to file: " + sFileName + vbCrLf + vbCrLf + "Please register the KHLaunchDoc protocol to enable this functionality." + vbCrLf + vbCrLf + "Would you like to see instructions on how to do this?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Cannot create Link") = MsgBoxResult.Yes Then
                        System.Diagnostics.Process.Start("https://docs.vendor.example/Documentation/_wiki?pageId=1998&friendlyName=Installing-the-KHLaunchDoc-Protocol#")
                    End If
                Else
                    bKHLaunchDocRegistered = True
                    Try
                        oKHLaunchDocRegistered.Dispose()
                    Catch

                    End Try
                    oKHLaunchDocRegistered = Nothing
                    Dim oWD As Microsoft.Office.Interop.Word.Document = Nothing
                    If bKHLaunchDocRegistered Then
                        Dim xdoc As New Xml.XmlDocument
                        Dim xroot As Xml.XmlElement = xdoc.CreateElement("KHLaunchDoc")
                        xdoc.AppendChild(xroot)
                        Dim xelt As Xml.XmlElement = xdoc.CreateElement("DocumentID")
                        xelt.InnerText = nTrackReference.ToString
                        xroot.AppendChild(xelt)
                        xelt = xdoc.CreateElement("SiteGuid")
                        xelt.InnerText = OutlookCode.SiteGuid
                        xroot.AppendChild(xelt)
                        Dim sFullDocID As String = xdoc.OuterXml
                        sFullDocID = Encryption.Encrypt(xdoc.OuterXml)
                        sFullDocID = sFullDocID.Replace("//", "***dbs***")
                        strFileUNCPath = "khlaunchdoc://" + sFullDocID
                    End If
                    Try
                        oWD = CType(oMail.GetInspector.WordEditor, Word.Document)
                    Catch

                    End Try
                    If oWD IsNot Nothing Then
                        Try
                            ' Plain or unspecified body: "Name: link" is typed at the cursor on
                            ' its own line. Any other format gets a hyperlink showing the document
                            ' name, with a space typed on each side.
                            Select Case oMail.BodyFormat
                                Case Outlook.OlBodyFormat.olFormatUnspecified, Outlook.OlBodyFormat.olFormatPlain
                                    If String.IsNullOrEmpty(sDocLink) Then
                                        oWD.Application.Selection.TypeText(vbCrLf & Trim(strDocument) & ": " & strFileUNCPath & vbCrLf)
                                    Else
                                        oWD.Application.Selection.TypeText(vbCrLf & Trim(strDocument) & ": " & sDocLink & vbCrLf)
                                    End If
                                Case Else
                                    'When we are here we are HTML (i.e. not rich text *and* not plain text
                                    oWD.Application.Selection.TypeText(" ")
                                    If String.IsNullOrEmpty(sDocLink) Then
                                        oWD.Hyperlinks.Add(oWD.Application.Selection.Range, Address:=strFileUNCPath, TextToDisplay:=strDocument)
                                    Else
                                        oWD.Hyperlinks.Add(oWD.Application.Selection.Range, Address:=sDocLink, TextToDisplay:=strDocument)
                                    End If

                                    oWD.Application.Selection.TypeText(" ")
                            End Select
                        Catch ex As Exception
                            Try
                                ' Details of the failure are built and copied to the clipboard:
                                ' hex HRESULT and message, plus the inner exception and stack
                                ' trace when an inner exception exists. The user then sees a
                                ' general message.
                                Dim sErrorDetails As String = Globals.ConvertHResultToHexString(ex.HResult) + " - " + ex.Message
                                If ex.InnerException IsNot Nothing Then
                                    Try
                                        sErrorDetails += vbCrLf + "    Inner Exception: " + Globals.ConvertHResultToHexString(ex.InnerException.HResult) + " - " + ex.InnerException.Message
                                    Catch

                                    End Try
                                    If Not String.IsNullOrEmpty(ex.StackTrace) Then
                                        Try
                                            sErrorDetails += vbCrLf + "    Stack Trace: " + ex.StackTrace
                                        Catch

                                        End Try
                                    End If
                                End If
                                System.Windows.Clipboard.SetText(sErrorDetails)
                            Catch

                            End Try
                            MsgBox("Unable to add a network link at this time. Please try again.", MsgBoxStyle.Information, "Cannot add network link")
                        End Try
                    Else
                        If oMail.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                            Dim sHTML As String = oMail.HTMLBody
                            Dim nFirstBodyTagPos As Integer = -1
                            nFirstBodyTagPos = sHTML.IndexOf("<body ", 0, StringComparison.CurrentCultureIgnoreCase)
                            If nFirstBodyTagPos > -1 Then
                                nFirstBodyTagPos = sHTML.IndexOf(">", nFirstBodyTagPos)
                                If nFirstBodyTagPos > -1 Then
                                    Dim oFileUri As Uri = Nothing
                                    If String.IsNullOrEmpty(sDocLink) Then
                                        oFileUri = New Uri(strFileUNCPath)
                                    Else
                                        oFileUri = New Uri(sDocLink)
                                    End If
                                    sHTML = sHTML.Substring(0, nFirstBodyTagPos + 1) + "<a href=""" + oFileUri.AbsoluteUri + """>" + Globals.HTMLEncode(strDocument) + "</a>" + sHTML.Substring(nFirstBodyTagPos + 1)
                                    oMail.HTMLBody = sHTML
                                End If
                            End If
                        End If
                    End If
                End If

            End If


        Else

            ' No mail item: the original UNC path is attached directly, and strFilePath is tried
            ' if that fails, with no temp copy or renaming. If no inspector was found, both Adds
            ' throw and are logged.
            bAttach = False

            Try
                colAttachments.Add(strFileUNCPath)
                bAttach = True
            Catch ex As Exception
                Debug.DebugMessage(2, "Attachment add failed :- " & ex.Message)
            End Try

            If bAttach = False Then
                Try
                    colAttachments.Add(strFilePath)
                    bAttach = True
                Catch ex As Exception
                    Debug.DebugMessage(2, "Attachment add failed :- " & ex.Message)
                End Try
            End If

            'Need to be more definitives when dealing with COM objects
            Try
                If oInspector IsNot Nothing Then
                    oInspector = Nothing
                End If
                If colAttachments IsNot Nothing Then
                    colAttachments = Nothing
                End If
                GC.Collect()
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Begins a batch by replacing the queue with a new empty list, dropping anything queued
    ''' earlier.
    ''' </summary>
    Public Shared Sub m_fOpenCaseAtt_StartOpeningDocuments() Handles m_fOpenCaseAtt.StartOpeningDocuments
        moDocumentsToOpen = New List(Of LorroRix.DocumentToOpen)
    End Sub

    ''' <summary>
    ''' Opens each queued document with DoOpenDocument, in the order queued. The list is not cleared
    ''' here, so a second call reopens the same set until the next StartOpeningDocuments.
    ''' </summary>
    Public Shared Sub OpenSelectedDocuments()
        If moDocumentsToOpen IsNot Nothing Then
            For Each oDocument In moDocumentsToOpen
                DoOpenDocument(oDocument)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Queues one document, creating the list first if the form raised OpenDocument without
    ''' StartOpeningDocuments.
    ''' </summary>
    Private Shared Sub m_fOpenCaseAtt_OpenDocument(oDocument As LorroRix.DocumentToOpen) Handles m_fOpenCaseAtt.OpenDocument
        If moDocumentsToOpen Is Nothing Then
            moDocumentsToOpen = New List(Of LorroRix.DocumentToOpen)
        End If
        moDocumentsToOpen.Add(oDocument)
    End Sub

    ''' <summary>
    ''' Returns a running instance registered in the running object table, else one from GetObject
    ''' with an empty path, else a new one from CreateObject. It returns Nothing if all three fail.
    ''' DebuggerHidden keeps the debugger from stepping into or breaking inside the expected
    ''' failures of the earlier attempts.
    ''' </summary>
    <DebuggerHidden()>
    Public Shared Function GetOrCreateCOMObject(sTypeName As String) As Object
        Dim oApp As Object = Nothing
        Try
            oApp = Marshal.GetActiveObject(sTypeName)
        Catch

        End Try
        If oApp IsNot Nothing Then
            Return oApp
        End If

        Try
            oApp = GetObject("", sTypeName)
        Catch

        End Try
        If oApp IsNot Nothing Then
            Return oApp
        End If

        Try
            oApp = CreateObject(sTypeName)
        Catch

        End Try

        Return oApp

    End Function

    ''' <summary>
    ''' On every change of the add form's filters, the full list is fetched from the database,
    ''' stored on the form, and the form is told to redraw.
    ''' </summary>
    Private Shared Sub m_fAddCaseAtt_CriteriaChanged() Handles m_fAddCaseAtt.CriteriaChanged
        m_fAddCaseAtt.colAttachments = GetCaseAttachments(m_fAddCaseAtt.CaseRef,
                                                       m_fAddCaseAtt.EmailExclusions,
                                                       m_fAddCaseAtt.Search,
                                                       m_fAddCaseAtt.colDocumentTypes,
                                                       m_fAddCaseAtt.colDocumentClasses,
                                                       m_fAddCaseAtt.Sorting,
                                                       m_fAddCaseAtt.msTempFolder, m_fAddCaseAtt.DocFolderID)
        m_fAddCaseAtt.UpdateContent()
    End Sub
    ''' <summary>
    ''' Same refresh as the add form, using the open form's own criteria and folder.
    ''' </summary>
    Private Shared Sub m_fOpenCaseAtt_CriteriaChanged() Handles m_fOpenCaseAtt.CriteriaChanged


        m_fOpenCaseAtt.colAttachments = GetCaseAttachments(m_fOpenCaseAtt.CaseRef,
                                                       m_fOpenCaseAtt.EmailExclusions,
                                                       m_fOpenCaseAtt.Search,
                                                       m_fOpenCaseAtt.colDocumentTypes,
                                                       m_fOpenCaseAtt.colDocumentClasses,
                                                       m_fOpenCaseAtt.Sorting,
                                                       m_fOpenCaseAtt.msTempFolder, m_fOpenCaseAtt.DocFolderID)

        m_fOpenCaseAtt.UpdateContent()
    End Sub

    ''' <summary>
    ''' Builds the attachment list for a case. The selected class codes and type descriptions become
    ''' quoted comma lists, so codes FIN and O'B give "'FIN', 'O''B'" and nothing selected gives "".
    ''' A nonzero nDocFolderID limits the result to documents in that folder. The list is empty when
    ''' no data object is available.
    ''' </summary>
    Private Shared Function GetCaseAttachments(CaseRef As String, strExcludeMails As String, strSearch As String, TypeList As List(Of LorroRix.CaseDocumentType), Classlist As List(Of LorroRix.DocumentClass), Sorting As Integer, sTempFolder As String, nDocFolderID As Integer) As List(Of LorroRix.CaseAttachment)
        Dim colAttachments As New List(Of LorroRix.CaseAttachment)
        'get all the attachments for the listed case
        Dim oCA As LorroRix.CaseAttachment
        Dim sSQL As String
        Dim sClasses As String = ""
        Dim oCClass As LorroRix.DocumentClass
        Dim oCType As LorroRix.CaseDocumentType
        For Each oCClass In Classlist
            If oCClass.Selected Then
                If sClasses <> "" Then
                    sClasses &= ", "
                End If
                sClasses &= "'" & oCClass.Code.Replace("'", "''") & "'"
            End If
        Next

        Dim sTypes As String = ""
        For Each oCType In TypeList
            If oCType.Selected Then
                If sTypes <> "" Then
                    sTypes &= ", "
                End If
                sTypes &= "'" & oCType.Description.Replace("'", "''") & "'"
            End If
        Next

        Dim oData As GalvoNix.KHData = DBManager.GetGalvoNixObject
        If oData IsNot Nothing Then
            Dim oFileSharingLinks As Dictionary(Of Integer, Boolean) = Nothing
            Dim bAzure As Boolean

            ' Maps TrackReference to IsShared for the folder's documents, with every value False
            ' when the IsShared column is missing. A duplicate TrackReference makes Add throw; the
            ' outer Try absorbs it, and only the rows before the duplicate are kept.
            If nDocFolderID <> 0 Then
                'get the file sharing links attached to this document
                oFileSharingLinks = New Dictionary(Of Integer, Boolean)

                sSQL = Globals.GetSQLStatement("GetDocFolderDocuments", CaseRef, nDocFolderID.ToString)
                Dim bHasIsShared As Boolean = False
                Try
                    Dim oDS As DataSet = Nothing
                    Try
                        oDS = oData.FillDataSetFromStatementWithoutTransaction(sSQL)
                    Catch

                    End Try
                    If oDS IsNot Nothing Then
                        If oDS.Tables(0).Columns.Contains("IsShared") Then
                            bHasIsShared = True
                        End If
                        Dim nCount As Integer
                        Dim oDataRow As DataRow
                        For nCount = 0 To oDS.Tables(0).Rows.Count - 1
                            oDataRow = oDS.Tables(0).Rows(nCount)
                            If Not bHasIsShared Then
                                oFileSharingLinks.Add(CInt(oDataRow("TrackReference")), False)
                            Else
                                oFileSharingLinks.Add(oDataRow("TrackReference"), oDataRow("IsShared"))
                            End If
                        Next
                        Try
                            oDS.Dispose()
                        Catch

                        End Try
                        oDS = Nothing
                    End If

                Catch

                End Try

            End If
            sSQL = Globals.GetSQLStatement("GetCaseDocumentList", ComponentLogon.LogonHandler.sHandler, CaseRef, strExcludeMails, strSearch, sTypes, sClasses, Sorting)

            ' On an Azure database the dates go through ToLocalTime, which treats Unspecified
            ' kinds as UTC. Both branches format the dates as "dd MMM yyyy HH:mm:ss".
            bAzure = NetworkSecurity.IsAzureDatabase
            Dim oDataRow2 As DataRow = Nothing

            Try
                Dim oDS As DataSet = Nothing
                Try
                    oDS = oData.FillDataSetFromStatementWithoutTransaction(sSQL)
                Catch

                End Try
                If oDS IsNot Nothing Then
                    Dim nCount As Integer
                    For nCount = 0 To oDS.Tables(0).Rows.Count - 1
                        oDataRow2 = oDS.Tables(0).Rows(nCount)
                        oCA = New LorroRix.CaseAttachment
                        oCA.ClassDescription = oDataRow2.Item("CLASSDESCRIPTION").ToString
                        If bAzure Then
                            oCA.DateEntered = Format(CDate(oDataRow2.Item("DATEENTERED")).ToLocalTime, "dd MMM yyyy HH:mm:ss")
                        Else
                            oCA.DateEntered = Format(oDataRow2.Item("DATEENTERED"), "dd MMM yyyy HH:mm:ss")
                        End If
                        oCA.DiaryID = oDataRow2.Item("ACTIONID")
                        oCA.DocClass = oDataRow2.Item("DOCCLASS").ToString
                        oCA.Document = oDataRow2.Item("DOCUMENT").ToString
                        If bAzure Then
                            oCA.DocumentDate = Format(CDate(oDataRow2.Item("DOCUMENTDATE")).ToLocalTime, "dd MMM yyyy HH:mm:ss")
                        Else
                            oCA.DocumentDate = Format(oDataRow2.Item("DOCUMENTDATE"), "dd MMM yyyy HH:mm:ss")
                        End If

                        oCA.EnteredBy = oDataRow2.Item("ENTEREDBY").ToString
                        oCA.Extension = oDataRow2.Item("Extension").ToString
                        oCA.FilePath = oDataRow2.Item("FILEPATH").ToString
                        oCA.UNCFilePath = oDataRow2.Item("UNCFILEPATH").ToString
                        Try
                            ' The temp path is the temp folder plus the file-name part of
                            ' FilePath, so "\\srv\docs\4512.docx" gives "<temp>\4512.docx".
                            oCA.TempFilePath = sTempFolder & "\" & oCA.FilePath.Substring(oCA.FilePath.LastIndexOf("\") + 1)
                        Catch ex As Exception

                        End Try
                        oCA.Name = oDataRow2.Item("NAME").ToString
                        oCA.TrackReference = oDataRow2.Item("TRACKREFERENCE")
                        oCA.TYPE = oDataRow2.Item("TYPE").ToString
                        oCA.VerboseType = oDataRow2.Item("VerboseType").ToString
                        ' With no folder filter every row is kept as not shared. With a filter,
                        ' only rows whose track reference appears in the folder map are kept,
                        ' carrying that map's shared value.
                        If oFileSharingLinks Is Nothing Then
                            oCA.IsShared = False
                            colAttachments.Add(oCA)
                        ElseIf oFileSharingLinks.ContainsKey(oCA.TrackReference) Then
                            oCA.IsShared = oFileSharingLinks.Item(oCA.TrackReference)
                            colAttachments.Add(oCA)
                        End If
                    Next
                    Try
                        oDS.Dispose()
                    Catch

                    End Try
                    oDS = Nothing

                    ' The data object is killed here on success and set to Nothing, so the Finally
                    ' below does not kill it a second time.
                    DBManager.KillKHDataObject(oData)
                    oData = Nothing

                End If
            Catch ex As Exception

                oDataRow2 = Nothing
                Debug.DebugMessage(2, "8. Error in GetCaseAttachments " & ex.Message)
                ' Any exception while reading rows returns an empty list rather than a partial
                ' one.
                Return New List(Of LorroRix.CaseAttachment)

            Finally
                If oData IsNot Nothing Then
                    DBManager.KillKHDataObject(oData)
                    oData = Nothing
                End If
            End Try

        End If
        Return colAttachments
    End Function

    ''' <summary>
    ''' Handles at most one received item per call: the first key in ReceivedItemsToProcess. In
    ''' Exchange online mode it is processed at once. Otherwise it waits until 3 seconds after
    ''' ReceivedOn: received at 10:00:00, it stays queued at 10:00:02 and is processed at 10:00:04.
    ''' </summary>
    Public Sub ProcessNextReceivedItem()
        If ItemToProcessObject.ReceivedItemsToProcess.Count = 0 Then
            Exit Sub
        End If

        PauseReprocessing = True

        Dim sKey As String = ItemToProcessObject.ReceivedItemsToProcess.Keys(0)
        Dim oItemToProcess As ItemToProcessObject = ItemToProcessObject.ReceivedItemsToProcess.Item(sKey)
        If OutlookCode.ConnectionMode = Outlook.OlExchangeConnectionMode.olOnline OrElse oItemToProcess.ReceivedOn.AddSeconds(3) < Date.Now Then
            ItemToProcessObject.ReceivedItemsToProcess.Remove(sKey)

            ProcessReceivedItem(sKey, False)

            PauseReprocessing = False
        End If

    End Sub

    ''' <summary>
    ''' Processes one inbox item by EntryID straight away. It cancels any pending delayed mark for
    ''' the same key, detaching the handler first so the timer cannot fire later. It removes the key
    ''' from the queue, fetches the item through MAPI, runs ProcessInboxItem and then
    ''' SetReceivedItemChecked. It returns the item's EntryID, or empty text if the item could not
    ''' be fetched.
    ''' </summary>
    Public Shared Function ProcessReceivedItem(sKey As String, bImmediately As Boolean) As String
        PauseReprocessing = True

        Dim sReturnValue As String = String.Empty

        Dim oNameSpace As Outlook.NameSpace = Nothing
        Dim oInboxItem As Object = Nothing
        Try
            If moDelayReceivedItemCheckedTimers.ContainsKey(sKey) Then
                Dim oTimer As Timer = moDelayReceivedItemCheckedTimers.Item(sKey)
                RemoveHandler oTimer.Tick, AddressOf DoDelayedReceivedItemChecked
                Try
                    oTimer.Stop()
                Catch

                End Try
                Try
                    oTimer.Dispose()
                Catch

                End Try
                oTimer = Nothing
                Try
                    moDelayReceivedItemCheckedTimers.Remove(sKey)
                Catch

                End Try
            End If
        Catch

        End Try
        Try
            If ItemToProcessObject.ReceivedItemsToProcess.ContainsKey(sKey) Then
                ItemToProcessObject.ReceivedItemsToProcess.Remove(sKey)
            End If
        Catch

        End Try

        Try
            oNameSpace = OutlookCode.objOutlookApp.GetNamespace("MAPI")
            oInboxItem = oNameSpace.GetItemFromID(sKey)
            If oInboxItem IsNot Nothing Then
                Try
                    ProcessInboxItem(oInboxItem)
                Catch

                End Try
                ' SetReceivedItemChecked saves the item, which also stores the user properties
                ' ProcessInboxItem set on the same object. It runs even when ProcessInboxItem
                ' threw.
                SetReceivedItemChecked(oInboxItem)
                Try
                    sReturnValue = oInboxItem.EntryID
                Catch

                End Try
            End If
        Catch

        Finally
            ' Both COM references are released in Finally, so they are freed however the lookup
            ' ended.
            If oInboxItem IsNot Nothing Then
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oInboxItem)
                Catch

                End Try
                oInboxItem = Nothing
            End If
            If oNameSpace IsNot Nothing Then
                Try
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oNameSpace)
                Catch

                End Try
                oNameSpace = Nothing
            End If
        End Try
        PauseReprocessing = False

        If String.IsNullOrEmpty(sReturnValue) Then
            Return String.Empty
        End If

        Return sReturnValue
    End Function

    ''' <summary>
    ''' Reconciles an incoming mail's case stamps. It drops case references that do not belong to
    ''' this site or sender domain, drops all stamps when no confirmed case assignment exists, and
    ''' otherwise writes the CaseReference, ClientName and Case user properties. Nothing here calls
    ''' Save; ProcessReceivedItem's call to SetReceivedItemChecked does.
    ''' </summary>
    Private Shared Sub ProcessInboxItem(ByRef oInboxItem As Object)

        Debug.DebugMessage(1, "Entering ProcessInboxItem")
        Dim oProcessItem As Outlook.MailItem = Nothing
        Try
            oProcessItem = TryCast(oInboxItem, Outlook.MailItem)
        Catch
            Try
                'Note - we probably don't want to deal with anything other than MailItems at this time, so you can ignore non-mailitems and report these as errors.
                Debug.DebugMessage(1, "Item being processed is not a Mail Item. It's a: " + TypeName(oInboxItem))
            Catch

            End Try
        End Try
        If oProcessItem IsNot Nothing Then

            Dim oPAccess As Outlook.PropertyAccessor = Nothing
            Dim oUserProps As Outlook.UserProperties = Nothing


            Try
                oPAccess = oProcessItem.PropertyAccessor
            Catch

            End Try
            If oPAccess IsNot Nothing Then
                Try
                    Dim sSiteGUId As String = String.Empty
                    Try
                        sSiteGUId = OutlookCode.SiteGuid
                    Catch

                    End Try

                    Dim sStampSiteGUID As String = String.Empty
                    Try
                        ' Every stamp here is read from the X-prefixed named property first,
                        ' falling back to the unprefixed name.
                        sStampSiteGUID = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSiteGuid}")
                        If String.IsNullOrEmpty(sStampSiteGUID) Then
                            sStampSiteGUID = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSiteGuid}")
                        End If
                    Catch

                    End Try

                    If oProcessItem Is Nothing Then
                        Debug.DebugMessage(1, "ProcessInboxItem - Not an Outlook.Mailitem")
                        If oUserProps IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                            Catch

                            End Try
                            oUserProps = Nothing
                        End If
                        If oPAccess IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oPAccess)
                            Catch

                            End Try
                            oPAccess = Nothing
                        End If

                        Exit Sub

                    End If

                    Try
                        ' SentOn is read only as a check; if it cannot be read, the item is left
                        ' untouched.
                        Dim dtItemCompleted As Date = oProcessItem.SentOn

                    Catch ex As Exception

                        If oUserProps IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                            Catch

                            End Try
                            oUserProps = Nothing
                        End If
                        If oPAccess IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oPAccess)
                            Catch

                            End Try
                            oPAccess = Nothing
                        End If

                        Debug.DebugMessage(1, "ProcessInboxItem - Unable to get SentOn: " + ex.Message)
                        Exit Sub
                    End Try


                    Dim sFromAddressDomain As String = String.Empty
                    Dim sOwnEmailAddress As String = String.Empty
                    Try
                        sOwnEmailAddress = OutlookCode.MyOwnEmailAddress
                    Catch

                    End Try

                    If sOwnEmailAddress.IndexOf("@") < 0 Then
                        sOwnEmailAddress = String.Empty
                    Else
                        sOwnEmailAddress = sOwnEmailAddress.Substring(sOwnEmailAddress.LastIndexOf("@") + 1).ToLower
                    End If

                    Dim sFromAddress As String = String.Empty
                    Dim sAddressTo As String = String.Empty
                    Dim sCCTo As String = String.Empty
                    Dim sBCCTo As String = String.Empty
                    Dim objMessageHeader As Object = Nothing
                    OutlookCode.GetEmailInfo(oProcessItem, objMessageHeader, sFromAddress, sAddressTo, sCCTo, sBCCTo)
                    Debug.DebugMessage(1, "ProcessInboxItem - Got Email Info: " + vbCrLf +
                                       "    From Address - " + sFromAddress)

                    ' Decision on the case reference. Local site GUID unknown with own domain
                    ' known: kept only when the sender's domain matches. Both unknown: dropped. No
                    ' stamp GUID with own domain known: kept only for same-domain senders. No
                    ' stamp GUID otherwise: dropped. Differing GUIDs: dropped. Matching GUIDs:
                    ' kept. Only the two case-reference properties are removed at this stage.
                    If Not String.IsNullOrEmpty(sOwnEmailAddress) And String.IsNullOrEmpty(sSiteGUId) Then
                        sFromAddressDomain = sFromAddress
                        If sFromAddressDomain.IndexOf("@") > -1 Then
                            Try
                                sFromAddressDomain = sFromAddressDomain.Substring(sFromAddressDomain.LastIndexOf("@") + 1).ToLower
                            Catch
                                sFromAddressDomain = String.Empty
                            End Try
                            Try
                                If sFromAddressDomain.Substring(sFromAddressDomain.Length - 1, 1) = ">" Then
                                    sFromAddressDomain = sFromAddressDomain.Substring(0, sFromAddressDomain.Length - 1)
                                End If
                            Catch

                            End Try
                        Else
                            sFromAddressDomain = String.Empty
                        End If
                        If sFromAddressDomain <> sOwnEmailAddress Then
                            OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                            OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                        End If
                    ElseIf String.IsNullOrEmpty(sSiteGUId) Then
                        'if we do not have a case reference for this and we cannot drop the caseref
                        Try
                            OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                            OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                        Catch

                        End Try
                    ElseIf String.IsNullOrEmpty(sStampSiteGUID) And Not String.IsNullOrEmpty(sOwnEmailAddress) Then
                        sFromAddressDomain = sFromAddress
                        If sFromAddressDomain.IndexOf("@") > -1 Then
                            Try
                                sFromAddressDomain = sFromAddressDomain.Substring(sFromAddressDomain.LastIndexOf("@") + 1).ToLower
                            Catch
                                sFromAddressDomain = String.Empty
                            End Try
                            Try
                                If sFromAddressDomain.Substring(sFromAddressDomain.Length - 1, 1) = ">" Then
                                    sFromAddressDomain = sFromAddressDomain.Substring(0, sFromAddressDomain.Length - 1)
                                End If
                            Catch

                            End Try
                        Else
                            sFromAddressDomain = String.Empty
                        End If
                        If sFromAddressDomain <> sOwnEmailAddress Then
                            OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                            OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                        End If
                    ElseIf String.IsNullOrEmpty(sStampSiteGUID) Then
                        'since we cannot drop the CaseRef blanking out stamps since they are not useful without the CaseRef
                        Try
                            OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                            OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                        Catch

                        End Try
                    ElseIf sSiteGUId <> sStampSiteGUID Then
                        'drop the case reference because an association cannot be found
                        Try
                            OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                            OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                        Catch

                        End Try
                    End If

                    Dim sIMAPCase As String = String.Empty
                    Try
                        ' Read again after the decision above, so a dropped reference now comes
                        ' back empty.
                        sIMAPCase = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")

                        If String.IsNullOrEmpty(sIMAPCase) Then
                            sIMAPCase = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                        End If
                        Debug.DebugMessage(1, "ProcessInboxItem - Got Email Info: " + vbCrLf +
                                           "    IMAP Case Reference - " + sIMAPCase)
                    Catch ex As Exception
                        Debug.DebugMessage(1, "ProcessInboxItem - Got Email Info: " + vbCrLf +
                                           "    Error getting IMAP Case Reference - " + ex.Message)

                    End Try
                    ' With no case reference left, the sent stamp, message hash and track
                    ' reference are logged, then all eight stamp properties, prefixed and
                    ' unprefixed, are removed before returning.
                    If String.IsNullOrEmpty(sIMAPCase) Then
                        Debug.DebugMessage(1, "ProcessInboxItem - No Case Ref. Blanking out values")
                        Dim sStamp As String = String.Empty
                        sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                        If String.IsNullOrEmpty(sStamp) Then
                            sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                        End If
                        If String.IsNullOrEmpty(sStamp) Then
                            Debug.DebugMessage(1, "       (No Sent Stamp)")
                        Else
                            Debug.DebugMessage(1, "       Sent Stamp: " + sStamp)
                        End If
                        sStamp = String.Empty
                        sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                        If String.IsNullOrEmpty(sStamp) Then
                            sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                        End If
                        If String.IsNullOrEmpty(sStamp) Then
                            Debug.DebugMessage(1, "       (No Message Hash)")
                        Else
                            Debug.DebugMessage(1, "       Message Hash: " + sStamp)
                        End If
                        sStamp = String.Empty
                        sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}")
                        If String.IsNullOrEmpty(sStamp) Then
                            sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}")
                        End If
                        If String.IsNullOrEmpty(sStamp) Then
                            Debug.DebugMessage(1, "       (No Track Reference)")
                        Else
                            Debug.DebugMessage(1, "       Track Reference: " + sStamp)
                        End If
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}")
                        If oUserProps IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                            Catch

                            End Try
                            oUserProps = Nothing
                        End If
                        If oPAccess IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oPAccess)
                            Catch

                            End Try
                            oPAccess = Nothing
                        End If

                        Exit Sub
                    End If

                    Dim colAssignedMatters As List(Of LorroRix.AssignedMatter) = Nothing
                    Dim strSenderAddress As String = String.Empty
                    Dim dtReceivedDateTime As Date = Date.MinValue
                    Try
                        Dim bCheckUserProfile As Boolean = False
                        ' Asks which matters this mail is already assigned to. A Nothing result
                        ' ends processing with the same logging and full stamp removal as above.
                        colAssignedMatters = OutlookCode.ListExistingCasesForMailItem(oProcessItem, bCheckUserProfile, strSenderAddress, Globals.GetUTCTime(dtReceivedDateTime), "0")
                    Catch

                    End Try
                    If colAssignedMatters Is Nothing Then 'This can be generated by empty or invalid email addresses and domains excluded by the Duplicate Validation System
                        Debug.DebugMessage(1, "ProcessInboxItem - Assigned Already returned Nothing")
                        Dim sStamp As String = String.Empty
                        sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                        If String.IsNullOrEmpty(sStamp) Then
                            sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                        End If
                        If String.IsNullOrEmpty(sStamp) Then
                            Debug.DebugMessage(1, "       (No Sent Stamp)")
                        Else
                            Debug.DebugMessage(1, "       Sent Stamp: " + sStamp)
                        End If
                        sStamp = String.Empty
                        sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                        If String.IsNullOrEmpty(sStamp) Then
                            sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                        End If
                        If String.IsNullOrEmpty(sStamp) Then
                            Debug.DebugMessage(1, "       (No Message Hash)")
                        Else
                            Debug.DebugMessage(1, "       Message Hash: " + sStamp)
                        End If
                        sStamp = String.Empty
                        sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}")
                        If String.IsNullOrEmpty(sStamp) Then
                            sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}")
                        End If
                        If String.IsNullOrEmpty(sStamp) Then
                            Debug.DebugMessage(1, "       (No Track Reference)")
                        Else
                            Debug.DebugMessage(1, "       Track Reference: " + sStamp)
                        End If
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}")

                        If oUserProps IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                            Catch

                            End Try
                            oUserProps = Nothing
                        End If
                        If oPAccess IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oPAccess)
                            Catch

                            End Try
                            oPAccess = Nothing
                        End If

                        Exit Sub

                    End If

                    Dim bAssignedAlready As Boolean = False
                    ' Only an exact match between a listed MatterCode and the case reference
                    ' counts. Without one, the stamps are logged and removed just as when there is
                    ' no case reference.
                    For Each oAssignedMatter In colAssignedMatters
                        If String.IsNullOrEmpty(sIMAPCase) Then
                            sIMAPCase = oAssignedMatter.MatterCode
                        End If

                        If oAssignedMatter.MatterCode = sIMAPCase Then
                            bAssignedAlready = True
                            Exit For
                        End If
                    Next
                    If Not bAssignedAlready Then
                        Debug.DebugMessage(1, "ProcessInboxItem - Assigned Already Not Found")
                        Dim sStamp As String = String.Empty
                        sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                        If String.IsNullOrEmpty(sStamp) Then
                            sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                        End If
                        If String.IsNullOrEmpty(sStamp) Then
                            Debug.DebugMessage(1, "       (No Sent Stamp)")
                        Else
                            Debug.DebugMessage(1, "       Sent Stamp: " + sStamp)
                        End If
                        sStamp = String.Empty
                        Dim dtReceivedDate As Date

                        Try
                            dtReceivedDate = oProcessItem.SentOn
                            ' SentOn is logged as "yyyyMMdd HH:mm:ss".
                            sStamp = dtReceivedDate.ToString("yyyyMMdd HH:mm:ss")
                        Catch

                        End Try
                        If String.IsNullOrEmpty(sStamp) Then
                            Debug.DebugMessage(1, "       (No SentOn Date/time)")
                        Else
                            Debug.DebugMessage(1, "       SentOn Date/time: " + sStamp)
                        End If
                        sStamp = String.Empty
                        Try
                            sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                            If String.IsNullOrEmpty(sStamp) Then
                                sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                            End If
                        Catch

                        End Try
                        If String.IsNullOrEmpty(sStamp) Then
                            Debug.DebugMessage(1, "       (No Message Hash)")
                        Else
                            Debug.DebugMessage(1, "       Message Hash: " + sStamp)
                        End If
                        sStamp = String.Empty
                        Try
                            sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}")
                            If String.IsNullOrEmpty(sStamp) Then
                                sStamp = OutlookCode.GetStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}")
                            End If
                        Catch

                        End Try
                        If String.IsNullOrEmpty(sStamp) Then
                            Debug.DebugMessage(1, "       (No Track Reference)")
                        Else
                            Debug.DebugMessage(1, "       Track Reference: " + sStamp)
                        End If
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-CaseReference}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHSentStamp}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-KHMessageHash}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TrackReference}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/CaseReference}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHSentStamp}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/KHMessageHash}")
                        OutlookCode.DropStringProperty(oPAccess, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/TrackReference}")
                        If oUserProps IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                            Catch

                            End Try
                            oUserProps = Nothing
                        End If
                        If oPAccess IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oPAccess)
                            Catch

                            End Try
                            oPAccess = Nothing
                        End If

                        Exit Sub
                    End If

                    Dim sSQL As String

                    Dim oKHData As GalvoNix.KHData = Nothing
                    Dim oDSCaseInfo As DataSet = Nothing

                    Dim sClientRef As String = String.Empty
                    Dim sNewItem As String = String.Empty
                    Dim sClientCaseName As String = String.Empty
                    Try
                        ' Looks up the client name and case description for the confirmed case,
                        ' keeping the first row's trimmed CLNAME and Description.
                        sSQL = Globals.GetSQLStatement("ClientNameAndDescription", sIMAPCase)

                        oKHData = DBManager.GetGalvoNixObject
                        If oKHData IsNot Nothing Then
                            Try
                                oDSCaseInfo = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                            Catch

                            End Try
                            If oDSCaseInfo IsNot Nothing AndAlso oDSCaseInfo IsNot Nothing AndAlso oDSCaseInfo.Tables IsNot Nothing AndAlso oDSCaseInfo.Tables.Count > 0 AndAlso oDSCaseInfo.Tables(0).Rows IsNot Nothing AndAlso oDSCaseInfo.Tables(0).Rows.Count > 0 Then
                                With oDSCaseInfo.Tables(0).Rows(0)
                                    sClientRef = .Item("CLNAME").ToString.Trim
                                    sClientCaseName = .Item("Description").ToString.Trim
                                    sNewItem = String.Concat(sClientRef, " / ", sClientCaseName)
                                End With
                            End If
                        End If
                    Catch ex As Exception
                        Debug.DebugMessage(2, "2a. Error in ProcessInboxItem " & ex.Message)
                    Finally
                        If oDSCaseInfo IsNot Nothing Then
                            Try
                                oDSCaseInfo.Dispose()
                            Catch

                            End Try
                            oDSCaseInfo = Nothing
                        End If
                        DBManager.KillKHDataObject(oKHData)
                        oKHData = Nothing
                    End Try

                    Try
                        oUserProps = oProcessItem.UserProperties
                    Catch

                    End Try

                    Dim USRPROP As Outlook.UserProperty = Nothing

                    ' User properties are written only when a client name was found; a failed
                    ' lookup leaves the stamps in place but adds no properties.
                    If Not String.IsNullOrEmpty(sClientRef) Then
                        'set up the client ref field ie "CaseReference" - i.e. Clarity Case Reference

                        Try
                            ' Find before Add, so reprocessing overwrites instead of duplicating.
                            ' CaseReference receives the case code, not the client name.
                            USRPROP = oUserProps.Find("CaseReference")
                            If USRPROP Is Nothing Then
                                USRPROP = oUserProps.Add("CaseReference", Outlook.OlUserPropertyType.olText)
                            End If
                        Catch

                        End Try
                        If USRPROP IsNot Nothing Then
                            Try
                                USRPROP.Value = sIMAPCase
                            Catch

                            End Try
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(USRPROP)
                            Catch ex As Exception

                            End Try
                            USRPROP = Nothing
                        End If

                        ' ClientName and Case are written only when their DAV values are exactly
                        ' "True".
                        If DavSettings.GetDavValue("SAVECLIENTNAME") = "True" Then
                            If Not String.IsNullOrEmpty(sIMAPCase) Then
                                'set up the client name
                                Try
                                    USRPROP = oUserProps.Find("ClientName")
                                    If USRPROP Is Nothing Then
                                        USRPROP = oUserProps.Add("ClientName", Outlook.OlUserPropertyType.olText)
                                    End If
                                Catch

                                End Try
                                If USRPROP IsNot Nothing Then
                                    Try
                                        USRPROP.Value = sClientRef
                                    Catch

                                    End Try
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(USRPROP)
                                    Catch

                                    End Try
                                    USRPROP = Nothing
                                End If
                            End If
                        End If

                        If DavSettings.GetDavValue("SAVECASEDESCRIPTION") = "True" Then
                            If Not String.IsNullOrEmpty(sIMAPCase) Then

                                'set up the case description
                                Try
                                    USRPROP = oUserProps.Find("Case")
                                    If USRPROP Is Nothing Then
                                        USRPROP = oUserProps.Add("Case", Outlook.OlUserPropertyType.olText)
                                    End If
                                Catch

                                End Try
                                If USRPROP IsNot Nothing Then
                                    Try
                                        USRPROP.Value = sClientCaseName
                                    Catch

                                    End Try
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(USRPROP)
                                    Catch ex As Exception

                                    End Try
                                    USRPROP = Nothing
                                End If
                            End If

                        End If

                        ' Further optional properties for the same case are added by
                        ' OutlookCode.AddOptionalUserProps.
                        OutlookCode.AddOptionalUserProps(oUserProps, sIMAPCase)

                    End If


                Catch

                Finally
                    ' Releases the accessor and user properties on every path. The empty Catch
                    ' above swallows any failure, so the caller still marks the item afterwards.
                    If oPAccess IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oPAccess)
                        Catch

                        End Try
                    End If
                    oPAccess = Nothing
                    If oUserProps IsNot Nothing Then
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProps)
                        Catch

                        End Try
                    End If
                    oUserProps = Nothing
                End Try


            End If


        End If

    End Sub

    ''' <summary>
    ''' Processing tick, one item per 100 ms. CheckInboxItemTimer runs first, so the timer disposes
    ''' itself as soon as the queue is empty. If the timer survives and processing is neither paused
    ''' nor interrupted by composing, exactly one item is handled with the pause flag raised.
    ''' </summary>
    Private Sub dtProcessInboxItem_Tick(sender As Object, e As EventArgs) Handles dtProcessInboxItem.Tick
        'Prevent reprocessing until processing for current item is completed
        CheckInboxItemTimer()

        If dtProcessInboxItem IsNot Nothing Then
            If Not PauseReprocessing Then
                If Not OutlookCode.IsComposing Then
                    PauseReprocessing = True
                    ProcessNextReceivedItem()
                    ' Lowered even when ProcessNextReceivedItem kept a too-recent item queued, the
                    ' one path where that method leaves the flag raised.
                    PauseReprocessing = False
                End If
            End If
        End If

    End Sub

End Class
