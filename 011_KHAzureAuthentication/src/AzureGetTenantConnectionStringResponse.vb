' Wraps a service reply whose result holds a Base64 string, and decodes it lazily as UTF-8 into a
' connection string that is cached after the first non-empty decode.
Imports System.Text

Public Class AzureGetTenantConnectionStringResponse

    Private msConnectionString As String = String.Empty

    Public Property statusText As String
    Public Property result As String

    Public ReadOnly Property ConnectionString As String
        Get
            ' The cache is reused only once it is non-empty; when result is missing or not valid
            ' Base64, the caught exception leaves an empty array, decoding yields an empty string,
            ' and the next read tries again.
            If String.IsNullOrEmpty(msConnectionString) Then
                Dim bCsBytes As Byte() = {}
                Try
                    bCsBytes = Convert.FromBase64String(result)
                Catch
                End Try
                If bCsBytes IsNot {} Then
                    msConnectionString = Encoding.UTF8.GetString(bCsBytes)
                End If
            End If
            Return msConnectionString
        End Get
    End Property

End Class
