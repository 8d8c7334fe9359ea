''' <summary>
''' One document type in the attachment window's type filter (e.g. "Word Document").
''' </summary>
Public Class CaseDocumentType
  Public Property Selected As Boolean
  Public Property Description As String

  Public Overrides Function ToString() As String
    Return Description
  End Function
End Class
