''' <summary>
''' Reply envelope pairing a status text with an AzureLogonDTOSent result.
''' </summary>
Public Class AzureLogonDTOSentResponse
    Public Property statusText As String
    Public Property result As AzureLogonDTOSent
End Class
