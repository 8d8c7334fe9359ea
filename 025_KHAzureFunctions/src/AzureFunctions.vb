Imports System.Collections.Generic
Imports System.IO
Imports System.Threading
Imports Azure
Imports Azure.Storage
Imports Azure.Storage.Blobs
Imports Azure.Storage.Blobs.Models
Imports Azure.Storage.Sas

''' <summary>
''' Document storage in Azure Blob Storage. Every call answers with an AzureResult instead of
''' throwing. Blob names may use "\" as the folder separator; it is sent as "/".
''' </summary>
Public Class AzureFunctions

    Public Enum FileTimeValue
        ''' <summary>The blob's creation time, local time.</summary>
        CreationTime
        ''' <summary>The blob's last-modified time, local time.</summary>
        LastWriteTime
        ''' <summary>The blob's last-modified time, UTC.</summary>
        LastWriteTimeUTC
    End Enum

    Public Shared Property AccountName As String
    Public Shared Property AccountKey As String

    ''' <summary>
    ''' The account's blob service address. Empty means the public one,
    ''' https://{AccountName}.blob.core.windows.net; an emulator is given as
    ''' http://host:port/{AccountName}.
    ''' </summary>
    Public Shared Property BlobEndpoint As String

    Private Shared Function GetContainer(ByVal sContainer As String) As BlobContainerClient
        Dim sEndpoint As String = BlobEndpoint
        If String.IsNullOrEmpty(sEndpoint) Then sEndpoint = "https://" & AccountName & ".blob.core.windows.net"
        Return New BlobContainerClient(New Uri(sEndpoint.TrimEnd("/"c) & "/" & sContainer), New StorageSharedKeyCredential(AccountName, AccountKey))
    End Function

    Private Shared Function BlobName(ByVal sBlob As String) As String
        Return sBlob.Replace("\"c, "/"c).TrimStart("/"c)
    End Function

    Private Shared Function GetBlob(ByVal sBlob As String, ByVal sContainer As String) As BlobClient
        Return GetContainer(sContainer).GetBlobClient(BlobName(sBlob))
    End Function

    Private Shared Function Failed(ByVal ex As Exception) As AzureResult
        Dim oRequest As RequestFailedException = TryCast(ex, RequestFailedException)
        If oRequest IsNot Nothing AndAlso oRequest.Status = 404 Then Return New AzureResult(AzureResult.AzureResultCode.BlobNotFound, ex)
        Return New AzureResult(AzureResult.AzureResultCode.Failure, ex)
    End Function

    ''' <summary>
    ''' Uploads sFilePath as sBlob (replacing any blob of that name), creating the container if
    ''' needed. The content type follows the file's extension; oMetaData, when given, becomes the
    ''' blob's metadata.
    ''' </summary>
    Public Shared Function UploadDocumentToAzure(ByVal sFilePath As String, ByVal sBlob As String, ByVal sContainer As String, Optional ByVal oMetaData As AzureMetaData = Nothing) As AzureResult
        Try
            Dim oContainer As BlobContainerClient = GetContainer(sContainer)
            oContainer.CreateIfNotExists()
            Dim oOptions As New BlobUploadOptions With {.HttpHeaders = New BlobHttpHeaders With {.ContentType = System.Web.MimeMapping.GetMimeMapping(sFilePath)}}
            If oMetaData IsNot Nothing Then oOptions.Metadata = oMetaData.ToDictionary()
            oContainer.GetBlobClient(BlobName(sBlob)).Upload(sFilePath, oOptions)
            Return New AzureResult()
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>
    ''' Downloads sBlob to sFolder\sFileName unless that file is already at least as new as the
    ''' blob. Success means the local file is now current (downloaded or not).
    ''' </summary>
    Public Shared Function DownloadDocumentFromAzureIfNewer(ByVal sBlob As String, ByVal sContainer As String, ByVal sFolder As String, ByVal sFileName As String) As AzureResult
        Return Download(sBlob, sContainer, sFolder, sFileName, True, 0)
    End Function

    ''' <summary>
    ''' As above, giving up after nTimeoutSec seconds (0 or less: no limit); Ex is then a
    ''' TimeoutException.
    ''' </summary>
    Public Shared Function DownloadDocumentFromAzureIfNewer(ByVal sBlob As String, ByVal sContainer As String, ByVal nTimeoutSec As Integer, ByVal sFolder As String, ByVal sFileName As String) As AzureResult
        Return Download(sBlob, sContainer, sFolder, sFileName, True, nTimeoutSec)
    End Function

    ''' <summary>Downloads sBlob to sFolder\sFileName, replacing any file there.</summary>
    Public Shared Function DownloadDocumentFromAzure(ByVal sBlob As String, ByVal sContainer As String, ByVal sFolder As String, ByVal sFileName As String) As AzureResult
        Return Download(sBlob, sContainer, sFolder, sFileName, False, 0)
    End Function

    Private Shared Function Download(ByVal sBlob As String, ByVal sContainer As String, ByVal sFolder As String, ByVal sFileName As String, ByVal bIfNewer As Boolean, ByVal nTimeoutSec As Integer) As AzureResult
        Dim oCancel As New CancellationTokenSource()
        If nTimeoutSec > 0 Then oCancel.CancelAfter(TimeSpan.FromSeconds(nTimeoutSec))
        Try
            Dim oBlob As BlobClient = GetBlob(sBlob, sContainer)
            Dim sTarget As String = Path.Combine(sFolder, sFileName)
            Dim oProps As BlobProperties = oBlob.GetProperties(cancellationToken:=oCancel.Token).Value
            If bIfNewer AndAlso File.Exists(sTarget) AndAlso File.GetLastWriteTimeUtc(sTarget) >= oProps.LastModified.UtcDateTime Then
                Return New AzureResult()
            End If
            Directory.CreateDirectory(sFolder)
            oBlob.DownloadTo(sTarget, oCancel.Token)
            Return New AzureResult()
        Catch ex As OperationCanceledException When oCancel.IsCancellationRequested
            Return New AzureResult(AzureResult.AzureResultCode.Failure, New TimeoutException("Azure download timeout after " & nTimeoutSec & " seconds", ex))
        Catch ex As Exception
            Return Failed(ex)
        Finally
            oCancel.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets oUri to a read-only link to sBlob that works for nMinutes minutes. BlobNotFound (and
    ''' oUri left as it was) when there is no such blob.
    ''' </summary>
    Public Shared Function GetAzureDocumentURI(ByVal sBlob As String, ByVal sContainer As String, ByVal nMinutes As Integer, ByRef oUri As Uri) As AzureResult
        Try
            Dim oBlob As BlobClient = GetBlob(sBlob, sContainer)
            If Not oBlob.Exists().Value Then Return New AzureResult(AzureResult.AzureResultCode.BlobNotFound)
            oUri = oBlob.GenerateSasUri(BlobSasPermissions.Read, DateTimeOffset.UtcNow.AddMinutes(nMinutes))
            Return New AzureResult()
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>
    ''' The blob's creation or last-modified time as eValue asks; on failure Date.MinValue, with
    ''' oResult telling why.
    ''' </summary>
    Public Shared Function GetDocumentFileTime(ByVal sBlob As String, ByVal sContainer As String, ByVal eValue As FileTimeValue, ByRef oResult As AzureResult) As Date
        Try
            Dim oProps As BlobProperties = GetBlob(sBlob, sContainer).GetProperties().Value
            oResult = New AzureResult()
            Select Case eValue
                Case FileTimeValue.CreationTime
                    Return oProps.CreatedOn.LocalDateTime
                Case FileTimeValue.LastWriteTimeUTC
                    Return oProps.LastModified.UtcDateTime
                Case Else
                    Return oProps.LastModified.LocalDateTime
            End Select
        Catch ex As Exception
            oResult = Failed(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>Restores a soft-deleted blob (the account must have blob soft delete on).</summary>
    Public Shared Function UndeleteDocumentFromAzure(ByVal sBlob As String, ByVal sContainer As String) As AzureResult
        Try
            GetBlob(sBlob, sContainer).Undelete()
            Return New AzureResult()
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Sets sContentType to the blob's content type.</summary>
    Public Shared Function GetAzureDocumentContentType(ByVal sBlob As String, ByVal sContainer As String, ByRef sContentType As String) As AzureResult
        Try
            sContentType = GetBlob(sBlob, sContainer).GetProperties().Value.ContentType
            Return New AzureResult()
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>
    ''' Success when sBlob exists, else BlobNotFound. With bIgnoreCase, a blob in the same folder
    ''' whose name differs only in case (e.g. ".PDF" for ".pdf") counts too.
    ''' </summary>
    Public Shared Function DocumentExistsInAzure(ByVal sBlob As String, ByVal sContainer As String, Optional ByVal bIgnoreCase As Boolean = False) As AzureResult
        Try
            Dim oContainer As BlobContainerClient = GetContainer(sContainer)
            Dim sName As String = BlobName(sBlob)
            If oContainer.GetBlobClient(sName).Exists().Value Then Return New AzureResult()
            If bIgnoreCase AndAlso oContainer.Exists().Value Then
                Dim sPrefix As String = sName.Substring(0, sName.LastIndexOf("/"c) + 1)
                For Each oItem As BlobItem In oContainer.GetBlobs(New GetBlobsOptions With {.Prefix = If(sPrefix = String.Empty, Nothing, sPrefix)})
                    If String.Equals(oItem.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return New AzureResult()
                Next
            End If
            Return New AzureResult(AzureResult.AzureResultCode.BlobNotFound)
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Deletes sBlob with its snapshots; BlobNotFound when there is no such blob.</summary>
    Public Shared Function DeleteAzureDocument(ByVal sBlob As String, ByVal sContainer As String) As AzureResult
        Try
            GetBlob(sBlob, sContainer).Delete(DeleteSnapshotsOption.IncludeSnapshots)
            Return New AzureResult()
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

    ''' <summary>Replaces the blob's metadata with oMetaData.</summary>
    Public Shared Function UpdateDocumentMetadataToAzure(ByVal sBlob As String, ByVal sContainer As String, ByVal oMetaData As AzureMetaData) As AzureResult
        Try
            GetBlob(sBlob, sContainer).SetMetadata(oMetaData.ToDictionary())
            Return New AzureResult()
        Catch ex As Exception
            Return Failed(ex)
        End Try
    End Function

End Class
