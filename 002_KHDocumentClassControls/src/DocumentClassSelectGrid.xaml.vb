' Lets the user pick a document class from a grid, filled from the database through a KHData
' object that the host supplies via the shared GetGalvoNix event. Load builds handler, matter,
' department and retired parameters and picks a stored procedure from a cached check of
' sys.objects. It passes the resulting DataSet to the DocumentClassItemList resource, whose items
' gList exposes as a List(Of DocumentClassItem). The first Load runs once, from whichever comes
' first: the Loaded event or SetSelection. Each checkbox click reloads, and SelectionMade fires
' whenever exactly one row is selected.
Option Explicit On
Imports GalvoNix
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls


''' <summary>
''' One row of the class list; Retired is kept as a string rather than a Boolean.
''' </summary>
Public Class DocumentClassItem
    Public Property ClassCode As String
    Public Property ClassDescription As String
    Public Property Retired As String
End Class
''' <summary>
''' Interaction logic for DocumentClassSelectGrid.xaml
''' </summary>
Partial Public Class DocumentClassSelectGrid
    Inherits UserControl

    Public Delegate Sub GetGalvoNixEventHandler(ByRef oKHD As GalvoNix.KHData)
    Public Shared Event GetGalvoNix As GetGalvoNixEventHandler
    Private mbForAllMatters As Boolean = False
    ''' <summary>
    ''' Shared by SetSelection and the Loaded handler so that the first load happens only once
    ''' through either path; checkbox clicks call Load directly and ignore it.
    ''' </summary>
    Private bAlreadyLoaded As Boolean = False

    ''' <summary>
    ''' Cache for HasDocClassesForMatter3, shared by every instance: 0 means not yet checked, 1
    ''' means the procedure exists, 2 means it does not. If the lookup throws, the value stays 0 and
    ''' the next read queries again.
    ''' </summary>
    Private Shared mnHasDocClassesForMatter3 As Integer = 0
    Private Shared ReadOnly Property HasDocClassesForMatter3 As Boolean
        Get
            If (mnHasDocClassesForMatter3 = 0) Then
                Dim rds As DataSet = Nothing
                Try
                    rds = KHD.FillDataSetFromStatementWithoutTransaction("select count(1) as [total] from sys.objects [SO] where [SO].[name] = 'ky_ListDocumentClassesForMatter3' and [SO].[type] = 'P'")
                    ' A count of 0 means no stored procedure (type 'P') of that name exists, so
                    ' the older procedures are used from then on.
                    If (rds.Tables(0).Rows(0)("total") = 0) Then
                        mnHasDocClassesForMatter3 = 2
                    Else
                        mnHasDocClassesForMatter3 = 1
                    End If
                Catch
                Finally
                    If (Not rds Is Nothing) Then
                        Try
                            rds.Dispose()
                        Catch
                        End Try
                        rds = Nothing
                    End If
                End Try
            End If
            If (mnHasDocClassesForMatter3 = 1) Then Return True
            Return False
        End Get
    End Property


    ''' <summary>
    ''' The shared GetGalvoNix event is raised on every read. With no handler this returns
    ''' Nothing, and Load cannot run without it.
    ''' </summary>
    Friend Shared ReadOnly Property KHD As GalvoNix.KHData
        Get
            Dim oKHD As GalvoNix.KHData = Nothing
            RaiseEvent GetGalvoNix(oKHD)
            Return oKHD
        End Get
    End Property

    Public Delegate Sub GetCurrentMatterEventHandler(ByRef sMatter As String)
    Public Shared Event GetCurrentMatter As GetCurrentMatterEventHandler
    Public Delegate Sub GetMatterEventHandler(ByRef sMatter As String)
    Public Event GetMatter As GetMatterEventHandler
    ''' <summary>
    ''' Starts empty and lets any GetMatter handler overwrite it by reference; with no handler the
    ''' result is an empty string.
    ''' </summary>
    Friend ReadOnly Property ActualMatter As String
        Get
            ActualMatter = String.Empty
            RaiseEvent GetMatter(ActualMatter)
        End Get
    End Property
    ''' <summary>
    ''' Shared fallback matter, used by Load only when ActualMatter comes back empty.
    ''' </summary>
    Friend Shared ReadOnly Property CurrentMatter As String
        Get
            CurrentMatter = String.Empty
            RaiseEvent GetCurrentMatter(CurrentMatter)
        End Get
    End Property

    Private moDCIL As DocumentClassItemList = Nothing
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        moDCIL = TryCast(Me.FindResource("oDCIL"), DocumentClassItemList)
    End Sub
    Public Property ForAllMatters As Boolean
        Get
            Return mbForAllMatters
        End Get
        Set(ByVal value As Boolean)
            ' The value is kept even if pushing it to the oDCLO options resource fails, since
            ' exceptions here are swallowed.
            mbForAllMatters = value
            Try
                If (Me Is Nothing = False) Then
                    If (Me.TryFindResource("oDCLO") Is Nothing = False) Then
                        CType(Me.FindResource("oDCLO"), DocumentClassOptions).ForAllMatters = mbForAllMatters
                    End If
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Forces the first load, then selects the first item whose trimmed code equals the trimmed
    ''' argument. For example, "AB " selects an item coded "AB". A null, empty or unmatched code
    ''' clears the selection instead.
    ''' </summary>
    Public Sub SetSelection(ByVal sClassCode As String)
        If bAlreadyLoaded = False Then
            bAlreadyLoaded = True
            Me.Load()
        End If

        Dim oList As List(Of DocumentClassItem) = Nothing
        Try
            If String.IsNullOrEmpty(sClassCode) = False Then
                oList = TryCast(gList.ItemsSource, List(Of DocumentClassItem))
                If oList Is Nothing = False Then
                    For Each oItem In oList
                        If oItem.ClassCode.Trim = sClassCode.Trim Then
                            gList.SelectedItem = oItem
                            Return
                        End If

                    Next
                End If
            End If
        Catch
        End Try
        If gList.SelectedItems Is Nothing = False Then
            If gList.SelectedItems.Count = 0 Then Exit Sub
            ' Repeats until nothing is selected, so every selected row is removed.
            While gList.SelectedItems.Count > 0
                gList.SelectedItem = Nothing
            End While
        End If
    End Sub
    ''' <summary>
    ''' Returns an empty string unless exactly one row is selected; the same rule applies in
    ''' SelectedClassCode.
    ''' </summary>
    Public Function SelectedClassDescription() As String
        If gList Is Nothing Then Return String.Empty
        If gList.SelectedItems Is Nothing Then Return String.Empty
        If gList.SelectedItems.Count <> 1 Then Return String.Empty
        Try
            Return CType(gList.SelectedItem, DocumentClassItem).ClassDescription
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function

    Public Function SelectedClassCode() As String
        If gList Is Nothing Then Return String.Empty
        If gList.SelectedItems Is Nothing Then Return String.Empty
        If gList.SelectedItems.Count <> 1 Then Return String.Empty
        Try
            Return CType(gList.SelectedItem, DocumentClassItem).ClassCode
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Filtering is delegated to the item list. When exactly one item remains, it is selected
    ''' automatically, which in turn raises SelectionMade.
    ''' </summary>
    Public Sub DoSearch(ByVal sSearch As String)
        moDCIL.DoSearch(sSearch)
        If gList Is Nothing = False Then
            If gList.ItemsSource Is Nothing = False Then
                If TypeOf gList.ItemsSource Is List(Of DocumentClassItem) = True Then
                    If CType(gList.ItemsSource, List(Of DocumentClassItem)).Count = 1 Then
                        ' Set selection
                        gList.SelectedItem = CType(gList.ItemsSource, List(Of DocumentClassItem))(0)
                    End If

                End If
            End If
        End If
    End Sub
    Public Sub Load()
        Dim rds As DataSet = Nothing

        ' Fill param
        Dim oHandlerParam As OleDbParameter = New OleDbParameter("Handler", OleDbType.VarChar, 10)
        ' Reading KHD raises GetGalvoNix; with no handler this is Nothing and the line throws
        ' before any query runs.
        oHandlerParam.Value = KHD.CurrentHandlerCode

        Dim oMatterParam As OleDbParameter = New OleDbParameter("Matter", OleDbType.VarChar, 20)
        ' An empty matter is sent when every matter is wanted.
        If mbForAllMatters = True Then
            oMatterParam.Value = String.Empty
        Else
            Dim sMatter As String = String.Empty
            Try
                sMatter = ActualMatter
            Catch ex As Exception
                sMatter = String.Empty
            End Try
            ' Falls back to the shared current matter when the host gives no matter for this
            ' control.
            If String.IsNullOrEmpty(sMatter) = True Then
                Try
                    sMatter = CurrentMatter
                Catch ex As Exception
                    sMatter = String.Empty
                End Try
            End If
            oMatterParam.Value = sMatter
        End If

        Dim oCDOParam As OleDbParameter = New OleDbParameter("CurrentDepartmentOnly", OleDbType.Boolean)
        ' The department filter is only honoured while its checkbox is visible; otherwise False is
        ' sent.
        If Me.cbCurrentDepartmentOnly.Visibility = Windows.Visibility.Visible Then
            oCDOParam.Value = Me.cbCurrentDepartmentOnly.IsChecked
        Else
            oCDOParam.Value = False
        End If

        Dim oIRParam As OleDbParameter = New OleDbParameter("IncludeRetired", OleDbType.Boolean)
        oIRParam.Value = Me.cbShowRetired.IsChecked


        Dim aParams() As OleDbParameter
        ' The parameters are positional, so the Handler parameter is only placed first for the
        ' version 3 procedure, which is the one expected to take it.
        If HasDocClassesForMatter3 = True Then
            aParams = New OleDbParameter() {oHandlerParam, oMatterParam, oCDOParam, oIRParam}
        Else
            aParams = New OleDbParameter() {oMatterParam, oCDOParam, oIRParam}
        End If


        Try
            If HasDocClassesForMatter3 = True Then
                rds = KHD.FillDataSetWithoutTransaction("[dbo].[ky_ListDocumentClassesForMatter3]", aParams)
            Else
                ' Tries the version 2 procedure, then the original one, and finally a plain select
                ' of all classes that uses no parameters. Failures of the first two are swallowed.
                ' A failure of the final select, or of the version 3 call, exits without changing
                ' the list.
                Try
                    rds = KHD.FillDataSetWithoutTransaction("[dbo].[ky_ListDocumentClassesForMatter2]", aParams)
                Catch

                End Try
                If rds Is Nothing Then
                    Try
                        rds = KHD.FillDataSetWithoutTransaction("[dbo].[ky_ListDocumentClassesForMatter]", aParams)
                    Catch

                    End Try
                End If
                ' Final fallback
                If rds Is Nothing Then
                    rds = KHD.FillDataSetFromStatementWithoutTransaction("SELECT [CLS].[CLASSCODE] AS [ClassCode], [CLS].[CLASSDESCRIPTION] AS [ClassDescription], [CLS].[Retired] FROM [dbo].[DocumentClasses] [CLS]")
                End If
            End If
        Catch
            Exit Sub
        End Try
        If rds Is Nothing = False Then
            ' A result with no tables leaves the current list as it was.
            If rds.Tables.Count = 0 Then
                rds.Dispose()
                rds = Nothing
                Exit Sub
            End If

            If moDCIL Is Nothing = False Then
                moDCIL.SetList(rds)
            End If
            ' The DataSet is disposed right after SetList returns.
            rds.Dispose()
            rds = Nothing
        End If
    End Sub

    Private Sub cbCurrentDepartmentOnly_Click(sender As Object, e As RoutedEventArgs) Handles cbCurrentDepartmentOnly.Click
        Load()
        e.Handled = True
    End Sub

    Private Sub cbShowRetired_Click(sender As Object, e As RoutedEventArgs) Handles cbShowRetired.Click
        ' Shows the retired column when checked. Hidden keeps its layout space, unlike Collapsed.
        ' The control then reloads so the IncludeRetired parameter takes the new state.
        If Me.cbShowRetired.IsChecked.GetValueOrDefault = True Then
            Me.vRetired.Visibility = Windows.Visibility.Visible
        Else
            Me.vRetired.Visibility = Windows.Visibility.Hidden
        End If

        Load()
        e.Handled = True
    End Sub

    Private Sub DocumentClassSelectGrid_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' WPF can raise Loaded more than once, for example when the control is re-parented, so
            ' the flag limits this handler to one load; any error from Load is ignored here.
            If bAlreadyLoaded = False Then
                bAlreadyLoaded = True
                Me.Load()
            End If

        Catch
        End Try
    End Sub
    Public Event SelectionMade()
    ''' <summary>
    ''' Only a single-row selection raises SelectionMade; clearing the selection or selecting
    ''' several rows raises nothing.
    ''' </summary>
    Private Sub gList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles gList.SelectionChanged
        If gList Is Nothing Then Exit Sub
        If gList.SelectedItems Is Nothing Then Exit Sub
        If gList.SelectedItems.Count <> 1 Then Exit Sub
        RaiseEvent SelectionMade()

    End Sub
End Class
