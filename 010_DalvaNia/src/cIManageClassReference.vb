' Loads the mapping between Evlavel classes, their descriptions and IManage classes and folders
' from the database. The shared function runs one stored procedure through a GalvoNix data object
' from DBManager. It turns each row of the first result table into an object with four text
' properties, then disposes the data set and releases the data object.
Imports DalvaNia.BL

Class cIManageClassReference

#Region "Public Properties"

    Public Property EvlavelClass As String

    Public Property EvlavelClassDescription As String

    Public Property IManageClass As String

    Public Property IManageFolder As String

#End Region

#Region "Public Methods"

#Region "Shared Methods"

    Shared Function ListIManageClassReferences() As List(Of cIManageClassReference)
        Dim lData As DataSet = Nothing
        Dim lClassReferences As New List(Of cIManageClassReference)
        ' This data object is released through KillKHDataObject after the query, on both the
        ' success and the failure path.
        Dim lGalvoNix As GalvoNix.KHData = DBManager.GetGalvoNixObject

        Try
            ' If this call throws, lData stays Nothing and the caller receives an empty list, so a
            ' failed query and an empty result look the same.
            lData = lGalvoNix.FillDataSetFromStatementWithoutTransaction("[dbo].[ky_NETSPListIManageClassReferences]")
        Catch
        End Try

        If lData IsNot Nothing Then
            ' Only two of the four columns read below are checked, so EvlavelClassDescription and
            ' IManageClass must also be returned.
            If lData.Tables IsNot Nothing AndAlso lData.Tables.Count > 0 AndAlso lData.Tables(0).Columns IsNot Nothing AndAlso lData.Tables(0).Columns.Contains("EvlavelClass") AndAlso lData.Tables(0).Columns.Contains("IManageFolder") AndAlso lData.Tables(0).Rows IsNot Nothing AndAlso lData.Tables(0).Rows.Count > 0 Then
                For Each lRow As DataRow In lData.Tables(0).Rows
                    Dim lClassReference As New cIManageClassReference

                    lClassReference.EvlavelClass = lRow("EvlavelClass").ToString
                    ' ToString turns DBNull into an empty string, so each of the four properties
                    ' is never Nothing for a row that was read.
                    lClassReference.EvlavelClassDescription = lRow("EvlavelClassDescription").ToString
                    lClassReference.IManageClass = lRow("IManageClass").ToString
                    lClassReference.IManageFolder = lRow("IManageFolder").ToString

                    lClassReferences.Add(lClassReference)
                Next
            End If

            Try
                ' Errors from Dispose are ignored, so the data object below is still released.
                lData.Dispose()
            Catch
            End Try

            lData = Nothing
        End If

        DBManager.KillKHDataObject(lGalvoNix)

        Return lClassReferences
    End Function

#End Region

#End Region

End Class
