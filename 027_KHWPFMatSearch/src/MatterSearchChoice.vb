''' <summary>
''' One button of the case search. The button picked comes back Selected and becomes the only
''' DefaultOption; a choice with RequestAction raises MatSearch.RequestAction when picked.
''' </summary>
Public Class MatterSearchChoice

    Public Property ButtonOption As String = String.Empty

    Public Property DefaultOption As Boolean

    Public Property Selected As Boolean

    Public Property RequestAction As Boolean

End Class
