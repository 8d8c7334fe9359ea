' A modal WPF window lets the user pick a case and then one of its documents, and returns that
' document in SelectedDocument with DialogResult True. The constructor fills the code-width text
' and the recent-cases list from stored procedures. Choosing a case by selection, double-click or
' advanced search fills the msSelected fields and enables the documents tab. Switching to that tab
' runs PrepareDocumentsTab, and one-shot DispatcherTimers then reload the folder tree and debounce
' typing and folder changes before ListDocuments runs. Window geometry, pin states and the
' list/preview split live in a registry subkey from GetDSW, restored on activation and rewritten
' on moves, resizes, drags and pin changes.
Option Explicit On

Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls


Imports System.ComponentModel
Imports System.IO
Imports System.Data

Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Net.Mail

Partial Friend Class DocumentSelectorWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Win32 window-style access used by DisableMinimizeButton; GWL_Style selects the style value
    ''' and the WS_ constants are bits within it.
    ''' </summary>
    Private Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal prmlngWindowHandle As Integer, ByVal prmlngIndex As Integer) As Integer
    Private Declare Function SetWindowLong Lib "user32.dll" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    Private Const WS_SYSMENU As Integer = &H80000
    Private Const GWL_Style As Integer = (-16)

    ''' <summary>
    ''' The case currently chosen, set by the recent-cases selection, its double-click or the
    ''' advanced search, and read by ListDocuments and dfControl_GetTreeView; cleared when the user
    ''' returns to the cases tab.
    ''' </summary>
    Private msSelectedMatter As String = String.Empty
    Private msSelectedClientName As String = String.Empty
    Private msSelectedDescription As String = String.Empty

    ''' <summary>
    ''' One-shot timer that defers the folder tree reload; PrepareDocumentsTab discards any pending
    ''' one before creating a new one.
    ''' </summary>
    Private dtReloadDocFolder As DispatcherTimer

    ''' <summary>
    ''' Set by the caller before showing the window and passed unchanged to every document listing.
    ''' </summary>
    Public Property DoListDocumentType As DSDocumentListItem.ListDocumentType

    ''' <summary>
    ''' The window's result, set only by a document double-click just before DialogResult becomes
    ''' True.
    ''' </summary>
    Public Property SelectedDocument As DSDocumentListItem = Nothing

    ''' <summary>
    ''' Sets the labels, then uses one data object for two queries: the code-width text and up to
    ''' 500 matters from a search for the logged-in handler. Each query's failure is swallowed,
    ''' leaving the default widths or an empty list.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ZenroTro.PreviewControl.CanHTML5Dispose = True

        ' Replaces the word Case in the tab header with the configured label.
        tiCases.Header = tiCases.Header.ToString.Replace("Case", KHWPFMatSearch.Globals.CaseLabel)
        tbSelectedCaseLabel.Text = KHWPFMatSearch.Globals.CaseLabel & ":"

        'Set the codes width
        Dim odata As GalvoNix.KHData = Nothing
        ' If the data object cannot be created, neither the width text nor the recent-cases list
        ' is set.
        Try
            odata = New GalvoNix.KHData
        Catch
        End Try
        If odata IsNot Nothing Then
            ' Defaults used when the first query is skipped, fails or returns too few tables.
            Dim sClCodeWidth As String = "WWWWWW"
            Dim sMatNumWidth As String = "0000"

            Dim oHandler As OleDbParameter = Nothing
            Try
                oHandler = New OleDbParameter("@LoginHandlerCode", OleDbType.VarChar, 10)
                ' The first query runs only for a logged-in handler; with no handler the defaults
                ' stand.
                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                    oHandler.Value = ComponentLogon.LogonHandler.sHandler
                Else
                    oHandler = Nothing
                End If
            Catch
                oHandler = Nothing
            End Try
            Dim oparams As OleDbParameter() = Nothing
            If oHandler IsNot Nothing Then
                oparams = New OleDbParameter() {oHandler}
            End If
            If oparams IsNot Nothing Then
                Dim oDataSet As DataSet = Nothing
                Try
                    oDataSet = odata.FillDataSet("[dbo].[ky_NETWizFetchMatterWizardData]", oparams)
                Catch ex As Exception

                End Try
                If oDataSet IsNot Nothing Then
                    If oDataSet.Tables IsNot Nothing Then
                        ' More than ten tables are needed because the widths come from tables 9
                        ' and 10. Each width is cut from a ten-character run, so MaxCLCode 4 and
                        ' MaxMatNum 6 give the text WWWW/000000.
                        If oDataSet.Tables.Count > 10 Then
                            If oDataSet.Tables(9).Rows IsNot Nothing AndAlso oDataSet.Tables(9).Rows.Count > 0 Then
                                sClCodeWidth = "WWWWWWWWWW".Substring(0, CInt(oDataSet.Tables(9).Rows(0).Item("MaxCLCode")))
                            End If
                            If oDataSet.Tables(10).Rows IsNot Nothing AndAlso oDataSet.Tables(10).Rows.Count > 0 Then
                                sMatNumWidth = "0000000000".Substring(0, CInt(oDataSet.Tables(10).Rows(0).Item("MaxMatNum")))
                            End If
                        End If
                    End If
                    Try
                        oDataSet.Dispose()
                    Catch
                    End Try
                    oDataSet = Nothing
                End If
            End If
            tbCodeWidth.Text = sClCodeWidth & "/" & sMatNumWidth

            'Set the recently opened cases
            Dim lstOpenedMatters As New List(Of MatterItem)
            Try
                Dim sXMLRecentMats As String = String.Empty
                ' Search request as one XML element; the handler value has its single quotes
                ' doubled before it goes into the attribute.
                sXMLRecentMats = "<search closed=""N"" orderby=""" & "" & """ order=""" & "ASC" & """ howmany=""" & "500" & """ handler=""" & ComponentLogon.LogonHandler.sHandler.Replace("'", "''") & """ which=""" & "2" & """ search=""" & "" & """ departmentfilter=""" & "" & """ worktypefilter=""" & "" & """ filecolourfilter=""" & "" & """ />"

                Dim oXMLParam As New OleDbParameter("@Search", OleDbType.VarWChar, -1)
                oXMLParam.Value = sXMLRecentMats

                ' oparams is reused for the second query, replacing the handler parameter.
                oparams = New OleDbParameter() {oXMLParam}
                Dim oDataSet As DataSet = Nothing
                Try
                    oDataSet = odata.FillDataSet("[dbo].[ky_NETSPXMLMatterSearch2]", oparams)
                Catch ex As Exception

                End Try
                If oDataSet IsNot Nothing Then
                    If oDataSet.Tables IsNot Nothing Then
                        If oDataSet.Tables.Count > 0 Then
                            If oDataSet.Tables(0).Rows IsNot Nothing Then
                                ' A row whose values cannot be cast to String throws to the outer
                                ' Catch; matters added before that row are still shown.
                                For Each oRow As DataRow In oDataSet.Tables(0).Rows
                                    Dim oMatter As New MatterItem
                                    oMatter.Code = CType(oRow.Item("Code"), String)
                                    oMatter.Name = CType(oRow.Item("Name"), String)
                                    oMatter.Description = CType(oRow.Item("Description"), String)
                                    lstOpenedMatters.Add(oMatter)
                                Next
                            End If
                        End If
                    End If
                    Try
                        oDataSet.Dispose()
                    Catch
                    End Try
                    oDataSet = Nothing
                End If
            Catch ex As Exception

            End Try
            lvRecentCases.ItemsSource = lstOpenedMatters

            Try
                odata.Dispose()
            Catch
            End Try
            odata = Nothing
        End If

    End Sub


    ''' <summary>
    ''' ORing and then subtracting clears the minimize bit whatever its prior state: if it was set,
    ''' OR keeps it and the subtraction removes it; if it was clear, OR sets it first, so the
    ''' subtraction never borrows from other bits. WindowInteropHelper.Handle is zero until the
    ''' window's source exists, which holds by the time Activated fires.
    ''' </summary>
    Private Sub DisableMinimizeButton(ByVal oWin As Window)
        Dim wih As New WindowInteropHelper(oWin)
        Dim W As IntPtr = wih.Handle
        Dim WindowStyle As Integer = GetWindowLong(W, GWL_Style)
        WindowStyle = WindowStyle Or WS_MINIMIZEBOX
        WindowStyle = WindowStyle - WS_MINIMIZEBOX
        Call SetWindowLong(W, GWL_Style, WindowStyle)
    End Sub

    ''' <summary>
    ''' Restartable debounce timer for document listing; StartListDocumentsTimer replaces it and its
    ''' tick stops it, so it fires at most once per start.
    ''' </summary>
    Private WithEvents dtSearchDocuments As DispatcherTimer
    ''' <summary>
    ''' When True the folder tree stays open; loaded on activation and flipped by
    ''' ToggleDocFolderPin.
    ''' </summary>
    Private mbDocFoldersPinned As Boolean = False

    ''' <summary>
    ''' Returns the window's settings subkey under the application key, opened writable or created
    ''' when absent. The parent is closed here and the caller owns the returned key; if both
    ''' attempts fail the result is Nothing.
    ''' </summary>
    Private Function GetDSW() As Microsoft.Win32.RegistryKey
        Dim oParent As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        Dim oDSW As Microsoft.Win32.RegistryKey = Nothing
        Try
            oDSW = oParent.OpenSubKey("DocumentSelectorWindow", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception

        End Try
        If oDSW Is Nothing Then
            Try
                oDSW = oParent.CreateSubKey("DocumentSelectorWindow")
            Catch
            End Try
        End If
        Try
            oParent.Close()
        Catch
        End Try
        Return oDSW
    End Function

    ''' <summary>
    ''' Runs on every activation, so pin states and saved geometry are reapplied each time the
    ''' window becomes active.
    ''' </summary>
    Private Sub DocumentSelectorWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        DisableMinimizeButton(Me)

        'Restore DocFolders pinned status
        Dim oDSW As Microsoft.Win32.RegistryKey = GetDSW()
        ' Pin flags are stored as True/False text; a value CBool cannot parse leaves the current
        ' flag unchanged.
        Dim sDFP As String = CType(oDSW.GetValue("DocFoldersPinned", "False"), String)
        Try
            mbDocFoldersPinned = CBool(sDFP)
        Catch
        End Try

        'Restore DocPreviewpinned status
        Dim sDPP As String = CType(oDSW.GetValue("PreviewPinned", "False"), String)
        Try
            pvPreview.Pinned = CBool(sDPP)
        Catch
        End Try

        'Restore window status
        Dim sMaxed As String = CType(oDSW.GetValue("Maximized", String.Empty), String)
        ' Geometry is restored only when a Maximized value exists.
        ' DocumentSelectorWindow_SizeChanged deletes all five values and writes them back only
        ' while the window overlaps some screen, so a window saved fully off-screen keeps its XAML
        ' position.
        If Not String.IsNullOrEmpty(sMaxed) Then
            Dim lngScrLeft As Integer = 0
            Dim lngScrTop As Integer = 0
            Dim lngScrWidth As Integer = 0
            Dim lngscrHeight As Integer = 0
            Try
                lngScrLeft = CInt(oDSW.GetValue("Left", "0"))
            Catch
            End Try
            Try
                lngScrTop = CInt(oDSW.GetValue("Top", "0"))
            Catch
            End Try
            Try
                lngScrWidth = CInt(oDSW.GetValue("Width", "0"))
            Catch
            End Try
            Try
                lngscrHeight = CInt(oDSW.GetValue("Height", "0"))
            Catch
            End Try

            ' The saved rectangle is first clamped to the primary work area if it overlaps it:
            ' with a work area of 0,0 to 1920x1040 and saved Left -50, Top 10, Width 2000, Height
            ' 500, Left becomes 0 and Width 1920.
            Dim oWorkingArea As System.Drawing.Rectangle = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea
            If oWorkingArea.Left <= (lngScrLeft + lngScrWidth) And (oWorkingArea.Right >= lngScrLeft) And oWorkingArea.Top <= (lngScrTop + lngscrHeight) And (oWorkingArea.Bottom >= lngScrTop) Then
                If lngScrLeft < oWorkingArea.Left Then
                    lngScrLeft = oWorkingArea.Left
                End If
                If lngScrTop < oWorkingArea.Top Then
                    lngScrTop = oWorkingArea.Top
                End If
                If lngScrWidth > (oWorkingArea.Right - lngScrLeft) Then
                    lngScrWidth = oWorkingArea.Right - lngScrLeft
                End If
                If lngscrHeight > (oWorkingArea.Bottom - lngScrTop) Then
                    lngscrHeight = oWorkingArea.Bottom - lngScrTop
                End If
            End If
            ' Every screen the rectangle overlaps then applies the same clamp, in AllScreens
            ' order, to the already adjusted values; the primary screen is checked again here.
            For Each oScr As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                Dim oScreen As System.Windows.Forms.Screen = oScr
                oWorkingArea = oScreen.WorkingArea
                If oWorkingArea.Left <= (lngScrLeft + lngScrWidth) And (oWorkingArea.Right >= lngScrLeft) And oWorkingArea.Top <= (lngScrTop + lngscrHeight) And (oWorkingArea.Bottom >= lngScrTop) Then
                    If lngScrLeft < oWorkingArea.Left Then
                        lngScrLeft = oWorkingArea.Left
                    End If
                    If lngScrTop < oWorkingArea.Top Then
                        lngScrTop = oWorkingArea.Top
                    End If
                    If lngScrWidth > (oWorkingArea.Right - lngScrLeft) Then
                        lngScrWidth = oWorkingArea.Right - lngScrLeft
                    End If
                    If lngscrHeight > (oWorkingArea.Bottom - lngScrTop) Then
                        lngscrHeight = oWorkingArea.Bottom - lngScrTop
                    End If
                End If
            Next
            Me.Left = lngScrLeft
            Me.Top = lngScrTop
            ' A maximized window gets only its position before maximizing; otherwise the clamped
            ' size is applied as well.
            If sMaxed = "True" Then
                Me.WindowState = WindowState.Maximized
            Else
                Me.Height = lngscrHeight
                Me.Width = lngScrWidth
            End If
        End If
        Try
            oDSW.Close()
        Catch
        End Try
        ' The size and location handlers are attached only after the saved geometry has been applied.
        RemoveHandler Me.SizeChanged, AddressOf DocumentSelectorWindow_SizeChanged
        AddHandler Me.SizeChanged, AddressOf DocumentSelectorWindow_SizeChanged
        RemoveHandler Me.LocationChanged, AddressOf DocumentSelectorWindow_LocationChanged
        AddHandler Me.LocationChanged, AddressOf DocumentSelectorWindow_LocationChanged
    End Sub

    ''' <summary>
    ''' Moves are saved exactly like resizes; the save never reads its event args, so Nothing is
    ''' passed.
    ''' </summary>
    Private Sub DocumentSelectorWindow_LocationChanged(sender As Object, e As EventArgs)
        DocumentSelectorWindow_SizeChanged(sender, Nothing)
    End Sub

    ''' <summary>
    ''' Clears all saved geometry, then writes the current bounds back once for each screen whose
    ''' work area they overlap. The same values may be written several times, and nothing is written
    ''' when the window touches no screen.
    ''' </summary>
    Private Sub DocumentSelectorWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Dim oDSW As Microsoft.Win32.RegistryKey = GetDSW()
        Try
            oDSW.DeleteValue("Left")
        Catch
        End Try
        Try
            oDSW.DeleteValue("Top")
        Catch
        End Try
        Try
            oDSW.DeleteValue("Height")
        Catch
        End Try
        Try
            oDSW.DeleteValue("Width")
        Catch
        End Try
        Try
            oDSW.DeleteValue("Maximized")
        Catch
        End Try
        For Each oScr As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
            Dim oWorkingArea As System.Drawing.Rectangle = oScr.WorkingArea
            If oWorkingArea.Left <= (Me.Left + Me.Width) And (oWorkingArea.Right >= Me.Left) And oWorkingArea.Top <= (Me.Top + Me.Height) And (oWorkingArea.Bottom >= Me.Top) Then
                oDSW.SetValue("Left", Me.Left.ToString, Microsoft.Win32.RegistryValueKind.String)
                oDSW.SetValue("Top", Me.Top.ToString, Microsoft.Win32.RegistryValueKind.String)
                oDSW.SetValue("Width", Me.Width.ToString, Microsoft.Win32.RegistryValueKind.String)
                oDSW.SetValue("Height", Me.Height.ToString, Microsoft.Win32.RegistryValueKind.String)
                ' Stored as True/False text; DocumentSelectorWindow_Activated maximizes only on
                ' the exact text True.
                If Me.WindowState = WindowState.Maximized Then
                    oDSW.SetValue("Maximized", "True")
                Else
                    oDSW.SetValue("Maximized", "False")
                End If
            End If
        Next
        Try
            oDSW.Close()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Finds the clicked matter through the DataContext of the element actually hit, reached by
    ''' late binding after checking that the property exists; a double-click on empty list space
    ''' yields no MatterItem and does nothing.
    ''' </summary>
    Private Sub lvRecentCases_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvRecentCases.MouseDoubleClick
        Dim oSelectedCase As MatterItem = Nothing
        If e.OriginalSource IsNot Nothing Then
            If e.OriginalSource.[GetType]().GetProperty("DataContext") IsNot Nothing Then
                Try
                    oSelectedCase = TryCast(e.OriginalSource.DataContext, MatterItem)
                Catch
                End Try
            End If
        End If

        If oSelectedCase IsNot Nothing Then
            msSelectedMatter = oSelectedCase.Code
            msSelectedDescription = oSelectedCase.Description
            msSelectedClientName = oSelectedCase.Name

            tbSelectedCase.Text = oSelectedCase.Code
            tbSelectedCaseDescription.Text = msSelectedClientName.Trim & " / " & msSelectedDescription.Trim
            oSelectedCase = Nothing
            tiDocuments.IsEnabled = True
            ' The search box is cleared while the cases tab is still selected, so
            ' tbSearch_TextChanged queues no listing; the tab switch then runs PrepareDocumentsTab
            ' through tabMain_SelectionChanged.
            tbSearch.Text = String.Empty
            tabMain.SelectedItem = tiDocuments
        End If

    End Sub

    Private Sub lvRecentCases_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvRecentCases.SelectionChanged
        ' The documents tab is disabled first, so any selection other than exactly one case leaves
        ' it unavailable; in that case the stored matter fields keep their last values.
        tiDocuments.IsEnabled = False
        If lvRecentCases IsNot Nothing AndAlso lvRecentCases.SelectedItems IsNot Nothing AndAlso lvRecentCases.SelectedItems.Count = 1 Then
            Dim oSelectedCase As MatterItem = CType(lvRecentCases.SelectedItem, MatterItem)
            If oSelectedCase IsNot Nothing Then
                msSelectedMatter = oSelectedCase.Code
                msSelectedDescription = oSelectedCase.Description
                msSelectedClientName = oSelectedCase.Name

                tbSelectedCase.Text = oSelectedCase.Code
                tbSelectedCaseDescription.Text = msSelectedClientName.Trim & " / " & msSelectedDescription.Trim
                oSelectedCase = Nothing
                tiDocuments.IsEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Needs a logged-in handler and a data object that can be created; otherwise the button does
    ''' nothing.
    ''' </summary>
    Private Sub btnAdvancedMatterSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnAdvancedMatterSearch.Click
        Dim odata As GalvoNix.KHData = Nothing
        Dim sHandler As String = String.Empty
        Try
            sHandler = ComponentLogon.LogonHandler.sHandler
        Catch
        End Try
        If Not String.IsNullOrEmpty(sHandler) Then
            Try
                odata = New GalvoNix.KHData
            Catch
            End Try
            If odata IsNot Nothing Then
                Dim oSearch As KHWPFMatSearch.MatSearch = Nothing
                Try
                    oSearch = New KHWPFMatSearch.MatSearch
                Catch
                End Try
                If oSearch Is Nothing Then
                    Try
                        If odata IsNot Nothing Then
                            Try
                                odata.Dispose()
                            Catch
                            End Try
                        End If
                        odata = Nothing
                    Catch ex As Exception
                    End Try
                Else
                    Dim bCancel As Boolean = False
                    Dim oMatterTo As KHWPFMatSearch.MatterListEntry = Nothing
                    Dim oButtons As New List(Of KHWPFMatSearch.MatterSearchChoice)
                    ' The search dialog gets a single default Select button; cancellation and the
                    ' chosen matter are read from bCancel and oMatterTo after the call returns.
                    Dim mscSelectChoice As New KHWPFMatSearch.MatterSearchChoice
                    mscSelectChoice.ButtonOption = "Select"
                    mscSelectChoice.DefaultOption = True
                    oButtons.Add(mscSelectChoice)
                    oSearch.AdvancedMatterSearchForFramework(System.Windows.Window.GetWindow(Me), Nothing, sHandler, "Select " & KHWPFMatSearch.Globals.CaseLabel, "Select " & KHWPFMatSearch.Globals.CaseLabel, bCancel, oButtons, oMatterTo, False, False, False, False, String.Empty, Nothing)
                    oSearch = Nothing
                    Try
                        odata.Dispose()
                    Catch ex As Exception
                    End Try
                    ' Accepting a matter follows the same steps as double-clicking a recent case,
                    ' including the tab switch.
                    If Not bCancel Then
                        msSelectedMatter = oMatterTo.Matter
                        msSelectedDescription = oMatterTo.Description
                        msSelectedClientName = oMatterTo.Name

                        tbSelectedCase.Text = oMatterTo.Matter
                        tbSelectedCaseDescription.Text = msSelectedClientName.Trim & " / " & msSelectedDescription.Trim
                        oMatterTo = Nothing
                        tiDocuments.IsEnabled = True
                        tbSearch.Text = String.Empty
                        tabMain.SelectedItem = tiDocuments
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' SelectionChanged is a routed event, so selection changes in the ListViews inside the tabs
    ''' arrive here too; only events raised by a TabControl are acted on.
    ''' </summary>
    Private Sub tabMain_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tabMain.SelectionChanged
        Dim oTabControl As TabControl = Nothing
        Try
            oTabControl = TryCast(e.OriginalSource, TabControl)
        Catch
        End Try
        If oTabControl IsNot Nothing Then
            ' Returning to the cases tab forgets the chosen matter and disables the documents tab
            ' until a case is picked again.
            If tabMain.SelectedItem Is tiCases Then
                tiDocuments.IsEnabled = False
                lvRecentCases.UnselectAll()
                msSelectedMatter = String.Empty
                msSelectedDescription = String.Empty
                msSelectedClientName = String.Empty

                tbSelectedCase.Text = String.Empty
                tbSelectedCaseDescription.Text = String.Empty

            Else
                ' Clearing the search may queue a 500 ms listing through tbSearch_TextChanged; the
                ' next StartListDocumentsTimer call, here or from dtReloadDocFolder_Tick, replaces
                ' that timer.
                tbSearch.Text = String.Empty
                PrepareDocumentsTab()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Readies the documents tab for the current matter. Any pending tree reload is discarded; with
    ''' doc folders the tree is reset and later reloaded by a timer, and without them a listing is
    ''' queued at once. A pinned preview also gets its saved column split.
    ''' </summary>
    Private Sub PrepareDocumentsTab()
        If dtReloadDocFolder IsNot Nothing Then
            RemoveHandler dtReloadDocFolder.Tick, AddressOf dtReloadDocFolder_Tick
            Try
                dtReloadDocFolder.Stop()
            Catch
            End Try
            Try
                dtReloadDocFolder.IsEnabled = False
            Catch
            End Try
            dtReloadDocFolder = Nothing
        End If
        ' The tree is configured and cleared here but filled only in dtReloadDocFolder_Tick, which
        ' runs at ApplicationIdle priority after 100 ms.
        If DocumentSelector.UseDocFolders Then
            gdfControl.Visibility = Visibility.Visible
            dfControl.SelectionOnlyMode = True
            dfControl.IncludeAllNode = True
            dfControl.DefaultRootName = DocumentSelector.DocFolderDefaultRootName
            dfControl.MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.Matter
            dfControl.FolderID = 0
            dfControl.KeyValue = msSelectedMatter
            dfControl.FileSharingEnabled = False
            dfControl.Clear()
            ' Pinned shows the header and tree; unpinned shows only the dfControlShow hover strip.
            If mbDocFoldersPinned Then
                dfControlShow.Visibility = Visibility.Collapsed
                gdfControlHeader.Visibility = Visibility.Visible
                dfControl.Visibility = Visibility.Visible
            Else
                dfControlShow.Visibility = Visibility.Visible
                gdfControlHeader.Visibility = Visibility.Collapsed
                dfControl.Visibility = Visibility.Collapsed
            End If
            If mbDocFoldersPinned Then
                imgUnPinned.Visibility = Visibility.Collapsed
                imgPinned.Visibility = Visibility.Visible
            Else
                imgPinned.Visibility = Visibility.Collapsed
                imgUnPinned.Visibility = Visibility.Visible
            End If

            dtReloadDocFolder = New System.Windows.Threading.DispatcherTimer(DispatcherPriority.ApplicationIdle)
            dtReloadDocFolder.Interval = TimeSpan.FromMilliseconds(100)
            dtReloadDocFolder.IsEnabled = True
            dtReloadDocFolder.Start()
            ' Attaching Tick after Start still catches the first tick, because ticks are raised
            ' from the dispatcher queue and never inside Start.
            AddHandler dtReloadDocFolder.Tick, AddressOf dtReloadDocFolder_Tick
        Else
            gdfControl.Visibility = Visibility.Collapsed
            StartListDocumentsTimer(100)
        End If

        'Check Preview status
        If pvPreview.Pinned Then
            gPreviewShow.Visibility = Visibility.Collapsed
            gPreview.Visibility = Visibility.Visible
            tSizePreview.Visibility = Visibility.Visible
            ' Star widths default to 2 for the preview and 5 for the list, giving the preview 2/7
            ' of the width; a saved value CInt cannot parse falls back to the default.
            Dim oWinReg As Microsoft.Win32.RegistryKey = GetDSW()
            Dim sMainPreviewWidth As String = CType(oWinReg.GetValue("MainPreviewWidth", "2"), String)
            Dim lngMainPreviewWidth As Integer = 2
            Try
                lngMainPreviewWidth = CInt(sMainPreviewWidth)
            Catch
            End Try
            gcMainPreview.Width = New GridLength(lngMainPreviewWidth, GridUnitType.Star)
            Dim sMainListWidth As String = CType(oWinReg.GetValue("MainListWidth", "5"), String)
            Dim lngMainListWidth As Integer = 5
            Try
                lngMainListWidth = CInt(sMainListWidth)
            Catch
            End Try
            gcMainList.Width = New GridLength(lngMainListWidth, GridUnitType.Star)
        End If

    End Sub

    ''' <summary>
    ''' Detaches and discards the listing timer; does nothing when none is pending.
    ''' </summary>
    Private Sub StopListDocumentsTimer()
        If dtSearchDocuments IsNot Nothing Then
            RemoveHandler dtSearchDocuments.Tick, AddressOf dtSearchDocuments_Tick
            Try
                dtSearchDocuments.IsEnabled = False
            Catch
            End Try
            Try
                dtSearchDocuments.Stop()
            Catch
            End Try
            dtSearchDocuments = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Debounce: each call discards the pending timer, so a burst of calls produces one listing
    ''' nMilliseconds after the last call. With three keystrokes 200 ms apart and 500 ms here, one
    ''' listing runs 500 ms after the third.
    ''' </summary>
    Private Sub StartListDocumentsTimer(ByVal nMilliseconds As Integer)
        StopListDocumentsTimer()
        dtSearchDocuments = New System.Windows.Threading.DispatcherTimer(DispatcherPriority.ApplicationIdle)
        dtSearchDocuments.Interval = TimeSpan.FromMilliseconds(nMilliseconds)
        dtSearchDocuments.Start()
        AddHandler dtSearchDocuments.Tick, AddressOf dtSearchDocuments_Tick
    End Sub

    ''' <summary>
    ''' Supplies the chosen matter's folder tree data through the ByRef oDS; if the data object
    ''' cannot be created, the folder panel is hidden and oDS is left as passed in.
    ''' </summary>
    Private Sub dfControl_GetTreeView(MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As System.Data.DataSet) Handles dfControl.GetTreeView
        Dim odata As GalvoNix.KHData = Nothing
        Try
            odata = New GalvoNix.KHData
        Catch
        End Try
        If odata Is Nothing Then
            gdfControl.Visibility = Visibility.Collapsed
            Exit Sub
        End If

        Dim sqlParam As New OleDbParameter("@matter", OleDbType.VarChar, 20)
        sqlParam.Value = msSelectedMatter
        Dim oparams As OleDbParameter() = New OleDbParameter() {sqlParam}
        oDS = odata.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetMatterDocFolderTree]", oparams)
        Try
            odata.Dispose()
        Catch
        End Try
        odata = Nothing

    End Sub
    ''' <summary>
    ''' One-shot: the timer is torn down before the tree work, so it cannot fire again.
    ''' </summary>
    Private Sub dtReloadDocFolder_Tick(sender As Object, e As EventArgs)
        If dtReloadDocFolder IsNot Nothing Then
            RemoveHandler dtReloadDocFolder.Tick, AddressOf dtReloadDocFolder_Tick
            dtReloadDocFolder.Stop()
            dtReloadDocFolder.IsEnabled = False
            dtReloadDocFolder = Nothing
        End If

        dfControl.ReloadTreeview()
        ' SelectedFolderChanged is detached while folder 0 is selected by code, so that selection
        ' queues no listing of its own. One listing is queued explicitly instead, and the handler
        ' is reattached once for user selections.
        RemoveHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged


        dfControl.SelectFolderId(0)
        StartListDocumentsTimer(100)
        AddHandler dfControl.SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged

    End Sub
    ''' <summary>
    ''' Folder changes go through the 100 ms timer, so rapid changes collapse into one listing.
    ''' </summary>
    Private Sub dfControl_SelectedFolderChanged(FolderID As Integer, FolderName As String, FolderPath As String)
        StartListDocumentsTimer(100)
    End Sub

    ''' <summary>
    ''' Fetches on the UI thread for the chosen matter, the folder, the list type and the current
    ''' search text, then swaps the list's items and clears the preview.
    ''' </summary>
    Private Sub ListDocuments(ByVal nFolderID As Integer, ByVal nListDocumentType As DSDocumentListItem.ListDocumentType)
        BusyOrNot.SetBusy()

        Dim lstDocuments As List(Of DSDocumentListItem) = DSDocumentListItem.GetDocumentList(New MatterItem With {.Code = msSelectedMatter, .Name = msSelectedClientName, .Description = msSelectedDescription}, nFolderID, nListDocumentType, tbSearch.Text)
        ' The selection handler is detached while ItemsSource changes, so dropping the old
        ' selection starts no preview.
        RemoveHandler lvDocuments.SelectionChanged, AddressOf lvDocuments_SelectionChanged
        lvDocuments.ItemsSource = lstDocuments
        ' Invoking a no-op at Render priority from the UI thread lets queued work of that priority
        ' or higher, including the binding of the new items, run before the handler is reattached.
        Window.GetWindow(Me).Dispatcher.Invoke(Sub() SharedGlobals.DummySub(), DispatcherPriority.Render)
        AddHandler lvDocuments.SelectionChanged, AddressOf lvDocuments_SelectionChanged
        pvPreview.Clear()
    End Sub

    Private Sub lvDocuments_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Previews only while the preview panel is showing; anything other than exactly one
        ' DSDocumentListItem clears it.
        If gPreview.Visibility <> Visibility.Collapsed Then
            If lvDocuments Is Nothing Then
                pvPreview.Clear()
            ElseIf lvDocuments.SelectedItems Is Nothing Then
                pvPreview.Clear()
            ElseIf lvDocuments.SelectedItems.Count <> 1 Then
                pvPreview.Clear()
            Else
                Dim oDocItem As DSDocumentListItem = Nothing
                Try
                    oDocItem = CType(lvDocuments.SelectedItem, DSDocumentListItem)
                Catch
                End Try
                If oDocItem Is Nothing Then
                    pvPreview.Clear()
                Else
                    ' The type passed is the file extension without its dot: report.docx gives
                    ' docx.
                    Call pvPreview.PreviewFile(oDocItem.DocumentName, oDocItem.FilePath, Path.GetExtension(oDocItem.FilePath).Replace(".", String.Empty), oDocItem.RowIMDocID, oDocItem.TrackReference)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sizes the list and preview columns from the mouse position within gDocInfoData rather than
    ''' from the drag delta. The list keeps at least 300 px from its left edge and the preview at
    ''' least 120 px; the preview check runs second, so it wins on a narrow grid.
    ''' </summary>
    Private Sub tSizePreview_DragDelta(sender As Object, e As Primitives.DragDeltaEventArgs) Handles tSizePreview.DragDelta
        Dim oWinPos As Point = Mouse.GetPosition(gDocInfoData)
        Dim lvDocPos As Point = lvDocuments.TranslatePoint(New Point(0, 0), gDocInfoData)
        Dim lngNewPos As Integer = CInt(oWinPos.X)
        If lngNewPos - lvDocPos.X < 300 Then
            lngNewPos = CInt(300 + lvDocPos.X)
        End If
        If (gDocInfoData.ActualWidth - lngNewPos + 1) < 120 Then
            lngNewPos = CInt(gDocInfoData.ActualWidth - 119)
        End If
        ' Example: width 1000, list at X 10, mouse at 950. Here 1000-950+1 = 51 is under 120, so
        ' the position becomes 881, the list 881-10-1 = 870 and the preview 120.
        Dim lngNewListWidth As Integer = CInt(lngNewPos - lvDocPos.X - 1)
        gcMainList.Width = New GridLength(lngNewListWidth, GridUnitType.Star)
        gcMainPreview.Width = New GridLength(gDocInfoData.ActualWidth - lngNewPos + 1, GridUnitType.Star)
        Dim oWinReg As Microsoft.Win32.RegistryKey = GetDSW()
        ' Both widths are saved as text; the preview width comes from a Double and may carry a
        ' fraction, which CInt rounds when PrepareDocumentsTab or gPreviewShow_MouseEnter reads it
        ' back.
        oWinReg.SetValue("MainListWidth", lngNewListWidth.ToString)
        oWinReg.SetValue("MainPreviewWidth", (gDocInfoData.ActualWidth - lngNewPos + 1).ToString)
        Try
            oWinReg.Close()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Finds the document as the recent-cases double-click finds a matter. DialogResult can only be
    ''' set on a window shown with ShowDialog; the caller then reads SelectedDocument.
    ''' </summary>
    Private Sub lvDocuments_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvDocuments.MouseDoubleClick
        Dim oSelectedDocument As DSDocumentListItem = Nothing
        If e.OriginalSource IsNot Nothing Then
            If e.OriginalSource.GetType().GetProperty("DataContext") IsNot Nothing Then
                Try
                    oSelectedDocument = TryCast(e.OriginalSource.DataContext, DSDocumentListItem)
                Catch
                End Try
            End If
        End If

        If oSelectedDocument IsNot Nothing Then
            Me.SelectedDocument = oSelectedDocument
            System.Windows.Window.GetWindow(Me).DialogResult = True
            System.Windows.Window.GetWindow(Me).Close()
        End If
    End Sub

    ''' <summary>
    ''' Typing queues a 500 ms listing, but only while the documents tab is selected.
    ''' </summary>
    Private Sub tbSearch_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles tbSearch.TextChanged
        If tabMain.SelectedItem Is tiDocuments Then
            StartListDocumentsTimer(500)
        End If
    End Sub


    ''' <summary>
    ''' Stopping first makes the timer one-shot. With doc folders the selected folder's id is used,
    ''' or 0 when none is selected or reading it throws; without doc folders it is always 0.
    ''' </summary>
    Private Sub dtSearchDocuments_Tick(sender As Object, e As EventArgs)
        StopListDocumentsTimer()
        Dim lngFolderID As Integer = 0
        If DocumentSelector.UseDocFolders Then
            Try
                If dfControl.SelectedFolder IsNot Nothing Then
                    lngFolderID = dfControl.SelectedFolder.id
                End If
            Catch ex As Exception
            End Try
        End If
        ListDocuments(lngFolderID, DoListDocumentType)
    End Sub


    ''' <summary>
    ''' Hovering the strip opens the tree; gdfControl_MouseLeave closes it again unless it is
    ''' pinned.
    ''' </summary>
    Private Sub dfControlShow_MouseEnter(sender As Object, e As MouseEventArgs) Handles dfControlShow.MouseEnter
        dfControlShow.Visibility = Visibility.Collapsed
        gdfControlHeader.Visibility = Visibility.Visible
        dfControl.Visibility = Visibility.Visible
    End Sub

    Private Sub gdfControl_MouseLeave(sender As Object, e As MouseEventArgs) Handles gdfControl.MouseLeave
        If mbDocFoldersPinned = False Then
            gdfControlHeader.Visibility = Visibility.Collapsed
            dfControl.Visibility = Visibility.Collapsed
            dfControlShow.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Flips the pin, swaps the pin images and stores the flag as True/False text, which
    ''' DocumentSelectorWindow_Activated reads back with CBool.
    ''' </summary>
    Private Sub ToggleDocFolderPin(sender As Object, e As MouseButtonEventArgs)
        mbDocFoldersPinned = Not mbDocFoldersPinned
        If mbDocFoldersPinned Then
            imgUnPinned.Visibility = Visibility.Collapsed
            imgPinned.Visibility = Visibility.Visible
        Else
            imgPinned.Visibility = Visibility.Collapsed
            imgUnPinned.Visibility = Visibility.Visible
        End If
        GetDSW.SetValue("DocFoldersPinned", mbDocFoldersPinned.ToString, Microsoft.Win32.RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' Hover reveal of the preview: shows the panel and splitter and restores the saved split, with
    ''' the same defaults as PrepareDocumentsTab. It then previews the current selection, passing
    ''' the item's DocumentType rather than the extension from its path.
    ''' </summary>
    Private Sub gPreviewShow_MouseEnter(sender As Object, e As MouseEventArgs) Handles gPreviewShow.MouseEnter
        gPreviewShow.Visibility = Visibility.Collapsed
        gPreview.Visibility = Visibility.Visible
        tSizePreview.Visibility = Visibility.Visible
        'Check Preview status
        Dim oWinReg As Microsoft.Win32.RegistryKey = GetDSW()
        Dim sMainPreviewWidth As String = CType(oWinReg.GetValue("MainPreviewWidth", "2"), String)
        Dim lngMainPreviewWidth As Integer = 2
        Try
            lngMainPreviewWidth = CInt(sMainPreviewWidth)
        Catch
        End Try
        gcMainPreview.Width = New GridLength(lngMainPreviewWidth, GridUnitType.Star)
        Dim sMainListWidth As String = CType(oWinReg.GetValue("MainListWidth", "5"), String)
        Dim lngMainListWidth As Integer = 5
        Try
            lngMainListWidth = CInt(sMainListWidth)
        Catch
        End Try
        gcMainList.Width = New GridLength(lngMainListWidth, GridUnitType.Star)

        If lvDocuments Is Nothing Then
            pvPreview.Clear()
        ElseIf lvDocuments.SelectedItems Is Nothing Then
            pvPreview.Clear()
        ElseIf lvDocuments.SelectedItems.Count <> 1 Then
            pvPreview.Clear()
        Else
            Dim oDocItem As DSDocumentListItem = Nothing
            Try
                oDocItem = CType(lvDocuments.SelectedItem, DSDocumentListItem)
            Catch
            End Try
            If oDocItem Is Nothing Then
                pvPreview.Clear()
            Else
                pvPreview.PreviewFile(oDocItem.DocumentName, oDocItem.FilePath, oDocItem.DocumentType, oDocItem.RowIMDocID, oDocItem.TrackReference)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The pin state is stored at once and restored on the next activation.
    ''' </summary>
    Private Sub pvPreview_PinThis() Handles pvPreview.PinThis
        pvPreview.Pinned = True
        GetDSW().SetValue("PreviewPinned", pvPreview.Pinned.ToString, Microsoft.Win32.RegistryValueKind.String)
    End Sub

    Private Sub pvPreview_UnpinThis() Handles pvPreview.UnpinThis
        pvPreview.Pinned = False
        GetDSW().SetValue("PreviewPinned", pvPreview.Pinned.ToString, Microsoft.Win32.RegistryValueKind.String)
    End Sub

    ''' <summary>
    ''' Collapses an unpinned preview and sets its column to Auto, so the hidden panel takes no star
    ''' share and the list gets the width; gPreviewShow_MouseEnter restores the star widths.
    ''' </summary>
    Private Sub HidePreviewIfNotPinned()
        If gPreview.Visibility = Visibility.Visible Then
            If pvPreview.Pinned = False Then
                gPreview.Visibility = Visibility.Collapsed
                tSizePreview.Visibility = Visibility.Collapsed
                gPreviewShow.Visibility = Visibility.Visible
                gcMainPreview.Width = GridLength.Auto
            End If
        End If
    End Sub


    ''' <summary>
    ''' Moving the pointer onto the list, the splitter or the case details hides an unpinned
    ''' preview.
    ''' </summary>
    Private Sub lvDocuments_MouseEnter(sender As Object, e As MouseEventArgs) Handles lvDocuments.MouseEnter
        HidePreviewIfNotPinned()
    End Sub

    Private Sub tSizePreview_MouseEnter(sender As Object, e As MouseEventArgs) Handles tSizePreview.MouseEnter
        HidePreviewIfNotPinned()
    End Sub

    Private Sub gMatterDetails_MouseEnter(sender As Object, e As MouseEventArgs) Handles gMatterDetails.MouseEnter
        HidePreviewIfNotPinned()
    End Sub

End Class
