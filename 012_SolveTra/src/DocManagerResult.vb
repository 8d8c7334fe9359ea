''' <summary>
''' What a DocManager call hands back: the output path (or text), the step it was on, and the error
''' or extra information. DocManagerExceptionCode stays NoException unless a step fails.
''' </summary>
Public Class DocManagerResult

    Public Enum ExceptionCode
        NoException = 0
        NoConverterForThisType
        MicrosoftApplicationError
        FileAccessError
        ParseError
        ArchiveHandlerError
    End Enum

    Public Enum AdditionalOutputCode
        None = 0
        Info
        AdditionalErrorInfo
        FileAlreadyConvertedSuccessfully
        SuccessfullyConvertedOriginalCopiedToNewLocation
        IsStringInput
    End Enum

    Public Property CurrentAction As String = String.Empty
    Public Property Output As String = String.Empty
    Public Property DocManagerException As Exception = Nothing
    Public Property DocManagerExceptionCode As ExceptionCode = ExceptionCode.NoException
    Public Property DocManagerAdditionalOutput As String = String.Empty
    Public Property DocManagerAdditionalOutputCode As AdditionalOutputCode = AdditionalOutputCode.None

End Class
