''' <summary>
''' Reply envelope, visible only inside this assembly, pairing a status text with a string result.
''' </summary>
Friend Class AzureRequestFileResponse
    Public Property statusText As String
    Public Property result As String
End Class
