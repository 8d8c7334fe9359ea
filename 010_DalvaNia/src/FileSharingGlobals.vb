' Decides whether file sharing is available by checking that a FileSharingServers user table
' exists and has rows, and gets a share authorisation code from a modal OAuth2 logon dialog. The
' first read of FileSharingEnabled runs the check once and caches the result. After that, the
' cache is only refreshed when CheckFileSharing is called directly.
Imports LorroRix
Imports GalvoNix

Public Class FileSharingGlobals
    Private Shared mbFileSharingEnabledChecked As Boolean = False
    Private Shared mbFileSharingEnabled As Boolean = False

    Public Shared Sub GetShareAuthorisationKey(sURL As String, sUserName As String, sPassword As String, ByRef sCode As String)
        Dim o As New LorroRix.FileSharingOAUTH2Logon(sURL, sUserName, sPassword)
        ' Event reprocessing stays paused for as long as the modal dialog is open.
        EventHandler.PauseReprocessing = True
        o.ShowDialog()
        EventHandler.PauseReprocessing = False
        ' sCode keeps the caller's value unless the dialog returned a non-empty code.
        If Not String.IsNullOrEmpty(o.Code) Then
            sCode = o.Code
        End If

        o = Nothing
    End Sub

    Public Shared Property FileSharingEnabled As Boolean
        Get
            ' A value set through the setter before the first read can be overwritten by the query
            ' result.
            If Not mbFileSharingEnabledChecked Then
                CheckFileSharing()
                mbFileSharingEnabledChecked = True
            End If
            Return mbFileSharingEnabled
        End Get
        Set(value As Boolean)
            mbFileSharingEnabled = value
        End Set
    End Property

    Public Shared Sub CheckFileSharing()
        Dim oData As KHData = BL.DBManager.GetGalvoNixObject

        Dim sSQL As String = String.Empty

        sSQL &= vbCrLf & "IF EXISTS"
        sSQL &= vbCrLf & "  (SELECT TOP 1 1"
        sSQL &= vbCrLf & "     FROM SYS.[objects] [SO]"
        sSQL &= vbCrLf & "    WHERE [SO].[name] = 'FileSharingServers'"
        sSQL &= vbCrLf & "      AND [SO].[type] = 'U')"
        sSQL &= vbCrLf & "  BEGIN"
        ' EXEC means the table name is only resolved once the table is known to exist. Any row
        ' count above zero gives 1, and none gives 0.
        sSQL &= vbCrLf & "    EXEC ('SELECT CASE COUNT(1) WHEN 0 THEN CONVERT(BIT, 0) ELSE CONVERT(BIT, 1) END AS [FileSharingEnabled] FROM [dbo].[FileSharingServers]')"
        sSQL &= vbCrLf & "  END"
        sSQL &= vbCrLf & "ELSE"
        sSQL &= vbCrLf & "  BEGIN"
        sSQL &= vbCrLf & "    SELECT CONVERT(BIT, 0) AS [FileSharingEnabled]"
        sSQL &= vbCrLf & "  END"

        Dim dsData As DataSet = Nothing
        ' Query failures are swallowed, so dsData stays Nothing and the flag keeps its previous
        ' value.
        Try
            dsData = oData.FillDataSetFromStatementWithoutTransaction(sSQL)
        Catch
        End Try

        Dim bDataExists As Boolean = False

        If dsData IsNot Nothing AndAlso dsData.Tables IsNot Nothing AndAlso dsData.Tables.Count > 0 AndAlso dsData.Tables(0).Rows IsNot Nothing AndAlso dsData.Tables(0).Rows.Count > 0 Then bDataExists = True
        If bDataExists Then
            mbFileSharingEnabled = dsData.Tables(0).Rows(0)("FileSharingEnabled")
        End If

        If dsData IsNot Nothing Then dsData.Dispose()

        BL.DBManager.KillKHDataObject(oData)
        dsData = Nothing
    End Sub
End Class
