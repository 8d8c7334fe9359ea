' Loads the version history of a document list item from a stored procedure and turns it into
' typed objects. The shared function builds an EXEC statement from the item's track reference and
' document ID and runs it through GetDataSet. It then maps each usable row of the first table to a
' new item that points back to the same list item. If the fetch fails, there is no table or there
' are no rows, the function returns an empty list. The data set and table are disposed before the
' early returns and after the loop.
Option Strict On
Option Explicit On

Public Class DSDocumentVersioningItem
    Public Property oDLI As DSDocumentListItem
    Public Property ID As Integer
    Public Property Trackreference As Integer
    Public Property IMDocID As String
    Public Property Version As Integer
    Public Property FilePath As String
    Public Property ShortComments As String
    Public Property Comments As String
    Public Property Timestamp As Date
    Public Property Handler As String
    Public Property HandlerName As String

    Public Shared Function GetDocumentHistory(oDLI As DSDocumentListItem) As List(Of DSDocumentVersioningItem)
        Dim result As New List(Of DSDocumentVersioningItem)

        Dim ds As DataSet = Nothing
        Dim sSqlDocumentVersioning As String
        ' Apostrophes in the document ID are doubled so the value stays inside one quoted SQL
        ' literal.
        sSqlDocumentVersioning = "EXEC [dbo].[ky_NETSPGetDocumentVersioning] '" & oDLI.TrackReference.ToString & "', '" & oDLI.RowIMDocID.Replace("'", "''") & "'"
        Try
            ' Query errors are swallowed, which leaves ds as Nothing, so the caller gets an empty
            ' list instead of an exception.
            ds = GetDataSet(sSqlDocumentVersioning)
        Catch

        End Try
        Dim dt As DataTable = Nothing
        If Not ds Is Nothing Then
            Try
                ' A data set with no tables makes Tables(0) throw, and that case also returns the
                ' empty list.
                dt = ds.Tables(0)
            Catch
                Try
                    ds.Dispose()
                Catch

                End Try
                Return result
            End Try
        End If

        If dt Is Nothing Then
            Try
                If Not ds Is Nothing Then ds.Dispose()
            Catch

            End Try
            Return result
        End If

        If dt.Rows.Count = 0 Then
            dt.Dispose()
            dt = Nothing

            Try
                ds.Dispose()
            Catch

            End Try
            Return result
        End If

        For Each dr As DataRow In dt.Rows
            Dim oV As New DSDocumentVersioningItem
            ' Rows whose DAVID is null are skipped, so the list can have fewer entries than the
            ' table has rows.
            If Not IsDBNull(dr.Item("DAVID")) Then
                oV.ID = CInt(dr.Item("DAVID"))

                If Not IsDBNull(dr.Item("TrackReference")) Then
                    oV.Trackreference = CInt(dr.Item("TrackReference"))
                Else
                    oV.Trackreference = 0
                End If

                ' DBNull.ToString gives an empty string, so text properties are never Nothing.
                oV.IMDocID = dr.Item("IMDocID").ToString

                If Not IsDBNull(dr.Item("Version")) Then
                    oV.Version = CInt(dr.Item("Version"))
                Else
                    oV.Version = 0
                End If

                oV.FilePath = dr.Item("FilePath").ToString
                oV.ShortComments = dr.Item("ShortComments").ToString
                oV.Comments = dr.Item("Comments").ToString
                If Not IsDBNull(dr.Item("Timestamp")) Then
                    oV.Timestamp = CDate(dr.Item("Timestamp"))
                Else
                    ' Assigning Nothing to a Date stores Date.MinValue, which is indistinguishable
                    ' from a real stored minimum.
                    oV.Timestamp = Nothing
                End If

                oV.Handler = dr.Item("Handler").ToString
                oV.HandlerName = dr.Item("HandlerName").ToString
                oV.oDLI = oDLI

                result.Add(oV)
            End If
        Next

        Try
            dt.Dispose()
        Catch

        End Try
        dt = Nothing
        Try
            ds.Dispose()
        Catch

        End Try
        Return result
    End Function
End Class
