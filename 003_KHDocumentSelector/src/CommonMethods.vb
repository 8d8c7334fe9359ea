' Looks up one setting by key name through KHData and returns its KeyValue as text, or an empty
' string when KHData can't be created, no row comes back or any step throws. Each call builds and
' disposes its own KHData, so calls share no connection state.
Imports GalvoNix
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Class CommonMethods
    Shared Function GetSystemSettings(Keyname As String) As String
        Dim strReturn As String = String.Empty
        Dim dtSystemSettings As DataTable = Nothing
        Dim KHData As KHData = Nothing

        Try
            KHData = New KHData()
        Catch
        End Try

        ' A failed constructor yields an empty string instead of an exception.
        If KHData Is Nothing Then
            Return String.Empty
        End If

        Dim sqlParameters() As OleDbParameter
        Try
            sqlParameters = {New OleDbParameter("@keyname", Keyname)}
            dtSystemSettings = KHData.FillDataTable("[dbo].[Ky_NETGetSettings]", sqlParameters, True)
            ' Only the first row is read and any further rows are ignored.
            If dtSystemSettings.Rows.Count > 0 Then
                strReturn = dtSystemSettings.Rows(0)("KeyValue").ToString()
            End If
        Catch ex As Exception
        Finally
            If dtSystemSettings IsNot Nothing Then
                Try
                    dtSystemSettings.Dispose()
                Catch
                End Try
            End If
            sqlParameters = Nothing
        End Try

        Try
            If KHData IsNot Nothing Then
                KHData.Dispose()
            End If
        Catch ex As Exception
        End Try
        KHData = Nothing

        Return strReturn

    End Function

End Class
