''' <summary>
''' Reply envelope whose result holds an access token, a refresh token and a phone number, alongside
''' a status text.
''' </summary>
Public Class AzureLogonResponse

    Public Property statusText As String
    Public Property result As AzureLogonResult

End Class

Public Class AzureLogonResult
    Public Property AccessToken As String
    Public Property RefreshToken As String
    Public Property PhoneNo As String
End Class
