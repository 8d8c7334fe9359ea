''' <summary>
''' PIN sign-in data made of a username, a device id and a PIN.
''' </summary>
Public Class AzurePINAuthentication

    Public Property Username As String
    Public Property DeviceId As String
    Public Property Pin As String

End Class
