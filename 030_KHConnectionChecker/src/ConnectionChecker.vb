' KHConnectionChecker.ConnectionChecker: checks, for the add-ins, that the Evlavel database can be reached with the current (Azure) sign-in.
Imports GalvoNix

Public Class ConnectionChecker

    Private Shared mbConnectionChecked As Boolean = False

    ''' <summary>
    ''' Signs in again and runs a test query, once until the connection is reset (ConnectionWasReset or a failure).
    ''' bSuccess is True when the query ran without a sign-in or database error.
    ''' </summary>
    Public Shared Sub CheckAzureAuthentication(ByRef bSuccess As Boolean)
        bSuccess = True
        If mbConnectionChecked Then Return
        mbConnectionChecked = True
        Dim oData As KHData = Nothing
        Try
            KHData.FullReset()
            Try
                ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
            Catch
            End Try
            oData = New KHData(True, True)
            oData.FillDataSetFromStatementWithoutTransaction("SELECT 1")
            If Not String.IsNullOrEmpty(oData.AzureError) OrElse oData.KHErrorCode() <> 0 Then bSuccess = False
        Catch
            bSuccess = False
        Finally
            If oData IsNot Nothing Then
                Try
                    oData.Dispose()
                Catch
                End Try
            End If
        End Try
        If Not bSuccess Then mbConnectionChecked = False
    End Sub

    ''' <summary>False when the stored connection is an Azure SQL one without a server ("tcp:;"), i.e. the sign-in gave no connection.</summary>
    Public Shared Function CheckConnectionValid() As Boolean
        Try
            If KHData.GetDataValue("DTValue", KHData.ConnectionInfo.DBType) = "AzureSQL" Then
                Return KHData.GetDataValue("AllTogetherNow", KHData.ConnectionInfo.ConnectionString).IndexOf("tcp:;") = -1
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>The connection was reset: the next CheckAzureAuthentication checks again.</summary>
    Public Shared Sub ConnectionWasReset()
        mbConnectionChecked = False
    End Sub

End Class
