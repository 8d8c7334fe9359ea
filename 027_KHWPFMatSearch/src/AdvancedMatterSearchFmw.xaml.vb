Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml

''' <summary>
''' The case search window shown by MatSearch.AdvancedMatterSearchForFramework.
''' </summary>
Partial Public Class AdvancedMatterSearchFmw
    Inherits Window

    ''' <summary>
    ''' The handler a search runs for when the caller passes none; callers set it before each search.
    ''' </summary>
    Public Shared msCurrentHandler As String = String.Empty

    ''' <summary>
    ''' Raised only by PickChoice, with the picked choice's ButtonOption text, when that choice has
    ''' RequestAction set; it fires before SelectedMatter is assigned and before the window closes.
    ''' </summary>
    Friend Event RequestAction(sActionRequest As String)

    Private ReadOnly msHandler As String
    ''' <summary>
    ''' The caller's own choice objects, not a copy: PickChoice rewrites their Selected and
    ''' DefaultOption flags, so the caller reads the outcome from its list. The constructor loops
    ''' over it, so it must not be Nothing.
    ''' </summary>
    Private ReadOnly moChoices As List(Of MatterSearchChoice)
    ''' <summary>
    ''' Sent as closed="Y" or closed="N" in every search request.
    ''' </summary>
    Private ReadOnly mbIncludeClosed As Boolean
    ''' <summary>
    ''' Gates the folder tree: it is shown, reloaded on selection, and read into DocumentFolders on
    ''' a pick only when this is True.
    ''' </summary>
    Private ReadOnly mbUseDocFolders As Boolean

    ''' <summary>
    ''' Set only by PickChoice just before DialogResult = True, so it stays Nothing when the window
    ''' is cancelled.
    ''' </summary>
    Friend Property SelectedMatter As MatterListEntry
    ''' <summary>
    ''' Filled only with document folders on: a selectedfolders element holding at most one folder
    ''' element.
    ''' </summary>
    Friend Property DocumentFolders As XmlDocument

    ''' <summary>
    ''' Builds the window, then runs the first search straight away, so the list already shows
    ''' matches for sSearchText when the window opens.
    ''' </summary>
    Friend Sub New(sHandler As String, sSearchText As String, sPrompt As String, oChoices As List(Of MatterSearchChoice),
                   bIncludeClosed As Boolean, bUseDocFolders As Boolean, bFileSharing As Boolean, sDocFolderRootName As String)
        InitializeComponent()
        msHandler = If(sHandler, String.Empty)
        moChoices = oChoices
        mbIncludeClosed = bIncludeClosed
        mbUseDocFolders = bUseDocFolders

        Title = "Select " & Globals.CaseLabel
        gcCode.Header = Globals.CaseLabel
        gcName.Header = Globals.ClientLabel
        If Not String.IsNullOrEmpty(sPrompt) Then
            tbPrompt.Text = sPrompt
            tbPrompt.Visibility = Visibility.Visible
        End If
        tbSearch.Text = If(sSearchText, String.Empty)

        ' One button per choice, before Cancel; the default choice answers Enter.
        For Each oChoice As MatterSearchChoice In moChoices
            Dim oButton As New Button With {.Content = oChoice.ButtonOption, .Tag = oChoice, .MinWidth = 75,
                                            .Margin = New Thickness(0, 0, 6, 0), .IsDefault = oChoice.DefaultOption}
            AddHandler oButton.Click, AddressOf Choice_Click
            ' Inserting at Count - 1 puts each button just before the last child, Cancel, keeping
            ' the choices' order. With only Cancel present, the first choice goes to index 0; the
            ' second is inserted at 1, still before Cancel.
            spChoices.Children.Insert(spChoices.Children.Count - 1, oButton)
        Next

        If mbUseDocFolders Then
            dfControl.Visibility = Visibility.Visible
            dfControl.SelectionOnlyMode = True
            dfControl.DefaultRootName = sDocFolderRootName
            dfControl.MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.Matter
            dfControl.FileSharingEnabled = bFileSharing
            ' The tree starts empty until a case is selected.
            dfControl.Clear()
        End If

        RunSearch()
    End Sub

    ''' <summary>
    ''' Lists the cases that ky_NETSPXMLMatterSearch2 finds for the search text (at most 500).
    ''' </summary>
    Private Sub RunSearch()
        ' A fresh list on each search; it replaces ItemsSource even after a failure, so an error
        ' leaves the list empty.
        Dim lstMatters As New List(Of MatterListEntry)
        Dim oData As GalvoNix.KHData = Nothing
        Dim oDS As DataSet = Nothing
        Try
            oData = New GalvoNix.KHData
            Dim oParam As New OleDbParameter("@Search", OleDbType.VarWChar, -1)
            oParam.Value = SearchXml(tbSearch.Text.Trim)
            oDS = oData.FillDataSet("[dbo].[ky_NETSPXMLMatterSearch2]", New OleDbParameter() {oParam})
            ' Only the first table is read, and each row must have Code, Name and Description
            ' columns.
            If oDS IsNot Nothing AndAlso oDS.Tables.Count > 0 Then
                For Each oRow As DataRow In oDS.Tables(0).Rows
                    lstMatters.Add(New MatterListEntry With {.Matter = oRow.Item("Code").ToString,
                                                             .Name = oRow.Item("Name").ToString,
                                                             .Description = oRow.Item("Description").ToString})
                Next
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "The " & Globals.CaseLabel & " search failed: " & ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Warning)
        Finally
            ' Both are disposed whether or not the search failed.
            If oDS IsNot Nothing Then oDS.Dispose()
            If oData IsNot Nothing Then oData.Dispose()
        End Try
        lvMatters.ItemsSource = lstMatters
        ' A single match is selected at once, which with folders on raises SelectionChanged and
        ' loads that case's tree.
        If lstMatters.Count = 1 Then
            lvMatters.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' The search request in the form the procedure reads (as DocumentSelector sends it).
    ''' </summary>
    Private Function SearchXml(sSearch As String) As String
        Dim oXml As New XmlDocument
        Dim oSearch As XmlElement = oXml.CreateElement("search")
        oSearch.SetAttribute("closed", If(mbIncludeClosed, "Y", "N"))
        oSearch.SetAttribute("orderby", String.Empty)
        oSearch.SetAttribute("order", "ASC")
        ' Caps the rows the procedure returns.
        oSearch.SetAttribute("howmany", "500")
        oSearch.SetAttribute("handler", msHandler)
        oSearch.SetAttribute("which", "2")
        ' SetAttribute escapes characters such as & and quotes when OuterXml is built, so any
        ' search text gives well-formed XML.
        oSearch.SetAttribute("search", sSearch)
        oSearch.SetAttribute("departmentfilter", String.Empty)
        oSearch.SetAttribute("worktypefilter", String.Empty)
        oSearch.SetAttribute("filecolourfilter", String.Empty)
        oXml.AppendChild(oSearch)
        Return oXml.OuterXml
    End Function

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        RunSearch()
    End Sub

    Private Sub tbSearch_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles tbSearch.PreviewKeyDown
        If e.Key = Key.Enter Then
            ' Marking the key handled in the preview stage keeps Enter from also reaching the rest
            ' of the window, such as the default choice button.
            e.Handled = True
            RunSearch()
        End If
    End Sub

    ''' <summary>
    ''' With document folders on, the tree shows the selected case's folders.
    ''' </summary>
    Private Sub lvMatters_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvMatters.SelectionChanged
        If Not mbUseDocFolders Then Return
        Dim oMatter As MatterListEntry = TryCast(lvMatters.SelectedItem, MatterListEntry)
        ' No selection, as after a new search, empties the tree.
        If oMatter Is Nothing Then
            dfControl.Clear()
        Else
            ' FolderID is reset before the tree is pointed at the new case and reloaded.
            dfControl.FolderID = 0
            dfControl.KeyValue = oMatter.Matter
            dfControl.ReloadTreeview()
        End If
    End Sub

    ''' <summary>
    ''' Fills the ByRef oDS with the case's folder tree, keyed by sKey. There is no Catch, so a
    ''' failure reaches the control after oData is disposed.
    ''' </summary>
    Private Sub dfControl_GetTreeView(MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As DataSet) Handles dfControl.GetTreeView
        Dim oData As New GalvoNix.KHData
        Try
            Dim oParam As New OleDbParameter("@matter", OleDbType.VarChar, 20)
            oParam.Value = sKey
            oDS = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetMatterDocFolderTree]", New OleDbParameter() {oParam})
        Finally
            oData.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' A double-click picks the case with the default choice (or the first one).
    ''' </summary>
    Private Sub lvMatters_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvMatters.MouseDoubleClick
        ' A double-click does nothing without a selected case or without any choices.
        If lvMatters.SelectedItem Is Nothing OrElse moChoices.Count = 0 Then Return
        ' The first choice flagged DefaultOption wins, else the first choice. With A and B where B
        ' is the default, B is picked; with no default, A is.
        Dim oChoice As MatterSearchChoice = moChoices.Find(Function(o) o.DefaultOption)
        PickChoice(If(oChoice, moChoices(0)))
    End Sub

    Private Sub Choice_Click(sender As Object, e As RoutedEventArgs)
        PickChoice(CType(CType(sender, Button).Tag, MatterSearchChoice))
    End Sub

    ''' <summary>
    ''' Needs a selected case. The picked choice becomes the only Selected and DefaultOption one.
    ''' </summary>
    Private Sub PickChoice(oChoice As MatterSearchChoice)
        Dim oMatter As MatterListEntry = TryCast(lvMatters.SelectedItem, MatterListEntry)
        ' Without a selection the window stays open and no choice flags change.
        If oMatter Is Nothing Then
            MessageBox.Show(Me, "Please select a " & Globals.CaseLabel & " from the list.", Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return
        End If
        ' Afterwards exactly one choice is both Selected and DefaultOption.
        For Each oItem As MatterSearchChoice In moChoices
            oItem.Selected = oItem Is oChoice
            oItem.DefaultOption = oItem Is oChoice
        Next
        ' Raised before SelectedMatter is set, so handlers still see its earlier value.
        If oChoice.RequestAction Then
            RaiseEvent RequestAction(oChoice.ButtonOption)
        End If

        SelectedMatter = oMatter
        If mbUseDocFolders Then
            ' A folder not saved yet (the new root of a case without folders) is not returned.
            Dim oXml As New XmlDocument
            Dim oRoot As XmlElement = oXml.CreateElement("selectedfolders")
            oXml.AppendChild(oRoot)
            Dim oFolder As KHDocFolderTree.DocFolderItem = dfControl.SelectedFolder
            ' Only a saved folder with a positive id is returned; otherwise selectedfolders stays
            ' empty.
            If oFolder IsNot Nothing AndAlso Not oFolder.IsNew AndAlso oFolder.id > 0 Then
                Dim oElement As XmlElement = oXml.CreateElement("folder")
                oElement.SetAttribute("id", oFolder.id.ToString)
                oElement.SetAttribute("name", oFolder.foldername)
                oRoot.AppendChild(oElement)
            End If
            DocumentFolders = oXml
        End If
        ' Setting DialogResult closes a window opened with ShowDialog and makes that call return
        ' True.
        DialogResult = True
    End Sub

End Class
