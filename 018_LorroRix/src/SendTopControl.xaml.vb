''' <summary>
''' Declares an empty class body that adds no members or handlers of its own.
''' </summary>
Public Class SendTopControl

End Class
