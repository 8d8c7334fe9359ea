' Loads the field name and value pairs of one form from the stored procedure
' "GetSDLTParameterandQuery" into SDLTItem objects. Each item is tagged with the form ID passed
' in, the form name from its row, and a flag saying whether its value is text. A query that throws
' or returns no rows gives an empty list.
Imports System.Collections.Generic

Friend Class SDLTItem
    Private _sFieldName As String, _sFieldValue As String, _nFormID As Integer, _sFormName As String, _bIsText As Boolean

    ''' <summary>
    ''' With no As clause the declared return type is Object, so callers receive a List(Of SDLTItem)
    ''' typed as Object and must cast it. The list is never Nothing.
    ''' </summary>
    Public Shared Function ListSDLTItems(ByVal nSDLTFormID As Integer)
        Dim oData As System.Data.DataSet = Nothing
        Dim oItems As New List(Of SDLTItem)
        Try
            ' An exception here is swallowed, leaving oData as Nothing and the returned list
            ' empty.
            oData = DBCode.FillDataSetWithoutTransaction("GetSDLTParameterandQuery", {nSDLTFormID.ToString})
        Catch
        End Try
        If Not (oData Is Nothing) Then
            If Not (oData.Tables Is Nothing) Then
                If oData.Tables.Count <> 0 Then
                    If Not (oData.Tables(0).Rows Is Nothing) Then
                        If oData.Tables(0).Rows.Count <> 0 Then
                            For Each oRow As System.Data.DataRow In oData.Tables(0).Rows
                                Dim oNewItem As New SDLTItem
                                ' The form ID comes from the argument rather than the row, so
                                ' every item in the list carries the same nFormID.
                                oNewItem.nFormID = nSDLTFormID
                                oNewItem.sFormName = oRow.Item("FormName")
                                oNewItem.sFieldName = oRow.Item("FieldName")
                                oNewItem.sFieldValue = oRow.Item("Value")
                                Try
                                    ' If IsText cannot be converted to Boolean (for example when
                                    ' it is DBNull), the error is ignored and bIsText keeps its
                                    ' default of False.
                                    oNewItem.bIsText = CBool(oRow.Item("IsText"))
                                Catch
                                End Try
                                oItems.Add(oNewItem)
                            Next
                        End If
                    End If
                End If
            End If
        End If

        Try
            ' The DataSet is disposed only after every row has been copied into the SDLTItem
            ' objects, so the returned list does not depend on it.
            If Not (oData Is Nothing) Then oData.Dispose()
        Catch
        End Try
        Try
            oData = Nothing
        Catch
        End Try

        Return oItems
    End Function

    Public Property sFieldName As String
        Get
            Return _sFieldName
        End Get
        Set(value As String)
            _sFieldName = value
        End Set
    End Property

    Public Property sFieldValue As String
        Get
            Return _sFieldValue
        End Get
        Set(value As String)
            _sFieldValue = value
        End Set
    End Property

    Public Property nFormID As Integer
        Get
            Return _nFormID
        End Get
        Set(value As Integer)
            _nFormID = value
        End Set
    End Property

    Public Property sFormName As String
        Get
            Return _sFormName
        End Get
        Set(value As String)
            _sFormName = value
        End Set
    End Property

    Public Property bIsText As Boolean
        Get
            Return _bIsText
        End Get
        Set(value As Boolean)
            _bIsText = value
        End Set
    End Property

End Class
