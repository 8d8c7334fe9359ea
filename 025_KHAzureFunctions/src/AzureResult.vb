''' <summary>
''' The outcome of one blob storage call: ErrorCode is Success (0) when the call did its work;
''' Ex holds the exception behind any other code.
''' </summary>
Public Class AzureResult

    Public Enum AzureResultCode
        Success = 0
        ''' <summary>The blob (or its container) does not exist.</summary>
        BlobNotFound = 1
        ''' <summary>Any other failure; see Ex.</summary>
        Failure = 2
    End Enum

    Public Property ErrorCode As AzureResultCode = AzureResultCode.Success
    Public Property Ex As Exception = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal eCode As AzureResultCode, Optional ByVal oEx As Exception = Nothing)
        ErrorCode = eCode
        Ex = oEx
    End Sub

End Class
