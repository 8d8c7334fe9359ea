''' <summary>
''' A workspace on the server. Callers read only its id, which scopes document searches and
''' folder listings.
''' </summary>
Public Class cIM2WorkSpace
    Public Property id As String
End Class
