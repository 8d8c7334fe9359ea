' Runs a borderless WPF window where the user picks case documents to attach. The class, type and
' attachment lists come in through properties, and the user narrows them with filter popups,
' search text, an email selector and column sorting. Each change to those criteria raises
' CriteriaChanged so its handler can refresh the lists. Selecting rows schedules a preview through
' a one-shot 500 ms DispatcherTimer that copies the file to a temp path and loads it into
' wbPreview. Attaching raises AttachDocument for each selected row and closes the window. Most
' handlers first stop and drop any pending preview timer and close an open filter popup, which
' applies that popup's filter.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Public Class AddCaseAttachments

    ''' <summary>
    ''' Set by a left press that lands within 200 ms of the previous one. The header's MouseUp reads
    ''' it to toggle the maximized state.
    ''' </summary>
    Private gbHeaderDoubleClicked As Boolean
    ''' <summary>
    ''' Tick count (100 ns units) of the last left press on the header or window, used for the
    ''' double-click test.
    ''' </summary>
    Private mnLastHeaderLeftButtonUp As Long

    ''' <summary>
    ''' Carries no data, so handlers read Search, EmailExclusions, Sorting and the Selected flags of
    ''' the class and type lists.
    ''' </summary>
    Public Event CriteriaChanged()
    ''' <summary>
    ''' Raised by AttachDocuments for each selected row. It passes the row's local and UNC paths,
    ''' document name and extension, plus the PDF checkbox state at that moment.
    ''' </summary>
    Public Event AttachDocument(ByVal strFilePath As String, ByVal strUNCFilePath As String, ByVal strDocument As String, ByVal strExtension As String, bConvertToPDF As Boolean)
#Region "Properties"
    Public Property Cancelled As Boolean
    ''' <summary>
    ''' Bound as ItemsSource by UpdateContent. The filter code loops over the class and type lists,
    ''' so they must not be Nothing by the time a popup closes or the search is cleared.
    ''' </summary>
    Public Property colDocumentClasses As List(Of DocumentClass)
    Public Property colDocumentTypes As List(Of CaseDocumentType)
    Public Property colAttachments As List(Of CaseAttachment)

    Public Property CaseRef As String = ""
    Public Property CaseDesc As String = ""
    ''' <summary>
    ''' Set from cbEmails: index 1 gives "O", index 2 gives "A", and anything else gives empty.
    ''' </summary>
    Public Property EmailExclusions As String = ""


    ''' <summary>
    ''' Search term in effect. Typing alone does not change it; only the Go button, Enter, Escape,
    ''' Delete on an empty box, or clear do.
    ''' </summary>
    Public Property Search As String = ""
    Public Property oMailItem As Object

    ''' <summary>
    ''' Sort code as text: "0" unsorted, "1"/"2" type up/down, "3"/"4" class, "5"/"6" document. Each
    ''' column click cycles its own pair back to "0".
    ''' </summary>
    Public Property Sorting As String = "0"
    ''' <summary>
    ''' Initial state of cbConvertToPDF, copied in on load. The checkbox, not this property, is read
    ''' when attaching.
    ''' </summary>
    Public Property ConvertToPDF As Boolean
#End Region

    ''' <summary>
    ''' Paths of the row awaiting preview, held between SubmitPreview and the timer tick.
    ''' "about:blank" in all three means nothing is selected.
    ''' </summary>
    Private msPreviewDoc As String = ""
    Private msPreviewUNC As String = ""
    Private msPreviewTemp As String
    ''' <summary>
    ''' One-shot debounce timer for the preview. WithEvents wires Tick whenever a new timer is
    ''' assigned, and setting the field to Nothing cancels a pending preview.
    ''' </summary>
    Private WithEvents tmrSelectionChanged As Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Set by a filter button click so that the next type or class sort click is swallowed instead
    ''' of changing the sort.
    ''' </summary>
    Private gbFiltering As Boolean
    ''' <summary>
    ''' Alias of cbEmails assigned on load, so its SelectionChanged handler only runs from then on.
    ''' </summary>
    Private WithEvents oEmailExclusions As ComboBox

    ''' <summary>
    ''' Closes and applies any open filter popup, then either drags the window or marks a
    ''' double-click. Example: presses at ticks 10,000,000 and 11,500,000 differ by 1,500,000 (150
    ''' ms), which is under the 2,000,000 limit, so the second press sets gbHeaderDoubleClicked
    ''' instead of dragging.
    ''' </summary>
    Private Sub FormHeader_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles FormHeader.MouseDown
        Dim bDoubleClick As Boolean
        Try
            ' Cancels any pending preview so it does not fire during window interaction. Each step
            ' has its own Try so one failure does not skip the rest.
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If

        gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim nNow As Long = Now.Ticks
            ' If the clock moved backwards, the difference would be negative and look like a
            ' double-click. So the stamp is reset and the press is ignored.
            If nNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = nNow
                Return
            End If
            If nNow - mnLastHeaderLeftButtonUp < 2000000 Then bDoubleClick = True
            mnLastHeaderLeftButtonUp = nNow
            If Not bDoubleClick Then
                ' DragMove needs the left button held down, which the outer check ensures.
                DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same popup handling as the header, but it always drags and does no double-click test.
    ''' </summary>
    Private Sub FormTopLeft_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles FormTopLeft.MouseDown
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If

        If e.LeftButton = MouseButtonState.Pressed Then
            DragMove()
        End If
    End Sub
    ''' <summary>
    ''' Finishes the double-click marked in the mouse-down handlers by toggling maximize on release,
    ''' then saves the new state.
    ''' </summary>
    Private Sub FormHeader_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles FormHeader.MouseUp
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If

        If gbHeaderDoubleClicked Then
            If Me.WindowState = Windows.WindowState.Maximized Then
                Me.WindowState = Windows.WindowState.Normal
            Else
                Me.WindowState = Windows.WindowState.Maximized
            End If
            SaveWindowState()
        End If
    End Sub
    ''' <summary>
    ''' Closes with Cancelled set, without raising AttachDocument.
    ''' </summary>
    Private Sub xButton_Click(sender As Object, e As RoutedEventArgs) Handles XButton.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        Cancelled = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' Toggles between maximized and normal and saves the result to the registry, so the next open
    ''' restores it.
    ''' </summary>
    Private Sub SizeButton_Click(sender As Object, e As RoutedEventArgs) Handles SizeButton.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If

        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub
    ''' <summary>
    ''' Minimizing is not saved; only maximized versus normal is stored.
    ''' </summary>
    Private Sub MinButton_Click(sender As Object, e As RoutedEventArgs) Handles MinButton.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If

        Me.WindowState = Windows.WindowState.Minimized
    End Sub
    ''' <summary>
    ''' Another route to the same maximize toggle and save as SizeButton.
    ''' </summary>
    Private Sub lblHeader_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lblHeader.MouseDoubleClick
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If

        If Me.WindowState = Windows.WindowState.Maximized Then
            Me.WindowState = Windows.WindowState.Normal
        Else
            Me.WindowState = Windows.WindowState.Maximized
        End If
        SaveWindowState()
    End Sub

#Region "DataContext Manipulation"
    ''' <summary>
    ''' Reads the saved maximized flag, which defaults to "no" when absent, then shows the case code
    ''' and description and binds the lists.
    ''' </summary>
    Private Sub AddCaseAttachments_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim RegKey As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()

        cbConvertToPDF.IsChecked = ConvertToPDF

        If RegKey.GetValue("AddCaseAttachments_maximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If
        lblCaseCode.Content = CaseRef
        lblCaseDesc.Content = CaseDesc
        UpdateContent()
        ' Assigning the WithEvents field hooks cbEmails.SelectionChanged only now, so selection
        ' changes before this point are not handled.
        oEmailExclusions = cbEmails
    End Sub
    ''' <summary>
    ''' Writes "yes" or "no" under the same value name that Loaded reads.
    ''' </summary>
    Private Sub SaveWindowState()
        Dim RegKey As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()
        If Me.WindowState = Windows.WindowState.Maximized Then
            RegKey.SetValue("AddCaseAttachments_maximized", "yes", Microsoft.Win32.RegistryValueKind.String)
        Else
            RegKey.SetValue("AddCaseAttachments_maximized", "no", Microsoft.Win32.RegistryValueKind.String)
        End If
    End Sub
    ''' <summary>
    ''' Rebinds the three lists to whatever collections the properties hold now. Call it after
    ''' replacing them.
    ''' </summary>
    Public Sub UpdateContent()
        Me.lvClassFilter.ItemsSource = colDocumentClasses
        Me.lvTypeFilter.ItemsSource = colDocumentTypes
        Me.lvCaseDocuments.ItemsSource = colAttachments
    End Sub
    ''' <summary>
    ''' Same press handling as FormHeader_MouseDown for presses anywhere on the window. It shares
    ''' the same stamp and flag.
    ''' </summary>
    Private Sub AddCaseAttachments_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        Dim bDoubleClick As Boolean
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If

        gbHeaderDoubleClicked = False
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim nNow As Long = Now.Ticks
            If nNow < mnLastHeaderLeftButtonUp Then
                mnLastHeaderLeftButtonUp = nNow
                Return
            End If
            If nNow - mnLastHeaderLeftButtonUp < 2000000 Then bDoubleClick = True
            mnLastHeaderLeftButtonUp = nNow
            If Not bDoubleClick Then
                DragMove()
            Else
                gbHeaderDoubleClicked = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Resizing cancels the pending preview and closes any open popup, applying its filter.
    ''' </summary>
    Private Sub AddCaseAttachments_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If
    End Sub
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Shows btnFilteredClass when at least one class is Selected, otherwise btnFilterClass. It
    ''' then raises CriteriaChanged even if nothing changed.
    ''' </summary>
    Private Sub ProcessClassFilter()
        Dim bSelected As Boolean = False
        For Each oDocumentClass As DocumentClass In colDocumentClasses
            If oDocumentClass.Selected Then bSelected = True
        Next
        If (bSelected) Then
            btnFilterClass.Visibility = Windows.Visibility.Hidden
            btnFilteredClass.Visibility = Windows.Visibility.Visible
        Else
            btnFilteredClass.Visibility = Windows.Visibility.Hidden
            btnFilterClass.Visibility = Windows.Visibility.Visible
        End If
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Works like ProcessClassFilter but also resets Sorting to "0" and hides every sort arrow, so
    ''' applying the type popup always drops the current sort.
    ''' </summary>
    Private Sub ProcessTypeFilter()
        Dim bSelected As Boolean = False
        For Each oCaseDocumentType As CaseDocumentType In colDocumentTypes
            If oCaseDocumentType.Selected Then bSelected = True
        Next
        If (bSelected) Then
            btnFilterType.Visibility = Windows.Visibility.Hidden
            btnFilteredType.Visibility = Windows.Visibility.Visible
        Else
            btnFilteredType.Visibility = Windows.Visibility.Hidden
            btnFilterType.Visibility = Windows.Visibility.Visible
        End If
        Sorting = "0"
        HideAllSortButtons()
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Opens the class popup, or closes and applies it if it is already open. An open type popup is
    ''' applied first, so only one popup is visible at a time.
    ''' </summary>
    Private Sub btnFilterClass_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterClass.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        ' Arms the one-click suppression in SortTypeClick and SortClassClick.
        gbFiltering = True
        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If
        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        Else
            ClassFilter.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Same toggle as btnFilterClass_Click, reached through the button shown while a class filter
    ''' is active.
    ''' </summary>
    Private Sub btnFilteredClass_Click(sender As Object, e As RoutedEventArgs) Handles btnFilteredClass.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try
        gbFiltering = True
        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If
        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        Else
            ClassFilter.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Mirror of the class toggle for the type popup, applying an open class popup first.
    ''' </summary>
    Private Sub btnFilterType_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterType.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        gbFiltering = True
        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        Else
            TypeFilter.Visibility = Windows.Visibility.Visible
        End If

    End Sub
    Private Sub btnFilteredType_Click(sender As Object, e As RoutedEventArgs) Handles btnFilteredType.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        gbFiltering = True

        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        Else
            TypeFilter.Visibility = Windows.Visibility.Visible
        End If

    End Sub
    ''' <summary>
    ''' Copies the text box into Search and asks for a refresh.
    ''' </summary>
    Private Sub btnGoSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnGoSearch.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        Search = txtSearch.Text
        RaiseEvent CriteriaChanged()

    End Sub
    ''' <summary>
    ''' Resets the search and every class and type selection, restores both unfiltered buttons and
    ''' raises CriteriaChanged once.
    ''' </summary>
    Private Sub btnClearSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnClearSearch.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        txtSearch.Text = ""
        Search = ""
        For Each oDocumentClass As DocumentClass In colDocumentClasses
            oDocumentClass.Selected = False
        Next
        For Each oCaseDocumentType As CaseDocumentType In colDocumentTypes
            oCaseDocumentType.Selected = False
        Next
        ' Setting ItemsSource to Nothing and back makes each list rebuild its rows so the cleared
        ' Selected flags show.
        Me.lvTypeFilter.ItemsSource = Nothing
        Me.lvTypeFilter.ItemsSource = colDocumentTypes
        Me.lvClassFilter.ItemsSource = Nothing
        Me.lvClassFilter.ItemsSource = colDocumentClasses

        btnFilteredType.Visibility = Windows.Visibility.Hidden
        btnFilterType.Visibility = Windows.Visibility.Visible
        btnFilteredClass.Visibility = Windows.Visibility.Hidden
        btnFilterClass.Visibility = Windows.Visibility.Visible
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Enter applies the typed text, Escape clears it, and Delete clears the search only once the
    ''' box is empty. Other keys leave Search unchanged.
    ''' </summary>
    Private Sub txtSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyUp
        If e.Key = Key.Enter Then
            Try
                If Not Me.tmrSelectionChanged Is Nothing Then
                    Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                    Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
                End If
                tmrSelectionChanged = Nothing
            Catch ex As Exception
            End Try

            Search = txtSearch.Text

            RaiseEvent CriteriaChanged()
        ElseIf e.Key = Key.Escape Then
            Try
                If Not Me.tmrSelectionChanged Is Nothing Then
                    Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                    Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
                End If
                tmrSelectionChanged = Nothing
            Catch ex As Exception
            End Try

            txtSearch.Text = ""
            Search = ""
            RaiseEvent CriteriaChanged()
        ElseIf e.Key = Key.Delete Then
            Try
                If Not Me.tmrSelectionChanged Is Nothing Then
                    Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                    Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
                End If
                tmrSelectionChanged = Nothing
            Catch ex As Exception
            End Try

            ' Example: deleting the last character leaves the box empty, so the old search term is
            ' dropped. With text left, nothing happens until Enter.
            If txtSearch.Text = "" Then
                Search = ""
                RaiseEvent CriteriaChanged()
            End If
        End If
    End Sub
    Private Sub btnAttach_Click(sender As Object, e As RoutedEventArgs) Handles btnAttach.Click
        AttachDocuments()
    End Sub
    ''' <summary>
    ''' Raises AttachDocument for each selected row, empties the list, sets Cancelled and closes. It
    ''' is shared by the Attach button and a row double-click.
    ''' </summary>
    Private Sub AttachDocuments()

        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        ' One Try covers the whole loop, so an exception for one row silently skips the remaining
        ' rows.
        Try
            For Each oCaseAttachment As CaseAttachment In lvCaseDocuments.SelectedItems
                ' Sends the checkbox state at the moment of attaching, not the ConvertToPDF
                ' property.
                RaiseEvent AttachDocument(oCaseAttachment.FilePath, oCaseAttachment.UNCFilePath, oCaseAttachment.Document, oCaseAttachment.Extension, cbConvertToPDF.IsChecked)
            Next
        Catch ex As Exception

        End Try

        ' Selection is cleared first and then the items, each in its own Try, so a failure in
        ' either does not stop the close.
        Try
            lvCaseDocuments.SelectedItems.Clear()
        Catch ex As Exception
        End Try
        Try
            lvCaseDocuments.Items.Clear()
        Catch ex As Exception
        End Try
        ' Cancelled ends up True after an attach as well as after X or Done.
        Cancelled = True
        Me.Close()
    End Sub
#End Region

    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        Cancelled = True
        Me.Close()
    End Sub
    ''' <summary>
    ''' Records the paths to preview and restarts the 500 ms timer. Rapid selection changes keep
    ''' restarting it, so only the last request reaches the tick. Example: rows picked at 0 ms and
    ''' 300 ms produce one preview at about 800 ms, for the second row.
    ''' </summary>
    Private Sub SubmitPreview(ByVal sPreviewdoc As String, sPreviewUNC As String, sPreviewTemp As String)
        Try
            If msPreviewDoc <> sPreviewdoc Then
                msPreviewDoc = sPreviewdoc
            End If
            If msPreviewUNC <> sPreviewUNC Then
                msPreviewUNC = sPreviewUNC
            End If
            If msPreviewTemp <> sPreviewTemp Then
                msPreviewTemp = sPreviewTemp
            End If

            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
                Try : Me.tmrSelectionChanged = Nothing : Catch : End Try
            End If

        Catch ex As Exception
            Return
        End Try

        Try

            ' A fresh timer each time; assigning it to the WithEvents field attaches the Tick
            ' handler.
            Me.tmrSelectionChanged = New System.Windows.Threading.DispatcherTimer
            Me.tmrSelectionChanged.Interval = TimeSpan.FromMilliseconds(500)
            Me.tmrSelectionChanged.IsEnabled = True
            Me.tmrSelectionChanged.Start()

        Catch ex1 As Exception
            ' If the timer cannot be started, the preview is blanked instead.
            Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
            Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            Try : Me.tmrSelectionChanged = Nothing : Catch : End Try
            Try
                wbPreview.Source = New System.Uri("about:blank")
                Return
            Catch
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Runs once per request: it stops and drops the timer, makes sure the temp copy exists, then
    ''' asks GetPreviewDoc for the URI to show. It falls back to about:blank on failure.
    ''' </summary>
    Private Sub tmrSelectionChanged_Tick(sender As Object, e As EventArgs) Handles tmrSelectionChanged.Tick

        Try
            Me.tmrSelectionChanged.Stop()
            Me.tmrSelectionChanged.IsEnabled = False
            Me.tmrSelectionChanged = Nothing
        Catch ex As Exception
            Return
        End Try
        Try
            ' Copies only when the temp file is missing, preferring the UNC path over the local
            ' path. An existing temp copy is reused, and if neither source exists nothing is
            ' copied.
            If msPreviewTemp <> "about:blank" Then
                If Not File.Exists(msPreviewTemp) Then
                    If File.Exists(Me.msPreviewUNC) Then
                        File.Copy(Me.msPreviewUNC, Me.msPreviewTemp)
                    ElseIf File.Exists(Me.msPreviewDoc) Then
                        File.Copy(msPreviewDoc, msPreviewTemp)
                    End If
                End If
            End If
        Catch ex As Exception
            Try
                wbPreview.Source = New System.Uri("about:blank")
                Exit Sub
            Catch
            End Try

        End Try

        ' An empty or unset temp path means there is nothing to load.
        If String.IsNullOrEmpty(Me.msPreviewTemp) Then
            Me.wbPreview.Source = New System.Uri("about:blank")
            Return
        End If

        Try
            ' Passes the current Source along with the three paths.
            Me.wbPreview.Source = GetPreviewDoc(Me.msPreviewTemp, Me.msPreviewDoc, Me.msPreviewUNC, Me.wbPreview.Source)
        Catch ex As Exception
            Try
                wbPreview.Source = New System.Uri("about:blank")
            Catch
            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Attaches on double-click only when the click hit a TextBlock or an element whose templated
    ''' parent is a ListViewItem. Double-clicks on other parts of the list do nothing.
    ''' </summary>
    Private Sub lvCaseDocuments_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvCaseDocuments.MouseDoubleClick

        Dim txt As TextBlock = Nothing
        Dim objDirect As Object = Nothing
        Dim item As ListViewItem = Nothing
        Dim tag As Object = Nothing
        Try
            txt = TryCast(e.OriginalSource, TextBlock)
        Catch ex As Exception
        End Try
        If txt Is Nothing Then
            Try
                tag = e.OriginalSource
                ' Late-bound. If the source has no TemplatedParent, or it is not a ListViewItem,
                ' the exception is swallowed and item stays Nothing.
                item = tag.TemplatedParent
            Catch ex As Exception
            End Try
            If Not item Is Nothing Then
            Else
                Exit Sub
            End If
        End If

        AttachDocuments()
    End Sub

    ''' <summary>
    ''' Closes open popups without touching the preview timer, so clicking a row still leads to its
    ''' preview.
    ''' </summary>
    Private Sub lvCaseDocuments_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles lvCaseDocuments.MouseUp
        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If
    End Sub

    ''' <summary>
    ''' Previews the newly selected row, using each row's AlreadyClicked flag to tell new selections
    ''' from ones that were already selected.
    ''' </summary>
    Private Sub lvCaseDocuments_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvCaseDocuments.SelectionChanged
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        ' An empty selection clears all flags and requests the about:blank preview through the
        ' same timer.
        If lvCaseDocuments.SelectedItems.Count = 0 Then
            For Each oCaseAttachment As CaseAttachment In Me.lvCaseDocuments.Items
                oCaseAttachment.AlreadyClicked = False
            Next
            SubmitPreview("about:blank", "about:blank", "about:blank")
            Return
        End If

        Try
            Dim bFound As Boolean = False
            ' Each row that is selected now but was not marked before calls SubmitPreview. Since
            ' each call restarts the timer, the last new row in SelectedItems wins.
            For Each oCaseAttachment As CaseAttachment In lvCaseDocuments.SelectedItems
                If Not oCaseAttachment.AlreadyClicked Then
                    bFound = True
                    SubmitPreview(oCaseAttachment.FilePath, oCaseAttachment.UNCFilePath, oCaseAttachment.TempFilePath)
                End If
                oCaseAttachment.AlreadyClicked = True
            Next
            ' No new row, for example after Ctrl-click removes A from {A, B}: B was already
            ' marked, so the first selected row, B, is previewed again.
            If Not bFound Then
                Dim oCaseAttachment As CaseAttachment = lvCaseDocuments.SelectedItems(0)
                SubmitPreview(oCaseAttachment.FilePath, oCaseAttachment.UNCFilePath, oCaseAttachment.TempFilePath)
            End If
            Dim i As Integer = 0
            ' Flags are rebuilt to match exactly the current selection, ready for the next change.
            For Each oCaseAttachment As CaseAttachment In lvCaseDocuments.Items
                oCaseAttachment.AlreadyClicked = False
            Next
            For Each oCaseAttachment As CaseAttachment In lvCaseDocuments.SelectedItems
                oCaseAttachment.AlreadyClicked = True
            Next
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Hides all six arrows; each sort click then shows at most one.
    ''' </summary>
    Private Sub HideAllSortButtons()
        btnSortTypeDown.Visibility = Windows.Visibility.Hidden
        btnSortTypeUp.Visibility = Windows.Visibility.Hidden
        btnSortDocumentDown.Visibility = Windows.Visibility.Hidden
        btnSortDocumentUp.Visibility = Windows.Visibility.Hidden
        btnSortClassDown.Visibility = Windows.Visibility.Hidden
        btnSortClassUp.Visibility = Windows.Visibility.Hidden
    End Sub
    ''' <summary>
    ''' Cycles the type sort "1" to "2" to "0", showing the up arrow for "1" and the down arrow for
    ''' "2". Any other code, such as an active class sort, jumps to "1".
    ''' </summary>
    Private Sub SortTypeClick(sender As Object, e As RoutedEventArgs)
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        ' Swallows the one click that follows a filter button click and clears the flag.
        If gbFiltering Then gbFiltering = False : Return
        Me.HideAllSortButtons()
        If Sorting = "1" Then
            Sorting = "2"
            btnSortTypeDown.Visibility = Windows.Visibility.Visible
        ElseIf Sorting = "2" Then
            Sorting = "0"
        Else
            Sorting = "1"
            btnSortTypeUp.Visibility = Windows.Visibility.Visible
        End If
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Same cycle over "5" and "6", without the gbFiltering check.
    ''' </summary>
    Private Sub SortDocumentClick(sender As Object, e As RoutedEventArgs)
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        Me.HideAllSortButtons()
        If Sorting = "5" Then
            Sorting = "6"
            btnSortDocumentDown.Visibility = Windows.Visibility.Visible
        ElseIf Sorting = "6" Then
            Sorting = "0"
        Else
            Sorting = "5"
            btnSortDocumentUp.Visibility = Windows.Visibility.Visible
        End If
        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Same cycle over "3" and "4". Example: from "3", a click gives "4" with the down arrow, and
    ''' the next click gives "0" with no arrow.
    ''' </summary>
    Private Sub SortClassClick(sender As Object, e As RoutedEventArgs)
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        If gbFiltering Then gbFiltering = False : Return
        HideAllSortButtons()

        If Sorting = "3" Then
            Sorting = "4"
            btnSortClassDown.Visibility = Windows.Visibility.Visible
        ElseIf Sorting = "4" Then
            Sorting = "0"
        Else
            Sorting = "3"
            btnSortClassUp.Visibility = Windows.Visibility.Visible
        End If
        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Moving over Rectangle1 closes and applies any open popup. The preview timer is cancelled
    ''' only when a popup was open.
    ''' </summary>
    Private Sub Rectangle1_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Rectangle1.MouseMove
        If ClassFilter.Visibility = Windows.Visibility.Visible Then
            Try
                If Not Me.tmrSelectionChanged Is Nothing Then
                    Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                    Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
                End If
                tmrSelectionChanged = Nothing
            Catch ex As Exception
            End Try

            ClassFilter.Visibility = Windows.Visibility.Hidden
            ProcessClassFilter()
        End If

        If TypeFilter.Visibility = Windows.Visibility.Visible Then
            Try
                If Not Me.tmrSelectionChanged Is Nothing Then
                    Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                    Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
                End If
                tmrSelectionChanged = Nothing
            Catch ex As Exception
            End Try

            TypeFilter.Visibility = Windows.Visibility.Hidden
            ProcessTypeFilter()
        End If
    End Sub

    ''' <summary>
    ''' Maps the combo index to EmailExclusions and always raises CriteriaChanged, even if the
    ''' mapped value did not change.
    ''' </summary>
    Private Sub oEmailExclusions_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles oEmailExclusions.SelectionChanged
        Try
            If Not Me.tmrSelectionChanged Is Nothing Then
                Try : Me.tmrSelectionChanged.Stop() : Catch : End Try
                Try : Me.tmrSelectionChanged.IsEnabled = False : Catch : End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception
        End Try

        Select Case True
            Case cbEmails.SelectedIndex = 0
                EmailExclusions = ""
            Case cbEmails.SelectedIndex = 1
                EmailExclusions = "O"
            Case cbEmails.SelectedIndex = 2
                EmailExclusions = "A"
            Case Else
                EmailExclusions = ""
        End Select
        RaiseEvent CriteriaChanged()
    End Sub
End Class
