''' <summary>
''' Holds a raw popup string, its target document and an initially empty popup string.
''' </summary>
Friend Class SysPopupEntry
    Public Property TargetDocument As DocumentToGenerate
    Public Property sPopup As String
    Public Property sPopupString As String = String.Empty
End Class
