' Reads the dependent actions of one action from the stored procedure
' "CheckDependentActionsCompleted" into a list of DependentAction objects. It also reports,
' through a ByRef flag, whether any of them is not done. Each object carries a display time frame,
' a code, a description and a done flag. Two read-only properties derived from Done give WPF
' bindings red bold text for undone items and black normal text for done ones. A failed query
' gives an empty list rather than an error.
Imports System.Collections.Generic

Public Class DependentAction
    Private _TimeFrame As String
    Private _DependentActionCode As String
    Private _DependentActionDescription As String
    Private _Done As Boolean

    ''' <summary>
    ''' bAnyUndone is cleared before the query, so the caller sees True only when at least one
    ''' returned row has Done = 0. The result is never Nothing: it is empty when the query throws or
    ''' returns no rows.
    ''' </summary>
    Public Shared Function ListDependentActions(ByVal nActionID As Integer, ByRef bAnyUndone As Boolean) As List(Of DependentAction)
        Dim oActions As New List(Of DependentAction)
        Dim oData As System.Data.DataSet = Nothing
        bAnyUndone = False
        Try
            ' Any exception from the query is swallowed and leaves oData as Nothing, which the
            ' checks below turn into an empty list.
            oData = DBCode.FillDataSetWithoutTransaction("CheckDependentActionsCompleted", {nActionID.ToString})
        Catch
        End Try
        If Not (oData Is Nothing) Then
            If Not (oData.Tables Is Nothing) Then
                If oData.Tables.Count <> 0 Then
                    If Not (oData.Tables(0).Rows Is Nothing) Then
                        If oData.Tables(0).Rows.Count <> 0 Then
                            For Each oRow As System.Data.DataRow In oData.Tables(0).Rows
                                Dim oAction As New DependentAction
                                oAction.TimeFrame = oRow.Item("TimeFrame")
                                ' A timed frame gets its amount in front, so TimeFrame "Days" with
                                ' TimeFrameAmount 3 becomes "3 Days", while "Any Time" is kept as
                                ' it is.
                                If oRow.Item("TimeFrame") <> "Any Time" Then oAction.TimeFrame = oRow.Item("TimeFrameAmount").ToString & " " & oAction.TimeFrame
                                oAction.DependentActionCode = oRow.Item("DependentActionCode")
                                oAction.DependentActionDescription = oRow.Item("Description")
                                ' Only 0 means not done; any other value in the Done column counts
                                ' as done.
                                If oRow.Item("Done") = 0 Then
                                    bAnyUndone = True
                                    oAction.Done = False
                                Else
                                    oAction.Done = True
                                End If
                                oActions.Add(oAction)
                            Next
                        End If
                    End If
                End If
            End If
        End If
        Try
            If Not (oData Is Nothing) Then oData.Dispose()
        Catch
        End Try
        Try
            oData = Nothing
        Catch
        End Try
        Return oActions
    End Function

    Public Property TimeFrame As String
        Get
            Return _TimeFrame
        End Get
        Set(value As String)
            _TimeFrame = value
        End Set
    End Property

    Public Property DependentActionCode As String
        Get
            Return _DependentActionCode
        End Get
        Set(value As String)
            _DependentActionCode = value
        End Set
    End Property

    Public Property DependentActionDescription As String
        Get
            Return _DependentActionDescription
        End Get
        Set(value As String)
            _DependentActionDescription = value
        End Set
    End Property

    Public Property Done As Boolean
        Get
            Return _Done
        End Get
        Set(value As Boolean)
            _Done = value
        End Set
    End Property

    ''' <summary>
    ''' Bound in the UI next to FontWeight, so an undone action stands out in red and bold.
    ''' </summary>
    Public ReadOnly Property ForegroundBrush As System.Windows.Media.Brush
        Get
            If Done Then
                Return System.Windows.Media.Brushes.Black
            Else
                Return System.Windows.Media.Brushes.Red
            End If
        End Get
    End Property

    Public ReadOnly Property FontWeight As System.Windows.FontWeight
        Get
            If Done Then
                Return System.Windows.FontWeights.Normal
            Else
                Return System.Windows.FontWeights.Bold
            End If
        End Get
    End Property

End Class
