' Tracks Outlook appointments that have raised reminders, reconciles them with the database when
' reminders are dismissed, and runs a deferred attachment-assignment step. The Reminder event
' shows a reminder window for each appointment, records it in oReminderAppointments keyed by
' OutlookCode.GetAppointmentKHEntryID, and restarts the two-second oProcReminders timer.
' DoProcReminders reads the visible reminder window back into that same dictionary through oDH's
' dispatcher. When Outlook removes a reminder, ReminderRemove finds saved appointments organized
' by the current user whose reminder is now off, dismisses their action and delegations in the
' database, and drops them from the dictionary. The oInspectorAssignAtt tick runs once, rebuilding
' logon state if a reset is pending, and then assigns attachments.
Imports System
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports DalvaNia.BL
Imports ComponentLogon

Partial Public Class AddinModule

   Inherits AddinExpress.MSO.ADXAddinModule

   ''' <summary>
   ''' Does its dictionary and window work through oDH's dispatcher. When oDH is Nothing the count
   ''' stays 0 and the loop body never runs. Any exception while creating the dictionary or adding
   ''' an appointment ends the whole pass.
   ''' </summary>
   Private Sub DoProcReminders()
      Dim i As Integer

      Try
         If oDH IsNot Nothing Then
            oDH.Dispatcher.Invoke(Sub()
                                     ' Creates the dictionary lazily, as the Reminder handler also
                                     ' does, so the Count and ContainsKey calls below need no null
                                     ' check.
                                     If oReminderAppointments Is Nothing Then
                                        oReminderAppointments = New Dictionary(Of String, Outlook.AppointmentItem)
                                     End If
                                  End Sub)
         End If
      Catch ex As Exception
         Exit Sub
      End Try

      Try
         i = 0

         If oDH IsNot Nothing Then
            oDH.Dispatcher.Invoke(Sub()
                                     ' The loop runs once per entry counted here. Entries added
                                     ' during the loop do not extend it.
                                     i = oReminderAppointments.Count
                                  End Sub)
         End If

         While i > 0
            Dim oWindow As LorroRix.frmReminder = Nothing
            If oDH IsNot Nothing Then
               oDH.Dispatcher.Invoke(Sub()
                                        ' Takes the first open frmReminder among the WPF
                                        ' application's windows. With none open, oWindow stays
                                        ' Nothing and the pass only decrements the counter.
                                        oWindow = (From w In System.Windows.Application.Current.Windows.OfType(Of LorroRix.frmReminder)()).FirstOrDefault
                                     End Sub)
            End If
            If oWindow IsNot Nothing Then
               If oWindow.IsVisible Then
                  Dim oAppointment As Outlook.AppointmentItem = Nothing
                  Try
                     If oDH IsNot Nothing Then
                        oDH.Dispatcher.Invoke(Sub()
                                                 ' oAppointment goes in as Nothing. The block below
                                                 ' runs only if it is set after this call.
                                                 oWindow.ValidateAppointment(oAppointment)
                                              End Sub)
                     End If
                  Catch ex As Exception
                     Exit Sub
                  End Try

                  Try
                     If oAppointment IsNot Nothing Then
                        Try
                           If oAppointment.ReminderSet Then
                              Try
                                 ' Adds only appointments whose reminder is still set and whose
                                 ' key is new, so a key already tracked keeps the item it was
                                 ' first stored with.
                                 If Not oReminderAppointments.ContainsKey(OutlookCode.GetAppointmentKHEntryID(oAppointment)) Then
                                    Try
                                       oReminderAppointments.Add(OutlookCode.GetAppointmentKHEntryID(oAppointment), oAppointment)
                                    Catch ex As Exception
                                       Exit Sub
                                    End Try
                                 End If
                              Catch ex As Exception
                                 Exit Sub
                              End Try
                           End If
                        Catch ex As Exception
                           Exit Sub
                        End Try
                     End If
                  Catch ex As Exception
                     Exit Sub
                  End Try
               End If
            End If

            i = i - 1
         End While
      Catch ex As Exception

      End Try


   End Sub

   Private Sub adxOutlookEvents_Reminder(ByVal sender As Object, ByVal item As Object)
      ' A reminded appointment gets its reminder window and is tracked, so DoProcReminders and
      ' ReminderRemove find it.
      Dim oAppointment As Outlook.AppointmentItem = TryCast(item, Outlook.AppointmentItem)
      If oAppointment IsNot Nothing Then
         Try
            If oReminderAppointments Is Nothing Then
               oReminderAppointments = New Dictionary(Of String, Outlook.AppointmentItem)
            End If
            Dim sKey As String = OutlookCode.GetAppointmentKHEntryID(oAppointment)
            ' The ContainsKey guard keeps a repeated reminder for the same appointment from
            ' throwing on Add, but a new window is still shown every time.
            If Not oReminderAppointments.ContainsKey(sKey) Then oReminderAppointments.Add(sKey, oAppointment)
            Dim oWindow As New LorroRix.frmReminder With {.Appointment = oAppointment}
            oWindow.Show()
         Catch ex As Exception

         End Try
      End If

      ' Any existing timer is stopped and released before a new one is made. A burst of reminders
      ' therefore leaves a single timer, counting from the latest reminder.
      If oProcReminders IsNot Nothing Then

         Try
            oProcReminders.Interval = 1000000
         Catch ex As Exception

         End Try

         Try
            oProcReminders.Stop()
         Catch ex As Exception

         End Try

         Try
            oProcReminders.Enabled = False
         Catch ex As Exception

         End Try

         Try
            oProcReminders = Nothing
         Catch ex As Exception

         End Try

      End If

      Try
         ' This is a Windows Forms timer, so Interval is in milliseconds and 2000 means the tick
         ' comes about two seconds after the last reminder.
         oProcReminders = New Timer
         oProcReminders.Interval = 2000
         oProcReminders.Start()
      Catch ex As Exception

         ' If setup fails part way, the partly built timer is torn down the same way so that no
         ' stray timer keeps running.
         If oProcReminders IsNot Nothing Then

            Try
               oProcReminders.Interval = 1000000
            Catch ex1 As Exception

            End Try

            Try
               oProcReminders.Stop()
            Catch ex1 As Exception

            End Try

            Try
               oProcReminders.Enabled = False
            Catch ex1 As Exception

            End Try

            Try
               oProcReminders = Nothing
            Catch ex1 As Exception

            End Try

         End If

      End Try

   End Sub

   Private Sub adxOutlookEvents_ReminderRemove(ByVal sender As Object, ByVal e As EventArgs)

      Dim lKeys As List(Of String)

      Try
         If oReminderAppointments Is Nothing Then Exit Sub
      Catch ex As Exception
         Exit Sub
      End Try

      Try
         ' Keys are gathered here and removed in a second loop, because removing from a Dictionary
         ' while enumerating it throws.
         lKeys = New List(Of String)()
      Catch ex As Exception
         Exit Sub
      End Try

      Try
         For Each oReminderItem In oReminderAppointments
            Dim oAppointment As Outlook.AppointmentItem = Nothing
            Try
               oAppointment = oReminderItem.Value
            Catch ex As Exception

            End Try
            If oAppointment IsNot Nothing Then
               Dim bSaved As Boolean = False
               Try
                  ' If reading Saved fails, bSaved stays False and the item is skipped. Unsaved or
                  ' unreadable items therefore stay tracked.
                  bSaved = oAppointment.Saved
               Catch ex As Exception

               End Try
               If bSaved Then
                  Try
                     If Not oAppointment.ReminderSet Then
                        Try
                           ' Only appointments whose organizer matches OutlookCode.olUsername are
                           ' untracked and dismissed in the database. Others with the reminder off
                           ' remain in the dictionary.
                           If oAppointment.Organizer = OutlookCode.olUsername Then
                              Try
                                 lKeys.Add(oReminderItem.Key)
                              Catch ex As Exception

                              End Try
                              Dim oKHDA As GalvoNix.KHData = Nothing
                              Dim oDS As DataSet = Nothing
                              Try
                                 'Outlook appointments are only reminded to the owner
                                 'This must be owner of Appointment/reminder
                                 'Delete from DB as well if user of this current user
                                 oKHDA = DBManager.GetGalvoNixObject
                                 Dim prma1 As OleDb.OleDbParameter = New OleDb.OleDbParameter("@pConvIndex", OleDb.OleDbType.VarChar, 500)
                                 prma1.Value = OutlookCode.GetAppointmentKHEntryID(oAppointment)
                                 Dim iActionID As Integer = 0
                                 Try
                                    ' Looks up the action row for the appointment's entry ID. If
                                    ' the call fails or returns no dataset or rows, iActionID
                                    ' stays 0 and no dismissal runs. For example, ACTIONID 57 in
                                    ' the first row sends 57 as @pActionID to both dismiss
                                    ' procedures.
                                    oDS = oKHDA.FillDataSetWithoutTransaction("[dbo].[ky_NETAppointmentAction]", New OleDb.OleDbParameter() {prma1})
                                    If oDS IsNot Nothing Then
                                       iActionID = oDS.Tables(0).Rows(0)("ACTIONID")
                                    End If
                                 Catch ex As Exception

                                 End Try
                                 If iActionID > 0 Then
                                    Dim prma2 As OleDb.OleDbParameter = New OleDb.OleDbParameter("@pActionID", OleDb.OleDbType.Integer)
                                    prma2.Value = iActionID
                                    Try
                                       ' Dismisses the action first, then its delegations. If the
                                       ' first call throws, the second is skipped.
                                       oKHDA.ExecuteNonQuery("[dbo].[ky_NETDismissAppointment]", New OleDb.OleDbParameter() {prma2}, True)
                                       oKHDA.ExecuteNonQuery("[dbo].[ky_NETDismissAppointmentDelegations]", New OleDb.OleDbParameter() {prma2}, True)
                                    Catch ex As Exception

                                    End Try
                                 End If
                              Catch ex As Exception

                              Finally
                                 ' This cleanup runs once per matching appointment, so each one
                                 ' opens and releases its own data object.
                                 If oDS IsNot Nothing Then
                                    Try
                                       oDS.Dispose()
                                    Catch ex As Exception

                                    End Try
                                    oDS = Nothing
                                 End If
                                 If oKHDA IsNot Nothing Then
                                    Try
                                       oKHDA.CloseConnection()
                                    Catch ex As Exception

                                    End Try
                                    Try
                                       oKHDA.Dispose()
                                    Catch ex As Exception

                                    End Try
                                    oKHDA = Nothing
                                 End If
                              End Try
                           End If
                        Catch ex As Exception
                           ' An exception here ends the handler before the removal loop, so keys
                           ' already collected stay in the dictionary.
                           Exit Sub
                        End Try
                     End If
                  Catch ex As Exception
                     Exit Sub
                  End Try
               End If
            End If
         Next
      Catch ex As Exception
         Exit Sub
      End Try

      Try
         For Each sKey In lKeys
            Try
               oReminderAppointments.Remove(sKey)
            Catch e1 As Exception
               Exit Sub
            End Try
         Next
      Catch ex As Exception

      End Try

   End Sub

   Private Sub btnTest_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles btnTest.OnClick

   End Sub

   ''' <summary>
   ''' Acts as a one-shot: the timer is stopped and released before the work starts, so each timer
   ''' assigned to oInspectorAssignAtt leads to one run.
   ''' </summary>
   Private Sub oInspectorAssignAtt_Tick(sender As Object, e As EventArgs) Handles oInspectorAssignAtt.Tick

      Dim iAssignMode As Integer

      If oInspectorAssignAtt IsNot Nothing Then
         ' Tag 4 selects assign mode 2, and any other Tag value selects mode 1. The mode is read
         ' before the timer is released.
         If oInspectorAssignAtt.Tag = 4 Then
            iAssignMode = 2
         Else
            iAssignMode = 1
         End If

         If oInspectorAssignAtt IsNot Nothing Then

            Try
               oInspectorAssignAtt.Interval = 1000000
            Catch ex As Exception

            End Try

            Try
               oInspectorAssignAtt.Stop()
            Catch ex As Exception

            End Try

            Try
               oInspectorAssignAtt.Enabled = False
            Catch ex As Exception

            End Try

            Try
               ' Setting this WithEvents field to Nothing also unhooks the Handles clause from the
               ' old timer.
               oInspectorAssignAtt = Nothing
            Catch ex As Exception

            End Try

         End If

         ' When a reset is pending, cached logon and settings state is cleared and rebuilt before
         ' assigning. A failed settings, database-compatibility or blob-storage check ends the
         ' tick without assigning.
         If DBManager.MustReset Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            Try
               LogonHandler.LogonToEvlavel("KHFramework")
            Catch ex As Exception

            End Try
            If Not GetGlobalOutlookSettings() Then
               Exit Sub
            End If
            If Not DBManager.IsDBCompatible Then
               Exit Sub
            End If
            If Not CheckAzureBlobStorage() Then
               Exit Sub
            End If
            ' When logon left no handler, the data object's current handler code is used first. An
            ' explicit logon with AzureEmailAddress is tried only if that code is empty.
            If String.IsNullOrEmpty(LogonHandler.sHandler) Then
               Dim oKHDA As GalvoNix.KHData = Nothing
               Dim bLoggedON As Boolean = False
               Try
                  oKHDA = DBManager.GetGalvoNixObject
                  If Not String.IsNullOrEmpty(oKHDA.CurrentHandlerCode) Then
                     LogonHandler.sHandler = oKHDA.CurrentHandlerCode
                     bLoggedON = True
                  Else
                     Try
                        LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                        If Not String.IsNullOrEmpty(LogonHandler.sHandler) Then
                           bLoggedON = True
                        End If
                     Catch ex As Exception
                     End Try
                  End If
               Catch ex As Exception

               Finally
                  If oKHDA IsNot Nothing Then
                     Try
                        oKHDA.Dispose()
                     Catch ex As Exception

                     End Try
                     oKHDA = Nothing
                  End If
               End Try

               ' Without a handler the user is told, and the assignment is skipped.
               If Not bLoggedON Then
                  MsgBox("You need to be logged in to Evlavel to use this functionality", vbInformation + vbOKOnly, "Cannot Proceed")
                  Exit Sub
               End If
            End If
            Try
               SetAddinLocation()
            Catch ex As Exception

            End Try

         End If

         Try
            ' Runs whether or not a reset happened, unless one of the checks above has already
            ' exited.
            InspectorAssignAttachments(iAssignMode)
         Catch ex As Exception

         End Try
      End If

   End Sub

End Class
