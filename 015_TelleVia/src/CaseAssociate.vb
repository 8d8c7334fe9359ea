' Represents one associate of a case as an item in a selectable list, and notifies listeners only
' when its selection changes. ListAssociates loads the rows through DBCode.FillDataSet and turns
' each one into an item. When bSelectAll is set, every item comes back selected and locked.
' GetConTypeDescription looks up the description for a contact type code and falls back to the
' code itself.
Imports System.ComponentModel

Class CaseAssociate
    Implements INotifyPropertyChanged

    Public Property SelectionEnabled As Boolean
    Public Property CaseCode As String
    Public Property NameCode As String
    Public Property ConType As String
    Public Property Seq As Integer
    Public Property Name As String
    Public Property Company As String
    Public Property Address As String
    Public Property Type As String
    Public Property Search As String

    Private mbSelected As Boolean
    ''' <summary>
    ''' Only this property raises PropertyChanged. The other properties are auto-properties, so
    ''' bindings see changes to selection alone.
    ''' </summary>
    Public Property Selected As Boolean
        Get
            Return mbSelected
        End Get
        Set(value As Boolean)
            mbSelected = value
            NotifyPropertyChanged("Selected")
            Return
        End Set
    End Property

    Public Shared Function ListAssociates(ByVal sCaseCode As String, ByVal sConType As String, ByVal bSelectAll As Boolean) As List(Of CaseAssociate)
        Dim objList As New List(Of CaseAssociate)
        Dim oDS As DataSet = Nothing

        Try
            ' Any exception from the fetch is swallowed and leaves oDS as Nothing, so the caller
            ' gets an empty list instead of an error.
            oDS = DBCode.FillDataSet("SelectCaseAssociateForDocGen", {sCaseCode, sConType})
        Catch
        End Try
        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim obj As New CaseAssociate
                If bSelectAll Then
                    obj.Selected = True
                End If
                ' With bSelectAll True, each item starts with Selected True and SelectionEnabled
                ' False. With False, items start unselected and enabled.
                obj.SelectionEnabled = Not bSelectAll
                ' These conversions are outside any Try, so a conversion failure on a column goes
                ' to the caller.
                obj.CaseCode = CStr(oRow("CaseCode"))
                obj.NameCode = CStr(oRow("NameCode"))
                obj.ConType = CStr(oRow("ConType"))
                obj.Seq = CInt(oRow("Seq"))
                obj.Name = CStr(oRow("Name"))
                obj.Company = CStr(oRow("Company"))
                obj.Address = CStr(oRow("Address"))
                obj.Type = CStr(oRow("Type"))
                ' Search starts empty for every row, and nothing here fills it.
                obj.Search = String.Empty
                objList.Add(obj)
            Next
        End If
        Try
            If oDS IsNot Nothing Then
                oDS.Dispose()
            End If
        Catch
        End Try
        Try
            oDS = Nothing
        Catch
        End Try
        Return objList
    End Function

    Public Shared Function GetConTypeDescription(ByVal sConType As String) As String
        Dim oDS As DataSet = Nothing
        ' The code itself is the default result, so a failed fetch, an empty result or a
        ' conversion error returns sConType unchanged.
        Dim sDesc As String = sConType
        Try
            oDS = DBCode.FillDataSetWithoutTransaction("FetchCaseAssociateTypeOnCode", {sConType})
        Catch
        End Try
        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            Try
                ' Only the first row's DESCRIPTION is used.
                sDesc = CStr(oDS.Tables(0).Rows(0)("DESCRIPTION"))
            Catch
            End Try
        End If
        Try
            If oDS IsNot Nothing Then
                oDS.Dispose()
            End If
        Catch
        End Try
        Try
            oDS = Nothing
        Catch
        End Try
        Return sDesc
    End Function
#Region "INotifyPropertyChanged Members"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Called by the Selected setter with the property name.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
#End Region
End Class
