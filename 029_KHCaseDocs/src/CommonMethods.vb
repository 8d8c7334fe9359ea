' KHCaseDocs.CommonMethods: resets what the case documents cached about the connection.
Public Class CommonMethods
    ''' <summary>Forgets the cached database check and the logon, so the next case command checks and logs on again.</summary>
    Public Shared Sub ResetValues()
        CaseDoc.mbDBCompatible = False
        ComponentLogon.LogonHandler.Reset()
    End Sub
End Class
