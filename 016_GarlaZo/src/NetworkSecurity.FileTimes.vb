' Provides file-time, file-access and blob-metadata helpers for documents that may sit on the
' local file system or in Azure Blob Storage. Each file-system method builds an ImpersonationClass
' from the path and starts it before touching the file. Any error is held in a local exception
' until that object has been disposed, and only then is it rethrown, so the impersonation ends on
' both the success and failure paths. The main last-write-time overload first resolves a track
' reference through a stored procedure. It then reads the time either from a blob or, as a
' fallback, from the local file. The metadata helpers turn one document row into name/value pairs
' and push them onto the matching blob.
Imports System.Data.OleDb
Imports KHAzureFunctions

Partial Public Class NetworkSecurity

#Region "NetworkSecurity - Public Methods"

    ''' <summary>
    ''' Sets the last-access time in UTC. A null or empty path is logged and raised as a plain
    ''' Exception. An error from the set call is captured and rethrown only after the impersonation
    ''' object has been disposed.
    ''' </summary>
    Public Shared Sub FileSetLastAccessTimeUtc(ByVal sPath As String, ByVal oDate As Date)

        Dim oEx As System.Exception = Nothing
        ' Created from the path before the empty check, so the empty-path branch also has an
        ' impersonation object to start and dispose.
        Dim oImpersonation As New ImpersonationClass(sPath)

        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                ' The log call sits in its own Try, so a failure while logging cannot stop this
                ' exception from being thrown below.
                Dim oE As New System.Exception("No path specified")

                Try
                    LogError(oE, String.Empty)
                Catch
                End Try

                oEx = oE
            Catch
            End Try

            ' Dispose runs before the throw so that impersonation has ended by the time the caller
            ' sees the error. Dispose errors are swallowed so the original exception remains the
            ' one reported.
            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If
        Else
            Try
                ' The exception is captured rather than left to propagate, so the dispose below
                ' still runs before it is rethrown.
                System.IO.File.SetLastAccessTimeUtc(sPath, oDate)
            Catch ex As System.Exception
                oEx = ex
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If
        End If

    End Sub

    ''' <summary>
    ''' Resolves a document's last write time. A non-zero track reference triggers a
    ''' stored-procedure lookup. From that row it builds a blob name of the form
    ''' matter\trackref[_Vn].ext and reads that blob's time when Azure storage is enabled. A zero
    ''' track reference, an empty lookup, or a Type of "fol" falls through to the local file at
    ''' sPath. When bUTC is set, the local result is converted with ToUniversalTime.
    ''' </summary>
    Public Shared Function FileGetLastWriteTime(ByVal nSourceMatterUniqueID As Integer, _
                                                ByVal nSourceTrackreference As Integer, _
                                                ByVal nSourceVersion As Integer, _
                                                ByVal sPath As String, _
                                                ByVal bUTC As Boolean) As DateTime


        ' If the file is version not current and is stored in Azure Blob Storage - then it is stored with _V# in the file name.
        Dim IsVersion As Boolean = False 

        'Azure DMS Changes
        If nSourceTrackreference <> 0 Then

            Dim sStorageLocation As String = String.Empty
            Dim sSourcePathTrackRef As String = String.Empty
            Dim sType As String = String.Empty

            ' OleDb binds parameters by position, so TrackReference must stay first and Version
            ' second to match the procedure.
            Dim aryFileSpecs(1) As OleDbParameter
            Dim oParam1 As OleDbParameter = New OleDbParameter("TrackReference", OleDbType.Integer)
            Dim oParam2 As OleDbParameter = New OleDbParameter("Version", OleDbType.Integer)
            oParam1.Value = nSourceTrackreference
            oParam2.Value = nSourceVersion
            aryFileSpecs(0) = oParam1
            aryFileSpecs(1) = oParam2
            Dim DS As DataSet = Nothing
            Dim oData As GalvoNix.KHData = Nothing

            ' A failure to get the data object is swallowed and handled by the Nothing check
            ' below.
            Try
                oData = GetKHD()
            Catch
            End Try

            ' Without a data object the method returns MinValue rather than falling back to the
            ' local file.
            If oData Is Nothing Then

                Return System.DateTime.MinValue
            End If

            Try
                ' A failing query is swallowed, which leaves DS Nothing and sType empty. The
                ' method then skips the blob branch and reads the local file at the end.
                DS = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", aryFileSpecs, False)
            Catch
            End Try

            If DS IsNot Nothing Then

                If DS.Tables IsNot Nothing AndAlso _
                    DS.Tables.Count > 0 AndAlso _
                    DS.Tables(0).Rows IsNot Nothing AndAlso _
                    DS.Tables(0).Rows.Count > 0 Then

                    ' Only the first row of the first table is used; any further rows are ignored.
                    Dim DR As DataRow = DS.Tables(0).Rows(0)
                    sStorageLocation = DR("FilePath").ToString.Trim

                    ' The FileGetLastWriteTime method is called from DMS with sPath = empty
                    If String.IsNullOrEmpty(sPath) Then
                        ' When the caller passed no path, the stored FilePath becomes the path for
                        ' the local-file fallback.
                        sPath = sStorageLocation
                    End If

                    ' A matter ID of 0, as passed by the overloads without one, means the matter
                    ' ID is taken from the looked-up row instead.
                    If nSourceMatterUniqueID = 0 Then
                        sSourcePathTrackRef = DR("MatterUniqueID").ToString.Trim & "\" & DR("TrackReference").ToString.Trim
                    Else
                        sSourcePathTrackRef = nSourceMatterUniqueID.ToString.Trim & "\" & DR("TrackReference").ToString.Trim
                    End If

                    sType = DR("Type").ToString.Trim.ToLower
                    Dim bIsCurrent As Boolean = True
                    ' A DBNull IsCurrent is treated as current, so the blob name gets no version
                    ' suffix.
                    If Not IsDBNull(DR("IsCurrent")) Then
                        bIsCurrent = DR("IsCurrent")
                    End If
                    If bIsCurrent Then
                        ' The extension comes from the stored FilePath, not from sPath. For
                        ' example, matter 12, track reference 345 and FilePath ending ".docx" give
                        ' "12\345.docx".
                        sSourcePathTrackRef = sSourcePathTrackRef & System.IO.Path.GetExtension(sStorageLocation)
                    Else
                        'take the current file extension but add the _V# at the end of the file name.
                        sSourcePathTrackRef = sSourcePathTrackRef & "_V" & DR("RetrievedVersion").ToString.Trim & System.IO.Path.GetExtension(sStorageLocation)
                        ' Example: matter 12, track reference 345, RetrievedVersion 2 and FilePath
                        ' ending ".pdf" give "12\345_V2.pdf". This flag routes the read to the
                        ' versions folder instead of the client folder.
                        IsVersion = True
                    End If
                    ' Clearing the row reference here and disposing DS next happen whether or not
                    ' a row was found.
                    DR = Nothing
                End If
                Try
                    DS.Dispose()
                Catch
                End Try
                DS = Nothing
            End If

            Try
                ' The data object is disposed before any blob or file access, so it is not held
                ' during the time read.
                oData.Dispose()
            Catch
            End Try
            oData = Nothing

            ' An empty type means no row was found or the query failed. Both that case and the
            ' "fol" type skip the blob branch and reach the local-file read below.
            If Not String.IsNullOrEmpty(sType) Then

                If sType <> "fol" Then

                    If Globals.UseAzureBlobStorage Then
                        If String.IsNullOrEmpty(sSourcePathTrackRef) Then

                            Return System.DateTime.MinValue
                        End If

                        Dim azRes As KHAzureFunctions.AzureResult = Nothing
                        Dim LastWriteTime As DateTime
                        If IsVersion Then
                            ' Non-current versions are looked up in the versions folder, using the
                            ' _V-suffixed name built above.
                            LastWriteTime = AzureFunctions.GetDocumentFileTime(sSourcePathTrackRef, Globals.AzureBlobStorageClientVersionsFolder, AzureFunctions.FileTimeValue.LastWriteTime, azRes)
                        Else
                            LastWriteTime = AzureFunctions.GetDocumentFileTime(sSourcePathTrackRef, Globals.AzureBlobStorageClientFolder, AzureFunctions.FileTimeValue.LastWriteTime, azRes)
                        End If
                        ' Any result code other than Success returns MinValue instead of throwing,
                        ' and no local-file fallback is tried.
                        If azRes.ErrorCode = AzureResult.AzureResultCode.Success Then
                            If bUTC Then
                                Return LastWriteTime.ToUniversalTime()
                            Else
                                Return LastWriteTime
                            End If
                        Else

                            Return System.DateTime.MinValue
                        End If
                    Else
                        ' With Azure storage turned off, the local file is read at sPath, which
                        ' may have been replaced by the stored FilePath above.
                        If bUTC Then

                            Return FileGetLastWriteTime(sPath).ToUniversalTime()
                        Else

                            Return FileGetLastWriteTime(sPath)
                        End If
                    End If
                End If
            End If
        End If

        ' Reached when the track reference is 0, when the lookup found no row, or when the type is
        ' "fol". The UTC value is the local last write time converted, not LastWriteTimeUtc.
        If bUTC Then

            Return FileGetLastWriteTime(sPath).ToUniversalTime
        Else

            Return FileGetLastWriteTime(sPath)
        End If
    End Function

    Public Shared Function FileGetLastWriteTime(ByVal nSourceMatterUniqueID As Integer, _
                                                ByVal nSourceTrackreference As Integer, _
                                                ByVal nSourceVersion As Integer, _
                                                ByVal sPath As String) As DateTime

        ' Forwards with bUTC False, so the result is in local time.
        Return NetworkSecurity.FileGetLastWriteTime(nSourceMatterUniqueID, nSourceTrackreference, nSourceVersion, sPath, False)
    End Function

    'Azure DMS Changes
    Public Shared Function FileGetLastWriteTime(ByVal nSourceTrackreference As Integer, _
                                                ByVal nSourceVersion As Integer, _
                                                ByVal sPath As String, _
                                                ByVal bUTC As Boolean) As DateTime

        ' Passing matter ID 0 makes the main overload take the matter from the looked-up row.
        Return NetworkSecurity.FileGetLastWriteTime(0, nSourceTrackreference, nSourceVersion, sPath, bUTC)
    End Function

    'Azure DMS Changes
    Public Shared Function FileGetLastWriteTime(ByVal nSourceTrackreference As Integer, _
                                                ByVal nSourceVersion As Integer, _
                                                ByVal sPath As String) As DateTime

        ' Passing matter ID 0 takes the matter from the looked-up row, and bUTC False keeps the
        ' result in local time.
        Return NetworkSecurity.FileGetLastWriteTime(0, nSourceTrackreference, nSourceVersion, sPath, False)
    End Function

    ''' <summary>
    ''' Reads a local file's last write time in local time. A missing file returns MinValue instead
    ''' of throwing. A null or empty path is logged and thrown. FileInfo errors such as an invalid
    ''' path or denied access are rethrown after impersonation ends.
    ''' </summary>
    Public Shared Function FileGetLastWriteTime(ByVal sPath As String) As DateTime

        Dim oEx As System.Exception = Nothing
        Dim oImpersonation As New ImpersonationClass(sPath)

        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oE As New System.Exception("No path specified")

                Try
                    LogError(oE, String.Empty)
                Catch
                End Try

                oEx = oE
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If

            Return System.DateTime.MinValue
        Else
            Dim oLastWriteTime As System.DateTime
            Dim oFI As System.IO.FileInfo = Nothing

            Try
                oFI = New System.IO.FileInfo(sPath)

                ' The existence check is what turns a missing file into MinValue rather than an
                ' exception.
                If oFI.Exists Then
                    oLastWriteTime = oFI.LastWriteTime
                Else
                    oLastWriteTime = System.DateTime.MinValue
                End If

            Catch ex As System.Exception
                ' MinValue is set here only so the variable has a value. The captured exception is
                ' still rethrown below, so this value is never returned.
                oLastWriteTime = System.DateTime.MinValue
                oEx = ex
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If

            Return oLastWriteTime
        End If

    End Function

    ''' <summary>
    ''' Same flow as the local-time overload, but reads LastWriteTimeUtc directly, so no conversion
    ''' from local time takes place.
    ''' </summary>
    Public Shared Function FileGetLastWriteTimeUtc(ByVal sPath As String) As DateTime

        Dim oEx As System.Exception = Nothing
        Dim oImpersonation As New ImpersonationClass(sPath)

        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oE As New System.Exception("No path specified")

                Try
                    LogError(oE, String.Empty)
                Catch
                End Try

                oEx = oE
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If

            Return System.DateTime.MinValue
        Else
            Dim oLastWriteTime As System.DateTime
            Dim oFI As System.IO.FileInfo = Nothing

            Try
                oFI = New System.IO.FileInfo(sPath)

                ' A missing file yields MinValue with no exception, matching the local-time
                ' overload.
                If oFI.Exists Then
                    oLastWriteTime = oFI.LastWriteTimeUtc
                Else
                    oLastWriteTime = System.DateTime.MinValue
                End If

            Catch ex As System.Exception
                oLastWriteTime = System.DateTime.MinValue
                oEx = ex
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If

            Return oLastWriteTime
        End If
    End Function

    ''' <summary>
    ''' Sets the last write time, with the date taken as local time by File.SetLastWriteTime.
    ''' Empty-path and failure handling match the other setters.
    ''' </summary>
    Public Shared Sub FileSetLastWriteTime(ByVal sPath As String, ByVal oDate As Date)

        Dim oEx As System.Exception = Nothing
        Dim oImpersonation As New ImpersonationClass(sPath)

        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oE As New System.Exception("No path specified")

                Try
                    LogError(oE, String.Empty)
                Catch
                End Try

                oEx = oE
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If

        Else
            Try
                ' An error here, such as a missing file or denied access, is held until
                ' impersonation has been disposed.
                System.IO.File.SetLastWriteTime(sPath, oDate)
            Catch ex As System.Exception
                oEx = ex
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets the last write time with the date taken as UTC. The error handling and impersonation
    ''' order match the local-time setter.
    ''' </summary>
    Public Shared Sub FileSetLastWriteTimeUtc(ByVal sPath As String, ByVal oDate As Date)

        Dim oEx As System.Exception = Nothing
        Dim oImpersonation As New ImpersonationClass(sPath)

        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oE As New System.Exception("No path specified")

                Try
                    LogError(oE, String.Empty)
                Catch
                End Try

                oEx = oE
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If
        Else
            Try
                ' An error here is held and rethrown only after the impersonation object has been
                ' disposed.
                System.IO.File.SetLastWriteTimeUtc(sPath, oDate)
            Catch ex As System.Exception
                oEx = ex
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If
        End If
    End Sub

#End Region
#Region "Azure Blob Related Methods"

    ''' <summary>
    ''' Gets the metadata of a file from Azure Blob Storage
    ''' </summary>
    ''' <param name="nTrackReference">The TrackReference Value for the File</param>
    ''' <returns>KHAZureFunctions.AzureMetaData object with the Metadata Values of the file</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllFileMetadata(ByVal nTrackReference As Integer, ByVal nversion As Integer) As KHAzureFunctions.AzureMetaData

        ' Returns Nothing when no data object can be obtained. Otherwise it returns a metadata
        ' object, which is empty when the procedure yields no row.
        Dim oData As GalvoNix.KHData = Nothing

        Try
            oData = GetKHD()
        Catch
        End Try

        If oData Is Nothing Then

            Return Nothing
        End If
        Dim DS As DataSet = Nothing
        Dim oParam1 As OleDbParameter = New OleDbParameter("TrackReference", OleDbType.Integer)
        oParam1.Value = nTrackReference

        ' Only the track reference is sent to the procedure.
        Dim oParams() As OleDbParameter = {oParam1}
        Try
            ' There is no Catch, so a query error propagates to the caller. The Finally still
            ' disposes the data object first.
            DS = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetDocumentIM]", oParams)
        Finally
            Try
                oData.Dispose()
            Catch
            End Try
            oData = Nothing
        End Try
        Dim oMetadata As New KHAzureFunctions.AzureMetaData

        If DS IsNot Nothing Then

            If DS.Tables IsNot Nothing AndAlso _
                DS.Tables.Count > 0 AndAlso _
                DS.Tables(0).Columns IsNot Nothing AndAlso _
                DS.Tables(0).Rows IsNot Nothing AndAlso _
                DS.Tables(0).Rows.Count > 0 Then
                Dim oTable As DataTable = DS.Tables(0)
                Dim nColumnCount As Integer = oTable.Columns.Count
                Dim i As Integer = 0
                ' Each column of the first row becomes one metadata entry keyed by the column
                ' name. Columns of any other data type are still added, but with an empty value.
                For i = 0 To nColumnCount - 1
                    Dim oColumn As DataColumn = Nothing

                    Try
                        oColumn = oTable.Columns.Item(i)
                    Catch
                    End Try

                    If oColumn IsNot Nothing Then
                        Dim sColumnName As String = oColumn.DataType.ToString
                        Dim svalue As String = String.Empty

                        Select Case True
                            ' Type names are compared as strings, so only these exact names and
                            ' names starting with "System.Int" (Int16, Int32, Int64) get a value.
                            Case sColumnName = "System.String"
                                ' A DBNull value becomes an empty string through ToString.
                                svalue = oTable.Rows(0).Item(oColumn.ColumnName).ToString()
                            Case sColumnName = "System.Boolean"
                                svalue = oTable.Rows(0).Item(oColumn.ColumnName).ToString()
                            Case sColumnName = "System.DateTime"
                                ' DateTime columns are stored as text in the "yyyyMMdd HH:mm:ss"
                                ' pattern, with a 24-hour clock and no separators in the date
                                ' part.
                                svalue = Format(oTable.Rows(0).Item(oColumn.ColumnName), "yyyyMMdd HH:mm:ss")
                            Case sColumnName.IndexOf("System.Int") = 0
                                svalue = oTable.Rows(0).Item(oColumn.ColumnName).ToString()
                        End Select

                        If oMetadata Is Nothing Then
                            oMetadata = New AzureMetaData()
                        End If
                        oMetadata.SetMetaData(oColumn.ColumnName, svalue)

                        Try
                            oColumn.Dispose()
                        Catch
                        End Try

                        oColumn = Nothing
                    End If
                Next

                oTable = Nothing
            End If

            ' DS is disposed only inside the Nothing check, once all columns have been copied into
            ' the metadata object.
            DS.Dispose()

        End If

        Return oMetadata
    End Function

    ''' <summary>
    ''' Pushes a document's database metadata onto its current blob in the client folder, never the
    ''' versions folder. It does this only when Azure storage is enabled and the metadata holds a
    ''' non-zero MatterUniqueID.
    ''' </summary>
    Public Shared Sub UpdateMetaData(ByVal nTrackReference As Integer, ByVal nVersion As Integer)
        'Update Metadata only if the setting is enabled
        If GLobals.UseAzureBlobStorage Then
            Dim oAzureMetadata As KHAzureFunctions.AzureMetaData = Nothing
            ' If the fetch throws or returns Nothing, the Keys access below throws inside a
            ' swallowed Try. The matter ID then stays 0 and no update happens.
            Try
                oAzureMetadata = NetworkSecurity.GetAllFileMetadata(nTrackReference, nVersion)
            Catch
            End Try
            Dim nMatterUniqueID As Integer = 0

            Try
                If oAzureMetadata.Keys.Contains("MatterUniqueID") Then
                    ' Text that does not parse leaves the ID at 0, which skips the update.
                    Integer.TryParse(oAzureMetadata.GetMetaData("MatterUniqueID", "0"), nMatterUniqueID)
                End If

            Catch
            End Try
            'Update Azure Blob Metadata Only if we have a UniqueID
            If nMatterUniqueID <> 0 Then
                Dim sTrackRefFileName As String = String.Empty
                Dim sfilePath As String = String.Empty
                Dim sFileExtension As String = String.Empty
                If oAzureMetadata.Keys.Contains("FILEPATH") Then
                    sfilePath = oAzureMetadata.GetMetaData("FILEPATH", String.Empty)
                End If
                If Not String.IsNullOrEmpty(sfilePath) Then
                    Try
                        sFileExtension = System.IO.Path.GetExtension(sfilePath)
                    Catch
                    End Try
                End If
                ' The blob name is built the same way as for the current file in
                ' FileGetLastWriteTime. For example, matter "12", track reference 345 and a
                ' FILEPATH ending ".pdf" give "12\345.pdf".
                sTrackRefFileName = nMatterUniqueID.ToString.Trim() & "\" & nTrackReference.ToString.Trim
                If Not String.IsNullOrEmpty(sFileExtension) Then
                    ' Without a FILEPATH entry or an extension, the name has no extension, for
                    ' example "12\345".
                    sTrackRefFileName = sTrackRefFileName & sFileExtension
                End If
                AzureFunctions.UpdateDocumentMetadataToAzure(sTrackRefFileName, Globals.AzureBlobStorageClientFolder, oAzureMetadata)
            End If

        End If
    End Sub

#End Region

#Region "NetworkSecurity - Friend Methods"

    ''' <summary>
    ''' DebuggerHidden keeps the debugger from stepping into this method. The method reports a file
    ''' as in use when an exclusive open (FileShare.None) fails. Any open failure counts, including
    ''' a missing file or denied access, and returns True rather than throwing.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden()> _
    Public Shared Function FileIsInUse(ByVal sPath As String) As Boolean

        Dim oEx As System.Exception = Nothing
        Dim oImpersonation As New ImpersonationClass(sPath)

        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oE As New System.Exception("No path specified")

                Try
                    LogError(oE, String.Empty)
                Catch
                End Try

                oEx = oE
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If

            Return False
        Else
            Dim bIsInUse As Boolean = False

            Try
                Dim oStream As System.IO.FileStream = Nothing
                ' Errors from this constructor, such as an invalid path, reach the outer Catch and
                ' are rethrown after impersonation ends.
                Dim oFI As System.IO.FileInfo = New System.IO.FileInfo(sPath)
                Dim bReadOnly As Boolean = False
                Dim FI As System.IO.FileInfo = Nothing

                ' This second FileInfo is used only to read the read-only flag. If it fails, the
                ' flag stays False and the open below asks for read-write access.
                Try
                    FI = New System.IO.FileInfo(sPath)
                Catch
                End Try
                If FI IsNot Nothing Then
                    Try
                        bReadOnly = FI.IsReadOnly
                    Catch
                    End Try
                End If
                Try
                    ' Read-only files are opened for Read alone. A ReadWrite open would always
                    ' fail on them and be misreported as in use.
                    If bReadOnly Then
                        oStream = oFI.Open(System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
                    Else
                        oStream = oFI.Open(System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None)
                    End If
                Catch ex As System.Exception
                    bIsInUse = True
                Finally
                    ' The stream is closed at once, because only whether the exclusive open
                    ' succeeded matters.
                    If oStream IsNot Nothing Then
                        oStream.Close()

                        Try
                            oStream.Dispose()
                        Catch
                        End Try

                        oStream = Nothing
                    End If
                End Try
            Catch ex As System.Exception
                oEx = ex
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If

            Return bIsInUse
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the file can be opened for reading. Any open failure, such as a
    ''' missing file, a lock or denied access, returns False instead of throwing. A null or empty
    ''' path is logged and thrown.
    ''' </summary>
    Public Shared Function TryFileAccess(ByVal sPath As String) As Boolean

        Dim oEx As System.Exception = Nothing
        Dim oImpersonation As New ImpersonationClass(sPath)

        oImpersonation.StartImpersonation()

        If String.IsNullOrEmpty(sPath) Then
            Try
                Dim oE As New System.Exception("No path specified")

                Try
                    LogError(oE, String.Empty)
                Catch
                End Try

                oEx = oE
            Catch
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If

            Return False
        Else
            Dim bFileAccessible As Boolean = False

            Try
                Dim oStream As System.IO.FileStream = Nothing

                Try
                    ' OpenRead allows other readers but not writers, so a file held open for
                    ' writing by another process reports False.
                    oStream = System.IO.File.OpenRead(sPath)
                    bFileAccessible = True
                Catch
                End Try

                ' The stream is closed and disposed right away, because the method only tests
                ' whether the open succeeds.
                If oStream IsNot Nothing Then
                    Try
                        oStream.Close()
                    Catch
                    End Try

                    Try
                        oStream.Dispose()
                    Catch
                    End Try

                    oStream = Nothing
                End If

            Catch ex As System.Exception
                oEx = ex
            End Try

            If oImpersonation IsNot Nothing Then
                Try
                    oImpersonation.Dispose()
                Catch
                End Try

                oImpersonation = Nothing
            End If

            If oEx IsNot Nothing Then

                Throw oEx
            End If

            Return bFileAccessible
        End If

    End Function

    ''' <summary>
    ''' Reports the MustImpersonate value of an impersonation object built from the path, without
    ''' starting it. A failure while creating it or reading the value yields False.
    ''' </summary>
    Public Shared Function FileUsesNetworkSecurity(ByVal sPath As String) As Boolean

        Dim bMustImpersonate As Boolean = False
        Dim oImpersonation As ImpersonationClass = Nothing

        Try
            oImpersonation = New ImpersonationClass(sPath)
        Catch
        End Try

        If oImpersonation IsNot Nothing Then

            Try
                bMustImpersonate = oImpersonation.MustImpersonate
            Catch
            End Try

            ' Disposed straight after the flag is read, since no file access happens under this
            ' object.
            Try
                oImpersonation.Dispose()
            Catch
            End Try
        End If

        Return bMustImpersonate
    End Function

#End Region

End Class
