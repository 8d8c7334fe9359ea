''' <summary>
''' One case in the search list: its code, the client name and the case description.
''' </summary>
Public Class MatterListEntry

    Public Property Matter As String = String.Empty

    Public Property Name As String = String.Empty

    Public Property Description As String = String.Empty

End Class
