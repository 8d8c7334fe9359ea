''' <summary>
''' Holds the fields of a request body for checking out a document by its id.
''' </summary>
Friend Class cIM2DocIdCheckoutPostRequest
    Property appname As String
    Property comments As String
    Property due_date As Date
    Property location As String
    Property path As String

End Class
