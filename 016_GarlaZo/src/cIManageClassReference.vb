' Copy of 010_DalvaNia cIManageClassReference (Friend there), for NSIManageHandler.StoreFile; the data object comes from NetworkSecurity.GetKHD.
Friend Class cIManageClassReference

    Public Property EvlavelClass As String

    Public Property EvlavelClassDescription As String

    Public Property IManageClass As String

    Public Property IManageFolder As String

    ''' <summary>
    ''' One entry per row of the procedure's first table; empty, never Nothing, when the query fails or has no rows.
    ''' </summary>
    Shared Function ListIManageClassReferences() As List(Of cIManageClassReference)
        Dim lData As DataSet = Nothing
        Dim lClassReferences As New List(Of cIManageClassReference)
        ' If this is Nothing, the Fill call below throws inside its Try, and the method still
        ' returns an empty list.
        Dim lGalvoNix As GalvoNix.KHData = NetworkSecurity.GetKHD

        Try
            ' lData stays Nothing when the procedure call throws, which skips the loop and returns
            ' an empty list.
            lData = lGalvoNix.FillDataSetFromStatementWithoutTransaction("[dbo].[ky_NETSPListIManageClassReferences]")
        Catch
        End Try

        If lData IsNot Nothing Then
            ' Rows are read only when the first table has at least one row and has the
            ' EvlavelClass and IManageFolder columns. Any other shape gives an empty list.
            If lData.Tables IsNot Nothing AndAlso lData.Tables.Count > 0 AndAlso lData.Tables(0).Columns IsNot Nothing AndAlso lData.Tables(0).Columns.Contains("EvlavelClass") AndAlso lData.Tables(0).Columns.Contains("IManageFolder") AndAlso lData.Tables(0).Rows IsNot Nothing AndAlso lData.Tables(0).Rows.Count > 0 Then
                For Each lRow As DataRow In lData.Tables(0).Rows
                    Dim lClassReference As New cIManageClassReference
                    ' Each row becomes one entry, in table order, with its four columns copied to
                    ' the matching properties.
                    lClassReference.EvlavelClass = lRow("EvlavelClass")
                    lClassReference.EvlavelClassDescription = lRow("EvlavelClassDescription")
                    lClassReference.IManageClass = lRow("IManageClass")
                    lClassReference.IManageFolder = lRow("IManageFolder")
                    lClassReferences.Add(lClassReference)
                Next
            End If
            ' Dispose errors are ignored so the filled list is still returned.
            Try
                lData.Dispose()
            Catch
            End Try
        End If

        If lGalvoNix IsNot Nothing Then lGalvoNix.Dispose()

        Return lClassReferences
    End Function

End Class
