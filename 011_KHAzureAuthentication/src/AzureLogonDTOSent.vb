''' <summary>
''' Token data holding an access token, a refresh token and a phone number.
''' </summary>
Public Class AzureLogonDTOSent
    Public Property AccessToken As String
    Public Property RefreshToken As String
    Public Property PhoneNo As String
End Class
