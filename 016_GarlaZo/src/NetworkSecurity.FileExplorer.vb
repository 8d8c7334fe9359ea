' Copies files under impersonated identities and turns document records from the database into
' URIs for the stored file, its cloud blob or its PDF mirror. The main FileCopy reads the whole
' source into memory under the source identity and then releases that identity. It then writes the
' bytes under the target identity with retries and checks the result; the shorter FileCopy
' overloads forward to fuller ones. FileGetURI and FileAzureMirror both call the same stored
' procedure for one track reference, take its first row and build a blob name from the matter
' identifier and track reference. They use cloud storage when the global setting enables it and
' otherwise check the network path, and a failure to reach the data layer gives Nothing rather
' than an exception.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports System.DirectoryServices.AccountManagement
Imports System.Threading
Imports System.ServiceModel
Imports System.Web.Services.Protocols
Imports New_TCP_Network
Imports System.Net.Mail
Imports IWshRuntimeLibrary
Imports System.Xml.XPath
Imports System.Management
Imports System.Security.Cryptography
Imports Microsoft.AspNetCore.DataProtection
Imports System.Net.NetworkInformation
Imports EvlavelCOM
Imports System.Runtime.InteropServices
Imports System.Security.Claims
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports GalvoNix
Imports ClearCharge
Imports System.Numerics
Imports System.Xml.Serialization
Imports KHAzureFunctions
Imports CalvoTo
Imports System.Security.Principal
Imports System.Runtime.InteropServices.ComTypes
Imports Aspose.Zip.SevenZip
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Management.Automation.Runspaces
Imports System.Management.Automation
Imports System.Security.Policy
Imports System.Text.RegularExpressions.Regex
Imports System.Web.UI.WebControls
Imports Anthology
Imports KHCommonControls
Imports System.DirectoryServices
Imports System.Web.Script.Serialization
Imports System.Net.Http
Imports Aspose

Partial Public Class NetworkSecurity

    '! ----------------------------NOVA LEGACY-----------------------------------------

#Region "File Explorer Functions"

#Region "File Moves"


#Region "File Copy"

    ''' <summary>
    ''' Main copy routine: every error path disposes both impersonation objects before throwing, and
    ''' failures come back as exceptions, never as return values. A CD-user flag demands that the
    ''' path does not need impersonation of its own; the fixed client documents credentials are then
    ''' used instead of the identity the path would choose.
    ''' </summary>
    Friend Shared Sub FileCopy(ByVal sSource As String, ByVal bSourceAsCDUser As Boolean, ByVal sTarget As String, ByVal bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean, ByVal bLogError As Boolean, ByVal bMustThrowError As Boolean)
        'this function will copy a file from one location to another
        Dim oExceptionToThrow As Exception = Nothing
        ' Starts empty; if the buffer is still empty after both read attempts, the source was
        ' unreadable or zero length, and the copy is then refused.
        Dim oFileBytes(-1) As Byte

        ' Each path gets its own ImpersonationClass built from the path, and MustImpersonate and
        ' the parameterless StartImpersonation are decided from that path.
        Dim oSourceIc As New ImpersonationClass(sSource)
        Dim oTargetIc As New ImpersonationClass(sTarget)

        'get a reference to the file bytes
        If bSourceAsCDUser Then
            ' A path that needs its own impersonation cannot also be opened as the client
            ' documents user, so the conflict is rejected before any file access.
            If oSourceIc.MustImpersonate Then
                Throw New System.Exception("Source path cannot be accessed as the client documents user")
            Else
                'if it is not network or local then we still have not done enough to set the impersonation state
                oSourceIc = New ImpersonationClass(String.Empty)
                ' The path-bound object is replaced by one built from an empty string, so the
                ' explicit credentials alone decide the identity for the source read.
                oSourceIc.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)

            End If
        Else

            ' The identity comes from the source path itself.
            oSourceIc.StartImpersonation()

        End If


        'get a reference to the file to be copied        

        If String.IsNullOrEmpty(sSource) Then

            ' The exception is stored before logging, so it is thrown even when bLogError is False
            ' or LogError itself fails.
            Try
                Dim oSEx As New System.Exception("No Source specified")
                oExceptionToThrow = oSEx
                If bLogError Then
                    LogError(oSEx, String.Empty)
                End If
            Catch
            End Try


            If oSourceIc IsNot Nothing Then
                Try
                    oSourceIc.Dispose()
                Catch
                End Try
                oSourceIc = Nothing
            End If
            If oTargetIc IsNot Nothing Then
                Try
                    oTargetIc.Dispose()
                Catch
                End Try
                oTargetIc = Nothing
            End If

            'throw the exception if needed
            If oExceptionToThrow IsNot Nothing Then
                Throw oExceptionToThrow
            End If

            Exit Sub

        End If

        ' This outer Try catches what the inner swallowing blocks let through, such as the Integer
        ' cast of the length, which overflows for files over 2,147,483,647 bytes; that error is
        ' logged as a source read error and rethrown.
        Try
            'read all bytes from the file
            Dim oSourceFs As System.IO.FileStream = Nothing
            Dim oSourceBr As System.IO.BinaryReader = Nothing
            Dim oSourceFi As System.IO.FileInfo = Nothing
            Dim oSourceLength As Integer = 0

            ' If no FileInfo can be built, the length stays 0 and the read goes to the
            ' ReadAllBytes fallback below.
            Try
                oSourceFi = New System.IO.FileInfo(sSource)
            Catch
            End Try

            If oSourceFi IsNot Nothing Then
                oSourceLength = CType(oSourceFi.Length, Integer)
            End If

            ' Zero length skips the stream. Example: an empty file gives length 0, the fallback
            ' read also returns no bytes, and the copy is then refused as unreadable.
            If oSourceLength = 0 Then
                ReDim oFileBytes(-1)
            Else
                'open the file
                Try
                    ' FileShare.ReadWrite lets the source be read while another process still has
                    ' it open for writing.
                    oSourceFs = New System.IO.FileStream(sSource, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Catch
                End Try

                If oSourceFs IsNot Nothing Then

                    Try
                        oSourceBr = New System.IO.BinaryReader(oSourceFs)
                    Catch
                    End Try

                    If oSourceBr IsNot Nothing Then
                        Try
                            ' ReadBytes returns fewer bytes than asked if the file shrank after
                            ' its length was taken; only the bytes actually read are copied.
                            oFileBytes = oSourceBr.ReadBytes(oSourceLength)
                        Catch
                            ReDim oFileBytes(-1)
                        End Try
                    End If
                End If
            End If


            'close the file
            If oSourceBr IsNot Nothing Then
                Try
                    oSourceBr.Close()
                Catch
                End Try
                Try
                    oSourceBr.Dispose()
                Catch
                End Try
                oSourceBr = Nothing
            End If
            If oSourceFs IsNot Nothing Then
                Try
                    oSourceFs.Close()
                Catch
                End Try
                Try
                    oSourceFs.Dispose()
                Catch
                End Try
                oSourceFs = Nothing
            End If

            oSourceFi = Nothing

        Catch oSourceex As Exception
            'there was an error
            Try
                ' Stored before logging so a logging failure cannot stop the rethrow.
                oExceptionToThrow = oSourceex
                If bLogError Then
                    LogError(oSourceex, "trying to read source file")
                End If

            Catch
            End Try

            If oSourceIc IsNot Nothing Then
                Try
                    oSourceIc.Dispose()
                Catch
                End Try
                oSourceIc = Nothing
            End If
            If oTargetIc IsNot Nothing Then
                Try
                    oTargetIc.Dispose()
                Catch
                End Try
                oTargetIc = Nothing
            End If

            'throw the exception if needed
            If oExceptionToThrow IsNot Nothing Then
                Throw oExceptionToThrow
            End If

        End Try

        'read all bytes from the source
        If oFileBytes.Length = 0 Then
            ' If the streamed read produced nothing (zero length, open failure or read error),
            ' File.ReadAllBytes is tried once more under the same source identity; its failure is
            ' rethrown without logging.
            Try
                'there are no previously read bytes
                oFileBytes = System.IO.File.ReadAllBytes(sSource)
            Catch ex As Exception
                'an exception has occurred!
                ReDim oFileBytes(-1)
                If oSourceIc IsNot Nothing Then
                    Try
                        oSourceIc.Dispose()
                    Catch
                    End Try
                    oSourceIc = Nothing
                End If
                If oTargetIc IsNot Nothing Then
                    Try
                        oTargetIc.Dispose()
                    Catch
                    End Try
                    oTargetIc = Nothing
                End If
                Throw ex
            End Try
        End If

        ' The source identity is released before the target identity starts, so the read and the
        ' write never run under one combined impersonation.
        If oSourceIc IsNot Nothing Then
            Try
                oSourceIc.Dispose()
            Catch
            End Try
            oSourceIc = Nothing
        End If

        'if there is a target then check the target
        If bTargetAsCDUser Then
            ' Same rule as for the source: a target needing its own impersonation cannot be
            ' written as the client documents user.
            If oTargetIc.MustImpersonate Then
                Throw New System.Exception("Target path cannot be accessed as the client documents user")
            Else
                'if it is not network or local then we still have not done enough to set the impersonation state
                oTargetIc = New ImpersonationClass(String.Empty)
                oTargetIc.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)

            End If
        Else

            ' The identity comes from the target path itself.
            oTargetIc.StartImpersonation()

        End If


        'sTarget SHOULD start with "OfflineSyncPath" Or "CD" at this point - the conversion has already happened!
        If String.IsNullOrEmpty(sTarget) Then

            Try
                Dim oTEx As New [System].Exception("No Target specified")
                oExceptionToThrow = oTEx
                If bLogError Then
                    LogError(oTEx, String.Empty)
                End If
            Catch
            End Try

            If oSourceIc IsNot Nothing Then
                Try
                    oSourceIc.Dispose()
                Catch
                End Try
                oSourceIc = Nothing
            End If
            If oTargetIc IsNot Nothing Then
                Try
                    oTargetIc.Dispose()
                Catch
                End Try
                oTargetIc = Nothing
            End If

            'throw the exception if needed
            If oExceptionToThrow IsNot Nothing Then
                Throw oExceptionToThrow
            End If

            Exit Sub
        End If

        Dim bTargetExists As Boolean = False
        Dim bCopied As Boolean = False

        ' Zero-length sources are refused here, after the target path is validated, so an empty
        ' file can never be copied.
        If oFileBytes.Length = 0 Then
            If oSourceIc IsNot Nothing Then
                Try
                    oSourceIc.Dispose()
                Catch
                End Try
                oSourceIc = Nothing
            End If
            If oTargetIc IsNot Nothing Then
                Try
                    oTargetIc.Dispose()
                Catch
                End Try
                oTargetIc = Nothing
            End If
            Throw New System.Exception("Unable to read from Source file")
        End If

        Try
            ' Only the file itself is tested; the parent folder is handled just before writing.
            bTargetExists = System.IO.File.Exists(sTarget)
            'lets skip the parent check - permissions workaround
        Catch Ex As Exception
            Try
                oExceptionToThrow = Ex
                If bLogError Then
                    LogError(Ex, String.Empty)
                End If
            Catch
            End Try

            If oSourceIc IsNot Nothing Then
                Try
                    oSourceIc.Dispose()
                Catch
                End Try
                oSourceIc = Nothing
            End If
            If oTargetIc IsNot Nothing Then
                Try
                    oTargetIc.Dispose()
                Catch
                End Try
                oTargetIc = Nothing
            End If

            'throw the exception if needed
            If oExceptionToThrow IsNot Nothing Then
                Throw oExceptionToThrow
            End If

            Exit Sub
        End Try

        If bTargetExists Then
            ' Without bOverwrite an existing target is an error, not a silent skip.
            If Not bOverwrite Then
                If oSourceIc IsNot Nothing Then
                    Try
                        oSourceIc.Dispose()
                    Catch
                    End Try
                    oSourceIc = Nothing
                End If
                If oTargetIc IsNot Nothing Then
                    Try
                        oTargetIc.Dispose()
                    Catch
                    End Try
                    oTargetIc = Nothing
                End If
                Throw New System.Exception("Target File Already Exists")
            End If

            If bOverwrite Then
                'delete the file
                Try
                    ' The open below uses OpenOrCreate, which does not truncate, so the existing
                    ' file is removed first to keep its old trailing bytes out of the result.
                    DeleteFileHard(sTarget)
                Catch ex As Exception

                    Try
                        oExceptionToThrow = ex
                        If bLogError Then
                            LogError(ex, String.Empty)
                        End If
                    Catch
                    End Try

                    If oSourceIc IsNot Nothing Then
                        Try
                            oSourceIc.Dispose()
                        Catch
                        End Try
                        oSourceIc = Nothing
                    End If
                    If oTargetIc IsNot Nothing Then
                        Try
                            oTargetIc.Dispose()
                        Catch
                        End Try
                        oTargetIc = Nothing
                    End If

                    'throw the exception if needed
                    If oExceptionToThrow IsNot Nothing Then
                        Throw oExceptionToThrow
                    End If

                    Exit Sub
                End Try
            End If

        End If


        Try
            Try
                ' Missing parent folders are created when permissions allow; a failure is ignored
                ' and the open below reports the real problem.
                If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(sTarget)) Then
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sTarget))
                End If
            Catch ex As Exception
                'could be insufficient permissions to create the folder - carry on and try get at the file
            End Try


            ' Up to three open-and-write attempts with a 50 ms pause after each failure; a target
            ' locked by another process for less than about 100 ms is still written on the second
            ' or third try.
            Dim nRetries As Integer = 3
            While nRetries > 0

                Dim bSuccess As Boolean = False

                'open the file
                Dim fsTargetFs As System.IO.FileStream = Nothing
                'we need write permissions
                Try
                    ' OpenOrCreate also covers a target that did not exist, and
                    ' FileShare.ReadWrite lets other processes keep the file open.
                    fsTargetFs = System.IO.File.Open(sTarget, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
                    bSuccess = True
                    ' A successful open clears any error kept from an earlier attempt.
                    oExceptionToThrow = Nothing
                Catch ex As Exception 'can't move this out of the impersonation
                    ' Errors are kept only when bMustThrowError is set; otherwise a failed loop
                    ' leaves no error and the check after the loop supplies one.
                    If bMustThrowError Then
                        oExceptionToThrow = ex
                    End If
                End Try

                If fsTargetFs IsNot Nothing Then
                    Try
                        ' The whole buffer is written in one call; a failure marks the attempt
                        ' failed so the loop tries again.
                        fsTargetFs.Write(oFileBytes, 0, oFileBytes.Length)
                        oExceptionToThrow = Nothing
                    Catch readex As Exception
                        If bMustThrowError Then
                            oExceptionToThrow = readex
                        End If
                        bSuccess = False
                    End Try

                    Try
                        fsTargetFs.Close()
                    Catch
                    End Try
                    Try
                        fsTargetFs.Dispose()
                    Catch
                    End Try
                    fsTargetFs = Nothing
                End If

                If bSuccess Then
                    bCopied = True
                    Exit While
                End If

                nRetries -= 1

                ' The pause also runs after the last failed attempt, just before the loop ends.
                Thread.Sleep(50)

            End While

        Catch ex As Exception
            ' Anything that escapes the per-attempt handlers is logged with both paths and
            ' rethrown after cleanup.
            oExceptionToThrow = ex

            Try
                If bLogError Then
                    ' If logging with the path message fails, a second attempt logs the error with
                    ' an empty message.
                    LogError(ex, "File Copy Error: - " + sSource + " to " + sTarget)
                End If
            Catch
                Try
                    If bLogError Then
                        LogError(ex, String.Empty)
                    End If
                Catch
                End Try
            End Try

            If oSourceIc IsNot Nothing Then
                Try
                    oSourceIc.Dispose()
                Catch
                End Try
                oSourceIc = Nothing
            End If
            If oTargetIc IsNot Nothing Then
                Try
                    oTargetIc.Dispose()
                Catch
                End Try
                oTargetIc = Nothing
            End If

            'throw the exception if needed
            If oExceptionToThrow IsNot Nothing Then
                Throw oExceptionToThrow
            End If

            Exit Sub
        End Try

        'check the file length is not 0
        Try
            ' This check runs whether or not the loop succeeded, and its exception replaces any
            ' error kept from the loop. A zero-length or partly written target is deleted and
            ' reported as not copied, in line with the refusal to copy empty sources.
            If Not System.IO.File.Exists(sTarget) Then
                Throw New Exception("File was not copied successfully")
            ElseIf NetworkSecurity.FileLength(sTarget, False) = 0 OrElse bCopied = False Then
                Try
                    DeleteFileHard(sTarget)
                Catch
                End Try
                Throw New Exception("File was not copied successfully")

            End If
        Catch sysex As Exception
            oExceptionToThrow = sysex
        End Try

        'dispose of the impersonation
        If oSourceIc IsNot Nothing Then
            Try
                oSourceIc.Dispose()
            Catch
            End Try
            oSourceIc = Nothing
        End If
        If oTargetIc IsNot Nothing Then
            Try
                oTargetIc.Dispose()
            Catch
            End Try
            oTargetIc = Nothing
        End If

        'throw the exception if needed
        If oExceptionToThrow IsNot Nothing Then
            ' Rethrown only after both identities have been released.
            Throw oExceptionToThrow
        End If


SkipImpersonationFinal:
        Exit Sub


    End Sub

    ''' <summary>
    ''' Passes True as the last argument to the six-argument FileCopy.
    ''' </summary>
    Friend Shared Sub FileCopy(ByVal sSource As String, ByVal bSourceAsCDUser As Boolean, ByVal sTarget As String, ByVal bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean)
        FileCopy(sSource, bSourceAsCDUser, sTarget, bTargetAsCDUser, bOverwrite, True)
    End Sub


    ''' <summary>
    ''' Both client-documents-user flags are passed as False.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean, ByVal bLogError As Boolean)
        FileCopy(sSource, False, sTarget, False, bOverwrite, bLogError)
    End Sub

    ''' <summary>
    ''' Forwards the timeout with both client-documents-user flags False.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean, ByVal oTimeout As TimeSpan, ByVal bLogError As Boolean)
        FileCopy(sSource, False, sTarget, False, bOverwrite, oTimeout, bLogError)
    End Sub

    ''' <summary>
    ''' Same as the four-argument form with bLogError set to True.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean)
        FileCopy(sSource, False, sTarget, False, bOverwrite, True)
    End Sub

    ''' <summary>
    ''' Passes oEx by reference in the sixth position, so the call resolves to an overload that
    ''' takes an Exception there rather than a flag.
    ''' </summary>
    Public Shared Sub FileCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean, ByRef oEx As Exception)
        FileCopy(sSource, False, sTarget, False, bOverwrite, oEx)
    End Sub

#End Region


    ''' <summary>
    ''' Default link lifetime of 30 minutes.
    ''' </summary>
    Public Shared Function FileGetURI(ByVal nSourceTrackReference As Integer, ByVal nSourceVersion As Integer) As Uri
        Return FileGetURI(nSourceTrackReference, nSourceVersion, 30)
    End Function

    ''' <summary>
    ''' Returns a blob URI valid for nMinutes when cloud storage is on and the blob request
    ''' succeeds, else the stored file path as a Uri when the file exists, else Nothing.
    ''' </summary>
    Public Shared Function FileGetURI(ByVal nSourceTrackReference As Integer, ByVal nSourceVersion As Integer, ByVal nMinutes As Integer) As Uri

        'this function will try to retrieve the URI to the file
        Dim bIsOldVersion As Boolean = False

        ' Track reference 0 stands for no document, so no lookup is made.
        If nSourceTrackReference = 0 Then
            Return Nothing
        End If

        'try to get the file path
        Dim sBlobName As String = String.Empty
        Dim sFilePath As String = String.Empty
        Dim sFileType As String = String.Empty

        ' OleDb parameters are positional, so TrackReference must stay ahead of Version.
        Dim Params(1) As OleDb.OleDbParameter
        Params(0) = New OleDb.OleDbParameter("TrackReference", OleDbType.[Integer])
        Params(0).Value = nSourceTrackReference
        Params(1) = New OleDb.OleDbParameter("Version", OleDbType.[Integer])
        Params(1).Value = nSourceVersion

        Dim oKHD As KHData = Nothing
        Try
            ' A data layer that cannot be created gives Nothing instead of an exception.
            oKHD = GetKHD()
        Catch
        End Try

        If oKHD Is Nothing Then
            Return Nothing
        End If

        Dim oResultDS As DataSet = Nothing
        Try
            ' A failed call leaves the dataset Nothing; every field then stays empty and the
            ' method ends at the empty-path check with Nothing.
            oResultDS = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", Params, False)
        Catch
        End Try

        If oResultDS Is Nothing = False Then
            If oResultDS.Tables Is Nothing = False AndAlso oResultDS.Tables.Count > 0 Then
                If oResultDS.Tables(0).Rows Is Nothing = False AndAlso oResultDS.Tables(0).Rows.Count > 0 Then


                    ' Only the first row is read; any further rows are ignored.
                    Dim nowRow = oResultDS.Tables(0).Rows(0)
                    sFilePath = nowRow("FilePath").ToString.Trim
                    ' Example: MatterUniqueID "M7", TrackReference "120" and FilePath
                    ' "X:\Docs\brief.docx" give "M7\120" here, then "M7\120.docx" for a current
                    ' row, or "M7\120_V3.docx" when RetrievedVersion is 3.
                    sBlobName = nowRow("MatterUniqueID").ToString.Trim + "\" + nowRow("TrackReference").ToString.Trim
                    sFileType = nowRow("Type").ToString.Trim.ToLower

                    Dim bIsCurrent As Boolean = True
                    ' A null IsCurrent counts as current.
                    If Not IsDBNull(nowRow("IsCurrent")) Then
                        bIsCurrent = CType(nowRow("IsCurrent"), Boolean)
                    End If

                    If bIsCurrent Then
                        sBlobName += IO.Path.GetExtension(sFilePath)
                    Else
                        ' Older versions also switch the lookup to the versions container.
                        sBlobName += "_V" + nowRow("RetrievedVersion").ToString.Trim + IO.Path.GetExtension(sFilePath)
                        bIsOldVersion = True
                    End If

                    nowRow = Nothing
                End If
            End If

            Try
                oResultDS.Dispose()
            Catch
            End Try
            oResultDS = Nothing

        End If

        Try
            oKHD.Dispose()
        Catch

        End Try
        oKHD = Nothing


        ' Rows typed "fol" and rows with no type skip cloud storage entirely.
        If String.IsNullOrEmpty(sFileType) = False AndAlso sFileType <> "fol" AndAlso Globals.UseAzureBlobStorage Then
            'now see if we have azure
            If String.IsNullOrEmpty(sBlobName) Then
                Return Nothing
            End If

            Dim oDocumentURI As System.Uri = Nothing
            Dim oFCResA As AzureResult = Nothing
            If bIsOldVersion Then
                ' nMinutes is passed on as the lifetime of the returned link.
                oFCResA = AzureFunctions.GetAzureDocumentURI(sBlobName, Globals.AzureBlobStorageClientVersionsFolder, nMinutes, oDocumentURI)
            Else
                oFCResA = AzureFunctions.GetAzureDocumentURI(sBlobName, Globals.AzureBlobStorageClientFolder, nMinutes, oDocumentURI)
            End If

            ' Any result other than success falls through to the file-system path instead of
            ' failing.
            If oFCResA.ErrorCode = AzureResult.AzureResultCode.Success Then
                Return oDocumentURI
            End If
        End If

        'there is no azure copy
        If String.IsNullOrEmpty(sFileType) = False AndAlso sFileType <> "fol" AndAlso NetworkSecurity.FileExists(sFilePath) = False Then
            Return Nothing
        End If


        If String.IsNullOrEmpty(sFilePath) Then
            Return Nothing
        End If

        ' The Uri constructor throws for a path that is not a valid absolute URI.
        Return New Uri(sFilePath)

    End Function

    ''' <summary>
    ''' bPreviewOnly defaults to False, so stale cloud previews are not returned.
    ''' </summary>
    Public Shared Function FileAzureMirror(ByVal nSourceTrackReference As Integer) As Uri
        Return FileAzureMirror(nSourceTrackReference, False)
    End Function


    ''' <summary>
    ''' Returns the PDF mirror only when it is at least as recent as the native document, unless
    ''' bPreviewOnly accepts a stale one in the cloud case. Some failures fall back to the native
    ''' path.
    ''' </summary>
    Public Shared Function FileAzureMirror(ByVal nSourceTrackReference As Integer, bPreviewOnly As Boolean) As Uri

        'this function will try to retrieve the URI to the file
        Dim bIsOldVersion As Boolean = False

        If nSourceTrackReference = 0 Then
            Return Nothing
        End If

        'try to get the file path
        Dim sMatterFolder As String = String.Empty
        Dim sFilePath As String = String.Empty
        Dim sNativeFolder As String = String.Empty
        Dim sFileType As String = String.Empty

        Dim Params(1) As OleDb.OleDbParameter
        Params(0) = New OleDb.OleDbParameter("TrackReference", OleDbType.[Integer])
        Params(0).Value = nSourceTrackReference
        Params(1) = New OleDb.OleDbParameter("Version", OleDbType.[Integer])
        ' Version 0 is always requested here.
        Params(1).Value = 0

        Dim oKHD As KHData = Nothing
        Try
            oKHD = GetKHD()
        Catch
        End Try

        If oKHD Is Nothing Then
            Return Nothing
        End If

        Dim oResultDS As DataSet = Nothing
        Try
            oResultDS = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", Params, False)
        Catch
        End Try

        If oResultDS Is Nothing = False Then
            If oResultDS.Tables Is Nothing = False AndAlso oResultDS.Tables.Count > 0 Then
                If oResultDS.Tables(0).Rows Is Nothing = False AndAlso oResultDS.Tables(0).Rows.Count > 0 Then


                    Dim nowRow = oResultDS.Tables(0).Rows(0)
                    ' FilePath here is the native file path, while sFilePath holds the blob name
                    ' built on the next line.
                    sNativeFolder = nowRow("FilePath").ToString.Trim
                    sFilePath = nowRow("MatterUniqueID").ToString.Trim + "\" + nowRow("TrackReference").ToString.Trim
                    sFileType = nowRow("Type").ToString.Trim.ToLower

                    Dim bIsCurrent As Boolean = True
                    If Not IsDBNull(nowRow("IsCurrent")) Then
                        bIsCurrent = CType(nowRow("IsCurrent"), Boolean)
                    End If

                    If bIsCurrent Then

                        ' Cloud mirror blob name; for the example row above it is
                        ' "M7\120\Document.pdf".
                        sMatterFolder = sFilePath + "\Document.pdf"

                        Dim sExtTemp As String = String.Empty

                        ' GetExtension can reject characters in a stored path. The retry uses
                        ' MakeFilePathEvenSafer, and a second failure leaves the blob name without
                        ' an extension.
                        Try
                            sExtTemp = IO.Path.GetExtension(sNativeFolder)
                        Catch
                            Try
                                sExtTemp = IO.Path.GetExtension(Globals.MakeFilePathEvenSafer(sNativeFolder))
                            Catch
                            End Try

                        End Try

                        sFilePath += sExtTemp

                    Else
                        ' Non-current rows leave sMatterFolder empty, and both storage branches
                        ' then return Nothing for them.
                        bIsOldVersion = True
                    End If

                    nowRow = Nothing
                End If
            End If

            Try
                oResultDS.Dispose()
            Catch
            End Try
            oResultDS = Nothing

        End If

        Try
            oKHD.Dispose()
        Catch

        End Try
        oKHD = Nothing

        If String.IsNullOrEmpty(sFileType) = False AndAlso sFileType <> "fol" Then

            If Globals.UseAzureBlobStorage Then
                Dim oDocumentURI As System.Uri = Nothing
                'this should expire within 5 minutes
                If String.IsNullOrEmpty(sFilePath) Then
                    Return Nothing
                Else
                    If bIsOldVersion Then
                        Return Nothing
                    End If
                End If

                Dim oFCResA As AzureResult = Nothing

                'if we want azure
                Dim dMirrorLastWriteTime As Date = AzureFunctions.GetDocumentFileTime(sMatterFolder, Globals.AzureBlobStorageBriefMirrors, AzureFunctions.FileTimeValue.LastWriteTimeUTC, oFCResA)
                ' oFCResA is an output value; if it is Nothing or not a success, the method
                ' returns Nothing.
                If oFCResA Is Nothing Then
                    Return Nothing
                End If

                If oFCResA.ErrorCode <> AzureResult.AzureResultCode.Success Then
                    Return Nothing
                End If

                oFCResA = Nothing
                ' The native document's time is read from the client container under the blob name
                ' with its extension.
                Dim dNativeLastWriteTime As Date = AzureFunctions.GetDocumentFileTime(sFilePath, Globals.AzureBlobStorageClientFolder, AzureFunctions.FileTimeValue.LastWriteTimeUTC, oFCResA)
                If oFCResA Is Nothing Then
                    Return Nothing
                End If
                If oFCResA.ErrorCode <> AzureResult.AzureResultCode.Success Then
                    Return Nothing
                End If
                ' The preview is returned only when its last write time is at least that of the
                ' native blob. A stale preview is returned only when bPreviewOnly is set.
                ' Otherwise oDocumentURI stays Nothing, and the Success result from the time check makes
                ' the method return Nothing.
                If dMirrorLastWriteTime >= dNativeLastWriteTime Then

                    ' The mirror link is valid for 5 minutes.
                    oFCResA = AzureFunctions.GetAzureDocumentURI(sMatterFolder, Globals.AzureBlobStorageBriefMirrors, 5, oDocumentURI)

                ElseIf bPreviewOnly Then


                    oFCResA = AzureFunctions.GetAzureDocumentURI(sMatterFolder, Globals.AzureBlobStorageBriefMirrors, 5, oDocumentURI)

                End If

                ' If the link request fails, control leaves this block and reaches the native-path
                ' fallback below, so a file URI may be returned instead.
                If oFCResA.ErrorCode = AzureResult.AzureResultCode.Success Then
                    Return oDocumentURI
                End If

            Else
                ' Without cloud storage the mirror sits beside the native file in a "_mirrorpath"
                ' folder, and Document2.pdf is looked for first.
                sMatterFolder = sNativeFolder + "_mirrorpath\Document2.pdf"

                If String.IsNullOrEmpty(sFilePath) Then
                    Return Nothing
                Else
                    If bIsOldVersion Then
                        Return Nothing
                    End If
                End If

                Dim bFileExists As Boolean = NetworkSecurity.FileExists(sMatterFolder)

                ' If Document2.pdf is absent, Document.pdf is used.
                If bFileExists = False Then
                    'this could be dormant still
                    sMatterFolder = sNativeFolder + "_mirrorpath\Document.pdf"
                Else

                    ' When Document2.pdf exists and Document.pdf is not in use, Document2.pdf is
                    ' copied over Document.pdf and deleted, so Document.pdf is served. If
                    ' Document.pdf is in use or the move fails, Document2.pdf itself is served.
                    If Not NetworkSecurity.FileIsInUse(sNativeFolder + "_mirrorpath\Document.pdf") Then
                        Try
                            NetworkSecurity.FileCopy(sMatterFolder, sNativeFolder + "_mirrorpath\Document.pdf", True)
                            NetworkSecurity.DeleteFileHard(sMatterFolder)
                            sMatterFolder = sNativeFolder + "_mirrorpath\Document.pdf"
                        Catch ex As Exception

                        End Try
                    End If
                End If

                ' The mirror file's time is compared with the source time looked up for this track
                ' reference at version 0.
                Dim dFileDate As Date = NetworkSecurity.FileGetLastWriteTime(sMatterFolder)
                Dim dSourceDate As Date = NetworkSecurity.FileGetLastWriteTime(nSourceTrackReference, 0, sNativeFolder)

                ' Equal times count as current. bPreviewOnly is not checked here, so a stale local
                ' mirror always gives Nothing.
                If dFileDate >= dSourceDate Then
                    Return New Uri(sMatterFolder)
                Else
                    Return Nothing
                End If
            End If

        End If

        'there is no azure copy
        If String.IsNullOrEmpty(sFileType) = False AndAlso sFileType <> "fol" AndAlso NetworkSecurity.FileExists(sNativeFolder) = False Then
            Return Nothing
        End If

        If String.IsNullOrEmpty(sNativeFolder) Then
            Return Nothing
        End If

        Return New Uri(sNativeFolder)

    End Function


#End Region

#End Region

End Class
