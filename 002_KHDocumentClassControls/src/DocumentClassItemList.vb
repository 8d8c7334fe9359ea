' Loads document class rows from a DataSet and exposes a filtered view of them for data binding.
' SetList copies the first table's rows into items, then runs an empty search so the filtered view
' starts as the whole list. DoSearch rebuilds that view and raises PropertyChanged for
' FilteredList so bound views refresh.
Imports GalvoNix

Public Class DocumentClassItemList
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private moList As List(Of DocumentClassItem)
    Private moFilteredList As List(Of DocumentClassItem)
    Private msSearch As String = String.Empty

    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' A null or empty search keeps every item; otherwise an item matches when the text occurs
    ''' anywhere in its code or description, ignoring case, so "inv" matches code "INV01".
    ''' </summary>
    Public Sub DoSearch(ByVal sSearch As String)
        moFilteredList = New List(Of DocumentClassItem)
        If moList IsNot Nothing Then
            For Each oItem As DocumentClassItem In moList
                If String.IsNullOrEmpty(sSearch) Then
                    moFilteredList.Add(oItem)
                ElseIf oItem.ClassCode.IndexOf(sSearch, 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                    moFilteredList.Add(oItem)
                ElseIf oItem.ClassDescription.IndexOf(sSearch, 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                    moFilteredList.Add(oItem)
                End If
            Next
        End If
        Me.NotifyPropertyChanged("FilteredList")
    End Sub

    Public Sub SetList(ByVal oDS As System.Data.DataSet)
        moList = New List(Of DocumentClassItem)
        Try

            ' Only the first table is read; if an exception occurs, the items added so far are
            ' kept and the rest are skipped.
            For Each oDR As DataRow In oDS.Tables(0).Rows
                Dim oItem As New DocumentClassItem
                oItem.ClassCode = CStr(oDR("ClassCode"))
                oItem.ClassDescription = CStr(oDR("ClassDescription"))
                oItem.Retired = CStr(oDR("Retired"))
                moList.Add(oItem)
            Next
        Catch ex As Exception
        End Try
        ' Replaces the old filtered results with the full new list and raises the change
        ' notification.
        DoSearch(String.Empty)
    End Sub

    Public ReadOnly Property FilteredList As List(Of DocumentClassItem)
        Get
            ' Before any search has run, this returns a new empty list instead of Nothing.
            If moFilteredList Is Nothing Then
                Return New List(Of DocumentClassItem)
            Else
                Return moFilteredList
            End If
        End Get
    End Property

End Class
