' Copy of 010_DalvaNia cIManageClassFolder (Friend there), for NSIManageHandler.StoreFile; the data object comes from NetworkSecurity.GetKHD.
Friend Class cIManageClassFolder

    Public Property IManageClass As String

    Public Property IManageFolder As String

    ''' <summary>
    ''' Lists the iManage class/folder pairs; empty, never Nothing, when the query fails or has no rows.
    ''' </summary>
    Shared Function ListIManageClassFolders() As List(Of cIManageClassFolder)
        Dim lData As DataSet = Nothing
        Dim lClassFolders As New List(Of cIManageClassFolder)
        Dim lGalvoNix As GalvoNix.KHData = NetworkSecurity.GetKHD

        Try
            lData = lGalvoNix.FillDataSetFromStatementWithoutTransaction("[dbo].[ky_NETSPListIManageClassFolders]")
        Catch
        End Try

        If lData IsNot Nothing Then
            If lData.Tables IsNot Nothing AndAlso lData.Tables.Count > 0 AndAlso lData.Tables(0).Columns IsNot Nothing AndAlso lData.Tables(0).Columns.Contains("IManageClass") AndAlso lData.Tables(0).Columns.Contains("IManageFolder") AndAlso lData.Tables(0).Rows IsNot Nothing AndAlso lData.Tables(0).Rows.Count > 0 Then
                For Each lRow As DataRow In lData.Tables(0).Rows
                    Dim lClassFolder As New cIManageClassFolder
                    lClassFolder.IManageClass = lRow("IManageClass")
                    lClassFolder.IManageFolder = lRow("IManageFolder")
                    lClassFolders.Add(lClassFolder)
                Next
            End If
            Try
                lData.Dispose()
            Catch
            End Try
        End If

        If lGalvoNix IsNot Nothing Then lGalvoNix.Dispose()

        Return lClassFolders
    End Function

End Class
