''' <summary>
''' Login request data holding credentials, a device id and PIN, a one-time code with its access
''' token, remember flags, and device information.
''' </summary>
Public Class AzureLogin

    Public Property Username As String
    Public Property Password As String
    Public Property DeviceId As String
    Public Property Pin As String
    Public Property RememberMe As Boolean
    Public Property OTPCode As String
    Public Property RememberBrowser As Boolean
    Public Property OTPAccessToken As String
    Public Property DeviceInfo As String

End Class
