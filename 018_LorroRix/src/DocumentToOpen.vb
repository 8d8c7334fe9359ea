''' <summary>
''' One case document the user picked to open: its track reference and the file name to open it under.
''' </summary>
Public Class DocumentToOpen
  Public Property TrackReference As Integer
  Public Property FileName As String
End Class
