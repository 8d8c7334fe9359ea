' Builds and drives a document-folder tree inside a WPF user control. ReloadTreeview raises
' GetTreeView to get a DataSet of folder rows. It turns those rows into a hierarchy of
' DocFolderItem objects, using LoadIconID to cache one bitmap per icon id, and hands the top level
' to LoadItems. ListFolderItems walks the generated TreeViewItems and records each item and
' container by id in moFolderItems and moFolderContainers. The right-click handler reads those two
' dictionaries to select the clicked folder and to decide which context-menu options to show.
' StopMenuTimers and the mdtlastshow timestamp coordinate when the colour and collaboration
' flyouts are hidden.
Option Explicit On
#Disable Warning IDE1006 ' Naming Styles
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Markup
Imports System.IO

Partial Public Class DocFolderControl
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Returns False the first time it is called while the user setting leaves folders collapsed.
    ''' On that call it closes the menu, sets mbFullExpansionOverride and reloads the tree fully
    ''' expanded. Every later call returns True because the override stays set, so a caller that
    ''' gets False should abandon the current maintenance action.
    ''' </summary>
    Private Function CheckMaintainable() As Boolean

        'If our user setting is that the tree isn't open by default, then we must full expand the tree in order to
        'do maintenance on it. Let's make sure we're in that state.
        If KHCommonControls.SharedProc.GetUserSetting("StartDocFoldersExplanded", "False") = "False" AndAlso Not mbFullExpansionOverride Then
            ' The menu is closed before the message box and the reload, because the reload
            ' rebuilds the items the menu was opened against.
            Me.tvOptions.IsOpen = False
            mbFullExpansionOverride = True
            MsgBox("In order to maintain folders we must fully expand the Folder tree", MsgBoxStyle.Information, "One moment please")
            Me.ReloadTreeview()
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Stops and releases the flyout show/hide timers so none of them fires after the context menu
    ''' reopens. It then hides the colour and collaboration lists, unless they were shown less than
    ''' about two seconds ago.
    ''' </summary>
    Private Sub StopMenuTimers()

        ' The hide timers are disposed as well as stopped, while the show timers are only stopped.
        ' In both cases the field is set to Nothing so a later check treats the timer as absent.
        If dtHideFolderColours IsNot Nothing Then
            dtHideFolderColours.Stop()
            dtHideFolderColours.Dispose()
            dtHideFolderColours = Nothing
        End If

        If dtHideCollab IsNot Nothing Then
            dtHideCollab.Stop()
            dtHideCollab.Dispose()
            dtHideCollab = Nothing
        End If

        If tmShowCollab IsNot Nothing Then
            tmShowCollab.Stop()
            tmShowCollab = Nothing
        End If

        If tmShowFolderColours IsNot Nothing Then
            tmShowFolderColours.Stop()
            tmShowFolderColours = Nothing
        End If

        ' Collapsed lists are left alone; only a visible or hidden list is forced to Hidden.
        If Me.tvFolderColourList.Visibility <> Visibility.Collapsed Then
            ' An unset timestamp compares equal to the default Date, so a list that was never
            ' stamped is hidden at once.
            If mdtlastshow = Nothing Then
                Me.tvFolderColourList.Visibility = Visibility.Hidden
            Else
                ' DateDiff counts whole-second boundaries. A list stamped at 10:00:00.9 stays
                ' visible at 10:00:02.1 (a difference of 2) and is hidden from 10:00:03 onward.
                If (DateDiff(DateInterval.Second, mdtlastshow, Date.Now) > 2) Then
                    Me.tvFolderColourList.Visibility = Visibility.Hidden
                End If
            End If
        End If

        If Me.tvCollaborationList.Visibility <> Visibility.Collapsed Then
            If mdtlastshow = Nothing Then
                Me.tvCollaborationList.Visibility = Visibility.Hidden
            Else
                If (DateDiff(DateInterval.Second, mdtlastshow, Date.Now) > 2) Then
                    Me.tvCollaborationList.Visibility = Visibility.Hidden
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' A Shared property can only read Shared state, so mbFileSharingEnabled is shared by every
    ''' instance of the control. Setting FileSharingEnabled on one control changes this value for
    ''' all of them.
    ''' </summary>
    Friend Shared ReadOnly Property FriendShowSharingOption() As Visibility
        Get
            If mbFileSharingEnabled = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property ShowSharingOption() As Visibility
        Get
            If mbFileSharingEnabled = True Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property FileSharingEnabled() As Boolean
        Get
            Return mbFileSharingEnabled
        End Get
        Set(value As Boolean)
            mbFileSharingEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Setting Nothing, an empty string or whitespace is ignored, which keeps the previous root
    ''' name. Other values are stored trimmed, so "  Docs " becomes "Docs".
    ''' </summary>
    Public Property DefaultRootName() As String
        Get
            Return msDefaultRootName
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then
                Return
            End If
            If value.Length = 0 Then
                Return
            End If
            If value.Trim.Length = 0 Then
                Return
            End If
            msDefaultRootName = value.Trim
        End Set
    End Property

    Public Property DocumentDragButton() As DocFolderDocumentDragDropButton
        Get
            Return mnDocumentButtonUsed
        End Get
        Set(ByVal value As DocFolderDocumentDragDropButton)
            mnDocumentButtonUsed = value
        End Set
    End Property

    ''' <summary>
    ''' Only the displayed list is replaced; the folder and container dictionaries keep their
    ''' entries until the next reload.
    ''' </summary>
    Public Sub Clear()
        tvFolders.ItemsSource = New List(Of DocFolderItem)
    End Sub

    Public Property MultiSelectMode() As Boolean
        Get
            Return mbMultiSelectMode
        End Get
        Set(ByVal value As Boolean)
            mbMultiSelectMode = value
        End Set
    End Property

    Public Property IncludeAllNode() As Boolean
        Get
            Return mbIncludeAllNode
        End Get
        Set(ByVal value As Boolean)
            mbIncludeAllNode = value
        End Set
    End Property

    Public Property SelectionOnlyMode() As Boolean
        Get
            Return mbSelectionOnlyMode
        End Get
        Set(ByVal value As Boolean)
            mbSelectionOnlyMode = value
        End Set
    End Property

    Public Property FolderID() As Integer
        Get
            Return miFolderID
        End Get
        Set(ByVal value As Integer)
            miFolderID = value
        End Set
    End Property

    Public Property KeyValue() As String
        Get
            Return msKey
        End Get
        Set(ByVal value As String)
            msKey = value
        End Set
    End Property

    Public Property MaintenanceMode() As DocFolderMaintenanceMode
        Get
            Return miMaintenanceMode
        End Get
        Set(ByVal value As DocFolderMaintenanceMode)
            miMaintenanceMode = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the whole tree from the DataSet supplied by the GetTreeView handler. It clears the
    ''' dirty flag, decides whether drag-drop is allowed, normalises the returned tables, and links
    ''' rows into parent/child DocFolderItems. It then passes the top-level list to LoadItems.
    ''' </summary>
    Public Sub ReloadTreeview()

        Dim oFolder As DocFolderItem = Nothing
        Dim oFolderData As DataSet = Nothing
        Dim bSharedOK As Boolean
        Dim bFolderIsOursOK As Boolean
        Dim bDocCountOK As Boolean
        Dim oFolderList As List(Of DocFolderItem)
        Dim oRow As DataRow

        mbDirty = False

        ' Dropping onto the tree is allowed only when the control is in neither selection-only nor
        ' multi-select mode.
        If Me.mbSelectionOnlyMode = True Then
            Me.tvFolders.AllowDrop = False
        Else
            If Me.mbMultiSelectMode = True Then
                Me.tvFolders.AllowDrop = False
            Else
                Me.tvFolders.AllowDrop = True
            End If
        End If

        Try
            ' The handler is the only source of oFolderData here. If the handler throws, the
            ' folder id is set to 0, so the default-root branch below runs.
            RaiseEvent GetTreeView(Me.MaintenanceMode, msKey, miFolderID, oFolderData)
        Catch ex As Exception
            miFolderID = 0
        End Try

        If miFolderID > 0 AndAlso oFolderData Is Nothing Then
            miFolderID = 0
        End If

        If Not oFolderData Is Nothing Then
            ' A DataSet with no tables is treated like no data at all. With several tables, the
            ' front table is removed repeatedly, so only the last table survives as Tables(0).
            If oFolderData.Tables.Count = 0 Then
                oFolderData.Dispose()
                oFolderData = Nothing
                miFolderID = 0
            Else
                While oFolderData.Tables.Count > 1
                    oFolderData.Tables.RemoveAt(0)
                End While
            End If
        End If

        If Not oFolderData Is Nothing Then
            ' miFolderID is overwritten with the id of the first row, so the value passed to
            ' GetTreeView acts only as a request. No rows means the default-root path.
            If oFolderData.Tables(0).Rows.Count = 0 Then
                miFolderID = 0
            Else
                miFolderID = oFolderData.Tables(0).Rows(0)("id")
            End If
        End If

        bSharedOK = False
        bFolderIsOursOK = False
        bDocCountOK = False
        Try
            ' Each optional column is probed separately so that older result sets without
            ' foldershared, folderisours or documentcount still load. Missing columns fall back to
            ' "no", or leave the count unset, in the row loop.
            If oFolderData IsNot Nothing AndAlso oFolderData.Tables IsNot Nothing AndAlso oFolderData.Tables.Count > 0 Then
                If oFolderData.Tables(0).Columns.Contains("foldershared") Then
                    bSharedOK = True
                End If
            End If
        Catch ex As Exception

        End Try
        Try
            If oFolderData IsNot Nothing AndAlso oFolderData.Tables IsNot Nothing AndAlso oFolderData.Tables.Count > 0 Then
                If oFolderData.Tables(0).Columns.Contains("folderisours") Then
                    bFolderIsOursOK = True
                End If
            End If
        Catch ex As Exception

        End Try
        Try
            If oFolderData IsNot Nothing AndAlso oFolderData.Tables IsNot Nothing AndAlso oFolderData.Tables.Count > 0 Then
                If oFolderData.Tables(0).Columns.Contains("documentcount") Then
                    bDocCountOK = True
                End If
            End If
        Catch ex As Exception

        End Try

        oFolderList = New List(Of DocFolderItem)

        ' The synthetic "All" node always has id 0 and no parent. Code that treats id 0 as the
        ' root (such as the collaboration menu) relies on this.
        If mbIncludeAllNode = True Then
            oFolder = New DocFolderItem
            oFolder.MultiSelectEnabled = Me.mbMultiSelectMode
            oFolder.SelectionOnlyMode = Me.SelectionOnlyMode
            oFolder.id = 0
            oFolder.parent = Nothing
            oFolder.foldername = "All"
            oFolder.IsNew = False
            oFolder.IsDeleted = False
            oFolder.FolderIconName = "FolderIconYellow"
            oFolderList.Add(oFolder)
        End If

        ' With no stored folders, a single unsaved root is created under the default name. mMax is
        ' incremented so the new id is unique among this control's new items. Outside Matter mode
        ' this happens only when a key has been set.
        If miFolderID = 0 Then

            If MaintenanceMode = DocFolderMaintenanceMode.Matter Then

                oFolder = New DocFolderItem
                oFolder.MultiSelectEnabled = Me.mbMultiSelectMode
                oFolder.SelectionOnlyMode = Me.SelectionOnlyMode
                mMax += 1
                oFolder.id = mMax
                oFolder.parent = Nothing
                oFolder.foldername = msDefaultRootName
                oFolder.IsNew = True
                oFolder.IsDeleted = False
                oFolder.FolderIconName = "FolderIconYellow"
                oFolderList.Add(oFolder)

            Else

                If (Not String.IsNullOrEmpty(msKey)) Then
                    oFolder = New DocFolderItem
                    oFolder.MultiSelectEnabled = Me.mbMultiSelectMode
                    oFolder.SelectionOnlyMode = Me.SelectionOnlyMode
                    mMax += 1
                    oFolder.id = mMax
                    oFolder.parent = Nothing
                    oFolder.foldername = msDefaultRootName
                    oFolder.IsNew = True
                    oFolder.IsDeleted = False
                    oFolder.FolderIconName = "FolderIconYellow"
                    oFolderList.Add(oFolder)
                End If
            End If

        Else
            ' The lookup is rebuilt for every load. A child can attach to its parent only if the
            ' parent's row came earlier in the table.
            moFolderItems = New Dictionary(Of Integer, DocFolderItem)

            For Each oRow In oFolderData.Tables(0).Rows
                oFolder = New DocFolderItem
                oFolder.MultiSelectEnabled = Me.mbMultiSelectMode
                oFolder.SelectionOnlyMode = Me.SelectionOnlyMode
                oFolder.id = oRow("id")
                oFolder.foldername = oRow("foldername")
                ' The icon column is replaced by the id LoadIconID actually cached, which may be 1
                ' when a custom icon could not be loaded.
                oFolder.FolderIconId = LoadIconID(oRow("foldericon"))
                If bSharedOK Then
                    oFolder.FolderIsShared = oRow("foldershared").ToString()
                Else
                    oFolder.FolderIsShared = "no"
                End If
                If bFolderIsOursOK Then
                    oFolder.FolderIsOurs = oRow("folderisours").ToString()
                Else
                    oFolder.FolderIsOurs = "no"
                End If
                If bDocCountOK Then
                    oFolder.DocumentCount = oRow("documentcount")
                End If
                ' Dictionary.Add throws on a repeated id, so duplicate ids in the table abort the
                ' reload.
                moFolderItems.Add(oFolder.id, oFolder)
                ' Example: rows (id 5, parent 0), (7, 5) and (9, 12) with 12 never seen. Folder 5
                ' becomes a top-level node and 7 becomes its subfolder. Folder 9 is also shown at
                ' the top level because its parent is unknown at that point.
                If oRow("parent") > 0 Then
                    If moFolderItems.ContainsKey(oRow("parent")) Then
                        oFolder.parent = moFolderItems.Item(oRow("parent"))
                        oFolder.parent.SubFolders.Add(oFolder)
                    Else
                        oFolder.parent = Nothing
                        oFolderList.Add(oFolder)
                    End If
                Else
                    oFolder.parent = Nothing
                    oFolderList.Add(oFolder)
                End If
                oFolder.IsNew = False
                oFolder.IsDeleted = False
            Next
        End If

        ' The DataSet is released once its rows have been copied into DocFolderItems; nothing
        ' later reads it.
        If Not oFolderData Is Nothing Then
            oFolderData.Dispose()
            oFolderData = Nothing
        End If

        LoadItems(oFolderList)

        ' With the "All" node present, the reported current folder stays 0 (All) rather than the
        ' first stored folder.
        If mbIncludeAllNode = True Then
            miFolderID = 0
        End If

    End Sub

    ''' <summary>
    ''' Returns the id under which a bitmap is now cached for the folder icon. Ids below 100 are
    ''' built-in colours: 1 to 9 map to named PNG resources, and any other low id is cached as the
    ''' yellow image but keeps its own id (e.g. 42 returns 42). Ids of 100 or more are fetched as
    ''' bytes through GetFolderIcon. A fetch that yields nothing or fails returns 1, e.g. 150 with
    ''' no content returns 1.
    ''' </summary>
    Private Function LoadIconID(ByVal iIconId As Integer) As Integer

        Dim oImage As System.Windows.Media.Imaging.BitmapImage
        Dim oIconContent() As Byte = Nothing
        Dim oMemStream As MemoryStream
        If moFolderIcons Is Nothing Then
            moFolderIcons = New Dictionary(Of Integer, Media.Imaging.BitmapImage)
        End If
        ' Each id is decoded at most once per control; later calls are answered from the
        ' dictionary.
        If Not moFolderIcons.ContainsKey(iIconId) Then
            If iIconId < 100 Then
                Select Case iIconId
                    Case 1 : oImage = ResCode.GetPNGBitmapImage("FolderIconYellow")
                    Case 2 : oImage = ResCode.GetPNGBitmapImage("FolderIconBlue")
                    Case 3 : oImage = ResCode.GetPNGBitmapImage("FolderIconCyan")
                    Case 4 : oImage = ResCode.GetPNGBitmapImage("FolderIconGreen")
                    Case 5 : oImage = ResCode.GetPNGBitmapImage("FolderIconLime")
                    Case 6 : oImage = ResCode.GetPNGBitmapImage("FolderIconOrange")
                    Case 7 : oImage = ResCode.GetPNGBitmapImage("FolderIconPink")
                    Case 8 : oImage = ResCode.GetPNGBitmapImage("FolderIconPurple")
                    Case 9 : oImage = ResCode.GetPNGBitmapImage("FolderIconRed")
                    Case Else : oImage = ResCode.GetPNGBitmapImage("FolderIconYellow")
                End Select
                moFolderIcons.Add(iIconId, oImage)
                Return iIconId
            Else
                RaiseEvent GetFolderIcon(iIconId, oIconContent)
                If oIconContent Is Nothing Then
                    Return 1  'default
                End If
                oMemStream = Nothing
                Try
                    oMemStream = New MemoryStream(oIconContent)
                    oImage = New Media.Imaging.BitmapImage
                    oImage.BeginInit()
                    ' OnLoad makes the image read all pixels during EndInit, so the stream can be
                    ' closed immediately afterwards.
                    oImage.CacheOption = BitmapCacheOption.OnLoad
                    oImage.StreamSource = oMemStream
                    oImage.EndInit()
                    Try
                        ' A frozen BitmapImage can be shared across threads and bindings without
                        ' change tracking.
                        If oImage.CanFreeze Then
                            oImage.Freeze()
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        oMemStream.Close()
                    Catch ex As Exception
                    End Try
                    Try
                        oMemStream.Dispose()
                    Catch ex As Exception
                    End Try
                    oMemStream = Nothing
                    ' The image is cached only after decoding succeeded. On any exception the id
                    ' stays uncached, and the check after this block reports the default.
                    moFolderIcons.Add(iIconId, oImage)
                Catch ex As Exception
                    If oMemStream IsNot Nothing Then
                        Try
                            oMemStream.Close()
                        Catch ex0 As Exception
                        End Try
                        Try
                            oMemStream.Dispose()
                        Catch ex0 As Exception
                        End Try
                        oMemStream = Nothing
                    End If
                End Try
            End If
        End If
        ' This catches the failed-decode path above, where no entry was added.
        If Not moFolderIcons.ContainsKey(iIconId) Then
            Return 1  'default
        End If
        Return iIconId
    End Function

    ''' <summary>
    ''' Stops the dpError timer and drops the reference so it cannot fire after the control is
    ''' discarded.
    ''' </summary>
    Public Sub KillMyTimers()
        If dpError IsNot Nothing Then
            dpError.Stop()
            dpError.Enabled = False
            dpError = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles a right-click on the tree. In multi-select mode it only opens the multi-select menu.
    ''' Otherwise it finds the DocFolderItem under the cursor and makes it the only selected folder.
    ''' It then configures every context-menu option for that folder and opens the options menu.
    ''' </summary>
    Private Sub tvFolders_MouseRightButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles tvFolders.MouseRightButtonUp
        Dim runItem As System.Windows.Documents.Run = Nothing
        Dim txtItem As System.Windows.Controls.TextBlock = Nothing
        Dim oSelectedItem As DocFolderItem = Nothing
        Dim oFolderList As List(Of DocFolderItem)
        Dim nSelectedFolderID As Integer

        ' Cleared first so a menu action never acts on the item from a previous right-click if
        ' this one returns early.
        tvOptions.Tag = Nothing 'this is the treeviewitem used when making menu selections

        If mbMultiSelectMode = True Then
            If Not mbSelectionOnlyMode Then
                ' The multi-select share entry is hidden rather than collapsed, so the menu keeps
                ' its layout.
                If ShowSharingOption = Visibility.Visible Then
                    tvFolderShareMultiNow.Visibility = Visibility.Visible
                Else
                    tvFolderShareMultiNow.Visibility = Visibility.Hidden
                End If
                Me.tvMultiSelectOptions.IsOpen = True
            End If
        Else
            Try
                ' The hit element can be a Run, TextBlock, Image or Grid from the item template.
                ' Each is tried in turn, and the folder is read from its DataContext.
                runItem = TryCast(e.OriginalSource, System.Windows.Documents.Run)
            Catch ex As Exception
            End Try
            If runItem IsNot Nothing Then
                Try
                    oSelectedItem = TryCast(runItem.DataContext, DocFolderItem)
                Catch ex As Exception
                End Try
            End If
            If oSelectedItem Is Nothing Then
                Try
                    txtItem = TryCast(e.OriginalSource, System.Windows.Controls.TextBlock)
                Catch ex As Exception
                End Try
                If txtItem IsNot Nothing Then
                    Try
                        oSelectedItem = TryCast(txtItem.DataContext, DocFolderItem)
                    Catch ex As Exception
                    End Try
                End If
            End If
            If oSelectedItem Is Nothing Then
                Dim oItem As System.Windows.Controls.Image = TryCast(e.OriginalSource, Image)
                If oItem IsNot Nothing Then
                    Try
                        oSelectedItem = TryCast(oItem.DataContext, DocFolderItem)
                    Catch ex As Exception
                    End Try
                End If
            End If
            If oSelectedItem Is Nothing Then
                Dim oItem As System.Windows.Controls.Grid = TryCast(e.OriginalSource, System.Windows.Controls.Grid)
                If oItem IsNot Nothing Then
                    Try
                        oSelectedItem = TryCast(oItem.DataContext, DocFolderItem)
                    Catch ex As Exception
                    End Try
                End If
            End If

            oFolderList = Nothing
            oFolderList = TryCast(Me.tvFolders.ItemsSource, List(Of DocFolderItem))
            If oFolderList Is Nothing Then Return
            If oFolderList.Count = 0 Then Return

            nSelectedFolderID = -1

            ' The SelectedItemChanged handler is detached while every container is deselected, so
            ' clearing the selection does not trigger folder-change logic. The loop also records
            ' the first folder whose container has keyboard focus.
            If Not Me.mbSelectionOnlyMode Then
                RemoveHandler tvFolders.SelectedItemChanged, AddressOf Me.tvFolders_SelectedItemChanged
                For Each kvp As KeyValuePair(Of Integer, DocFolderItem) In moFolderItems
                    If nSelectedFolderID = -1 Then
                        If moFolderContainers.Item(kvp.Key).IsFocused Then
                            nSelectedFolderID = moFolderItems.Item(kvp.Key).id
                        End If
                    End If
                    moFolderContainers.Item(kvp.Key).IsSelected = False
                Next
                AddHandler tvFolders.SelectedItemChanged, AddressOf Me.tvFolders_SelectedItemChanged
            End If


            ' A click that did not land on a folder's template element leaves nothing selected
            ' (outside selection-only mode) and opens no menu.
            If oSelectedItem Is Nothing Then Return

            'ensure folder under cursor is current
            RemoveHandler tvFolders.SelectedItemChanged, AddressOf Me.tvFolders_SelectedItemChanged
            ' In selection-only mode the deselect pass is done here instead, after the clicked
            ' item is known to be a folder.
            If mbSelectionOnlyMode Then
                For Each kvp As KeyValuePair(Of Integer, DocFolderItem) In moFolderItems
                    If nSelectedFolderID = -1 Then
                        If moFolderContainers.Item(kvp.Key).IsFocused Then
                            nSelectedFolderID = moFolderItems.Item(kvp.Key).id
                        End If
                    End If
                    moFolderContainers.Item(kvp.Key).IsSelected = False
                Next
            End If

            ' When the clicked folder already had focus, it is reselected with the handler still
            ' detached, so no selection-change work runs. A different folder is selected after
            ' reattaching, so the handler sees the change.
            If nSelectedFolderID = oSelectedItem.id Then
                'quick return to same folder...
                If oSelectedItem IsNot Nothing Then
                    If moFolderContainers.ContainsKey(oSelectedItem.id) Then
                        moFolderContainers.Item(oSelectedItem.id).IsSelected = True
                    End If
                End If
                AddHandler tvFolders.SelectedItemChanged, AddressOf Me.tvFolders_SelectedItemChanged
            Else
                AddHandler tvFolders.SelectedItemChanged, AddressOf Me.tvFolders_SelectedItemChanged
                If oSelectedItem IsNot Nothing Then
                    If moFolderContainers.ContainsKey(oSelectedItem.id) Then
                        moFolderContainers.Item(oSelectedItem.id).IsSelected = True
                    End If
                End If
            End If

            ' A deleted folder under a deleted parent gets no menu; only the topmost deleted
            ' folder offers Undo Delete.
            If oSelectedItem.IsDeleted Then
                If oSelectedItem.parent IsNot Nothing Then
                    If oSelectedItem.parent.IsDeleted Then
                        Return
                    Else
                        Me.tvDeleteOption.Visibility = Visibility.Collapsed
                        Me.tvUndoDeleteOption.Visibility = Visibility.Visible
                        Me.tvRenameOption.Visibility = Visibility.Collapsed
                        Me.tvAddOption.Visibility = Visibility.Collapsed
                    End If
                Else
                    Me.tvDeleteOption.Visibility = Visibility.Collapsed
                    Me.tvUndoDeleteOption.Visibility = Visibility.Visible
                    Me.tvRenameOption.Visibility = Visibility.Collapsed
                    Me.tvAddOption.Visibility = Visibility.Collapsed
                End If
            Else
                Me.tvUndoDeleteOption.Visibility = Visibility.Collapsed
                ' A parentless folder cannot be deleted; rename and add remain available.
                If oSelectedItem.parent Is Nothing Then 'cannot delete the 'root' folder.
                    Me.tvDeleteOption.Visibility = Visibility.Collapsed
                Else
                    Me.tvDeleteOption.Visibility = Visibility.Visible
                End If
                Me.tvRenameOption.Visibility = Visibility.Visible
                Me.tvAddOption.Visibility = Visibility.Visible
            End If

            Me.tvResetOption.Visibility = Visibility.Collapsed
            ' Reset is offered only on top-level folders in Matter mode.
            If MaintenanceMode = DocFolderMaintenanceMode.Matter Then
                If oSelectedItem.parent Is Nothing Then
                    Me.tvResetOption.Visibility = Visibility.Visible
                End If
            End If

            If Not mbSelectionOnlyMode Then
                If Me.tvFolderColourList.Visibility <> Visibility.Collapsed Then
                    Me.tvFolderColourList.Visibility = Visibility.Hidden
                End If

                ' The menu is anchored below the clicked element when it is a UIElement, and falls
                ' back to the mouse position otherwise.
                Dim uiItem As UIElement = TryCast(e.OriginalSource, UIElement)
                If uiItem IsNot Nothing Then
                    Me.tvOptions.PlacementTarget = uiItem
                    Me.tvOptions.Placement = Primitives.PlacementMode.Bottom
                Else
                    Me.tvOptions.PlacementTarget = Nothing
                    Me.tvOptions.Placement = Primitives.PlacementMode.Mouse
                End If
                Dim bPaste As Boolean = False
                ' Paste is shown only when a DocumentsToPaste handler sets the flag to True.
                RaiseEvent DocumentsToPaste(bPaste)
                If bPaste Then
                    Me.tvPasteOption.Visibility = Visibility.Visible
                Else
                    Me.tvPasteOption.Visibility = Visibility.Collapsed
                End If

                If IsAzure Then
                    If oSelectedItem Is Nothing Then
                        tvFolderRequestFilesAzure.Visibility = Visibility.Collapsed
                    Else
                        tvFolderRequestFilesAzure.Visibility = Visibility.Visible
                    End If
                End If

                ' With sharing disabled for all controls, every collaboration entry is collapsed
                ' regardless of the folder.
                If ShowSharingOption <> Visibility.Visible Then
                    tvCollaborationOption.Visibility = Visibility.Collapsed
                    tvFolderShare.Visibility = Visibility.Collapsed
                    tvFolderVisit.Visibility = Visibility.Collapsed
                    tvFolderPermissions.Visibility = Visibility.Collapsed
                    tvFolderLinkInvite.Visibility = Visibility.Collapsed
                Else
                    If oSelectedItem Is Nothing Then
                        Me.tvCollaborationOption.Visibility = Visibility.Collapsed
                        Me.tvFolderShare.Visibility = Visibility.Collapsed
                        Me.tvFolderVisit.Visibility = Visibility.Collapsed
                        Me.tvFolderPermissions.Visibility = Visibility.Collapsed
                        Me.tvFolderLinkInvite.Visibility = Visibility.Collapsed
                    Else
                        ' Id 0 is the "All" node, which has no collaboration options.
                        If oSelectedItem.id = 0 Then
                            'root node
                            Me.tvCollaborationOption.Visibility = Visibility.Collapsed
                            Me.tvFolderShare.Visibility = Visibility.Collapsed
                            Me.tvFolderVisit.Visibility = Visibility.Collapsed
                            Me.tvFolderPermissions.Visibility = Visibility.Collapsed
                            Me.tvFolderLinkInvite.Visibility = Visibility.Collapsed
                        Else
                            Me.tvCollaborationOption.Visibility = Visibility.Visible
                            ' Stamps the time the collaboration option was offered; StopMenuTimers
                            ' uses it to leave the flyouts visible for about two seconds.
                            mdtlastshow = Date.Now
                            ' The flags are compared case-sensitively with "Yes". The "no"
                            ' fallback used for missing columns, or any other value, counts as not
                            ' shared or not owned.
                            If oSelectedItem.FolderIsShared = "Yes" Then
                                Me.txtShareFolder.Visibility = Visibility.Collapsed
                                Me.imgDoShare.Visibility = Visibility.Collapsed
                                Me.txtLinkFolder.Visibility = Visibility.Collapsed
                                Me.imgDoLink.Visibility = Visibility.Collapsed
                                Me.txtUnShareFolder.Visibility = Visibility.Visible
                                Me.imgDoNotShare.Visibility = Visibility.Visible
                            Else
                                Me.txtShareFolder.Visibility = Visibility.Visible
                                Me.imgDoShare.Visibility = Visibility.Visible
                                Me.txtLinkFolder.Visibility = Visibility.Visible
                                Me.imgDoLink.Visibility = Visibility.Visible
                                Me.txtUnShareFolder.Visibility = Visibility.Collapsed
                                Me.imgDoNotShare.Visibility = Visibility.Collapsed
                            End If
                            Me.tvFolderLinkInvite.Visibility = Visibility.Collapsed
                            ' Visit, permissions, file requests and notifications are only offered
                            ' on folders owned by the user. The link invite also requires the
                            ' folder to be shared already.
                            If oSelectedItem.FolderIsOurs = "Yes" Then
                                Me.tvFolderVisit.Visibility = Visibility.Visible
                                Me.tvFolderPermissions.Visibility = Visibility.Visible
                                Me.gOwnFolderSeparator.Visibility = Visibility.Visible
                                Me.tvFolderRequestFiles.Visibility = Visibility.Visible
                                Me.tvFolderNotifyUsers.Visibility = Visibility.Visible
                                Me.gRequestAndNotificationSeparator.Visibility = Visibility.Visible
                                If oSelectedItem.FolderIsShared = "Yes" Then
                                    Me.tvFolderLinkInvite.Visibility = Visibility.Visible
                                End If
                            Else
                                Me.tvFolderVisit.Visibility = Visibility.Collapsed
                                Me.tvFolderPermissions.Visibility = Visibility.Collapsed
                                Me.gOwnFolderSeparator.Visibility = Visibility.Collapsed
                                Me.tvFolderRequestFiles.Visibility = Visibility.Collapsed
                                Me.tvFolderNotifyUsers.Visibility = Visibility.Collapsed
                                Me.gRequestAndNotificationSeparator.Visibility = Visibility.Collapsed
                            End If
                            Me.tvFolderShare.Visibility = Visibility.Visible
                        End If
                    End If
                End If

                Dim oTreeItem As System.Windows.Controls.TreeViewItem = Nothing
                Try
                    ' The container found for the folder is kept in the menu's Tag so menu
                    ' commands know which tree node to act on. It may be Nothing if lookup fails.
                    oTreeItem = GetTreeviewItem(Me.tvFolders, oSelectedItem)
                Catch ex As Exception
                    oTreeItem = Nothing
                End Try
                Me.tvOptions.Tag = oTreeItem 'can be Nothing
                ' Pending flyout timers are stopped before opening so a queued hide cannot close a
                ' flyout of the new menu.
                StopMenuTimers()
                Me.tvOptions.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recursively registers a folder and its container by id, and applies the expansion setting to
    ''' each child container. Dictionary.Add throws on an id that is already present, so both
    ''' dictionaries must be empty of this subtree before the walk.
    ''' </summary>
    Private Sub ListFolderItems(ByVal oTreeItem As System.Windows.Controls.TreeViewItem, ByVal oFolderItem As DocFolderItem)
        Me.moFolderContainers.Add(oFolderItem.id, oTreeItem)
        Me.moFolderItems.Add(oFolderItem.id, oFolderItem)
        Dim bExpand As Boolean = False
        If mbFullExpansionOverride Or KHCommonControls.SharedProc.GetUserSetting("StartDocFoldersExplanded", "False") = "True" Then
            bExpand = True
            ' ExpandSubtree generates the child containers. Without it, ContainerFromIndex can
            ' return Nothing for unexpanded children, and those branches are skipped and never
            ' registered.
            oTreeItem.ExpandSubtree()
        End If

        Dim nChildCount As Integer = oTreeItem.Items.Count
        Dim nChild As Integer
        Dim oLoadFolder As DocFolderItem = Nothing
        Dim oLoadTreeItem As System.Windows.Controls.TreeViewItem = Nothing
        For nChild = 0 To nChildCount - 1 Step 1
            oLoadFolder = Nothing
            oLoadTreeItem = Nothing
            oLoadFolder = TryCast(oTreeItem.Items.Item(nChild), DocFolderItem)
            oLoadTreeItem = TryCast(oTreeItem.ItemContainerGenerator.ContainerFromIndex(nChild), TreeViewItem)
            If oLoadFolder IsNot Nothing AndAlso oLoadTreeItem IsNot Nothing Then
                ListFolderItems(oLoadTreeItem, oLoadFolder)
                ' When the tree is not fully expanded, each registered child is collapsed again.
                If oLoadTreeItem.IsExpanded <> bExpand Then
                    oLoadTreeItem.IsExpanded = bExpand
                End If
            End If
        Next
    End Sub

#Region "Public Interface"

    ''' <summary>
    ''' Sets the displayed count on the folder with the given id, searching the whole tree. Nothing
    ''' happens if the tree has no list bound or no folder matches.
    ''' </summary>
    Public Sub UpdateDocumentCount(ByVal iFolderID As Integer, ByVal nCount As Integer)
        Dim oFolders As List(Of DocFolderItem) = Nothing
        Try
            ' If ItemsSource is not a List(Of DocFolderItem), the conversion throws, is swallowed,
            ' and the method returns.
            oFolders = Me.tvFolders.ItemsSource
        Catch ex As Exception
        End Try
        If oFolders Is Nothing Then Return
        Dim bFolderUpdated As Boolean = False
        UpdateDocumentCount(oFolders, iFolderID, nCount, bFolderUpdated)
    End Sub

#End Region

#Region "Performance Critical Taskpane Method"

    ''' <summary>
    ''' Searches one level completely before descending, then recurses into each folder's subfolders
    ''' in order. It stops at the first match, and only the first folder with a matching id is
    ''' updated. Example: for id 7 under 5 under the root, the top level misses, the root's
    ''' subfolders miss, and folder 5's subfolders match.
    ''' </summary>
    Private Sub UpdateDocumentCount(ByVal oFolders As List(Of DocFolderItem), _
                                    ByVal iFolderID As Integer, _
                                    ByVal nCount As Integer, _
                                    ByRef bFolderUpdated As Boolean)

        '== performance critical method: avoid anything outside the scope of the method call if possble ==


        For Each oFolder As DocFolderItem In oFolders
            If oFolder.id = iFolderID Then
                oFolder.DocumentCount = nCount
                bFolderUpdated = True
                Return
            End If
        Next
        For Each oFolder As DocFolderItem In oFolders
            ' The flag is reset before each branch so a result from an earlier branch cannot stop
            ' the loop early.
            bFolderUpdated = False
            UpdateDocumentCount(oFolder.SubFolders, iFolderID, nCount, bFolderUpdated)
            If bFolderUpdated Then Exit For
        Next
    End Sub

#End Region

End Class
