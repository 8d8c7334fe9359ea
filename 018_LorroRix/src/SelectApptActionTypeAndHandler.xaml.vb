' A WPF dialog where the user picks an appointment action type with radio buttons and a handler
' from a filterable list. The caller reads the result through SelectedActionType, SelectedHandler
' and Cancelled. The constructor fills the handler list, keeps the full list for filtering, and
' restores the last saved type from the registry. Typing in the search box narrows the list by
' description. Picking a handler or clicking OK clears Cancelled and closes the window, and OK can
' also save the type back to the registry.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Collections.Generic
Imports KHWPFMatSearch

''' <summary>
''' Interaction logic for SelectApptActionTypeAndHandler.xaml
''' </summary>
Partial Public Class SelectApptActionTypeAndHandler
    Inherits System.Windows.Window

    Private msCurrentHandler As String
    ''' <summary>
    ''' Defaults to "P" when no other type is checked; the other codes are Reminder "R", CourtDate
    ''' "O" and Critical "C".
    ''' </summary>
    Private msActionType As String = "P"
    ''' <summary>
    ''' Full, unfiltered handler list captured once in the constructor; every search filters from
    ''' this list, so clearing the search can restore all items.
    ''' </summary>
    Private moHandlerList As List(Of HandlerListItem)
    ''' <summary>
    ''' Starts True, so closing by any route other than OK or picking a handler reports a
    ''' cancellation.
    ''' </summary>
    Public Property Cancelled() As Boolean = True
    Public ReadOnly Property SelectedActionType() As String
        Get
            Return msActionType
        End Get
    End Property

    ''' <summary>
    ''' Falls back in order from the selected item's trimmed Code, to the handler passed to the
    ''' constructor, to "ADM". For example, with no selection and an empty constructor argument the
    ''' result is "ADM", while a selected item with Code " JS " gives "JS".
    ''' </summary>
    Public ReadOnly Property SelectedHandler() As String
        Get
            Dim sHandler As String = String.Empty
            If String.IsNullOrEmpty(msCurrentHandler) Then
                sHandler = "ADM"
            Else
                sHandler = msCurrentHandler
            End If
            If hlHandlerSelector Is Nothing Then
                Return sHandler
            End If
            If hlHandlerSelector.MyListView Is Nothing Then
                Return sHandler
            End If
            If hlHandlerSelector.MyListView.SelectedItem Is Nothing Then
                Return sHandler
            End If
            If Not TypeOf (hlHandlerSelector.MyListView.SelectedItem) Is HandlerListItem Then
                Return sHandler
            End If
            Try
                sHandler = CType(hlHandlerSelector.MyListView.SelectedItem, HandlerListItem).Code.Trim
            Catch
            End Try
            ' A code that is blank after trimming would otherwise be returned as empty, so the
            ' same fallback is applied again.
            If String.IsNullOrEmpty(sHandler) Then
                If String.IsNullOrEmpty(msCurrentHandler) Then
                    sHandler = "ADM"
                Else
                    sHandler = msCurrentHandler
                End If
            End If
            Return sHandler
        End Get
    End Property
    Public Sub New(sCurrentHandler As String)

        ' This call is required by the designer.
        InitializeComponent()
        msCurrentHandler = sCurrentHandler
        hlHandlerSelector.FillHandlerlist(sCurrentHandler)
        moHandlerList = TryCast(hlHandlerSelector.MyListView.ItemsSource, List(Of HandlerListItem))

        ' Add any initialization after the InitializeComponent() call.
        Try
            AddHandler tbSearch.TextChanged, AddressOf tbSearch_TextChanged
        Catch
        End Try
        ' Reads the stored type, or "Appointment" if none is stored. Any unrecognised string
        ' reaches Case Else and yields "P" without checking a radio button, which leaves the XAML
        ' default in place.
        Dim sRadType As String = CType(Globals.GetKHOUTLRegistryKey().GetValue("DefaultAppointmentActionType", "Appointment"), String)
        Select Case sRadType
            Case "Reminder"
                radTypeReminder.IsChecked = True
                msActionType = "R"
            Case "CourtDate"
                radTypeCourtDate.IsChecked = True
                msActionType = "O"
            Case "Critical"
                radTypeCritical.IsChecked = True
                msActionType = "C"
            Case Else
                msActionType = "P"
        End Select
    End Sub

    Private Sub hlHandlerSelector_HandlerSelected(oItem As HandlerListItem) Handles hlHandlerSelector.HandlerSelected
        Try
            RemoveHandler tbSearch.TextChanged, AddressOf tbSearch_TextChanged
        Catch
        End Try
        ' Picking a handler closes the dialog as an acceptance but, unlike OK, never saves the
        ' type preference.
        Me.Cancelled = False
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Try
            RemoveHandler tbSearch.TextChanged, AddressOf tbSearch_TextChanged
        Catch
        End Try
        ' The type is written only when the retain box is checked. It uses the same strings the
        ' constructor reads, so the next dialog opens with this type.
        If cbRetainSelection.IsChecked Then
            Dim oRegKey As Microsoft.Win32.RegistryKey = Globals.GetKHOUTLRegistryKey()
            Dim sRadType As String = "Appointment"
            ' Select Case True takes the first checked radio button in this order; Appointment, or
            ' no checked button, writes "Appointment".
            Select Case True
                Case radTypeCourtDate.IsChecked
                    sRadType = "CourtDate"
                Case radTypeCritical.IsChecked
                    sRadType = "Critical"
                Case radTypeReminder.IsChecked
                    sRadType = "Reminder"
            End Select
            oRegKey.SetValue("DefaultAppointmentActionType", sRadType)
        End If
        Me.Cancelled = False
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Try
            RemoveHandler tbSearch.TextChanged, AddressOf tbSearch_TextChanged
        Catch
        End Try
        ' Cancelled is left True.
        Me.Close()
    End Sub

    Private Sub tbSearch_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs)
        ' These resets restore the full list, but execution continues into the loop. With empty or
        ' blank text, IndexOf("") returns 0, so every item matches and the list is replaced by a
        ' copy of all items.
        If String.IsNullOrEmpty(tbSearch.Text) Then
            Try
                hlHandlerSelector.MyListView.ItemsSource = Nothing
                hlHandlerSelector.MyListView.ItemsSource = moHandlerList
            Catch
            End Try
        End If
        If String.IsNullOrEmpty(tbSearch.Text.Trim) Then
            Try
                hlHandlerSelector.MyListView.ItemsSource = Nothing
                hlHandlerSelector.MyListView.ItemsSource = moHandlerList
            Catch
            End Try
        End If
        Dim oList As New List(Of KHWPFMatSearch.HandlerListItem)
        For Each oItem As KHWPFMatSearch.HandlerListItem In moHandlerList
            ' if we find a description that contains the string, add it to the list
            If oItem.Description.ToLower.IndexOf(tbSearch.Text.Trim.ToLower) > -1 Then
                oList.Add(oItem)
            End If
        Next
        hlHandlerSelector.MyListView.ItemsSource = Nothing
        hlHandlerSelector.MyListView.ItemsSource = oList
    End Sub
    ''' <summary>
    ''' Closing through the window frame also detaches the search handler, covering exits that skip
    ''' the buttons.
    ''' </summary>
    Private Sub SelectApptActionTypeAndHandler_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            RemoveHandler tbSearch.TextChanged, AddressOf tbSearch_TextChanged
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Runs on both Checked and Unchecked for all four buttons and recomputes the code from
    ''' scratch. The Nothing check covers events raised while the radio button fields are not all
    ''' assigned yet.
    ''' </summary>
    Private Sub radType_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles radTypeAppointment.Checked, radTypeReminder.Checked, radTypeCourtDate.Checked, radTypeCritical.Checked, radTypeAppointment.Unchecked, radTypeCourtDate.Unchecked, radTypeCritical.Unchecked, radTypeReminder.Unchecked
        Select Case True
            Case radTypeCourtDate Is Nothing OrElse radTypeCritical Is Nothing OrElse radTypeReminder Is Nothing OrElse radTypeAppointment Is Nothing
                msActionType = "P"
            Case radTypeCourtDate.IsChecked
                msActionType = "O"
            Case radTypeCritical.IsChecked
                msActionType = "C"
            Case radTypeReminder.IsChecked
                msActionType = "R"
            Case Else
                msActionType = "P"
        End Select
    End Sub


End Class
