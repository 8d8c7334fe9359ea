''' <summary>
''' Request data pairing a device id with the new PIN to set for it.
''' </summary>
Public Class AzureLogonSetPinToken

    Public Property DeviceId As String
    Public Property NewPIN As String

End Class
