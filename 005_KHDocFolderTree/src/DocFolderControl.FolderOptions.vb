' Handles the folder tree's menu actions, saving and drag-and-drop. LoadItems binds a list of root
' DocFolderItem objects to tvFolders, recreates the id-keyed item and container dictionaries, and
' sets the expansion state of each root. The menu handlers find the selected folder by scanning
' moFolderContainers, then either edit the model (rename, add, delete, undelete) or raise an event
' for the host. After an edit they close the popup and rebuild the tree: ItemsSource is set to an
' empty list, then LoadItems is called with the same root list. SaveChanges flattens the model
' into XML for the host, and the drag handlers send drops to folder or document logic or open a
' popup that offers drop choices.
Imports System.Xml
Imports System.Threading
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Documents
Imports KHCommonControls

Partial Public Class DocFolderControl
    Inherits UserControl

#Region " Loading "

#Region " Public Methods "
    ''' <summary>
    ''' Only top-level items are visited here. A root is skipped when its item is not a
    ''' DocFolderItem, or when ContainerFromIndex returns no TreeViewItem for it. ListFolderItems is
    ''' given each root container and its item.
    ''' </summary>
    Public Sub LoadItems(oFolders As List(Of DocFolderItem))

        tvFolders.ItemsSource = oFolders

        ' New dictionaries are created on every load, so entries from an earlier binding do not
        ' remain. Other handlers index both dictionaries by folder id.
        moFolderItems = New Dictionary(Of Integer, DocFolderItem)
        moFolderContainers = New Dictionary(Of Integer, TreeViewItem)

        Dim nCount As Integer = tvFolders.Items.Count
        For i As Integer = 0 To nCount - 1
            Dim oFolder As DocFolderItem = Nothing
            Dim oContainer As TreeViewItem = Nothing
            oFolder = TryCast(tvFolders.Items(i), DocFolderItem)
            oContainer = TryCast(tvFolders.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
            If Not oFolder Is Nothing AndAlso Not oContainer Is Nothing Then
                ListFolderItems(oContainer, oFolder)

                Dim bExpand As Boolean = False
                ' Or evaluates both operands, so the user setting is read even when the override
                ' is set. The setting key is used exactly as spelled.
                If mbFullExpansionOverride Or SharedProc.GetUserSetting("StartDocFoldersExplanded", "False") = "True" Then
                    bExpand = True
                End If

                ' When bExpand is False, an expanded root is collapsed. Every rebuild therefore
                ' resets roots to collapsed unless the override or the setting applies.
                If oContainer.IsExpanded <> bExpand Then
                    oContainer.IsExpanded = bExpand
                End If

                If bExpand Then
                    ' ExpandSubtree opens every descendant, not just the root.
                    oContainer.ExpandSubtree()
                End If

            End If
        Next

        ' Callers set mbDirty to True before calling LoadItems, so this event reports the state
        ' after the edit.
        RaiseEvent DirtyStatusChanged(mbDirty)

        ' Multi-select setup runs only after the containers have been regenerated, and
        ' MultiSelectChanged follows it.
        SetMultiSelect()
        RaiseEvent MultiSelectChanged()
    End Sub
#End Region

#End Region

#Region " Tree View Options for Folders "
    ''' <summary>
    ''' Acts on the first selected container in dictionary order. The modal FolderNameWindow takes
    ''' its background, font and text box height from this control. The tree is marked dirty and
    ''' rebuilt even when the dialog is cancelled. When nothing is selected, only the menu is
    ''' closed.
    ''' </summary>
    Private Sub tvRenameClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If kvpCont.Value.IsSelected Then
                    Dim oFolders As List(Of DocFolderItem) = Nothing
                    ' The rebuild reuses the list that LoadItems bound. If ItemsSource is not that
                    ' kind of list, or is empty, the handler returns without closing the menu.
                    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
                    If oFolders Is Nothing Then Exit Sub
                    If oFolders.Count = 0 Then Exit Sub

                    Dim oFolder As DocFolderItem = moFolderItems.Item(kvpCont.Key)
                    Dim oNewFolder As New FolderNameWindow(oFolder.foldername)
                    oNewFolder.Background = moWindowBackground
                    oNewFolder.FontFamily = moFontFamily
                    oNewFolder.FontSize = mdFontSize
                    oNewFolder.tbFolderName.Height = mnDefaultTextBoxHeight
                    oNewFolder.Owner = Window.GetWindow(Me)
                    oNewFolder.ShowDialog()
                    If Not oNewFolder.Cancelled Then oFolder.foldername = oNewFolder.FolderName
                    oNewFolder = Nothing

                    StopMenuTimers()
                    tvOptions.IsOpen = False

                    ' Setting a dependency property to the same object raises no change. An empty
                    ' list is therefore bound first, so that LoadItems regenerates the containers
                    ' from the edited model.
                    tvFolders.ItemsSource = New List(Of DocFolderItem)
                    mbDirty = True
                    LoadItems(oFolders)
                    Exit Sub
                End If
            Next
            StopMenuTimers()
            tvOptions.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' The host receives the id of the selected folder. Paste logic lives entirely in the
    ''' DocumentsPasted handler.
    ''' </summary>
    Private Sub tvPasteClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            StopMenuTimers()
            tvOptions.IsOpen = False
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If kvpCont.Value.IsSelected Then
                    RaiseEvent DocumentsPasted(kvpCont.Key)
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds a child to the selected folder, rebuilds the tree, selects the new node and opens the
    ''' name dialog, then rebuilds again so that the chosen name is shown.
    ''' </summary>
    Private Sub tvAddClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If kvpCont.Value.IsSelected Then
                    Dim oFolders As List(Of DocFolderItem) = Nothing
                    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
                    If oFolders Is Nothing Then Exit Sub
                    If oFolders.Count = 0 Then Exit Sub

                    Dim oFolder As DocFolderItem = moFolderItems.Item(kvpCont.Key)
                    Dim oNewFolder As New DocFolderItem()
                    oNewFolder.MultiSelectEnabled = mbMultiSelectMode
                    oNewFolder.SelectionOnlyMode = SelectionOnlyMode
                    ' The new id is one past the current mMax, for example 58 when mMax is 57.
                    ' IsNew marks the folder for SaveChanges and for outright removal if it is
                    ' deleted later.
                    mMax += 1
                    oNewFolder.id = mMax
                    oNewFolder.IsDeleted = False
                    oNewFolder.IsNew = True
                    oNewFolder.parent = oFolder
                    oNewFolder.foldername = "(New Folder)"
                    oNewFolder.FolderIconName = "FolderIconYellow"
                    oFolder.SubFolders.Add(oNewFolder)

                    StopMenuTimers()
                    tvOptions.IsOpen = False

                    tvFolders.ItemsSource = New List(Of DocFolderItem)
                    mbDirty = True
                    LoadItems(oFolders)

                    ' Selection uses the container dictionary that LoadItems just rebuilt, not
                    ' containers from before the rebind.
                    If moFolderItems.ContainsKey(oNewFolder.id) Then
                        moFolderContainers.Item(oNewFolder.id).IsSelected = True
                    End If

                    Dim oNewFolders As New FolderNameWindow(oNewFolder.foldername)
                    oNewFolders.Background = moWindowBackground
                    oNewFolders.FontFamily = moFontFamily
                    oNewFolders.FontSize = mdFontSize
                    oNewFolders.tbFolderName.Height = mnDefaultTextBoxHeight
                    oNewFolders.Owner = Window.GetWindow(Me)
                    oNewFolders.ShowDialog()
                    If Not oNewFolders.Cancelled Then oNewFolder.foldername = oNewFolders.FolderName
                    oNewFolders = Nothing

                    ' The second rebuild shows the name chosen in the dialog. It also runs when
                    ' the dialog is cancelled, and the folder then keeps "(New Folder)".
                    tvFolders.ItemsSource = New List(Of DocFolderItem)
                    mbDirty = True
                    LoadItems(oFolders)
                    Exit Sub
                End If
            Next
            StopMenuTimers()
            tvOptions.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' FindAndDeleteFolder does its own rebuild, so this handler only closes the menu afterwards.
    ''' </summary>
    Private Sub tvDeleteClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If kvpCont.Value.IsSelected Then
                    FindAndDeleteFolder(moFolderItems.Item(kvpCont.Key))

                    StopMenuTimers()
                    tvOptions.IsOpen = False
                    Exit Sub
                End If
            Next
            StopMenuTimers()
            tvOptions.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' FolderShare rebuilds the tree, so the folder is reselected by its id once the new containers
    ''' exist.
    ''' </summary>
    Private Sub tvFolderShareClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If kvpCont.Value.IsSelected Then
                    FolderShare(moFolderItems.Item(kvpCont.Key))

                    StopMenuTimers()
                    tvOptions.IsOpen = False

                    SelectFolderId(kvpCont.Key)

                    Exit Sub
                End If
            Next
            StopMenuTimers()
            tvOptions.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Shares every multi-selected folder whose FolderIsShared is exactly "No". Refresh is turned
    ''' off for each folder, so the tree reloads once at the end. Folders with IsNew set are skipped
    ''' inside FolderShare. The handler then leaves multi-select mode and raises FolderShareSync.
    ''' </summary>
    Private Sub tvFolderShareMultiNowClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If moFolderItems.Item(kvpCont.Key).IsMultiSelected AndAlso moFolderItems.Item(kvpCont.Key).FolderIsShared = "No" Then
                    FolderShare(moFolderItems.Item(kvpCont.Key), False)
                End If
            Next
            StopMenuTimers()

            tvMultiSelectOptions.IsOpen = False
            tvOptions.IsOpen = False
            MultiSelectMode = False
            IncludeAllNode = True

            ReloadTreeview()

            RaiseEvent FolderShareSync()
        End If
    End Sub

    ''' <summary>
    ''' Both properties are set before ReloadTreeview, so the reload reflects the multi-select
    ''' layout.
    ''' </summary>
    Private Sub tvFolderShareMultiClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then

            MultiSelectMode = True
            IncludeAllNode = False

            ReloadTreeview()

            StopMenuTimers()
            tvOptions.IsOpen = False

        End If
    End Sub

    ''' <summary>
    ''' Reverses the settings of tvFolderShareMultiClicked and reloads.
    ''' </summary>
    Private Sub tvUndoMultiSelectClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then

            MultiSelectMode = False
            IncludeAllNode = True

            ReloadTreeview()

            StopMenuTimers()
            tvMultiSelectOptions.IsOpen = False

        End If
    End Sub

    ''' <summary>
    ''' FolderLink rebuilds the tree, so the saved key is used to reselect the folder.
    ''' </summary>
    Private Sub tvFolderLinkClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If kvpCont.Value.IsSelected Then
                    FolderLink(moFolderItems.Item(kvpCont.Key))

                    StopMenuTimers()
                    tvOptions.IsOpen = False

                    SelectFolderId(kvpCont.Key)

                    Exit Sub
                End If
            Next
            StopMenuTimers()
            tvOptions.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' FolderLinkInvite reselects the folder itself after its rebuild.
    ''' </summary>
    Private Sub tvFolderLinkInviteClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If kvpCont.Value.IsSelected Then
                    FolderLinkInvite(moFolderItems.Item(kvpCont.Key))

                    StopMenuTimers()
                    tvOptions.IsOpen = False

                    Exit Sub
                End If
            Next
            StopMenuTimers()
            tvOptions.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Needs no selection; it only forwards the request to the host.
    ''' </summary>
    Private Sub tvFolderShareSyncClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            StopMenuTimers()
            tvOptions.IsOpen = False

            RaiseEvent FolderShareSync()
        End If
    End Sub

    ''' <summary>
    ''' No rebuild happens on this path, so the current selection stays as it is.
    ''' </summary>
    Private Sub tvFolderVisitClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If kvpCont.Value.IsSelected Then
                    FolderVisit(moFolderItems.Item(kvpCont.Key))

                    StopMenuTimers()
                    tvOptions.IsOpen = False

                    Exit Sub
                End If
            Next
            StopMenuTimers()
            tvOptions.IsOpen = False
        End If
    End Sub

    Private Sub tvFolderMaintainClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If kvpCont.Value.IsSelected Then
                    FolderPrivileges(moFolderItems.Item(kvpCont.Key))

                    StopMenuTimers()
                    tvOptions.IsOpen = False

                    Exit Sub
                End If
            Next
            StopMenuTimers()
            tvOptions.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' DoReset is raised only if bAnyNeedsReset is True once CheckResetRequest has been raised.
    ''' </summary>
    Private Sub tvResetClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            Dim bAnyNeedsReset As Boolean = False
            StopMenuTimers()
            tvOptions.IsOpen = False
            RaiseEvent CheckResetRequest(bAnyNeedsReset)
            If bAnyNeedsReset Then
                RaiseEvent DoReset()
            End If
        End If
    End Sub
#End Region


#Region " Tree View Options for Documents "
    ''' <summary>
    ''' Folders with IsNew set are ignored. Passing False for bWithRefresh lets batch callers raise
    ''' the share event for many folders and rebuild only once.
    ''' </summary>
    Private Sub FolderShare(oFI As DocFolderItem, bWithRefresh As Boolean)
        If Not oFI Is Nothing AndAlso oFI.IsNew = False Then
            Dim oFolders As List(Of DocFolderItem) = Nothing
            oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
            If oFolders Is Nothing OrElse oFolders.Count = 0 Then Return

            ShareExistingFolder(oFI)

            If bWithRefresh Then
                tvFolders.ItemsSource = New List(Of DocFolderItem)
                mbDirty = True
                LoadItems(oFolders)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Single-folder callers always get the rebuild.
    ''' </summary>
    Private Sub FolderShare(oFI As DocFolderItem)
        FolderShare(oFI, True)
    End Sub

    Private Sub FolderLink(oFI As DocFolderItem)
        If Not oFI Is Nothing AndAlso oFI.IsNew = False Then
            Dim oFolders As List(Of DocFolderItem) = Nothing
            oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
            If oFolders Is Nothing OrElse oFolders.Count = 0 Then Return

            LinkExistingFolder(oFI)

            tvFolders.ItemsSource = New List(Of DocFolderItem)
            mbDirty = True
            LoadItems(oFolders)
        End If
    End Sub

    Private Sub FolderLinkInvite(oFI As DocFolderItem)
        If Not oFI Is Nothing AndAlso oFI.IsNew = False Then
            Dim oFolders As List(Of DocFolderItem) = Nothing
            oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
            If oFolders Is Nothing OrElse oFolders.Count = 0 Then Return

            LinkInviteExistingFolder(oFI)

            tvFolders.ItemsSource = New List(Of DocFolderItem)
            mbDirty = True
            LoadItems(oFolders)

            SelectFolderId(oFI.id)
        End If
    End Sub

    ''' <summary>
    ''' Opening the folder is left to the host, and the tree is not rebuilt.
    ''' </summary>
    Private Sub FolderVisit(oFI As DocFolderItem)
        If Not oFI Is Nothing AndAlso oFI.IsNew = False Then
            Dim oFolders As List(Of DocFolderItem) = Nothing
            oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
            If oFolders Is Nothing OrElse oFolders.Count = 0 Then Return

            ViewExistingFolderInBrowser(oFI)
        End If
    End Sub

    Private Sub FolderPrivileges(oFI As DocFolderItem)
        If Not oFI Is Nothing AndAlso oFI.IsNew = False Then
            Dim oFolders As List(Of DocFolderItem) = Nothing
            oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
            If oFolders Is Nothing OrElse oFolders.Count = 0 Then Return

            MaintainExistingFolderPrivilegesInBrowser(oFI)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same guards as the other actions: no null folder, no IsNew folder, and a non-empty
    ''' bound list.
    ''' </summary>
    Private Sub FolderRequestFiles(oFI As DocFolderItem)
        If Not oFI Is Nothing AndAlso oFI.IsNew = False Then
            Dim oFolders As List(Of DocFolderItem) = Nothing
            oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
            If oFolders Is Nothing OrElse oFolders.Count = 0 Then Return

            ExistingFolderRequestFiles(oFI)
        End If
    End Sub

    Private Sub FolderNotifyUsers(oFI As DocFolderItem)
        If Not oFI Is Nothing AndAlso oFI.IsNew = False Then
            Dim oFolders As List(Of DocFolderItem) = Nothing
            oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
            If oFolders Is Nothing OrElse oFolders.Count = 0 Then Return

            ExistingFolderNotifyUsers(oFI)
        End If
    End Sub

    ''' <summary>
    ''' A folder with IsNew set is removed from the model outright, by searching below every root.
    ''' An existing folder is only flagged, together with its descendants, so that SaveChanges can
    ''' send deletefolder as True. An existing root (parent Nothing) is left alone, and the method
    ''' returns without a rebuild.
    ''' </summary>
    Private Sub FindAndDeleteFolder(oFI As DocFolderItem)
        If oFI Is Nothing Then Exit Sub

        Dim oFolders As List(Of DocFolderItem) = Nothing
        oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
        If oFolders Is Nothing OrElse oFolders.Count = 0 Then Exit Sub

        If oFI.IsNew Then
            For Each oFolder As DocFolderItem In oFolders
                DeleteNewFolderFrom(oFolder, oFI)
            Next
        Else
            If oFI.parent Is Nothing Then Exit Sub
            DeleteExistingFolder(oFI)
        End If

        tvFolders.ItemsSource = New List(Of DocFolderItem)
        mbDirty = True
        LoadItems(oFolders)
    End Sub

    ''' <summary>
    ''' Removes every occurrence of oFI found below oFolder. After RemoveAt the next item moves into
    ''' slot i, so i is not advanced and nCount shrinks. For example, in [A, X, B], removing X at i
    ''' = 1 leaves [A, B] with nCount 2, and B is checked next at i = 1. Items in the root list are
    ''' not compared themselves; only their subfolders are.
    ''' </summary>
    Private Sub DeleteNewFolderFrom(oFolder As DocFolderItem, oFI As DocFolderItem)
        If oFolder Is Nothing Then Exit Sub
        Dim nCount As Integer = oFolder.SubFolders.Count
        Dim i As Integer = 0
        While i < nCount
            If oFolder.SubFolders.Item(i) Is oFI Then
                oFolder.SubFolders.RemoveAt(i)
                nCount -= 1
            Else
                DeleteNewFolderFrom(oFolder.SubFolders.Item(i), oFI)
                i += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Children with IsNew set are removed rather than flagged. Such a child sits at index i, and
    ''' DeleteNewFolderFrom removes it there, so i stays put while nCount drops. Existing children
    ''' are flagged recursively.
    ''' </summary>
    Private Sub DeleteExistingFolder(oFolder As DocFolderItem)
        oFolder.IsDeleted = True
        Dim nCount As Integer = oFolder.SubFolders.Count
        Dim i As Integer = 0
        While i < nCount
            Dim oFI As DocFolderItem = oFolder.SubFolders.Item(i)
            If oFI.IsNew Then
                DeleteNewFolderFrom(oFolder, oFI)
                nCount -= 1
            Else
                DeleteExistingFolder(oFI)
                i += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' These wrappers only pass the model item to the host through events and do not touch the
    ''' tree.
    ''' </summary>
    Private Sub ShareExistingFolder(oFolder As DocFolderItem)
        RaiseEvent ShareFolderID(oFolder)
    End Sub

    Private Sub LinkExistingFolder(oFolder As DocFolderItem)
        RaiseEvent LinkFolderID(oFolder)
    End Sub

    Private Sub LinkInviteExistingFolder(oFolder As DocFolderItem)
        RaiseEvent LinkInviteFolderID(oFolder)
    End Sub

    Private Sub ViewExistingFolderInBrowser(oFolder As DocFolderItem)
        RaiseEvent ViewFolderInBrowser(oFolder)
    End Sub

    Private Sub MaintainExistingFolderPrivilegesInBrowser(oFolder As DocFolderItem)
        RaiseEvent MaintainFolderPrivilegesInBrowser(oFolder)
    End Sub

    Private Sub ExistingFolderRequestFiles(oFolder As DocFolderItem)
        RaiseEvent RequestFiles(oFolder)
    End Sub
    Private Sub ExistingFolderNotifyUsers(oFolder As DocFolderItem)
        RaiseEvent NotifyUsers(oFolder)
    End Sub

    ''' <summary>
    ''' Clears IsDeleted on the selected folder only. Descendants flagged by DeleteExistingFolder
    ''' keep their flag.
    ''' </summary>
    Private Sub tvUndoDeleteClicked(sender As Object, e As MouseButtonEventArgs)
        If CheckMaintainable() Then
            For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
                If kvpCont.Value.IsSelected Then
                    Dim oFolders As List(Of DocFolderItem) = Nothing
                    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
                    If oFolders Is Nothing Then Exit Sub
                    If oFolders.Count = 0 Then Exit Sub

                    moFolderItems.Item(kvpCont.Key).IsDeleted = False

                    StopMenuTimers()
                    tvOptions.IsOpen = False

                    tvFolders.ItemsSource = New List(Of DocFolderItem)
                    mbDirty = True
                    LoadItems(oFolders)

                    Exit Sub
                End If
            Next
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Sends the whole tree as XML through SaveDocFolderTree. The host may return a DataSet through
    ''' the second argument.
    ''' </summary>
    Public Sub SaveChanges()
        Dim oFolders As List(Of DocFolderItem) = Nothing
        oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
        If oFolders Is Nothing OrElse oFolders.Count = 0 Then Return

        Dim oXML As New XmlDocument()
        Dim oRootElement As XmlElement = oXML.CreateElement("folders")
        oXML.AppendChild(oRootElement)

        Dim nCount As Integer = oFolders.Count
        For i As Integer = 0 To nCount - 1
            AppendFolderXML(oXML, oRootElement, oFolders.Item(i))
        Next

        Dim oData As DataSet = Nothing
        RaiseEvent SaveDocFolderTree(oXML.OuterXml, oData)

        'we need ID for a NEW top level folder which won't be returned 
        'when sharing an existing top level folder because that id is already known and not returned 
        If Not oData Is Nothing Then
            ' Every level is checked first, so a missing table, "id" column or row leaves
            ' miFolderID unchanged.
            If Not oData.Tables Is Nothing AndAlso oData.Tables.Count > 0 AndAlso Not oData.Tables(0).Columns Is Nothing AndAlso oData.Tables(0).Columns.Contains("id") AndAlso Not oData.Tables(0).Rows Is Nothing AndAlso oData.Tables(0).Rows.Count > 0 Then
                miFolderID = CInt(oData.Tables(0).Rows(0).Item("id"))
            End If
            Try
                ' Any exception from Dispose is ignored, so cleanup cannot stop the save.
                oData.Dispose()
            Catch ex As Exception

            End Try
            oData = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Every folder is appended directly under the root, in pre-order, so nesting is carried only
    ''' by the parent attribute, with 0 for roots. For example, root 5 with child 58 gives folder
    ''' id=5 parent=0 followed by folder id=58 parent=5. Folders flagged as deleted are still
    ''' written.
    ''' </summary>
    Private Sub AppendFolderXML(oXML As XmlDocument, oRoot As XmlElement, oFolder As DocFolderItem)
        Dim oE As XmlElement = oXML.CreateElement("folder")
        oRoot.AppendChild(oE)
        Dim oA As XmlAttribute = oXML.CreateAttribute("id")
        oA.Value = oFolder.id.ToString
        oE.Attributes.SetNamedItem(oA)

        oA = oXML.CreateAttribute("parent")
        If oFolder.parent Is Nothing Then
            oA.Value = "0"
        Else
            oA.Value = oFolder.parent.id.ToString
        End If
        oE.Attributes.SetNamedItem(oA)

        oA = oXML.CreateAttribute("foldername")
        oA.Value = oFolder.foldername.ToString
        oE.Attributes.SetNamedItem(oA)

        oA = oXML.CreateAttribute("foldericon")
        ' The icon is written as FolderIconId, not as FolderIconName.
        oA.Value = oFolder.FolderIconId.ToString
        oE.Attributes.SetNamedItem(oA)

        oA = oXML.CreateAttribute("newfolder")
        ' Boolean ToString writes "True" or "False".
        oA.Value = oFolder.IsNew.ToString
        oE.Attributes.SetNamedItem(oA)

        oA = oXML.CreateAttribute("deletefolder")
        oA.Value = oFolder.IsDeleted.ToString
        oE.Attributes.SetNamedItem(oA)

        ' The shared and ours attributes are left out when empty, rather than written as blank
        ' values.
        If Not String.IsNullOrEmpty(oFolder.FolderIsShared) Then
            oA = oXML.CreateAttribute("shared")
            oA.Value = oFolder.FolderIsShared
            oE.Attributes.SetNamedItem(oA)
        End If

        If Not String.IsNullOrEmpty(oFolder.FolderIsOurs) Then
            oA = oXML.CreateAttribute("ours")
            oA.Value = oFolder.FolderIsOurs
            oE.Attributes.SetNamedItem(oA)
        End If

        Dim nCount = oFolder.SubFolders.Count
        For i As Integer = 0 To nCount - 1
            AppendFolderXML(oXML, oRoot, oFolder.SubFolders.Item(i))
        Next
    End Sub

    ''' <summary>
    ''' A drag starts only when neither selection-only nor multi-select mode is on. The dragged data
    ''' is the DocFolderItem itself, and the start time is stored in mdtDragStarted.
    ''' </summary>
    Private Sub TryDrag(sender As Object, e As MouseButtonEventArgs)
        If Not mbSelectionOnlyMode AndAlso Not mbMultiSelectMode Then
            Dim tb As TextBlock = Nothing
            tb = TryCast(sender, TextBlock)
            If Not tb Is Nothing Then
                Dim oFI As DocFolderItem = Nothing
                oFI = TryCast(tb.DataContext, DocFolderItem)
                If Not oFI Is Nothing Then
                    mdtDragStarted = Date.Now

                    DragDrop.DoDragDrop(tb, oFI, DragDropEffects.Move)
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any running timer is stopped and replaced, so a new message always gets a full interval.
    ''' Because dpError is handled through Handles, each new instance is wired to dpError_Tick.
    ''' Enabled starts the 1000 ms countdown.
    ''' </summary>
    Private Sub SetTimedError(sError As String)
        If Not dpError Is Nothing Then
            dpError.Stop()
            dpError.Enabled = False
            dpError = Nothing
        End If
        gError.Visibility = Visibility.Visible
        tbError.Text = sError
        dpError = New System.Windows.Forms.Timer()
        dpError.Interval = 1000
        dpError.Enabled = True
    End Sub

    ''' <summary>
    ''' The first tick stops and releases the timer, so the error panel is hidden about one second
    ''' after SetTimedError.
    ''' </summary>
    Private Sub dpError_Tick(sender As Object, e As EventArgs) Handles dpError.Tick
        If Not dpError Is Nothing Then
            dpError.Stop()
            dpError.Enabled = False
            dpError = Nothing
        End If
        gError.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Runs the same source and target check used at drop time. The output values are discarded
    ''' here.
    ''' </summary>
    Private Sub CheckDrag(sender As Object, e As DragEventArgs)
        Dim oFromFolder As DocFolderItem = Nothing
        Dim oFolderOver As DocFolderItem = Nothing
        Dim oDocs As Object = Nothing
        DragDropCheckSourceAndTarget(sender, e, oFromFolder, oFolderOver, oDocs)
    End Sub

    ''' <summary>
    ''' A dragged folder goes to DropFolder. A document drag with the left button is moved at once.
    ''' Any other button opens the tvDrop popup and stores the target and documents in its Tag for
    ''' the popup's handlers.
    ''' </summary>
    Private Sub CheckDrop(sender As Object, e As DragEventArgs)

        Dim oFolderOver As DocFolderItem = Nothing
        Dim oFromFolder As DocFolderItem = Nothing
        Dim oDocs As Object = Nothing
        If DragDropCheckSourceAndTarget(sender, e, oFromFolder, oFolderOver, oDocs) Then
            If Not oFolderOver Is Nothing Then

                Dim oDFDD As DocFolderDropContainer

                If Not oFromFolder Is Nothing Then
                    DropFolder(oFromFolder, oFolderOver)
                    Exit Sub
                End If

                If mnDocumentButtonUsed = DocFolderDocumentDragDropButton.LeftButton Then
                    DropDocuments(oFolderOver, oDocs, DocFolderDropOption.Move)
                    Exit Sub
                Else
                    oDFDD = New DocFolderDropContainer
                    oDFDD.oDFOver = oFolderOver
                    oDFDD.oDocs = oDocs

                    tvDrop.Tag = oDFDD

                    Dim oUI As UIElement = TryCast(sender, UIElement)

                    tbDropCopy.FontWeight = FontWeights.Normal
                    tbDropLink.FontWeight = FontWeights.Normal

                    ' Move and link start visible. If the selected folder is the drop target, move
                    ' and link are hidden and copy is shown in bold. If the selected folder has id
                    ' 0, move is hidden and link is shown in bold.
                    tvDropMove.Visibility = Visibility.Visible
                    tvDropLink.Visibility = Visibility.Visible
                    For Each kvpCont As KeyValuePair(Of Integer, DocFolderItem) In moFolderItems
                        If moFolderContainers.Item(kvpCont.Key).IsSelected Then
                            If moFolderItems.Item(kvpCont.Key) Is oFolderOver Then
                                tvDropLink.Visibility = Visibility.Collapsed
                                tbDropCopy.FontWeight = FontWeights.Bold
                                tvDropMove.Visibility = Visibility.Collapsed
                            End If
                            If moFolderItems.Item(kvpCont.Key).id = 0 Then
                                tbDropLink.FontWeight = FontWeights.Bold
                                tvDropMove.Visibility = Visibility.Collapsed
                            End If
                        End If
                    Next

                    ' The popup opens below the element that received the drop, or at the mouse
                    ' position when the sender is not a UIElement.
                    If Not oUI Is Nothing Then
                        tvDrop.PlacementTarget = oUI
                        tvDrop.Placement = Controls.Primitives.PlacementMode.Bottom
                    Else
                        tvDrop.PlacementTarget = Nothing
                        tvDrop.Placement = Controls.Primitives.PlacementMode.Mouse
                    End If
                    tvDrop.IsOpen = True
                End If
            End If
        End If
    End Sub

End Class
