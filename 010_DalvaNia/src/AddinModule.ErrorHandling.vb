' Handles Outlook add-in events: a ribbon command for deleting an appointment, global error
' reporting, a timer that retries failed attachment uploads, and diagnostic logging for the forms
' manager. The delete command reads the appointment in the active inspector and gets its diary
' action ID through Globals. It then either rewrites the diary row from the appointment's current
' values or deletes the action. The AppDomain and Add-in Express error handlers each build a text
' report, copy it to the clipboard and show a message box. The timer tick starts an STA thread
' that logs on if ComponentLogon.LogonHandler.sHandler is empty and then calls the reuploader with
' that handler.
Option Explicit On
Imports Microsoft.Office.Interop
Imports DalvaNia.BL.DBManager
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Threading
Imports AddinExpress.OL
Imports System.ComponentModel
Imports DalvaNia.BL

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Works only on the item open in Outlook's active inspector, and quietly does nothing in
    ''' several cases: no Outlook application, no appointment, unsaved changes, a different
    ''' organizer, or an action ID of 0.
    ''' </summary>
    Private Sub AdxRibbonCommandDeleteAppt_OnAction(sender As Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean, e As AddinExpress.MSO.ADXCancelEventArgs) Handles AdxRibbonCommandDeleteAppt.OnAction

        Dim olAppt As Outlook.AppointmentItem = Nothing

        If OutlookCode.objOutlookApp Is Nothing Then
            Exit Sub
        End If

        Dim olInspector As Outlook.Inspector = Nothing

        Try

            ' If no inspector is open, ActiveInspector returns Nothing and the next line throws.
            ' The outer empty Catch absorbs that, and Finally still runs.
            olInspector = OutlookCode.objOutlookApp.ActiveInspector()
            olAppt = TryCast(olInspector.CurrentItem, Outlook.AppointmentItem)

            If olAppt Is Nothing Then Exit Sub
            ' An appointment with pending unsaved changes is skipped, so the values sent to the
            ' diary below come only from a saved item.
            If olAppt.Saved = False Then Exit Sub

            Dim actionUserID As Integer
            'Only continue if this is an appointment that was created by me!
            If olAppt.Organizer = OutlookCode.olUsername Then
                ' The only value actionUserID can take before it reaches the SQL is 1, because the
                ' Else branch leaves the method.
                actionUserID = 1
            Else
                Exit Sub
            End If

            Dim oldActionID As Integer = 0
            Dim sql As String
            Dim ActionID As Integer

            ' oldActionID starts at 0 and is read again after this call to decide whether to
            ' prompt. A returned ActionID of 0 ends the command with no change.
            ActionID = Globals.GetAppointmentActionID(olAppt, oldActionID)

            If ActionID = 0 Then
                Exit Sub
            End If

            Dim aptKHEntryID As String = String.Empty
            Try
                ' If the lookup throws, aptKHEntryID stays empty and is still passed into the
                ' UpdateAppointment statement.
                aptKHEntryID = OutlookCode.GetAppointmentKHEntryID(olAppt)
            Catch
                'We don't really care!!
            End Try

            ' Is this action already linked to a NAL?
            Dim response As MsgBoxResult = MsgBoxResult.No
            ' The prompt appears only when oldActionID is still 0. For any other value, such as 5,
            ' response stays No and the update path below is taken without asking.
            If oldActionID = 0 Then
                response = MsgBox("Do you want to remove the action from the Evlavel Diary?", vbYesNo, "Deleting appointment")
            End If


            ' The start time, converted by GetUTCTime, is formatted twice with the same pattern
            ' for the first two date parameters. The last-but-one value is the length in whole
            ' minutes, so a 10:00 to 11:30 appointment gives 90.
            If response = MsgBoxResult.No Then
                'Already linked with NAL (or the action is kept) so update the Diary
                sql = Globals.GetSQLStatement("UpdateAppointment",
                           aptKHEntryID, _
                           Format(Globals.GetUTCTime(olAppt.Start), "yyyyMMdd HH:mm:ss"), _
                           Format(Globals.GetUTCTime(olAppt.Start), "yyyyMMdd HH:mm:ss"), _
                           RedemptionCode.CheckString(olAppt.Body), _
                           RedemptionCode.CheckString(olAppt.Organizer), _
                           RedemptionCode.CheckString(olAppt.RequiredAttendees), _
                           RedemptionCode.CheckString(olAppt.OptionalAttendees), RedemptionCode.CheckString(olAppt.Subject), RedemptionCode.CheckString(olAppt.Location), DateDiff(DateInterval.Minute, olAppt.Start, olAppt.End).ToString, actionUserID.ToString())

                Try
                    ' Any exception from ExecuteQuery is discarded, and the command ends at the
                    ' next line either way.
                    ExecuteQuery(sql)
                Catch ex As Exception

                End Try

                ' Leaving here means DeleteAction below runs only when the user answered Yes to
                ' the prompt.
                Exit Sub
            End If

            'Removing action from Diary
            Try
                ' A failure is logged at level 2 and also reported to the user, unlike the update
                ' path above.
                EventHandler.DeleteAction(ActionID)
            Catch ex As Exception
                Debug.DebugMessage(2, "AdxRibbonCommandDeleteAppt_OnAction - DeleteAction", ex)
                MsgBox("An error occurred while removing the action from the Evlavel Diary.", vbExclamation, "Deleting appointment")
            End Try

        Catch
        Finally
            'Always release COM
            If olAppt IsNot Nothing Then
                ' Finally runs on every exit above, including each Exit Sub. The appointment is
                ' released before its inspector, and each release is guarded separately so one
                ' failure cannot stop the other.
                Try
                    Marshal.ReleaseComObject(olAppt)
                Catch
                    'Don't care!!
                End Try
                olAppt = Nothing

            End If

            If olInspector IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(olInspector)
                Catch
                    'Don't care!!
                End Try
                olInspector = Nothing

            End If

        End Try

    End Sub
    ''' <summary>
    ''' Everything is wrapped in Try because this handler runs when nothing else has caught the
    ''' exception, and a throw from here would have no handler.
    ''' </summary>
    Private Sub moAppDomain_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs) Handles moAppDomain.UnhandledException
        Try

            ' gather the current exception details from the AppDomain, and store into a string

            Dim sSenderType As String = String.Empty
            Dim sSender As String = String.Empty
            Dim sError As String
            Dim sErrorCode = String.Empty
            Dim sErrorDesc = String.Empty
            Dim sStack = String.Empty
            Dim sInnerEx = String.Empty
            Dim sException = String.Empty

            If sender IsNot Nothing Then
                ' TypeName gives the runtime type of the sender, and ToString gives whatever that
                ' type chooses to print. Both stay empty when sender is Nothing.
                sSenderType = TypeName(sender)
                Try
                    sSender = sender.ToString
                Catch
                    'shouldn't ever happen
                End Try
            End If

            If e IsNot Nothing Then

                Dim ex As Exception = Nothing
                Try
                    ' ExceptionObject is typed as Object and need not derive from Exception. In
                    ' that case TryCast yields Nothing and the Else branch below is used.
                    ex = TryCast(e.ExceptionObject, Exception)
                Catch
                    'shouldn't ever happen!!
                End Try

                If ex IsNot Nothing Then

                    If Not String.IsNullOrEmpty(ex.Message) Then
                        Try
                            sErrorDesc = ex.Message
                        Catch
                            'Really shouldn't ever happen
                        End Try
                    End If

                    Try
                        ' ConvertHResultToHexString turns the numeric HResult into the code shown
                        ' on the Error Code line.
                        sErrorCode = Globals.ConvertHResultToHexString(ex.HResult)
                    Catch
                        'shouldn't ever happen!!
                    End Try

                    If ex.InnerException IsNot Nothing Then
                        Try
                            sInnerEx = ex.InnerException.Message
                        Catch
                            'Really shouldn't ever happen
                        End Try
                    End If

                    Try
                        sStack = ex.StackTrace
                        GoTo common
                    Catch exError As Exception
                    End Try

                    'Note - all this is just in case we can't get the KE specific exception sStack!!!
                Else 'Non KE exception

                    ' These calls are late-bound on an Object whose members are unknown. Each sits
                    ' in its own Try, so a missing member only loses that one field while the
                    ' others are still collected.
                    Try
                        sErrorCode = Globals.ConvertHResultToHexString(CInt(e.ExceptionObject.HResult))
                    Catch
                        'shouldn't ever happen!!
                    End Try

                    Try
                        sErrorDesc = CStr(e.ExceptionObject.Message)
                    Catch
                        'shouldn't ever happen!!
                    End Try

                    Try
                        sStack = e.ExceptionObject.StackTrace
                    Catch
                        'shouldn't ever happen!!
                    End Try

                    ' ToString is the fallback used only when code, message and stack all came
                    ' back empty.
                    If (String.IsNullOrEmpty(sErrorCode) And String.IsNullOrEmpty(sErrorDesc) And String.IsNullOrEmpty(sStack)) Then
                        'OK - trawl hard for the exception details
                        Try
                            sException = e.ExceptionObject.ToString
                        Catch
                            'shouldn't ever happen!!
                        End Try
                    End If

                End If
            End If

common:

            sError = "An unhandled exception occurred in your system's AppDomain"
            sError &= vbCrLf & vbCrLf & "The following information was collected"

            sError &= vbCrLf & "Sender Type: " & sSenderType
            sError &= vbCrLf & "Sender Info: " & sSender

            ' This repeats the test used at the fallback. The three detailed lines are written
            ' when any one of them has text; otherwise only the ToString text is written, and only
            ' if it is non-empty. The inner exception line is always added, even when empty.
            If (String.IsNullOrEmpty(sErrorCode) And String.IsNullOrEmpty(sErrorDesc) And String.IsNullOrEmpty(sStack)) Then
                If Not String.IsNullOrEmpty(sException) Then
                    sError &= vbCrLf & "Full details: " & sException
                End If
            Else
                sError &= vbCrLf & "Error Code: " & sErrorCode
                sError &= vbCrLf & "Error Message: " & sErrorDesc
                sError &= vbCrLf & "Stack Trace: " & sStack
            End If

            sError &= vbCrLf & "Inner Exception: " & sInnerEx

            ' Clipboard.SetText needs an STA thread. If it throws here, the outer Catch also skips
            ' the message box, so the user sees nothing.
            Clipboard.SetText(sError)

            MsgBox("An unhandled exception occurred. The error information was copied to your Clipboard. Please paste this into an Email or a Document BEFORE you continue or click ok.", vbCritical, "Unhandled Exception")

        Catch
            'shouldn't ever happen, if it does we're screwed! hence everything is in try/catch
        End Try

    End Sub
    ''' <summary>
    ''' Builds a report of HResult in hex, message, any inner exception and the stack. It copies the
    ''' report to the clipboard and marks the error handled before telling the user.
    ''' </summary>
    Private Sub AddinModule_OnError(e As AddinExpress.MSO.ADXErrorEventArgs) Handles Me.OnError

        Try
            'Note - this error actually happens coming OUT of the addin, so these aren't necessarily important for debugging
            'Recommend NOT logging this error - just copying the error text to the clipboard so we can just ask users to paste
            'this into the email so it can be corrected

            'Also note: this really is our last chance to prevent and error here. One WILL be raised when this exits
            'unless we set e.handled = true

            If e IsNot Nothing AndAlso e.ADXError IsNot Nothing Then
                Dim msg As String
                msg = Globals.ConvertHResultToHexString(e.ADXError.HResult) & ": " & e.ADXError.Message

                ' The inner exception text is appended inside its own Try, so a failure reading it
                ' still leaves the main message and stack in the report.
                If e.ADXError.InnerException IsNot Nothing Then
                    Try
                        msg &= vbCrLf & "  Inner Exception" & Globals.ConvertHResultToHexString(e.ADXError.InnerException.HResult) & " - " & e.ADXError.InnerException.Message
                    Catch
                        'Do nothing
                    End Try
                End If

                If Not String.IsNullOrEmpty(e.ADXError.StackTrace) Then
                    msg &= vbCrLf & "Stack Trace:" & vbCrLf & e.ADXError.StackTrace
                End If

                ' The clipboard copy comes before Handled is set. If SetText throws, Handled stays
                ' False and the outer Catch absorbs the failure.
                Clipboard.SetText(msg)

                e.Handled = True

                MsgBox("Add-in Express encountered an error while loading the Evlavel add-in" & vbCrLf & vbCrLf & "This may be a non-fatal error and you may be able to continue working" & vbCrLf & vbCrLf & "The text of the error has been copied to your clipboard" & vbCrLf & "PLEASE NOTE: DO NOT take a SCREEN SHOT of this message. The information we need has already been copied, and all you need to do is paste it into an Email, a Word document or another text editor." & vbCrLf & vbCrLf & "Once you have pasted the information, click OK to try to continue", MsgBoxStyle.Information, "An error occurred")
            End If
        Catch
            'Do nothing!!!
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the background STA thread started by the timer tick. It logs on with "KHFramework"
    ''' only when no handler string is set yet, and gives up if logon fails; otherwise it reuploads
    ''' failed files using the shared handler.
    ''' </summary>
    Private Shared Sub CorrectMissingAttachments()
        Dim khData As GalvoNix.KHData = Nothing
        Try
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                ' The GalvoNix data object is created before the logon call and disposed straight
                ' after a successful one. If logon fails, the Finally block disposes it instead.
                khData = GetGalvoNixObject()
                If Not ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework") Then
                    Exit Sub
                End If
                Try
                    khData.Dispose()
                Catch
                    'Don't care!!
                End Try
                ' Clearing the reference here stops the Finally block from disposing the same
                ' object a second time.
                khData = Nothing
            End If
            KHReuploader.Reuploader.ReuploadFailedFiles(ComponentLogon.LogonHandler.sHandler)
        Catch
        Finally
            If khData IsNot Nothing Then
                Try
                    khData.Dispose()
                Catch
                    'Don't care!!
                End Try
            End If
            khData = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Nothing happens until HasDATSuccessTable is true. From then on the interval becomes 60 * 60
    ''' * 1000 = 3,600,000 ms, so later ticks come an hour apart, and each qualifying tick starts
    ''' its own new thread.
    ''' </summary>
    Private Shared Sub mdtCheckMissingDiaryAttachments_Tick(sender As Object, e As EventArgs) Handles mdtCheckMissingDiaryAttachments.Tick
        If OutlookCode.HasDATSuccessTable Then
            If mdtCheckMissingDiaryAttachments IsNot Nothing Then
                mdtCheckMissingDiaryAttachments.Interval = 60 * 60 * 1000 'run this an hour after
            End If

            Dim oThread As New Thread(AddressOf CorrectMissingAttachments)
            ' The apartment state has to be set before Start, because it cannot be changed once
            ' the thread is running.
            oThread.SetApartmentState(ApartmentState.STA)
            oThread.Start()

        End If
    End Sub

    ''' <summary>
    ''' Only writes level 2 debug messages and never changes the inspector. The inner Try gives a
    ''' failure while reading CurrentItem its own message, separate from the outer catch.
    ''' </summary>
    Private Sub AdxOlFormsManagerKH_ADXNewInspector(inspectorObj As Object) Handles AdxOlFormsManagerKH.ADXNewInspector
        'Attempt to work out why the addin gets slowed right down - maybe an exception in WebView (or elsewhere) that causes the CPU to spin
        Try
            Debug.DebugMessage(2, "Entering AdxOlFormsManagerKH_ADXNewInspector")
            If inspectorObj Is Nothing Then
                Debug.DebugMessage(2, "AdxOlFormsManagerKH_ADXNewInspector - inspectorObj is nothing")
            Else
                Try
                    If TypeOf inspectorObj Is Outlook.Inspector Then
                        If TryCast(inspectorObj, Outlook.Inspector).CurrentItem Is Nothing Then
                            Debug.DebugMessage(2, "AdxOlFormsManagerKH_ADXNewInspector - inspectorObj.CurrentItem is nothing")
                        End If
                    End If
                Catch ex As Exception
                    Debug.DebugMessage(2, "AdxOlFormsManagerKH_ADXNewInspector - checking Inspector Object", ex)
                End Try
            End If
        Catch ex As Exception
            Debug.DebugMessage(2, "AdxOlFormsManagerKH_ADXNewInspector - checking Inspector Object (2)", ex)
        End Try

    End Sub
    ''' <summary>
    ''' sProc is updated before each stage, so an exception is logged with the name of the last
    ''' stage reached. Neither args nor Cancel is modified.
    ''' </summary>
    Private Sub AdxOlFormsManagerKH_ADXBeforeFormInstanceCreate(sender As Object, args As AddinExpress.OL.BeforeFormInstanceCreateEventArgs) Handles AdxOlFormsManagerKH.ADXBeforeFormInstanceCreate
        'Attempt to work out why the addin gets slowed right down - maybe an exception in WebView (or elsewhere) that causes the CPU to spin
        Dim sProc As String = "AdxOlFormsManagerKH_ADXBeforeFormInstanceCreate"
        Try

            sProc = "AdxOlFormsManagerKH_ADXBeforeFormInstanceCreate - check sender"

            Debug.DebugMessage(2, "Entering AdxOlFormsManagerKH_ADXBeforeFormInstanceCreate")

            If sender Is Nothing Then
                Debug.DebugMessage(2, "AdxOlFormsManagerKH_ADXBeforeFormInstanceCreate - sender is nothing")
            End If

            sProc = "AdxOlFormsManagerKH_ADXBeforeFormInstanceCreate - check args"

            If args Is Nothing Then
                Debug.DebugMessage(2, "AdxOlFormsManagerKH_ADXBeforeFormInstanceCreate - args is nothing")
            Else
                If args.Cancel Then
                    Debug.DebugMessage(2, "AdxOlFormsManagerKH_ADXBeforeFormInstanceCreate - args.cancel is True")
                End If

                If args.InspectorObj Is Nothing Then
                    Debug.DebugMessage(2, "AdxOlFormsManagerKH_ADXBeforeFormInstanceCreate - args.inspectorObj is nothing")
                End If
            End If


        Catch ex As Exception
            Debug.DebugMessage(2, sProc, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Logs the Handled flag and the exception, but leaves args.Handled as it was, so the forms
    ''' manager's own handling of the error is unchanged.
    ''' </summary>
    Private Sub AdxOlFormsManagerKH_OnError(sender As Object, args As AddinExpress.OL.ErrorEventArgs) Handles AdxOlFormsManagerKH.OnError
        'Attempt to work out why the addin gets slowed right down - maybe an exception in WebView (or elsewhere) that causes the CPU to spin
        Dim sProc As String = "AdxOlFormsManagerKH_OnError"
        Try

            sProc = "AdxOlFormsManagerKH_OnError - check sender"

            If sender Is Nothing Then
                Debug.DebugMessage(2, "AdxOlFormsManagerKH_OnError - sender is nothing")
            End If

            sProc = "AdxOlFormsManagerKH_OnError - check args"

            If args Is Nothing Then
                Debug.DebugMessage(2, "AdxOlFormsManagerKH_OnError - args is nothing")
            Else

                Debug.DebugMessage(2, "AdxOlFormsManagerKH_OnError - args.Handled = " & args.Handled.ToString)

                Debug.DebugMessage(2, sProc, args.Exception)

            End If

        Catch ex As Exception
            Debug.DebugMessage(2, sProc, ex)
        End Try

    End Sub

End Class
