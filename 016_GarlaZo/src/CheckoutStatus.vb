''' <summary>
''' Holds a checkout record's handler, times, host, path, user and read-only flag, plus an integer
''' return value and error text, with no logic.
''' </summary>
Public Class CheckoutStatus
    Public Property sCheckedOutToHandler As String
    Public Property dCheckedOutAt As Date
    Public Property dCheckedOutLastWriteTime As Date
    Public Property sCheckedOutLocalHost As String
    Public Property sCheckedOutLocalPath As String
    Public Property sCheckedOutBy As String
    Public Property bReadOnly As Boolean
    Public Property ReturnValue As Integer
    Public Property [Error] As String
End Class
