' ComponentLogon.DBCode: opens the KHData connection for LogonHandler and holds the logon's connection details and Azure email address.
Imports GalvoNix

Friend Class DBCode
    Friend Shared msAzureEmailAddress As String = String.Empty

    ''' <summary>KHData's encrypted connection details; Nothing until OpenDBConnection has a usable connection.</summary>
    Friend Shared ConnectionInfo As ConnectionInfo = Nothing

    ''' <summary>Opens a new KHData named after the application into kh. ConnectionInfo is set only when the connection is usable.</summary>
    Friend Shared Sub OpenDBConnection(sApplicationName As String, ByRef kh As KHData, bIsLauncher As Boolean)
        ConnectionInfo = Nothing
        Try
            kh = New KHData(True, False, False, 60, Nothing)
            kh.ApplicationName(sApplicationName)
            If kh.UsableConnection() Then ConnectionInfo = KHData.ConnectionInfo
        Catch ex As Exception
        End Try
    End Sub

    Friend Shared Sub Reset()
        ConnectionInfo = Nothing
        msAzureEmailAddress = String.Empty
    End Sub
End Class
