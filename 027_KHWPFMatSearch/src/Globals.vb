''' <summary>
''' The words the screens use for a case, its client and its associates, and whether attachments
''' added from a case drop their track reference by default. Shared values read by the screens;
''' nothing in the code base changes them, so the defaults below stand.
''' </summary>
Public Class Globals

    Public Shared Property CaseLabel As String = "Case"

    Public Shared Property ClientLabel As String = "Client"

    Public Shared Property AssociateLabel As String = "Associate"

    Public Shared Property RemoveTrackReference As Boolean = False

End Class
