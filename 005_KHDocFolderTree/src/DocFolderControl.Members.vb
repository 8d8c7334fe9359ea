' KHDocFolderTree: the rest of DocFolderControl that its two code files and its hosts (003, 018) call: state, events and helpers.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class DocFolderControl

#Region " Events "
    Public Event GetTreeView(MaintenanceMode As DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet)
    Public Event GetFolderIcon(iIconId As Integer, ByRef oIconContent As Byte())
    Public Event SelectedFolderChanged(FolderID As Integer, FolderName As String, FolderPath As String)
    Public Event DocumentsToPaste(ByRef bPaste As Boolean)
    Public Event DocumentsPasted(iFolderID As Integer)
    Public Event DocumentsDropped(iFolderID As Integer, oDocs As Object, nOption As DocFolderDropOption)
    Public Event DirtyStatusChanged(bDirty As Boolean)
    Public Event MultiSelectChanged()
    Public Event FolderShareSync()
    Public Event ShareFolderID(oFolder As DocFolderItem)
    Public Event LinkFolderID(oFolder As DocFolderItem)
    Public Event LinkInviteFolderID(oFolder As DocFolderItem)
    Public Event ViewFolderInBrowser(oFolder As DocFolderItem)
    Public Event MaintainFolderPrivilegesInBrowser(oFolder As DocFolderItem)
    Public Event RequestFiles(oFolder As DocFolderItem)
    Public Event NotifyUsers(oFolder As DocFolderItem)
    Public Event SaveDocFolderTree(sXML As String, ByRef oData As DataSet)
    Public Event CheckResetRequest(ByRef bAnyNeedsReset As Boolean)
    Public Event DoReset()
#End Region

#Region " State "
    Private mbDirty As Boolean = False
    Private mbMultiSelectMode As Boolean = False
    Private mbSelectionOnlyMode As Boolean = False
    Private mbIncludeAllNode As Boolean = False
    Private Shared mbFileSharingEnabled As Boolean = False
    Private mbFullExpansionOverride As Boolean = False
    Private miFolderID As Integer = 0
    Private miMaintenanceMode As DocFolderMaintenanceMode = DocFolderMaintenanceMode.Matter
    Private msKey As String = String.Empty
    Private msDefaultRootName As String = "Documents"
    Private moFolderItems As New Dictionary(Of Integer, DocFolderItem)
    Private moFolderContainers As New Dictionary(Of Integer, TreeViewItem)
    Private moFolderIcons As Dictionary(Of Integer, Media.Imaging.BitmapImage)
    Private moFontFamily As FontFamily = SystemFonts.MessageFontFamily
    Private moWindowBackground As Brush = SystemColors.WindowBrush
    Private mdFontSize As Double = SystemFonts.MessageFontSize
    Private mnDefaultTextBoxHeight As Double = Double.NaN
    Private mnDocumentButtonUsed As DocFolderDocumentDragDropButton = DocFolderDocumentDragDropButton.LeftButton
    Private mdtlastshow As Date = Nothing
    Private mdtDragStarted As Date = Nothing
    ''' <summary>
    ''' The highest folder id in the tree; new folders take the ids above it.
    ''' </summary>
    Private mMax As Integer = 0

    Private WithEvents dpError As System.Windows.Forms.Timer
    Private dtHideCollab As System.Windows.Forms.Timer
    Private dtHideFolderColours As System.Windows.Forms.Timer
    Private tmShowCollab As System.Windows.Forms.Timer
    Private tmShowFolderColours As System.Windows.Forms.Timer
#End Region

    ''' <summary>
    ''' True when the documents are kept in Azure blob storage (setting UseAzureBlobStorage).
    ''' </summary>
    Private ReadOnly Property IsAzure As Boolean
        Get
            Dim bAzure As Boolean = False
            Try
                bAzure = CBool(KHCommonControls.SharedProc.GetConfigurationSetting("UseAzureBlobStorage", "False"))
            Catch
            End Try
            Return bAzure
        End Get
    End Property

    ''' <summary>
    ''' The folder selected in the tree, or Nothing.
    ''' </summary>
    Public ReadOnly Property SelectedFolder As DocFolderItem
        Get
            Return TryCast(tvFolders.SelectedItem, DocFolderItem)
        End Get
    End Property

    ''' <summary>
    ''' Selects the folder with this id when the tree holds it; otherwise the selection stays.
    ''' </summary>
    Public Sub SelectFolderId(ByVal iFolderID As Integer)
        If moFolderContainers IsNot Nothing AndAlso moFolderContainers.ContainsKey(iFolderID) Then
            moFolderContainers.Item(iFolderID).IsSelected = True
            moFolderContainers.Item(iFolderID).BringIntoView()
        End If
    End Sub

    ''' <summary>
    ''' The names from the top-level folder down to this one, joined with "\".
    ''' </summary>
    Friend Shared Function FolderPath(oFolder As DocFolderItem) As String
        Dim sPath As String = oFolder.foldername
        Dim oParent As DocFolderItem = oFolder.parent
        While oParent IsNot Nothing
            sPath = oParent.foldername & "\" & sPath
            oParent = oParent.parent
        End While
        Return sPath
    End Function

    Private Sub tvFolders_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Dim oFolder As DocFolderItem = TryCast(e.NewValue, DocFolderItem)
        If oFolder Is Nothing Then Return
        RaiseEvent SelectedFolderChanged(oFolder.id, oFolder.foldername, FolderPath(oFolder))
    End Sub

    ''' <summary>
    ''' Gives every loaded folder the current multi-select and selection-only modes, clears the
    ''' ticks outside multi-select mode, and keeps mMax at the highest id loaded.
    ''' </summary>
    Private Sub SetMultiSelect()
        If moFolderItems Is Nothing Then Return
        For Each oFolder As DocFolderItem In moFolderItems.Values
            oFolder.MultiSelectEnabled = mbMultiSelectMode
            oFolder.SelectionOnlyMode = mbSelectionOnlyMode
            If Not mbMultiSelectMode Then oFolder.IsMultiSelected = False
            If oFolder.id > mMax Then mMax = oFolder.id
        Next
    End Sub

    ''' <summary>
    ''' Finds the generated TreeViewItem of a folder at any depth, or Nothing.
    ''' </summary>
    Private Function GetTreeviewItem(oParent As ItemsControl, oItem As Object) As TreeViewItem
        If oParent Is Nothing OrElse oItem Is Nothing Then Return Nothing
        Dim oContainer As TreeViewItem = TryCast(oParent.ItemContainerGenerator.ContainerFromItem(oItem), TreeViewItem)
        If oContainer IsNot Nothing Then Return oContainer
        For i As Integer = 0 To oParent.Items.Count - 1
            Dim oChild As TreeViewItem = TryCast(oParent.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
            oContainer = GetTreeviewItem(oChild, oItem)
            If oContainer IsNot Nothing Then Return oContainer
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads what is dragged and the folder under the pointer. A folder may go onto any other live
    ''' folder that is not inside it; a top-level folder stays where it is. Documents (any other
    ''' data) may go onto any live folder. Sets the drag effect and returns whether the drop is
    ''' allowed.
    ''' </summary>
    Private Function DragDropCheckSourceAndTarget(sender As Object, e As DragEventArgs, ByRef oFromFolder As DocFolderItem, ByRef oFolderOver As DocFolderItem, ByRef oDocs As Object) As Boolean
        Dim bOK As Boolean = False
        oFromFolder = Nothing
        oFolderOver = Nothing
        oDocs = Nothing
        If Not mbSelectionOnlyMode AndAlso Not mbMultiSelectMode Then
            Dim oElement As FrameworkElement = TryCast(sender, FrameworkElement)
            If oElement IsNot Nothing Then oFolderOver = TryCast(oElement.DataContext, DocFolderItem)
            If oFolderOver IsNot Nothing AndAlso Not oFolderOver.IsDeleted Then
                If e.Data.GetDataPresent(GetType(DocFolderItem)) Then
                    oFromFolder = TryCast(e.Data.GetData(GetType(DocFolderItem)), DocFolderItem)
                    If oFromFolder IsNot Nothing AndAlso oFromFolder.parent IsNot Nothing AndAlso Not oFromFolder.IsDeleted AndAlso oFolderOver IsNot oFromFolder.parent AndAlso Not (mbIncludeAllNode AndAlso oFolderOver.id = 0) Then
                        bOK = True
                        Dim oUp As DocFolderItem = oFolderOver
                        While oUp IsNot Nothing
                            If oUp Is oFromFolder Then bOK = False
                            oUp = oUp.parent
                        End While
                    End If
                Else
                    oDocs = e.Data
                    bOK = True
                End If
            End If
        End If
        If bOK Then
            e.Effects = If(oFromFolder Is Nothing, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link, DragDropEffects.Move)
        Else
            e.Effects = DragDropEffects.None
        End If
        e.Handled = True
        Return bOK
    End Function

    ''' <summary>
    ''' Moves the folder under the target folder and reloads the tree.
    ''' </summary>
    Private Sub DropFolder(oFromFolder As DocFolderItem, oFolderOver As DocFolderItem)
        Dim oFolders As List(Of DocFolderItem) = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
        If oFolders Is Nothing OrElse oFromFolder.parent Is Nothing Then Return
        oFromFolder.parent.SubFolders.Remove(oFromFolder)
        oFromFolder.parent = oFolderOver
        oFolderOver.SubFolders.Add(oFromFolder)

        tvFolders.ItemsSource = New List(Of DocFolderItem)
        mbDirty = True
        LoadItems(oFolders)
        SelectFolderId(oFromFolder.id)
    End Sub

    ''' <summary>
    ''' Hands the dropped documents to the host, which files them in the folder.
    ''' </summary>
    Private Sub DropDocuments(oFolderOver As DocFolderItem, oDocs As Object, nOption As DocFolderDropOption)
        If oFolderOver Is Nothing Then Return
        RaiseEvent DocumentsDropped(oFolderOver.id, oDocs, nOption)
    End Sub

    Private Sub DropMenuChoice(nOption As DocFolderDropOption)
        Dim oDFDD As DocFolderDropContainer = TryCast(tvDrop.Tag, DocFolderDropContainer)
        tvDrop.IsOpen = False
        tvDrop.Tag = Nothing
        If oDFDD IsNot Nothing Then DropDocuments(oDFDD.oDFOver, oDFDD.oDocs, nOption)
    End Sub

    Private Sub tvDropMoveClicked(sender As Object, e As Input.MouseButtonEventArgs)
        DropMenuChoice(DocFolderDropOption.Move)
    End Sub

    Private Sub tvDropCopyClicked(sender As Object, e As Input.MouseButtonEventArgs)
        DropMenuChoice(DocFolderDropOption.Copy)
    End Sub

    Private Sub tvDropLinkClicked(sender As Object, e As Input.MouseButtonEventArgs)
        DropMenuChoice(DocFolderDropOption.Link)
    End Sub

    Private Sub tvFolderRequestFilesClicked(sender As Object, e As Input.MouseButtonEventArgs)
        For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
            If kvpCont.Value.IsSelected Then
                FolderRequestFiles(moFolderItems.Item(kvpCont.Key))
                Exit For
            End If
        Next
        StopMenuTimers()
        tvOptions.IsOpen = False
    End Sub

    Private Sub tvFolderNotifyUsersClicked(sender As Object, e As Input.MouseButtonEventArgs)
        For Each kvpCont As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
            If kvpCont.Value.IsSelected Then
                FolderNotifyUsers(moFolderItems.Item(kvpCont.Key))
                Exit For
            End If
        Next
        StopMenuTimers()
        tvOptions.IsOpen = False
    End Sub

End Class
