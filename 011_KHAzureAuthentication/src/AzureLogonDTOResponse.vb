''' <summary>
''' Reply envelope pairing a status text with an AzureLogonDTO result.
''' </summary>
Public Class AzureLogonDTOResponse
    Public Property statusText As String
    Public Property result As AzureLogonDTO
End Class
