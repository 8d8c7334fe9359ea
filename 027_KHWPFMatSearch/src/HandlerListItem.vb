''' <summary>
''' One handler (fee earner) in a HandlerListview: its code and its name.
''' </summary>
Public Class HandlerListItem

    Public Property Code As String = String.Empty

    Public Property Description As String = String.Empty

End Class
