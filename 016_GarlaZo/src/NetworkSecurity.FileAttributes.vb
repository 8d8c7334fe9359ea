' Wraps System.IO file calls so each runs under an ImpersonationClass built for the target path.
' Each method starts impersonation, checks the path, makes the framework call and disposes the
' impersonator before rethrowing any captured exception. An empty or null path is logged through
' LogError and raised as a plain Exception. The time and length getters report a missing file as
' Date.MinValue or zero rather than failing. One FileGetCreationTime overload first looks the
' document up in the database and can read its creation time from Azure blob storage instead of
' the local path.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Text
Imports EvlavelAuditLogging
Imports KHCommonControls
Imports CalvoTo

Partial Public Class NetworkSecurity

#Region "FileAppendAllText Method"
    ''' <summary>
    ''' Version of FileAppendAllText with impersonation
    ''' </summary>
    ''' <param name="sPath"></param>
    ''' <param name="sText"></param>
    ''' <remarks></remarks>
    Public Shared Sub FileAppendAllText(ByVal sPath As String, ByVal sText As String)
        ' Any exception is held here instead of escaping at once, so the impersonator can be
        ' disposed first and the error rethrown afterwards.
        Dim oEx As Exception = Nothing
        ' The impersonator is built from the path before the path is checked, so even a null or
        ' empty path reaches its constructor and StartImpersonation.
        Dim oImpersonator As New ImpersonationClass(sPath)

        'Start the impersonation
        oImpersonator.StartImpersonation()

        ' A null or empty path is never passed to the framework; it is logged and turned into a
        ' generic exception instead.
        If String.IsNullOrEmpty(sPath) Then
            'There is no file specified to update so throw an exception
            Try
                oEx = New Exception("No path specified")
                ' Logging is wrapped on its own so a failure inside LogError cannot replace the
                ' 'No path specified' exception that is about to be thrown.
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                ' Dispose ends the impersonation; its own errors are swallowed so they never hide
                ' the exception held in oEx.
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            ' oEx is set on this branch, so the caller receives the 'No path specified' exception
            ' once impersonation has ended.
            If oEx IsNot Nothing Then
                Throw oEx
            End If
        Else
            'We have a file to update so lets go
            Try
                ' AppendAllText creates the file if it is absent and otherwise adds sText at the
                ' end, all under the impersonated identity.
                IO.File.AppendAllText(sPath, sText)
            Catch ex As Exception
                ' The framework exception is kept as it is, so callers can still catch specific
                ' types such as UnauthorizedAccessException or DirectoryNotFoundException.
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            ' Rethrowing only after Dispose means the thread is back on its own identity whatever
            ' happened during the write.
            If oEx IsNot Nothing Then
                Throw oEx
            End If
        End If
    End Sub

    ''' <summary>
    ''' Version of FileAppendAllText with impersonation
    ''' </summary>
    ''' <param name="sPath"></param>
    ''' <param name="sText"></param>
    ''' <remarks></remarks>
    Public Shared Sub FileAppendAllText(ByVal sPath As String, ByVal sText As String, ByVal oEncoding As Encoding)
        ' Same flow as the two-argument overload; only the encoding handed to AppendAllText
        ' differs.
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            'There is no file specified to update so throw an exception
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        Else
            'We have a file to update so lets go
            Try
                ' oEncoding decides how sText is turned into bytes before they are appended to the
                ' file.
                IO.File.AppendAllText(sPath, sText, oEncoding)
            Catch ex As Exception
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        End If
    End Sub

#End Region

#Region "FileWriteAllBytes Method"
    ''' <summary>
    ''' Version of FileWriteAllBytes with impersonation
    ''' </summary>
    ''' <param name="sPath">Provide a path with the file name included</param>
    ''' <param name="oBytes">The bytes in memory to write to disk</param>
    ''' <remarks></remarks>
    Public Shared Sub FileWriteAllBytes(ByVal sPath As String, ByVal oBytes() As Byte)
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            'There is no file specified to update so throw an exception
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        Else
            'We have a file to update so lets go
            Try
                ' WriteAllBytes replaces any existing content entirely rather than appending, so
                ' afterwards the file holds exactly oBytes.
                IO.File.WriteAllBytes(sPath, oBytes)
            Catch ex As Exception
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        End If
    End Sub
#End Region

#Region "FileGetAttributes Method"

    ''' <summary>
    ''' Reads the attribute flags of sPath under impersonation; failures from File.GetAttributes,
    ''' such as a missing path, are rethrown after the impersonation ends.
    ''' </summary>
    Public Shared Function FileGetAttributes(ByVal sPath As String) As System.IO.FileAttributes
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)
        ' Nothing here is the enum value 0, with no flags set.
        Dim oAttributes As System.IO.FileAttributes = Nothing

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return Nothing
        Else
            Try
                ' GetAttributes accepts directory paths as well as files, so a folder path returns
                ' flags that include Directory.
                oAttributes = System.IO.File.GetAttributes(sPath)
            Catch ex As Exception
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return oAttributes
        End If
    End Function

#End Region

#Region "FileSetAttributes Method"

    ''' <summary>
    ''' Overwrites the whole attribute set of sPath with oAttributes; to add a single flag the
    ''' caller must first combine it with the result of FileGetAttributes.
    ''' </summary>
    Public Shared Sub FileSetAttributes(ByVal sPath As String, ByVal oAttributes As System.IO.FileAttributes)
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        Else
            Try
                ' SetAttributes raises for a path that does not exist, and that error reaches the
                ' caller only after impersonation has ended.
                System.IO.File.SetAttributes(sPath, oAttributes)
            Catch ex As Exception
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        End If
    End Sub

#End Region

#Region "FileLength"

    Public Shared Function FileLength(ByVal sPath As String) As Long
        ' This overload always impersonates.
        Return FileLength(sPath, True)
    End Function

    ''' <summary>
    ''' When bWithImpersonation is False no impersonator is created, and oImpersonator stays Nothing
    ''' for the rest of the call.
    ''' </summary>
    Public Shared Function FileLength(ByVal sPath As String, ByVal bWithImpersonation As Boolean) As Long
        Dim oEx As Exception = Nothing
        Dim oImpersonator As ImpersonationClass = Nothing
        If bWithImpersonation Then
            oImpersonator = New ImpersonationClass(sPath)
            'Start the impersonation
            oImpersonator.StartImpersonation()
        End If

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                ' When no impersonator was created, this call on Nothing fails inside the Try and
                ' is ignored, so the same cleanup code serves both modes.
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return 0
        Else
            Dim plLength As Long = 0
            Try
                Dim oFileInfo As New IO.FileInfo(sPath)

                ' A missing file, or a path naming a directory, leaves the length at 0 instead of
                ' raising, so 0 comes back for both empty and absent files.
                If oFileInfo.Exists Then
                    plLength = oFileInfo.Length
                End If

                oFileInfo = Nothing

            Catch ex As Exception
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return plLength
        End If
    End Function

#End Region


#Region "FileGetCreationTime Method"
    ''' <summary>
    ''' Return the date/time that the specifed file was created
    ''' </summary>
    ''' <param name="sPath">The path and  file name</param>
    ''' <returns>Date/Time - Will be nothing if there are any problems or there is no file</returns>
    ''' <remarks></remarks>
    Public Shared Function FileGetCreationTime(ByVal nSourceMatterUniqueID As Int32, ByVal nSourceTrackreference As Int32, ByVal nSourceVersion As Int32, ByVal sPath As String) As DateTime
        ' Set when the database reports an older version; it sends the Azure lookup to the
        ' versions folder.
        Dim bPreviousVersion = False

        'Setup the database connection
        If nSourceTrackreference Then
            ' Reached only when nSourceTrackreference is non-zero, since VB treats any non-zero
            ' Int32 as True; a zero track reference goes straight to the local file system.
            Dim sSourceName As String = String.Empty
            Dim sSourcePath As String = String.Empty
            Dim sType As String = String.Empty

            ' Two parameters, track reference then version, are passed to the stored procedure
            ' through OleDb.
            Dim poParam(1) As System.Data.OleDb.OleDbParameter
            poParam(0) = New System.Data.OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
            poParam(0).Value = nSourceTrackreference
            poParam(1) = New System.Data.OleDb.OleDbParameter("Version", OleDb.OleDbType.Integer)
            poParam(1).Value = nSourceVersion

            'Get the details from the database
            Dim oKHD As GalvoNix.KHData = Nothing
            Try
                ' If the data layer cannot be obtained the method returns Nothing, which for a
                ' DateTime is Date.MinValue, without trying the local path.
                oKHD = GetKHD()
            Catch
            End Try
            If oKHD Is Nothing Then Return Nothing

            Dim oDSTemp As System.Data.DataSet = Nothing
            Try
                ' A failed query leaves oDSTemp as Nothing; sType then stays empty and control
                ' falls through to the local lookup below.
                oDSTemp = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", poParam, False)
            Catch
            End Try
            If oDSTemp IsNot Nothing Then
                ' Count is used as a Boolean, so any non-zero table or row count passes; only the
                ' first row of the first table is read.
                If oDSTemp.Tables IsNot Nothing AndAlso oDSTemp.Tables.Count Then
                    If oDSTemp.Tables(0).Rows IsNot Nothing AndAlso oDSTemp.Tables(0).Rows.Count Then
                        Dim oRow As System.Data.DataRow = oDSTemp.Tables(0).Rows(0)
                        sSourcePath = oRow.Item("FilePath").ToString.Trim
                        ' A zero matter ID, which is what the three-argument overload passes,
                        ' means the MatterUniqueID from the row is used instead.
                        If nSourceMatterUniqueID = 0 Then
                            sSourceName = oRow.Item("MatterUniqueID").ToString.Trim & "\" & oRow.Item("TrackReference").ToString.Trim
                        Else
                            sSourceName = nSourceMatterUniqueID.ToString.Trim & "\" & oRow.Item("TrackReference").ToString.Trim
                        End If
                        sType = oRow.Item("Type").ToString.Trim.ToLower
                        Dim bIsCurrent As Boolean = True
                        ' A DBNull IsCurrent leaves the row treated as the current version.
                        If IsDBNull(oRow("IsCurrent")) = False Then
                            bIsCurrent = oRow("IsCurrent")
                        End If
                        If bIsCurrent Then
                            ' Example: MatterUniqueID 120, TrackReference 45 and a FilePath ending
                            ' in .docx give the blob name 120\45.docx for the current version.
                            sSourceName &= System.IO.Path.GetExtension(sSourcePath)
                        Else
                            bPreviousVersion = True
                            ' For an older version RetrievedVersion goes before the extension, so
                            ' the same document with RetrievedVersion 3 becomes 120\45_V3.docx.
                            sSourceName &= "_V" & oRow.Item("RetrievedVersion").ToString.Trim & System.IO.Path.GetExtension(sSourcePath)
                        End If
                        oRow = Nothing
                    End If
                End If
                Try
                    ' The dataset is released before the connection object, and only after the
                    ' needed values have been copied into local strings.
                    oDSTemp.Dispose()
                Catch
                End Try
                oDSTemp = Nothing
            End If
            ''Tidy up the database connection
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing

            ' Len(sType) is non-zero only when a row was read; otherwise control drops to the
            ' local lookup at the end.
            If Len(sType) Then
                ' A type of 'fol' marks a folder record, which is never looked up in blob storage.
                If sType <> "fol" Then
                    'Now see if we should use the local file system or Azure blob storage
                    If Globals.UseAzureBlobStorage = False Then GoTo UseLocalFileSystem

                    ' With Azure storage enabled, an empty blob name returns Date.MinValue instead
                    ' of checking the local path.
                    If String.IsNullOrEmpty(sSourceName) Then
                        Return Nothing
                    End If

                    'Lets get those details now
                    Dim oError As KHAzureFunctions.AzureResult = Nothing
                    Dim dDate As DateTime
                    ' Previous versions are read from the versions folder and current ones from
                    ' the client folder, so the flag set from IsCurrent picks the location.
                    If bPreviousVersion Then
                        dDate = KHAzureFunctions.AzureFunctions.GetDocumentFileTime(sSourceName, Globals.AzureBlobStorageClientVersionsFolder, KHAzureFunctions.AzureFunctions.FileTimeValue.CreationTime, oError)
                    Else
                        dDate = KHAzureFunctions.AzureFunctions.GetDocumentFileTime(sSourceName, Globals.AzureBlobStorageClientFolder, KHAzureFunctions.AzureFunctions.FileTimeValue.CreationTime, oError)
                    End If


                    ' Any result code other than Success yields Date.MinValue rather than an
                    ' exception, so callers must test for that value.
                    If oError.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                        Return dDate
                    Else
                        Return Nothing
                    End If
                Else
                    'This is a folder so do it the old local way and hope the folder can be accessed
                    If DirectoryExists(sPath) Then Return DirectoryGetCreationTime(sPath)
                    ' When the folder test fails the path is tried as a file; the path overload
                    ' gives Date.MinValue if no file exists there.
                    Return FileGetCreationTime(sPath)
                End If
            End If
        End If

UseLocalFileSystem:
        ' Reached when the track reference is zero, no database row was found, or Azure storage is
        ' off; the path overload does the lookup with impersonation.
        Return FileGetCreationTime(sPath)
    End Function
    ''' <summary>
    ''' Passing Nothing for the Int32 matter ID gives 0, so the matter ID then comes from the
    ''' database row.
    ''' </summary>
    Public Shared Function FileGetCreationTime(ByVal nSourceTrackreference As Int32, ByVal nSourceVersion As Int32, ByVal sPath As String) As DateTime
        Return FileGetCreationTime(Nothing, nSourceTrackreference, nSourceVersion, sPath)
    End Function

    ''' <summary>
    ''' Returns the local creation time of sPath under impersonation, or Date.MinValue when no file
    ''' exists at that path.
    ''' </summary>
    Public Shared Function FileGetCreationTime(ByVal sPath As String) As DateTime
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)
        Dim dDate As Date

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return Nothing
        Else
            Dim oFileInfo As FileInfo = Nothing
            Try
                oFileInfo = New FileInfo(sPath)

                ' FileInfo.Exists is False for directories as well as for missing files, so both
                ' give Date.MinValue rather than raising.
                If oFileInfo.Exists Then
                    dDate = oFileInfo.CreationTime
                Else
                    dDate = Date.MinValue
                End If

            Catch ex As Exception
                ' This value is discarded because oEx causes a rethrow below; only the exception
                ' reaches the caller.
                dDate = Date.MinValue
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return dDate
        End If
    End Function

#End Region

#Region "FileGetCreationTimeUtc Method"

    ''' <summary>
    ''' Same as the path overload of FileGetCreationTime but in UTC; a missing file still gives
    ''' Date.MinValue, which is not converted.
    ''' </summary>
    Public Shared Function FileGetCreationTimeUtc(ByVal sPath As String) As Date
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)
        Dim dDate As Date

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return Nothing
        Else
            Dim oFileInfo As FileInfo = Nothing
            Try
                oFileInfo = New FileInfo(sPath)

                If oFileInfo.Exists Then
                    dDate = oFileInfo.CreationTimeUtc
                Else
                    dDate = Date.MinValue
                End If

            Catch ex As Exception
                dDate = Date.MinValue
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return dDate
        End If
    End Function

#End Region

#Region "FileSetCreationTime Method"

    ''' <summary>
    ''' Sets the creation time of sPath under impersonation; File.SetCreationTime takes oDate as
    ''' local time.
    ''' </summary>
    Public Shared Sub FileSetCreationTime(ByVal sPath As String, ByVal oDate As DateTime)
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        Else
            Try
                System.IO.File.SetCreationTime(sPath, oDate)
            Catch ex As Exception
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        End If
    End Sub

#End Region

#Region "FileSetCreationTimeUtc Method"

    ''' <summary>
    ''' UTC counterpart of FileSetCreationTime; oDate is taken as UTC.
    ''' </summary>
    Public Shared Sub FileSetCreationTimeUtc(ByVal sPath As String, ByVal oDate As DateTime)
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        Else
            Try
                System.IO.File.SetCreationTimeUtc(sPath, oDate)
            Catch ex As Exception
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        End If
    End Sub

#End Region

#Region "FileGetLastAccessTime Method"

    ''' <summary>
    ''' Returns the last access time in local time, or Date.MinValue if no file is found at sPath.
    ''' </summary>
    Public Shared Function FileGetLastAccessTime(ByVal sPath As String) As Date
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)
        Dim dDate As Date

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return Nothing
        Else
            Dim oFileInfo As FileInfo = Nothing
            Try
                oFileInfo = New FileInfo(sPath)

                If oFileInfo.Exists Then
                    dDate = oFileInfo.LastAccessTime
                Else
                    dDate = Date.MinValue
                End If

            Catch ex As Exception
                dDate = Date.MinValue
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return dDate
        End If
    End Function

#End Region

#Region "FileGetLastAccessTimeUtc Method"

    ''' <summary>
    ''' UTC form of FileGetLastAccessTime, with the same Date.MinValue result for a missing file.
    ''' </summary>
    Public Shared Function FileGetLastAccessTimeUtc(ByVal sPath As String) As Date
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)
        Dim dDate As Date

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return Nothing
        Else
            Dim oFileInfo As FileInfo = Nothing
            Try
                oFileInfo = New FileInfo(sPath)

                If oFileInfo.Exists Then
                    dDate = oFileInfo.LastAccessTimeUtc
                Else
                    dDate = Date.MinValue
                End If

            Catch ex As Exception
                dDate = Date.MinValue
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If

            Return dDate
        End If
    End Function

#End Region

#Region "FileSetLastAccessTime Method"

    ''' <summary>
    ''' Sets the last access time of sPath under impersonation; errors such as a missing file
    ''' propagate only after the impersonation ends.
    ''' </summary>
    Public Shared Sub FileSetLastAccessTime(ByVal sPath As String, ByVal oDate As DateTime)
        Dim oEx As Exception = Nothing
        Dim oImpersonator As New ImpersonationClass(sPath)

        'Start the impersonation
        oImpersonator.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                oEx = New Exception("No path specified")
                Try
                    LogError(oEx, String.Empty)
                Catch
                End Try
            Catch
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        Else
            Try
                System.IO.File.SetLastAccessTime(sPath, oDate)
            Catch ex As Exception
                oEx = ex
            End Try

            'End the impersonation
            Try
                oImpersonator.Dispose()
            Catch
            End Try
            oImpersonator = Nothing

            If oEx IsNot Nothing Then
                Throw oEx
            End If
        End If
    End Sub

#End Region


End Class
