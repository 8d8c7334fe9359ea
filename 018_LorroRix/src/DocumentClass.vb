''' <summary>
''' One document class in the attachment window's class filter and the save options.
''' </summary>
Public Class DocumentClass
  Public Property Selected As Boolean
  Public Property Code As String
  Public Property Description As String

  Public Overrides Function ToString() As String
    Return Description
  End Function
End Class
