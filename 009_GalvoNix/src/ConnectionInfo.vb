' GalvoNix.ConnectionInfo: the connection details KHData.ConnectionInfo hands out, each value encrypted with KDEncryption (read back through KHData.GetDataValue).
Public Class ConnectionInfo
    Public Property DBType As String
    Public Property Server As String
    Public Property Port As String
    Public Property Database As String
    Public Property ConnectionString As String
End Class
