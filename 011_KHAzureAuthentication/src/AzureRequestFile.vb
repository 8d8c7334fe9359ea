''' <summary>
''' Request data, visible only inside this assembly, giving a case code, folder id, base URL and
''' action code.
''' </summary>
Friend Class AzureRequestFile
    Public Property CaseCode As String
    Public Property FolderId As String
    Public Property BaseUrl As String
    Public Property ActionCode As String
End Class
