''' <summary>
''' Holds a code, its description and a retired flag, without validation.
''' </summary>
Friend Class DocumentClass
    Public Property ClassCode As String
    Public Property ClassDescription As String
    Public Property Retired As Boolean
End Class
