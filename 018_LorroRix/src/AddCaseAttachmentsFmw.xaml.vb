' A WPF window for choosing documents from a case list to attach, with filter, search and sort
' controls, a preview of the current selection, optional PDF conversion, and an AttachDocument
' event raised for each chosen document. The host supplies the class, type and attachment lists
' and the folder tree through properties and the ByRef events GetDocFolderTree and CheckCheckout.
' CriteriaChanged is raised whenever Search, Sorting, EmailExclusions, the filter selections or
' the folder change, so the host can read them and refresh colAttachments. Preview is debounced: a
' selection change stores paths in the msPreview fields and restarts a 500 ms WinForms timer, and
' only that timer's tick calls the previewer, so most user actions first cancel the timer. Window
' size, maximized state, folder pin and PDF zoom persist in the registry key from
' GetKHOUTLRegistryKey, and after attaching a second timer closes the window once the dispatcher
' is idle.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Forms.Integration
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.Windows.Threading

Public Class AddCaseAttachmentsFmw
    ''' <summary>
    ''' Tick count taken at construction; the Closed handler subtracts it from the close time to
    ''' measure how long the dialog stayed open.
    ''' </summary>
    Private mnDialogLoaded As Long

    Private gbHeaderDoubleClicked As Boolean
    Private mnLastHeaderLeftButtonUp As Long
    Private mbUseDocFolders As Boolean
    ''' <summary>
    ''' One-shot timer that defers the folder tree reload after ShowFolders; being WithEvents,
    ''' assigning Nothing also detaches its Tick handler.
    ''' </summary>
    Private WithEvents tmrLoadDocFolders As System.Windows.Forms.Timer
    ''' <summary>
    ''' Folder tree data filled by the host through GetDocFolderTree and handed back to dfControl
    ''' whenever it raises GetTreeView.
    ''' </summary>
    Private moDocFolders As DataSet = Nothing

    Public Property Cancelled As Boolean
    Public Property colDocumentClasses As List(Of DocumentClass)
    Public Property colDocumentTypes As List(Of CaseDocumentType)
    Public Property colAttachments As List(Of CaseAttachment)
    Public Property CaseRef As String = ""
    Public Property CaseDesc As String = ""
    Public Property EmailExclusions As String = ""
    Public Property Search As String = ""
    Public Property oMailItem As Object
    ''' <summary>
    ''' Sort code read by the host: "0" is unsorted, and each column uses an ascending/descending
    ''' pair ("1"/"2" type, "3"/"4" class, "5"/"6" document, "7"/"8" date, "9"/"10" entered).
    ''' </summary>
    Private msSorting As String = "0"
    Public Property ConvertToPDF As Boolean
    Public Property IncludeTrackChanges As Boolean

    Public Event CriteriaChanged()
    ''' <summary>
    ''' The handler is expected to fill oDS ByRef; ShowFolders passes moDocFolders so the result
    ''' lands in that field.
    ''' </summary>
    Public Event GetDocFolderTree(sMatter As String, ByRef oDS As DataSet)
    Public Event DocPreview(nTrackReference As Integer)
    ''' <summary>
    ''' Shared, so handlers attach to the type rather than to one window; a handler sets bCheckedOut
    ''' to True to stop that document from being attached.
    ''' </summary>
    Public Shared Event CheckCheckout(nTrackReference As Integer, ByRef bCheckedOut As Boolean)
    ''' <summary>
    ''' Reset to False at the start of AttachDocuments and passed to the PDF converter;
    ''' tCloseMe_Tick ends matching processes only when it is True.
    ''' </summary>
    Dim mbKillWord As Boolean

    Public ReadOnly Property DocFolderID As Integer
        Get
            ' Returns 0 when no folder is selected, the same value AttachDocuments passes when no
            ' folder is chosen.
            Return If(dfControl.SelectedFolder Is Nothing, 0, dfControl.SelectedFolder.id)
        End Get
    End Property

    Private _msTempFolder As String
    Public Property msTempFolder As String
        Get
            Return _msTempFolder
        End Get
        Set(value As String)
            _msTempFolder = value
        End Set
    End Property

    Public Property InspectorObj As Object = Nothing

    ''' <summary>
    ''' Raised once per selected document that is not checked out; bConvertToPDF is True only when
    ''' conversion actually returned a path, and nLinkToFileOption is the link combo's index.
    ''' </summary>
    Public Event AttachDocument(nTrackReference As Integer, nDocFolderID As Integer, strFilePath As String, strUNCFilePath As String, strDocument As String, strExtension As String, bConvertToPDF As Boolean, bIncludeTrackChanges As Boolean, nLinkToFileOption As Integer, bRemoveTrackReference As Boolean)
    ''' <summary>
    ''' Pending preview request: the document path, UNC path, temp path and track reference the next
    ''' preview timer tick will use.
    ''' </summary>
    Private msPreviewDoc As String = ""
    Private msPreviewUNC As String = ""
    Private msPreviewTemp As String
    Private mnPreviewTrackReference As Integer = 0
    ''' <summary>
    ''' Debounce timer for the preview; declared WithEvents, so setting it to Nothing detaches its
    ''' Tick handler and cancels any pending preview even if the object is not disposed.
    ''' </summary>
    Private WithEvents tmrSelectionChanged As System.Windows.Forms.Timer
    ''' <summary>
    ''' Bound to cbEmails in the Loaded handler; selection changes in the combo reach
    ''' oEmailExclusions_SelectionChanged only after that assignment.
    ''' </summary>
    WithEvents oEmailExclusions As System.Windows.Controls.ComboBox

    Private moPreviouslyLoadedAdobes As Generic.Dictionary(Of Integer, Process) = New Generic.Dictionary(Of Integer, Process)

    Public Property UseDocFolders As Boolean
        Get
            Return mbUseDocFolders
        End Get
        Set(value As Boolean)
            mbUseDocFolders = value
        End Set
    End Property

    Private Sub AddCaseAttachmentsFmw_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim nNow As Long = DateTime.Now.Ticks
        ' Ticks are 100 ns units, so three minutes open gives a difference of 1,800,000,000 ticks
        ' and TotalMinutes of 3.
        Dim oDelta As TimeSpan = New TimeSpan(nNow - mnDialogLoaded)

        ' Only sessions longer than two minutes are logged, e.g. 2.5 minutes logs while 1.9 does
        ' not.
        If oDelta.TotalMinutes > 2 Then
            DoAskToLog(TypeName(Me), "Dialog ignored for " & oDelta.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub

    Private Sub AddCaseAttachmentsFmw_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Points the pending temp path at the blank page before the previewer is cleared.
        msPreviewTemp = "about:blank"
        pvPreview.Clear()
        ' Processes pending Windows messages so the cleared preview is handled before the window
        ' goes away.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub AddCaseAttachmentsFmw_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim oRegKey As RegistryKey = GetKHOUTLRegistryKey()

        ' Checkbox states are copied from the host's properties here rather than in the
        ' constructor, after the host has had a chance to set them.
        cbConvertToPDF.IsChecked = ConvertToPDF
        cbIncludeTrackChanges.IsChecked = IncludeTrackChanges

        ' Uses a separate registry value from the AddAttachmentsState value the constructor reads;
        ' SaveWindowState writes this one.
        If oRegKey.GetValue("AddCaseAttachments_maximized", "no") = "yes" Then
            Me.WindowState = Windows.WindowState.Maximized
        End If

        Me.lblCaseCode.Text = CaseRef
        Me.lblCaseDesc.Text = CaseDesc
        ' Binds the three list views to the host's collections before the type filter state is
        ' evaluated.
        Me.UpdateContent()
        ' Updates the type filter button and raises CriteriaChanged once at start-up so the host
        ' can apply the initial criteria.
        ProcessTypeFilter()
        oEmailExclusions = cbEmails

        ' The folder panel appears only when folders are enabled; with the pin on it opens
        ' straight away, otherwise it stays collapsed until the mouse enters gFolderView.
        If mbUseDocFolders Then
            Me.gDocFolderGrid.Visibility = Windows.Visibility.Visible
            If oRegKey.GetValue("AddCaseAttachments_folderpin", "off") = "on" Then
                Me.gFoldersPinOn.Visibility = Windows.Visibility.Visible
                Me.gFoldersPinOff.Visibility = Windows.Visibility.Collapsed
                ShowFolders()
            End If
        Else
            Me.gDocFolderGrid.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    Private Sub tmrLoadDocFolders_Tick(sender As Object, e As EventArgs) Handles tmrLoadDocFolders.Tick
        ' Stopping and clearing the field makes this timer fire only once per ShowFolders call.
        If tmrLoadDocFolders IsNot Nothing Then
            tmrLoadDocFolders.Stop()
            tmrLoadDocFolders.Enabled = False
            tmrLoadDocFolders = Nothing
        End If

        Dim nFolderId As Integer = 0

        ' The current folder is remembered before the reload so it can be selected again
        ' afterwards; 0 means none.
        nFolderId = If(Me.dfControl.SelectedFolder Is Nothing, 0, Me.dfControl.SelectedFolder.id)

        ' The reload draws its data through dfControl's GetTreeView event, which is answered from
        ' moDocFolders.
        dfControl.ReloadTreeview()
        dfControl.SelectFolderId(nFolderId)
    End Sub

    ''' <summary>
    ''' Stores the maximized flag as the strings "yes" or "no", the values the Loaded handler
    ''' compares against.
    ''' </summary>
    Private Sub SaveWindowState()
        Dim oKHRegKey As RegistryKey = GetKHOUTLRegistryKey()
        If Me.WindowState = WindowState.Maximized Then
            oKHRegKey.SetValue("AddCaseAttachments_maximized", "yes", RegistryValueKind.String)
        Else
            oKHRegKey.SetValue("AddCaseAttachments_maximized", "no", RegistryValueKind.String)
        End If
    End Sub

    ''' <summary>
    ''' Public so the host can rebind after replacing any of the three collections; assigning
    ''' ItemsSource again makes each list view read the current collection.
    ''' </summary>
    Public Sub UpdateContent()
        Me.lvClassFilter.ItemsSource = Me.colDocumentClasses
        Me.lvTypeFilter.ItemsSource = Me.colDocumentTypes
        Me.lvCaseDocuments.ItemsSource = Me.colAttachments

    End Sub
    ''' <summary>
    ''' When maximized, width and height are stored as "0", which the constructor's size thresholds
    ''' ignore; registry errors are swallowed so resizing never fails.
    ''' </summary>
    Private Sub SaveSize()
        Try
            Dim oKHUtRegKey As RegistryKey = GetKHOUTLRegistryKey()
            If Me.WindowState = WindowState.Maximized Then
                oKHUtRegKey.SetValue("AddAttachmentsState", "1", RegistryValueKind.String)
                oKHUtRegKey.SetValue("AddAttachmentsWidth", "0", RegistryValueKind.String)
                oKHUtRegKey.SetValue("AddAttachmentsHeight", "0", RegistryValueKind.String)
            Else
                oKHUtRegKey.SetValue("AddAttachmentsState", "0", RegistryValueKind.String)
                oKHUtRegKey.SetValue("AddAttachmentsWidth", Me.Width.ToString, RegistryValueKind.String)
                oKHUtRegKey.SetValue("AddAttachmentsHeight", Me.Height.ToString, RegistryValueKind.String)
            End If
        Catch
        End Try

    End Sub
    Private Sub AddCaseAttachmentsFmw_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' A click anywhere on the window closes open filter popups and applies their filters.
        LeavePopups()
    End Sub

    Private Sub AddCaseAttachmentsFmw_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        LeavePopups()
        ' Saving on every size or location change keeps the registry in step without needing a
        ' save on close.
        Me.SaveSize()
    End Sub

    Private Sub AddCaseAttachmentsFmw_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        LeavePopups()
        Me.SaveSize()
    End Sub

    ''' <summary>
    ''' Cancels any pending preview, then closes whichever filter popup is open, running its filter
    ''' step so the selection made in the popup takes effect.
    ''' </summary>
    Public Sub LeavePopups()
        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            ' Setting the WithEvents field to Nothing detaches the Tick handler, so the timer
            ' object cannot fire the preview afterwards.
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try


        If poClass.IsOpen = True Then
            poClass.IsOpen = False
            ProcessClassFilter()
        End If
        If poType.IsOpen = True Then
            poType.IsOpen = False
            ProcessTypeFilter()
        End If
    End Sub

    Public Sub New(sCaseLabel As String, bFileSharingEnabled As Boolean, bRemoveTrackReference As Boolean)
        ' Recorded before InitializeComponent so the measured open time covers the whole
        ' construction.
        mnDialogLoaded = DateTime.Now.Ticks

        InitializeComponent()

        Dim oKHUtRegKey As RegistryKey = GetKHOUTLRegistryKey()
        Dim dWidth As Double = 0
        Dim dHeight As Double = 0
        Dim nState As Integer = 0
        Try
            ' Any unreadable or non-numeric stored value leaves the default 0 in place.
            nState = CInt(oKHUtRegKey.GetValue("AddAttachmentsState", "0"))
        Catch
        End Try
        Try
            dWidth = CDbl(oKHUtRegKey.GetValue("AddAttachmentsWidth", "0"))
        Catch
        End Try
        Try
            dHeight = CDbl(oKHUtRegKey.GetValue("AddAttachmentsHeight", "0"))
        Catch
        End Try

        ' State 1 restores maximized and ignores the stored size; otherwise a size is applied only
        ' if it is large enough, e.g. a stored width of 800 is ignored and the XAML width stays,
        ' while 1200 is applied.
        If nState = 1 Then
            Me.WindowState = Windows.WindowState.Maximized
        Else
            If dHeight > 500 Then
                Me.Height = dHeight
            End If
            If dWidth > 1000 Then
                Me.Width = dWidth
            End If
        End If

        ' The initial checkbox state comes from the constructor argument and is passed with every
        ' AttachDocument event.
        cbRemoveTrackreference.IsChecked = bRemoveTrackReference
        ZenroTro.PreviewControl.AdobePreviewer = GetAdobeViewer()
        ' Replaces the word "Case" in the label and title with the caller's term, e.g. "Matter"
        ' turns "Add Case Attachments" into "Add Matter Attachments".
        Me.tbSelectedCase.Text = tbSelectedCase.Text.Replace("Case", sCaseLabel)
        Me.Title = Title.Replace("Case", sCaseLabel)
        Me.dfControl.FileSharingEnabled = bFileSharingEnabled
        ' When IsAdobeProtectedModeEnabled is true, the empty process dictionary is replaced with
        ' the result of MyCurrentAdobeProcesses.
        If IsAdobeProtectedModeEnabled = True Then
            moPreviouslyLoadedAdobes = MyCurrentAdobeProcesses
        End If
        ' Called last so the previewer exists and its zoom handler is attached only after the
        ' stored zoom is restored.
        SetPreviewPDFZoom()
    End Sub

    ''' <summary>
    ''' The class filter counts as active when any class is Selected; the two buttons swap to show
    ''' that state, then the host is notified.
    ''' </summary>
    Private Sub ProcessClassFilter()
        Dim bClassSelected As Boolean = False
        For Each oDocClass As DocumentClass In colDocumentClasses
            If oDocClass.Selected = True Then
                bClassSelected = True
            End If
        Next
        If bClassSelected = True Then
            btnFilterClass.Visibility = Windows.Visibility.Hidden
            btnFilteredClass.Visibility = Windows.Visibility.Visible
        Else
            btnFilteredClass.Visibility = Windows.Visibility.Hidden
            btnFilterClass.Visibility = Windows.Visibility.Visible
        End If
        RaiseEvent CriteriaChanged()
    End Sub

    Private Sub ProcessTypeFilter()
        Dim bTypeSelected As Boolean = False
        ' A missing type list is treated the same as one with nothing selected.
        If colDocumentTypes IsNot Nothing Then
            For Each oDocType As CaseDocumentType In colDocumentTypes
                If oDocType.Selected = True Then
                    bTypeSelected = True
                End If
            Next
        End If
        If bTypeSelected = True Then
            btnFilterType.Visibility = Windows.Visibility.Hidden
            btnFilteredType.Visibility = Windows.Visibility.Visible
        Else
            btnFilteredType.Visibility = Windows.Visibility.Hidden
            btnFilterType.Visibility = Windows.Visibility.Visible
        End If
        RaiseEvent CriteriaChanged()
    End Sub

    ''' <summary>
    ''' Shared by both class buttons: an open type popup is closed and applied first, then the class
    ''' popup toggles, and closing it applies the class filter.
    ''' </summary>
    Private Sub btnFilterClass_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterClass.Click, btnFilteredClass.Click
        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try


        If poType.IsOpen = True Then
            poType.IsOpen = False
            ProcessTypeFilter()
        End If

        If poClass.IsOpen = True Then
            poClass.IsOpen = False
            ProcessClassFilter()
        Else
            poClass.IsOpen = True
        End If

        ' Marks the click handled so it does not bubble further once the popup has been toggled.
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Mirror of the class handler: closes and applies the class popup, then toggles the type
    ''' popup.
    ''' </summary>
    Private Sub btnFilterType_Click(sender As Object, e As RoutedEventArgs) Handles btnFilterType.Click, btnFilteredType.Click
        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try


        If poClass.IsOpen = True Then
            poClass.IsOpen = False
            ProcessClassFilter()
        End If

        If poType.IsOpen = True Then
            poType.IsOpen = False
            ProcessTypeFilter()
        Else
            poType.IsOpen = True
        End If

        e.Handled = True
    End Sub

    Private Sub btnGoSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnGoSearch.Click
        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' The search text is only copied into Search on this button or Enter, not on each
        ' keystroke.
        Me.Search = Me.txtSearch.Text
        RaiseEvent CriteriaChanged()

    End Sub
    Private Sub btnClearSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnClearSearch.Click
        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try


        ' Resets search text and every class and type selection, then rebinds both filter lists
        ' through Nothing so they rebuild their items from the cleared collections.
        Me.txtSearch.Text = ""
        Me.Search = ""
        For Each oDocClass As DocumentClass In colDocumentClasses
            oDocClass.Selected = False
        Next
        For Each oDocType As CaseDocumentType In colDocumentTypes
            oDocType.Selected = False
        Next
        Me.lvTypeFilter.ItemsSource = Nothing
        Me.lvTypeFilter.ItemsSource = Me.colDocumentTypes
        ProcessTypeFilter()

        Me.lvClassFilter.ItemsSource = Nothing
        Me.lvClassFilter.ItemsSource = Me.colDocumentClasses
        Me.btnFilteredType.Visibility = Windows.Visibility.Hidden
        Me.btnFilterType.Visibility = Windows.Visibility.Visible
        Me.btnFilteredClass.Visibility = Windows.Visibility.Hidden
        Me.btnFilterClass.Visibility = Windows.Visibility.Visible

        RaiseEvent CriteriaChanged()
    End Sub
    ''' <summary>
    ''' Enter applies the typed text, Escape clears it, and Delete notifies the host only when the
    ''' box is already empty; other keys change nothing until one of these is pressed.
    ''' </summary>
    Private Sub txtSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyUp
        If e.Key = Key.Enter Then
            Try
                If tmrSelectionChanged IsNot Nothing Then
                    Try
                        tmrSelectionChanged.Stop()
                    Catch ex As Exception
                    End Try
                    Try
                        tmrSelectionChanged.Enabled = False
                    Catch ex As Exception
                    End Try
                End If
                tmrSelectionChanged = Nothing
            Catch ex As Exception

            End Try

            Me.Search = Me.txtSearch.Text
            RaiseEvent CriteriaChanged()
        ElseIf e.Key = Key.Escape Then
            Try
                If tmrSelectionChanged IsNot Nothing Then
                    Try
                        tmrSelectionChanged.Stop()
                    Catch ex As Exception
                    End Try
                    Try
                        tmrSelectionChanged.Enabled = False
                    Catch ex As Exception
                    End Try
                End If
                tmrSelectionChanged = Nothing
            Catch ex As Exception

            End Try

            Me.txtSearch.Text = ""
            Me.Search = ""
            RaiseEvent CriteriaChanged()
        ElseIf e.Key = Key.Delete Then
            Try
                If tmrSelectionChanged IsNot Nothing Then
                    Try
                        tmrSelectionChanged.Stop()
                    Catch ex As Exception
                    End Try
                    Try
                        tmrSelectionChanged.Enabled = False
                    Catch ex As Exception
                    End Try
                End If
                tmrSelectionChanged = Nothing
            Catch ex As Exception

            End Try

            ' Checked on key up, so the text has already lost the deleted characters; e.g.
            ' deleting the last character leaves "" and clears Search.
            If Me.txtSearch.Text = "" Then
                Me.Search = ""
                RaiseEvent CriteriaChanged()
            End If
        End If
    End Sub

    Private Sub btnAttach_Click(sender As Object, e As RoutedEventArgs) Handles btnAttach.Click
        AttachDocuments()
    End Sub

    Private WithEvents tCloseMe As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Attaches every selected document, optionally converting it to PDF first, and then schedules
    ''' the window to close once the dispatcher is idle.
    ''' </summary>
    Protected Overridable Sub AttachDocuments()
        Dim oAttachDoc As CaseAttachment
        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        mbKillWord = False

        Try
            ' Stays 0 when no folder control, no selected folder or a folder with id 0 is present.
            Dim nMatterFolderID As Integer = 0

            If dfControl IsNot Nothing Then
                If dfControl.SelectedFolder IsNot Nothing Then
                    If dfControl.SelectedFolder.id <> 0 Then
                        nMatterFolderID = dfControl.SelectedFolder.id
                    End If
                End If
            End If

            ' Iterates the selected items as CaseAttachment; each one is handled independently,
            ' but an exception leaves the loop and skips the remaining items.
            For Each oAttachDoc In Me.lvCaseDocuments.SelectedItems

                Dim bUsedPDFConversion As Boolean = False
                Dim bHasBeenCheckedOut As Boolean
                If cbConvertToPDF.IsChecked Then
                    BusyOrNot.SetBusy()
                    ' The converter's temp folder is set from this window before each conversion.
                    PDFConverter.msTempFolder = Me.msTempFolder
                    Dim sPDFDocument As String = String.Empty
                    Try
                        sPDFDocument = PDFConverter.ConvertToPDF(Dispatcher, oAttachDoc.TrackReference, 0, cbIncludeTrackChanges.IsChecked, mbKillWord)
                    Catch
                        ' A failed conversion yields an empty path, so the document is attached in
                        ' its original form and bUsedPDFConversion stays False.
                        sPDFDocument = String.Empty
                    End Try
                    If Not String.IsNullOrEmpty(sPDFDocument) Then
                        ' The converted path replaces both paths on the attachment object itself,
                        ' so the event and the item in the list now point at the converted file.
                        oAttachDoc.FilePath = sPDFDocument
                        oAttachDoc.UNCFilePath = sPDFDocument

                        ' The extension is changed only when the returned file really ends in
                        ' .pdf, compared case-insensitively, e.g. "C:\temp\a.PDF" sets "pdf".
                        If Path.GetExtension(sPDFDocument).ToLower = ".pdf" Then
                            oAttachDoc.Extension = "pdf"
                        End If
                        bUsedPDFConversion = True
                    End If
                End If

                ' Reset per document so a True from an earlier handler does not carry over.
                bHasBeenCheckedOut = False
                ' Handlers may set the ByRef flag; a checked-out document is skipped without a
                ' message.
                RaiseEvent CheckCheckout(oAttachDoc.TrackReference, bHasBeenCheckedOut)

                If bHasBeenCheckedOut = False Then
                    RaiseEvent AttachDocument(oAttachDoc.TrackReference, nMatterFolderID, oAttachDoc.FilePath, oAttachDoc.UNCFilePath, oAttachDoc.Document, oAttachDoc.Extension, bUsedPDFConversion, cbIncludeTrackChanges.IsChecked, cmbLinkToFile.SelectedIndex, cbRemoveTrackreference.IsChecked)
                End If
            Next
        Catch ex As Exception


        End Try

        ' Any earlier close timer is stopped before a new one is created, so only one close is
        ' pending.
        If tCloseMe IsNot Nothing Then
            Try
                tCloseMe.Stop()
            Catch
            End Try
        End If
        ' ApplicationIdle priority plus the 500 ms interval lets the host finish handling the
        ' attach events before the window closes.
        tCloseMe = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        tCloseMe.Interval = TimeSpan.FromMilliseconds(500)
        tCloseMe.Start()

    End Sub
    ''' <summary>
    ''' Final close step: cancels the preview timer, clears the list, ends matching processes if
    ''' mbKillWord was set, and closes the window.
    ''' </summary>
    Private Sub tCloseMe_Tick(sender As Object, e As EventArgs) Handles tCloseMe.Tick
        If tmrSelectionChanged IsNot Nothing Then
            Try
                tmrSelectionChanged.Stop()
            Catch
            End Try
            Try
                tmrSelectionChanged.Enabled = False
            Catch
            End Try
            Try
                tmrSelectionChanged.Dispose()
            Catch
            End Try
            tmrSelectionChanged = Nothing
        End If

        Try
            ' The selection is cleared before the source is removed; both are wrapped so a list
            ' already in flux does not stop the close.
            Me.lvCaseDocuments.SelectedItems.Clear()
        Catch ex As Exception
        End Try
        Try
            Me.lvCaseDocuments.ItemsSource = Nothing
        Catch ex As Exception
        End Try
        ' Cancelled is set to True on this path as well as on Done.
        Me.Cancelled = True
        If mbKillWord = True Then
            ' Holds the session id of this process, so only processes in the same Windows session
            ' are ended and other users' sessions are left alone.
            Dim nProcessID = Process.GetCurrentProcess.SessionId
            For Each oProcess In Process.GetProcessesByName("winword")
                If oProcess.SessionId = nProcessID Then
                    Try
                        oProcess.Kill()
                    Catch
                    End Try
                End If
            Next
        End If

        ' Stopping the close timer keeps it from ticking again while Close is running.
        If tCloseMe IsNot Nothing Then
            Try
                tCloseMe.Stop()
            Catch
            End Try
        End If

        Me.Close()
    End Sub

    Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs) Handles btnDone.Click
        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        Me.Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Stores the requested preview and restarts the 500 ms debounce timer; rapid calls keep
    ''' replacing the request, so only the last one within 500 ms is previewed.
    ''' </summary>
    Private Sub SubmitPreview(sPreviewdoc As String, sPreviewUNC As String, sPreviewTemp As String, nPreviewTrackReference As Integer)
        Try
            ' Each field is assigned only when it differs; the end result is the same as assigning
            ' all four.
            If msPreviewDoc <> sPreviewdoc Then : msPreviewDoc = sPreviewdoc : End If
            If msPreviewUNC <> sPreviewUNC Then : msPreviewUNC = sPreviewUNC : End If
            If msPreviewTemp <> sPreviewTemp Then : msPreviewTemp = sPreviewTemp : End If
            If mnPreviewTrackReference <> nPreviewTrackReference Then : mnPreviewTrackReference = nPreviewTrackReference : End If
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged = Nothing
                Catch ex As Exception
                End Try
            End If
        Catch exouter As Exception
            ' If clearing the old timer fails, no new timer is started and nothing is previewed.
            Return
        End Try

        Try
            ' Creating a new object on the WithEvents field attaches tmrSelectionChanged_Tick to
            ' it automatically.
            tmrSelectionChanged = New System.Windows.Forms.Timer
            tmrSelectionChanged.Interval = 500
            tmrSelectionChanged.Enabled = True
            tmrSelectionChanged.Start()
        Catch ex As Exception
            Try
                tmrSelectionChanged.Stop()
            Catch ex1 As Exception
            End Try
            Try
                tmrSelectionChanged.Enabled = False
            Catch ex2 As Exception
            End Try
            Try
                tmrSelectionChanged = Nothing
            Catch ex3 As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Runs once per debounce: the timer is disposed and cleared first, so a tick arriving after
    ''' cancellation finds the field Nothing and exits.
    ''' </summary>
    Private Sub tmrSelectionChanged_Tick(sender As Object, e As EventArgs) Handles tmrSelectionChanged.Tick
        Try
            If Not tmrSelectionChanged Is Nothing Then
                tmrSelectionChanged.Stop()
                tmrSelectionChanged.Enabled = False
                tmrSelectionChanged.Dispose()
                tmrSelectionChanged = Nothing
            Else
                Exit Sub
            End If
        Catch E1 As Exception
            Exit Sub
        End Try

        Try
            ' Documents with a track reference are previewed from the UNC path, with the type
            ' taken from its extension, e.g. "C:\temp\a.docx" gives "DOCX".
            If Me.mnPreviewTrackReference <> 0 Then
                Me.pvPreview.PreviewFile("foo", Me.msPreviewUNC, Path.GetExtension(Me.msPreviewUNC).Replace(".", "").ToUpper, "", mnPreviewTrackReference)
            ElseIf Not String.IsNullOrEmpty(Me.msPreviewUNC) AndAlso Not Me.msPreviewUNC.ToLower = "about:blank" Then
                If GarlaZo.NetworkSecurity.FileExists(Me.msPreviewUNC) = True Then
                    Me.pvPreview.PreviewFile("foo", Me.msPreviewUNC, Path.GetExtension(Me.msPreviewUNC).Replace(".", "").ToUpper, "", mnPreviewTrackReference)
                Else
                    'note: if we just tried to save and preview a file that did not exist beforehand, there can occur authentication issues
                    'if you get one file and save it to a new folder you created when the dialog was open, you will possibly also get a word issue
                    'since a file in the new folder has just been saved (word has already authenticated and it will not again)
                    'word (unlike adobe file in temp folder is not necessarily waiting to be saved, so if the filepath does not yet exist
                    'use the original path
                    Me.pvPreview.PreviewFile("foo", Me.msPreviewDoc, Path.GetExtension(Me.msPreviewDoc).Replace(".", "").ToUpper, "", mnPreviewTrackReference)
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Attaches only when the double-click starts on a TextBlock or on an element templated by a
    ''' ListViewItem; elsewhere in the list, such as a scroll bar, it does nothing.
    ''' </summary>
    Private Sub lvCaseDocuments_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvCaseDocuments.MouseDoubleClick

        Dim oTextBlock As System.Windows.Controls.TextBlock = Nothing
        Dim oLVI As System.Windows.Controls.ListViewItem = Nothing

        Try
            oTextBlock = TryCast(e.OriginalSource, System.Windows.Controls.TextBlock)
        Catch ex As Exception

        End Try
        If oTextBlock Is Nothing Then
            Try
                ' TemplatedParent is read late-bound on an Object; a source without it throws,
                ' which is caught and leaves oLVI Nothing.
                oLVI = TryCast(e.OriginalSource.TemplatedParent, System.Windows.Controls.ListViewItem)
            Catch ex As Exception
            End Try
            If oLVI Is Nothing Then
                Exit Sub
            End If
        End If

        AttachDocuments()
    End Sub
    ''' <summary>
    ''' Clicking in the document list closes any open filter popup and applies its filter.
    ''' </summary>
    Private Sub lvCaseDocuments_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles lvCaseDocuments.MouseUp

        If poClass.IsOpen = True Then
            poClass.IsOpen = False
            ProcessClassFilter()
        End If
        If poType.IsOpen = True Then
            poType.IsOpen = False
            ProcessTypeFilter()
        End If
    End Sub

    Private Sub lvCaseDocuments_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvCaseDocuments.SelectionChanged
        DoSelectionChanged()
    End Sub

    ''' <summary>
    ''' Decides which selected document to preview, using AlreadyClicked to tell newly selected
    ''' items from ones that were already selected.
    ''' </summary>
    Private Sub DoSelectionChanged()
        Dim oCaseDocument As CaseAttachment
        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' With nothing selected all flags are cleared and a blank request is submitted, which the
        ' tick turns into no preview call.
        If lvCaseDocuments.SelectedItems.Count = 0 Then

            For Each oCaseDocument In Me.lvCaseDocuments.Items
                oCaseDocument.AlreadyClicked = False
            Next

            SubmitPreview("about:blank", "about:blank", "about:blank", 0)
            Exit Sub
        End If

        Try
            Dim bClickedNew As Boolean = False
            ' Each newly selected item raises DocPreview and submits a preview; because each
            ' submit restarts the timer, the last new item in the selection wins.
            For Each oCaseDocument In Me.lvCaseDocuments.SelectedItems
                If oCaseDocument.AlreadyClicked = False Then
                    bClickedNew = True
                    RaiseEvent DocPreview(oCaseDocument.TrackReference)
                    SubmitPreview(oCaseDocument.FilePath, oCaseDocument.UNCFilePath, oCaseDocument.TempFilePath, oCaseDocument.TrackReference)
                End If
                oCaseDocument.AlreadyClicked = True
            Next
            ' When no item is new, e.g. one of three selected items was deselected, the first
            ' remaining selected item is previewed.
            If bClickedNew = False Then
                oCaseDocument = Me.lvCaseDocuments.SelectedItems(0)
                SubmitPreview(oCaseDocument.FilePath, oCaseDocument.UNCFilePath, oCaseDocument.TempFilePath, oCaseDocument.TrackReference)
            End If
            ' Flags are rebuilt to match the current selection exactly, so the next change
            ' compares against it.
            For Each oCaseDocument In Me.lvCaseDocuments.Items
                oCaseDocument.AlreadyClicked = False
            Next
            For Each oCaseDocument In Me.lvCaseDocuments.SelectedItems
                oCaseDocument.AlreadyClicked = True
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The type arrows collapse and take no space, while the other columns' arrows are hidden and
    ''' keep their space.
    ''' </summary>
    Private Sub HideAllSortButtons()
        btnSortTypeDown.Visibility = Windows.Visibility.Collapsed
        btnSortTypeUp.Visibility = Windows.Visibility.Collapsed
        btnSortDocumentDown.Visibility = Windows.Visibility.Hidden
        btnSortDocumentUp.Visibility = Windows.Visibility.Hidden
        btnSortClassDown.Visibility = Windows.Visibility.Hidden
        btnSortClassUp.Visibility = Windows.Visibility.Hidden
        btnSortDateDown.Visibility = Windows.Visibility.Hidden
        btnSortDateUp.Visibility = Windows.Visibility.Hidden
        btnSortEnteredDown.Visibility = Windows.Visibility.Hidden
        btnSortEnteredUp.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Shows only the arrow for the current sort code; "0" or an unknown code leaves every arrow
    ''' hidden.
    ''' </summary>
    Private Sub SetSortButtonVisibility()

        HideAllSortButtons()

        Select Case Me.msSorting
            Case "0"
            Case "1"
                btnSortTypeUp.Visibility = Windows.Visibility.Visible
            Case "2"
                btnSortTypeDown.Visibility = Windows.Visibility.Visible
            Case "3"
                btnSortClassUp.Visibility = Windows.Visibility.Visible
            Case "4"
                btnSortClassDown.Visibility = Windows.Visibility.Visible
            Case "5"
                btnSortDocumentUp.Visibility = Windows.Visibility.Visible
            Case "6"
                btnSortDocumentDown.Visibility = Windows.Visibility.Visible
            Case "7"
                btnSortDateUp.Visibility = Windows.Visibility.Visible
            Case "8"
                btnSortDateDown.Visibility = Windows.Visibility.Visible
            Case "9"
                btnSortEnteredUp.Visibility = Windows.Visibility.Visible
            Case "10"
                btnSortEnteredDown.Visibility = Windows.Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' The setter refreshes the arrows but does not raise CriteriaChanged.
    ''' </summary>
    Public Property Sorting As String
        Get
            Return msSorting
        End Get
        Set(value As String)
            msSorting = value
            SetSortButtonVisibility()
        End Set
    End Property

    ''' <summary>
    ''' Cycles the type sort ascending, descending, unsorted: "1" becomes "2", "2" becomes "0", and
    ''' any other code, including another column's, becomes "1".
    ''' </summary>
    Private Sub SortTypeClick(sender As Object, e As RoutedEventArgs)

        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' While the type popup is open the sort is left unchanged, but CriteriaChanged is still
        ' raised below.
        If poType.IsOpen = True Then
            'dont sort
        Else
            If msSorting = "1" Then
                msSorting = "2"
            ElseIf msSorting = "2" Then
                msSorting = "0"
            Else
                msSorting = "1"
            End If

            SetSortButtonVisibility()

        End If

        RaiseEvent CriteriaChanged()

    End Sub
    ''' <summary>
    ''' Cycles the document sort through "5", "6" and "0"; this column has no popup check.
    ''' </summary>
    Private Sub SortDocumentClick(sender As Object, e As RoutedEventArgs)

        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If msSorting = "5" Then
            msSorting = "6"
        ElseIf msSorting = "6" Then
            msSorting = "0"
        Else
            msSorting = "5"
        End If

        SetSortButtonVisibility()
        RaiseEvent CriteriaChanged()

    End Sub
    ''' <summary>
    ''' Cycles the class sort through "3", "4" and "0", except while the class popup is open.
    ''' </summary>
    Private Sub SortClassClick(sender As Object, e As RoutedEventArgs)

        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If poClass.IsOpen = True Then
            'dont sort
        Else
            If msSorting = "3" Then
                msSorting = "4"
            ElseIf msSorting = "4" Then
                msSorting = "0"
            Else
                msSorting = "3"
            End If

            SetSortButtonVisibility()

        End If

        RaiseEvent CriteriaChanged()

    End Sub
    ''' <summary>
    ''' Cycles the date sort through "7", "8" and "0", left unchanged while the class popup is open.
    ''' </summary>
    Private Sub SortDateClick(sender As Object, e As RoutedEventArgs)

        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If poClass.IsOpen = True Then
            'dont sort
        Else

            If msSorting = "7" Then
                msSorting = "8"
            ElseIf msSorting = "8" Then
                msSorting = "0"
            Else
                msSorting = "7"
            End If

            SetSortButtonVisibility()

        End If

        RaiseEvent CriteriaChanged()

    End Sub
    ''' <summary>
    ''' Cycles the entered sort through "9", "10" and "0", left unchanged while the class popup is
    ''' open.
    ''' </summary>
    Private Sub SortEnteredClick(sender As Object, e As RoutedEventArgs)

        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        If poClass.IsOpen = True Then
            'dont sort
        Else

            If msSorting = "9" Then
                msSorting = "10"
            ElseIf msSorting = "10" Then
                msSorting = "0"
            Else
                msSorting = "9"
            End If

            SetSortButtonVisibility()

        End If

        RaiseEvent CriteriaChanged()

    End Sub


    Private Sub oEmailExclusions_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles oEmailExclusions.SelectionChanged

        Try
            If tmrSelectionChanged IsNot Nothing Then
                Try
                    tmrSelectionChanged.Stop()
                Catch ex As Exception
                End Try
                Try
                    tmrSelectionChanged.Enabled = False
                Catch ex As Exception
                End Try
            End If
            tmrSelectionChanged = Nothing
        Catch ex As Exception

        End Try

        ' Maps the combo position to the code the host reads: index 1 gives "O", 2 gives "A", and
        ' 0 or any other index gives "".
        Select Case True
            Case Me.cbEmails.SelectedIndex = 0
                EmailExclusions = ""
            Case Me.cbEmails.SelectedIndex = 1
                EmailExclusions = "O"
            Case Me.cbEmails.SelectedIndex = 2
                EmailExclusions = "A"
            Case Else
                EmailExclusions = ""
        End Select

        RaiseEvent CriteriaChanged()

    End Sub

    ''' <summary>
    ''' Marking the press handled keeps it from bubbling to the window's MouseDown handler, which
    ''' would call LeavePopups as the popup opens.
    ''' </summary>
    Private Sub btnFilterType_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnFilterType.MouseDown
        e.Handled = True
    End Sub

    Private Sub btnFilteredType_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnFilteredType.MouseDown
        e.Handled = True
    End Sub

    Private Sub btnFilterClass_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnFilterClass.MouseDown
        e.Handled = True
    End Sub

    Private Sub btnFilteredClass_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnFilteredClass.MouseDown
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Leaving the type popup area closes it and applies the type filter.
    ''' </summary>
    Private Sub TypeFilter_MouseLeave(sender As Object, e As MouseEventArgs) Handles TypeFilter.MouseLeave
        poType.IsOpen = False
        ProcessTypeFilter()
    End Sub

    ''' <summary>
    ''' Leaving the class popup area closes it and applies the class filter.
    ''' </summary>
    Private Sub ClassFilter_MouseLeave(sender As Object, e As MouseEventArgs) Handles ClassFilter.MouseLeave
        poClass.IsOpen = False
        ProcessClassFilter()
    End Sub

    ''' <summary>
    ''' PDF conversion forces the first link option and makes the combo ignore clicks and focus,
    ''' without disabling it visually.
    ''' </summary>
    Private Sub cbConvertToPDF_Checked(sender As Object, e As RoutedEventArgs) Handles cbConvertToPDF.Checked
        cmbLinkToFile.SelectedIndex = 0
        cmbLinkToFile.IsHitTestVisible = False
        cmbLinkToFile.Focusable = False
    End Sub
    Private Sub cbConvertToPDF_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbConvertToPDF.Unchecked
        cmbLinkToFile.IsHitTestVisible = True
        cmbLinkToFile.Focusable = True
    End Sub

    Private Sub cmbLinkToFile_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbLinkToFile.SelectionChanged
        ' Any link option other than the first turns PDF conversion off and disables it, so
        ' conversion and linking never combine.
        If cmbLinkToFile.SelectedIndex = 0 Then
            cbConvertToPDF.IsEnabled = True
        Else
            cbConvertToPDF.IsChecked = False
            cbConvertToPDF.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' The arguments are ignored; the tree is always the dataset the host last supplied through
    ''' GetDocFolderTree.
    ''' </summary>
    Private Sub dfControl_GetTreeView(MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet) Handles dfControl.GetTreeView
        oDS = Me.moDocFolders
    End Sub

    ''' <summary>
    ''' The host is notified first, then the list is rebound so it shows whatever colAttachments
    ''' holds after the host handled the event.
    ''' </summary>
    Private Sub dfControl_SelectedFolderChanged(FolderID As Integer, FolderName As String, FolderPath As String) Handles dfControl.SelectedFolderChanged
        RaiseEvent CriteriaChanged()
        Me.lvCaseDocuments.ItemsSource = Me.colAttachments
    End Sub

    Private Sub gFolderView_MouseEnter(sender As Object, e As MouseEventArgs) Handles gFolderView.MouseEnter
        ShowFolders()
    End Sub

    ''' <summary>
    ''' Shows the folder tree, asks the host for the folder data for CaseRef, and reloads the tree
    ''' 100 ms later through tmrLoadDocFolders.
    ''' </summary>
    Private Sub ShowFolders()
        Me.gFolderView.Visibility = Windows.Visibility.Collapsed
        Me.gdfControlContainer.Visibility = Windows.Visibility.Visible
        ' The folder id and key are set before the host is asked for data, so the tree is keyed to
        ' the current case.
        Me.dfControl.FolderID = 0
        Me.dfControl.KeyValue = Me.CaseRef
        RaiseEvent GetDocFolderTree(Me.CaseRef, Me.moDocFolders)
        ' Any pending reload is cancelled, so repeated hovering starts just one reload.
        If tmrLoadDocFolders IsNot Nothing Then
            tmrLoadDocFolders.Stop()
            tmrLoadDocFolders.Enabled = False
            tmrLoadDocFolders = Nothing
        End If
        tmrLoadDocFolders = New System.Windows.Forms.Timer
        tmrLoadDocFolders.Interval = 100
        tmrLoadDocFolders.Start()
    End Sub

    Private Sub gDocFolderGrid_MouseLeave(sender As Object, e As MouseEventArgs) Handles gDocFolderGrid.MouseLeave
        ' The panel collapses on mouse leave only when it is not pinned.
        If gFoldersPinOff.Visibility = Windows.Visibility.Visible Then
            Me.gdfControlContainer.Visibility = Windows.Visibility.Collapsed
            Me.gFolderView.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub gFolderPinToggle_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gFolderPinToggle.MouseLeftButtonUp
        ' Flips the pin and stores "on" or "off", which the Loaded handler reads to decide whether
        ' to open the folders at start.
        If gFoldersPinOff.Visibility = Windows.Visibility.Visible Then
            Me.gFoldersPinOn.Visibility = Windows.Visibility.Visible
            Me.gFoldersPinOff.Visibility = Windows.Visibility.Collapsed
        Else
            Me.gFoldersPinOff.Visibility = Windows.Visibility.Visible
            Me.gFoldersPinOn.Visibility = Windows.Visibility.Collapsed
        End If
        Dim oKHRegKey As RegistryKey = GetKHOUTLRegistryKey()
        If gFoldersPinOff.Visibility = Windows.Visibility.Visible Then
            'pin is not pressed in
            oKHRegKey.SetValue("AddCaseAttachments_folderpin", "off", RegistryValueKind.String)
        Else
            oKHRegKey.SetValue("AddCaseAttachments_folderpin", "on", RegistryValueKind.String)
        End If
    End Sub

    ''' <summary>
    ''' Saves the fit-to-width flag every time; the zoom factor is stored only when nonzero, so a
    ''' zero never replaces a stored value.
    ''' </summary>
    Private Sub PDFZoomSettingChanged()
        Dim oRegKey As RegistryKey = GetKHOUTLRegistryKey()
        oRegKey.SetValue("AddCaseAttachmentsZoomFit", Me.pvPreview.PDFFitToWidth.ToString)
        If Me.pvPreview.PDFZoomFactor <> 0 Then
            oRegKey.SetValue("AddCaseAttachmentsZoomFactor", Me.pvPreview.PDFZoomFactor.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Restores the previewer's PDF zoom from the registry, defaulting to fit to width, then starts
    ''' listening for zoom changes.
    ''' </summary>
    Private Sub SetPreviewPDFZoom()
        Dim oRegKey As RegistryKey = GetKHOUTLRegistryKey()

        Dim bFitToWidth As Boolean = True
        Try
            ' On a failed parse TryParse sets bFitToWidth to False and the previewer is left
            ' unchanged, so the zoom factor branch below runs.
            If Not Boolean.TryParse(CStr(oRegKey.GetValue("AddCaseAttachmentsZoomFit", "True")), bFitToWidth) Then
            Else
                Me.pvPreview.PDFFitToWidth = bFitToWidth
            End If
        Catch
            bFitToWidth = True
            Me.pvPreview.PDFFitToWidth = bFitToWidth
        End Try

        ' A stored factor applies only when not fitting to width, e.g. "150" sets a zoom of 150
        ' while "0" falls back to fit to width.
        If bFitToWidth = False Then
            'mock the incoming value 100 of PDFZoomFactor if the caller does not provide one
            'i.e. initial default value
            Dim dZoomFactor As Double = 100
            Try
                If Double.TryParse(CStr(oRegKey.GetValue("AddCaseAttachmentsZoomFactor", "100")), dZoomFactor) = False Then
                    'this can never happen
                    'but, if it does, better late than ever
                    'as the call to pvPreview.PDFFitToWidth 
                    'can throw an exception
                    Me.pvPreview.PDFFitToWidth = True
                Else
                    If dZoomFactor <> 0 Then
                        Me.pvPreview.PDFZoomFactor = dZoomFactor
                    Else
                        Me.pvPreview.PDFFitToWidth = True
                    End If
                End If
            Catch
                Me.pvPreview.PDFFitToWidth = True
            End Try
        End If

        ' Attached only after the restore, so change events raised while stored values are applied
        ' do not reach PDFZoomSettingChanged and rewrite the registry.
        AddHandler Me.pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged

    End Sub

End Class
