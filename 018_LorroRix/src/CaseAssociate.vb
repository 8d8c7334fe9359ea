''' <summary>
''' One associate of a case, as listed in the To/CC/BCC picker.
''' </summary>
Public Class CaseAssociate
  Public Property Code As String
  Public Property Email As String
  Public Property FullName As String
  Public Property Name As String
  Public Property Type As String
  Public Property IsAssignedContact As Integer
  Public Property Occupation As String
End Class
