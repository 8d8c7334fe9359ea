Imports System.Collections.Generic
Imports System.Data
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' A list of the handlers; a double-click on one raises HandlerSelected.
''' </summary>
Partial Public Class HandlerListview
    Inherits UserControl

    Public Event HandlerSelected(oItem As HandlerListItem)

    ''' <summary>
    ''' Codes and names come back trimmed, a null name becomes an empty string, and rows are ordered
    ''' by name, so the list shows alphabetically by handler name.
    ''' </summary>
    Private Const ListHandlersSQL As String =
        "SELECT RTRIM([HN].[CODE])             AS [Code]," & vbCrLf &
        "       RTRIM(ISNULL([HN].[NAME], '')) AS [Name]" & vbCrLf &
        "  FROM [dbo].[HandlerNames] [HN]" & vbCrLf &
        " ORDER BY [HN].[NAME]"

    Public ReadOnly Property MyListView() As ListView
        Get
            Return lvHandlers
        End Get
    End Property

    ''' <summary>
    ''' Fills the list (a List(Of HandlerListItem) as ItemsSource) from HandlerNames and selects
    ''' sCurrentHandler's entry when it is listed.
    ''' </summary>
    Public Sub FillHandlerlist(ByVal sCurrentHandler As String)
        Dim lstHandlers As New List(Of HandlerListItem)
        Dim oData As New GalvoNix.KHData
        Dim oDS As DataSet = Nothing
        Try
            oDS = oData.FillDataSetFromStatementWithoutTransaction(ListHandlersSQL)
            If oDS IsNot Nothing AndAlso oDS.Tables.Count > 0 Then
                For Each oRow As DataRow In oDS.Tables(0).Rows
                    lstHandlers.Add(New HandlerListItem With {.Code = oRow.Item("Code").ToString, .Description = oRow.Item("Name").ToString})
                Next
            End If
        Finally
            ' Disposing here releases the data object even when the query throws; the exception
            ' then escapes before ItemsSource is set.
            If oDS IsNot Nothing Then oDS.Dispose()
            oData.Dispose()
        End Try
        ' An empty list is still assigned when the query returns no tables or rows.
        lvHandlers.ItemsSource = lstHandlers
        If Not String.IsNullOrEmpty(sCurrentHandler) Then
            ' Codes match ignoring case and surrounding spaces, so "abc " selects "ABC"; with no
            ' match, Find returns Nothing and nothing is selected.
            lvHandlers.SelectedItem = lstHandlers.Find(Function(o) String.Equals(o.Code.Trim, sCurrentHandler.Trim, StringComparison.OrdinalIgnoreCase))
        End If
    End Sub

    Private Sub lvHandlers_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvHandlers.MouseDoubleClick
        ' A double-click with nothing selected gives Nothing here, so no event is raised.
        Dim oItem As HandlerListItem = TryCast(lvHandlers.SelectedItem, HandlerListItem)
        If oItem IsNot Nothing Then
            RaiseEvent HandlerSelected(oItem)
        End If
    End Sub

End Class
