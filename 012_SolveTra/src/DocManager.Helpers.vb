Imports System.IO
Imports GarlaZo

Partial Public Class DocManager

    ''' <summary>
    ''' The checks each conversion runs before it touches the file. On failure each one records the
    ''' code and exception in the result, deletes the temporary folder and returns False.
    ''' </summary>
    Private Shared Function Failed(oResult As DocManagerResult, sTempPath As String, eCode As DocManagerResult.ExceptionCode, oEx As Exception) As Boolean
        oResult.DocManagerExceptionCode = eCode
        oResult.DocManagerException = oEx
        Try
            If NetworkSecurity.DirectoryExists(sTempPath) Then NetworkSecurity.DirectoryDelete(sTempPath, True)
        Catch
        End Try
        Return False
    End Function

    ''' <summary>Splits the original into its file name and its folder.</summary>
    Private Shared Function ExtractFilePath(sOriginal As String, sTempPath As String, oResult As DocManagerResult, ByRef sName As String, ByRef sFolder As String) As Boolean
        Try
            sName = Path.GetFileName(sOriginal)
            sFolder = Path.GetDirectoryName(sOriginal)
            If String.IsNullOrEmpty(sName) Then Throw New ArgumentException("No file name in """ & sOriginal & """")
        Catch ex As Exception
            Return Failed(oResult, sTempPath, DocManagerResult.ExceptionCode.FileAccessError, ex)
        End Try
        Return True
    End Function

    ''' <summary>An empty target means the original's own folder; a missing target folder is created.</summary>
    Private Shared Function CheckTargetPath(oResult As DocManagerResult, sTempPath As String, sFolder As String, ByRef sPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(sPath) Then sPath = sFolder
            If Not NetworkSecurity.DirectoryExists(sPath) Then NetworkSecurity.DirectoryCreate(sPath)
        Catch ex As Exception
            Return Failed(oResult, sTempPath, DocManagerResult.ExceptionCode.FileAccessError, ex)
        End Try
        Return True
    End Function

    Private Shared Function CheckOriginalFile(sOriginal As String, oResult As DocManagerResult, sTempPath As String) As Boolean
        If NetworkSecurity.FileExists(sOriginal) Then Return True
        Return Failed(oResult, sTempPath, DocManagerResult.ExceptionCode.FileAccessError, New FileNotFoundException("The original file could not be found", sOriginal))
    End Function

    ''' <summary>The extension of the file name without its dot ("" when it has none).</summary>
    Private Shared Function ExtractFileExtension(sOriginal As String, sTempPath As String, sName As String, oResult As DocManagerResult, ByRef sExt As String) As Boolean
        Try
            sExt = Path.GetExtension(sName).TrimStart("."c)
        Catch ex As Exception
            Return Failed(oResult, sTempPath, DocManagerResult.ExceptionCode.FileAccessError, ex)
        End Try
        Return True
    End Function

End Class
