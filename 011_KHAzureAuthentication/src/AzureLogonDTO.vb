''' <summary>
''' Logon data with the same credential, device, PIN and one-time-code fields as a login request,
''' plus an AccessToken returned by authentication.
''' </summary>
Public Class AzureLogonDTO

    Public Property Username As String
    Public Property Password As String
    Public Property DeviceId As String
    Public Property Pin As String
    Public Property RememberMe As Boolean
    Public Property OTPCode As String
    Public Property RememberBrowser As Boolean
    Public Property OTPAccessToken As String

    'Auth returns
    Public Property AccessToken As String
End Class
