' Loads the pairs of IManage class and folder names from the database into a list. The shared
' function gets a GalvoNix data object from DBManager and runs one stored procedure. It copies
' each row of the first result table into a new object, then disposes the data set and hands the
' data object back through KillKHDataObject.
Imports DalvaNia.BL

Class cIManageClassFolder

#Region "Public Properties"

    ''' <summary>
    ''' The IManage class name
    ''' </summary>
    ''' <returns>String</returns>
    Public Property IManageClass As String

    ''' <summary>
    ''' The IManage folder name
    ''' </summary>
    ''' <returns>String</returns>
    Public Property IManageFolder As String

#End Region

#Region "Public Methods"

#Region "Shared Methods"

    ''' <summary>
    ''' Retrieves a list of IManage classes and folders associated in the system
    ''' </summary>
    ''' <returns>List of cIManageClassFolder</returns>
    Shared Function ListIManageClassFolders() As List(Of cIManageClassFolder)
        Dim lData As DataSet = Nothing
        Dim lClassFolders As New List(Of cIManageClassFolder)
        ' The data object taken here is released by DBManager.KillKHDataObject after the query,
        ' whether or not the query succeeded, so any new early return must still release it.
        Dim lGalvoNix As GalvoNix.KHData = DBManager.GetGalvoNixObject

        Try
            ' Any exception from the query is swallowed, which leaves lData as Nothing, so the
            ' caller gets an empty list instead of an error.
            lData = lGalvoNix.FillDataSetFromStatementWithoutTransaction("[dbo].[ky_NETSPListIManageClassFolders]")
        Catch
        End Try

        If lData IsNot Nothing Then
            ' Rows are read only when the first table has both expected columns and at least one
            ' row; otherwise the list stays empty. Any further tables are ignored.
            If lData.Tables IsNot Nothing AndAlso lData.Tables.Count > 0 AndAlso lData.Tables(0).Columns IsNot Nothing AndAlso lData.Tables(0).Columns.Contains("IManageClass") AndAlso lData.Tables(0).Columns.Contains("IManageFolder") AndAlso lData.Tables(0).Rows IsNot Nothing AndAlso lData.Tables(0).Rows.Count > 0 Then
                For Each lRow As DataRow In lData.Tables(0).Rows
                    Dim lClassFolder As New cIManageClassFolder

                    ' ToString turns a DBNull value into an empty string, so null columns give
                    ' empty names rather than Nothing.
                    lClassFolder.IManageClass = lRow("IManageClass").ToString
                    lClassFolder.IManageFolder = lRow("IManageFolder").ToString

                    lClassFolders.Add(lClassFolder)
                Next
            End If

            Try
                lData.Dispose()
            Catch
            End Try

            lData = Nothing
        End If

        DBManager.KillKHDataObject(lGalvoNix)

        Return lClassFolders
    End Function

#End Region

#End Region

End Class
