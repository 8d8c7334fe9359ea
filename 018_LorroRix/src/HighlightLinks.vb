Imports System.Windows.Documents

''' <summary>
''' Inline names of the two Settings options that RecipientLinkWarning.xaml places in its text.
''' </summary>
Public Class Highlight_Link_URL
  Inherits Run
  Public Sub New()
    MyBase.New("Highlight Link URL")
  End Sub
End Class

Public Class Highlight_Link_Email
  Inherits Run
  Public Sub New()
    MyBase.New("Highlight Link Email")
  End Sub
End Class
