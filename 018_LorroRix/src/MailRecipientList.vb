''' <summary>
''' Holds mail recipients as To, CC and BCC strings and as lists. The constructor creates the three
''' lists empty, while the strings start as Nothing.
''' </summary>
Public Class MailRecipientList
    Public Property ToRec As String
    Public Property CCRec As String
    Public Property BCCRec As String

    Public Property ToList As List(Of String)
    Public Property CCList As List(Of String)
    Public Property BCCList As List(Of String)

    Public Sub New()
        ToList = New List(Of String)
        CCList = New List(Of String)
        BCCList = New List(Of String)
    End Sub

End Class
