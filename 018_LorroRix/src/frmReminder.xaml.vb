Imports System.Windows
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Shows the reminder of one appointment. While it is open, the add-in asks it through
''' ValidateAppointment which appointment is being reminded, so that dismissing the reminder in
''' Outlook can be passed on to the case diary.
''' </summary>
Public Class frmReminder

  ''' <summary>The appointment being reminded.</summary>
  Public Property Appointment As Outlook.AppointmentItem

  ''' <summary>
  ''' Hands back the appointment of this reminder while it still exists in Outlook; Nothing when
  ''' there is none or it can no longer be read (e.g. it was deleted).
  ''' </summary>
  Public Sub ValidateAppointment(ByRef oAppointment As Outlook.AppointmentItem)
    oAppointment = Nothing
    If Appointment Is Nothing Then Exit Sub
    Try
      If Not String.IsNullOrEmpty(Appointment.EntryID) Then
        oAppointment = Appointment
      End If
    Catch
    End Try
  End Sub

  Private Sub frmReminder_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    If Appointment Is Nothing Then Exit Sub
    Try
      tbSubject.Text = Appointment.Subject
      tbStart.Text = Appointment.Start.ToString("ddd dd MMM yyyy HH:mm")
    Catch
    End Try
  End Sub

  Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
    Close()
  End Sub
End Class
