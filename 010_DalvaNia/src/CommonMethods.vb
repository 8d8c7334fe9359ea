' Looks up one setting value by key through a stored procedure and returns it as a string, or an
' empty string when there is no data object, no row or any failure. The data object comes from
' DBManager and is passed back to DBManager.KillKHDataObject in the Finally block whenever one was
' obtained.
Imports GalvoNix
Imports DalvaNia.BL

Friend Class CommonMethods
    'Load Client Machine System Settings From Evlavel DB
    Public Shared Function GetSystemSettings(Keyname As String) As String
        Dim ReturnSetting As String = String.Empty
        Dim cKHData As KHData = Nothing
        Dim SQL As String
        Dim tDataSet As DataSet
        Dim dbRowColl As DataRowCollection

        cKHData = DBManager.GetGalvoNixObject()
        Try
            SQL = "EXEC [dbo].[ky_NETGetSettings] '%01'"
            ' Doubling single quotes keeps the key inside the quoted literal, so a key like ab'c
            ' becomes 'ab''c'.
            SQL = SQL.Replace("%01", Keyname.Replace("'", "''"))

            If cKHData IsNot Nothing Then
                tDataSet = Nothing
                Try
                    ' If the fill fails, tDataSet stays Nothing, and the empty default is
                    ' returned.
                    tDataSet = cKHData.FillDataSetFromStatementWithoutTransaction(SQL, True)
                Catch
                End Try
                If tDataSet IsNot Nothing Then
                    dbRowColl = Nothing
                    dbRowColl = DBManager.GetFirstRowSetFromDS(tDataSet)
                    If dbRowColl IsNot Nothing Then
                        If dbRowColl.Count > 0 Then
                            With dbRowColl.Item(0)
                                ' Only the KeyValue column of the first row is read. Any further
                                ' rows are ignored.
                                ReturnSetting = .Item("KeyValue").ToString
                            End With
                        End If
                    End If
                    Try
                        tDataSet.Dispose()
                    Catch
                    End Try
                    tDataSet = Nothing
                End If
            End If
        Catch ex As Exception
        Finally
            If cKHData IsNot Nothing Then
                DBManager.KillKHDataObject(cKHData)
            End If
            cKHData = Nothing
        End Try

        Return ReturnSetting
    End Function

End Class
