''' <summary>
''' Reply envelope with a status text and an array of tenant records, each carrying a name,
''' description, code, active flag, web app and API URLs, and REST API version.
''' </summary>
Public Class AzureGetTenantResponse

    Public Property statusText As String
    Public Property result As AzureGetTenantResult()

End Class

Public Class AzureGetTenantResult
    Public Property Name As String
    Public Property Description As String
    Public Property TenantCode As String
    Public Property IsActive As Boolean
    Public Property WebAppUrl As String
    Public Property WebApiUrl As String
    Public Property RestApiVersion As String

End Class
