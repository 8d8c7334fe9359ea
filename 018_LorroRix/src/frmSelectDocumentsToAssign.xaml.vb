Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports KHDocumentClassControls

''' <summary>
''' "Save with options": lists the mail and its attachments before they are saved to a case. Per
''' entry the user picks whether to save it, its name, document class, work type, action and date;
''' below come the options for the whole save. The caller sets the properties before ShowDialog and
''' reads them back afterwards. Save leaves Cancelled False and colAttachments holding only the
''' entries still ticked; any other close leaves Cancelled True.
''' </summary>
Public Class frmSelectDocumentsToAssign

  Private ReadOnly mbForSend As Boolean
  Private moDocFolders As DataSet = Nothing
  Private ReadOnly moWorkTypeChanges As New List(Of AttachmentEntry)
  Private WithEvents tmrWorkTypeChanged As DispatcherTimer

  ''' <summary>Raised when the doc folder tree of the case is wanted; the handler fills oDS.</summary>
  Public Event GetDocFolderTree(sMatter As String, ByRef oDS As DataSet)
  ''' <summary>Raised after the work type of an entry changed; the handler refills its colTemplateActions.</summary>
  Public Event WorkTypeChanged(o As AttachmentEntry)

  Public Property Cancelled As Boolean = True
  Public Property UseDocFolders As Boolean
  Public Property CaseCode As String = String.Empty
  Public Property CaseDesc As String = String.Empty
  Public Property colAttachments As List(Of AttachmentEntry)
  Public Property UseFileDate As Boolean
  Public Property SelectedDate As Date = Date.Now
  Public Property SingleAction As Boolean
  Public Property SetComplete As Boolean
  Public Property SetGenerated As Boolean
  Public Property StripEmailChain As Boolean
  Public Property ApplyEmailDateToAllAttachments As Boolean
  Public Property DeleteSentMailAfterSaving As Boolean
  Public Property DeleteReceivedMailAfterSaving As Boolean
  Public Property DiaryDescription As String = String.Empty
  Public Property PostTime As Boolean
  ''' <summary>Minutes of time to post with the action.</summary>
  Public Property TimeToPost As Integer
  Public Property RetainSelection As Boolean

  ''' <param name="bForSend">True for a mail being sent, False for one received: decides which delete option the box stands for.</param>
  Public Sub New(bForSend As Boolean)
    InitializeComponent()
    mbForSend = bForSend
    cbDeleteMail.Content = If(bForSend, "Delete the sent email after saving", "Delete the received email after saving")
  End Sub

  Private Sub frmSelectDocumentsToAssign_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    tbCaseCode.Text = CaseCode
    tbCaseDesc.Text = CaseDesc
    lvAttachments.ItemsSource = colAttachments

    cbUseFileDate.IsChecked = UseFileDate
    dpSelectedDate.SelectedDate = SelectedDate
    dpSelectedDate.IsEnabled = Not UseFileDate
    cbApplyEmailDate.IsChecked = ApplyEmailDateToAllAttachments
    cbSingleAction.IsChecked = SingleAction
    cbSetComplete.IsChecked = SetComplete
    cbSetGenerated.IsChecked = SetGenerated
    cbStripEmailChain.IsChecked = StripEmailChain
    cbDeleteMail.IsChecked = If(mbForSend, DeleteSentMailAfterSaving, DeleteReceivedMailAfterSaving)
    txtDiaryDescription.Text = DiaryDescription
    cbPostTime.IsChecked = PostTime
    teTimeToPost.ValueInMinutes = TimeToPost
    cbRetainSelection.IsChecked = RetainSelection

    If UseDocFolders Then
      dfControl.Visibility = Visibility.Visible
      dfControl.FolderID = 0
      dfControl.KeyValue = CaseCode
      RaiseEvent GetDocFolderTree(CaseCode, moDocFolders)
      ' The tree is loaded once the now visible control has been laid out.
      Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(Sub() dfControl.ReloadTreeview()))
    End If
  End Sub

  Private Sub dfControl_GetTreeView(MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet) Handles dfControl.GetTreeView
    oDS = moDocFolders
  End Sub

  Private Sub cbUseFileDate_Click(sender As Object, e As RoutedEventArgs) Handles cbUseFileDate.Click
    dpSelectedDate.IsEnabled = Not cbUseFileDate.IsChecked.GetValueOrDefault()
  End Sub

  Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
    KillMyTimers()
    UseFileDate = cbUseFileDate.IsChecked.GetValueOrDefault()
    If dpSelectedDate.SelectedDate.HasValue Then SelectedDate = dpSelectedDate.SelectedDate.Value
    ApplyEmailDateToAllAttachments = cbApplyEmailDate.IsChecked.GetValueOrDefault()
    SingleAction = cbSingleAction.IsChecked.GetValueOrDefault()
    SetComplete = cbSetComplete.IsChecked.GetValueOrDefault()
    SetGenerated = cbSetGenerated.IsChecked.GetValueOrDefault()
    StripEmailChain = cbStripEmailChain.IsChecked.GetValueOrDefault()
    If mbForSend Then
      DeleteSentMailAfterSaving = cbDeleteMail.IsChecked.GetValueOrDefault()
    Else
      DeleteReceivedMailAfterSaving = cbDeleteMail.IsChecked.GetValueOrDefault()
    End If
    DiaryDescription = txtDiaryDescription.Text
    PostTime = cbPostTime.IsChecked.GetValueOrDefault()
    TimeToPost = teTimeToPost.ValueInMinutes
    RetainSelection = cbRetainSelection.IsChecked.GetValueOrDefault()

    If colAttachments IsNot Nothing Then
      colAttachments = colAttachments.Where(Function(o) o.Selected).ToList()
    End If
    Cancelled = False
    Close()
  End Sub

  Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
    Cancelled = True
    Close()
  End Sub

  Private Sub frmSelectDocumentsToAssign_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    KillMyTimers()
  End Sub

  ''' <summary>Stops the pending work type refresh; the caller calls it when done with the window.</summary>
  Public Sub KillMyTimers()
    If tmrWorkTypeChanged IsNot Nothing Then
      tmrWorkTypeChanged.Stop()
      tmrWorkTypeChanged = Nothing
    End If
    moWorkTypeChanges.Clear()
  End Sub

#Region "Rows"
  Private Shared Function RowEntry(oElement As Object) As AttachmentEntry
    Return TryCast(TryCast(oElement, FrameworkElement)?.DataContext, AttachmentEntry)
  End Function

  ''' <summary>Shows the entry's class in its row and keeps the entry in step with the user's choice.</summary>
  Private Sub ClassLookup_Loaded(sender As Object, e As RoutedEventArgs)
    Dim oLookup As DocumentClassLookupControl = CType(sender, DocumentClassLookupControl)
    Dim oEntry As AttachmentEntry = RowEntry(sender)
    If oEntry Is Nothing Then Exit Sub
    RemoveHandler oLookup.EditValueChanged, AddressOf ClassLookup_EditValueChanged
    If Not String.IsNullOrEmpty(oEntry.ClassCode) Then oLookup.EditValue = oEntry.ClassCode
    If String.IsNullOrEmpty(oLookup.DisplayValue) Then oLookup.DisplayValue = oEntry.ClassDescription
    AddHandler oLookup.EditValueChanged, AddressOf ClassLookup_EditValueChanged
  End Sub

  Private Sub ClassLookup_EditValueChanged(sender As DocumentClassLookupControl)
    Dim oEntry As AttachmentEntry = RowEntry(sender)
    If oEntry Is Nothing OrElse String.IsNullOrEmpty(sender.EditValue) Then Exit Sub
    oEntry.ClassCode = sender.EditValue
    oEntry.ClassDescription = sender.DisplayValue
  End Sub

  ''' <summary>
  ''' A work type the user picked is noted and handled a moment later, once the combo box has
  ''' finished its selection: the row's actions are then refilled. The first selection, made when
  ''' the row is bound, removes nothing and is not a change.
  ''' </summary>
  Private Sub cboWorkType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
    If e.RemovedItems.Count = 0 Then Exit Sub
    Dim oEntry As AttachmentEntry = RowEntry(sender)
    Dim oWorkType As WorkType = TryCast(CType(sender, ComboBox).SelectedItem, WorkType)
    If oEntry Is Nothing OrElse oWorkType Is Nothing Then Exit Sub
    oEntry.ActionWorkType = oWorkType.WKCODE
    If Not moWorkTypeChanges.Contains(oEntry) Then moWorkTypeChanges.Add(oEntry)
    If tmrWorkTypeChanged Is Nothing Then
      tmrWorkTypeChanged = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(100)}
    End If
    tmrWorkTypeChanged.Stop()
    tmrWorkTypeChanged.Start()
  End Sub

  ''' <summary>
  ''' Asks for the actions of each changed entry's work type; an action that is not among them is
  ''' replaced by the first one. The rows are then redrawn to show the new lists.
  ''' </summary>
  Private Sub tmrWorkTypeChanged_Tick(sender As Object, e As EventArgs) Handles tmrWorkTypeChanged.Tick
    tmrWorkTypeChanged.Stop()
    Dim colChanged As New List(Of AttachmentEntry)(moWorkTypeChanges)
    moWorkTypeChanges.Clear()
    For Each oEntry As AttachmentEntry In colChanged
      RaiseEvent WorkTypeChanged(oEntry)
      If oEntry.colTemplateActions IsNot Nothing AndAlso oEntry.colTemplateActions.Count > 0 AndAlso
         Not oEntry.colTemplateActions.Any(Function(o) o.ActionCode = oEntry.ActionCode) Then
        oEntry.ActionCode = oEntry.colTemplateActions(0).ActionCode
      End If
    Next
    lvAttachments.Items.Refresh()
  End Sub

  ''' <summary>The date part of the entry's file date; the time is kept.</summary>
  Private Sub FileDate_Loaded(sender As Object, e As RoutedEventArgs)
    Dim oEntry As AttachmentEntry = RowEntry(sender)
    If oEntry IsNot Nothing Then CType(sender, DatePicker).SelectedDate = oEntry.ActualFileDate.Date
  End Sub

  Private Sub FileDate_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
    Dim oEntry As AttachmentEntry = RowEntry(sender)
    Dim dNew As Date? = CType(sender, DatePicker).SelectedDate
    If oEntry Is Nothing OrElse Not dNew.HasValue Then Exit Sub
    oEntry.ActualFileDate = dNew.Value.Date.Add(oEntry.ActualFileDate.TimeOfDay)
  End Sub

  ''' <summary>The time part of the entry's file date; MyTimeEntry writes changes back to the entry.</summary>
  Private Sub FileTime_Loaded(sender As Object, e As RoutedEventArgs)
    Dim oEntry As AttachmentEntry = RowEntry(sender)
    If oEntry IsNot Nothing Then CType(sender, MyTimeEntry).ValueInMinutes = oEntry.ActualFileDate.Hour * 60 + oEntry.ActualFileDate.Minute
  End Sub
#End Region
End Class
