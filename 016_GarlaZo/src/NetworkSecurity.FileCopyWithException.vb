' Copies a tracked document to a local target path. The first FileCopy looks up the document's
' share path and blob name through a stored procedure and reads the UseAzureBlobStorage setting.
' When Azure is enabled it tries a blob download first; if that fails it uploads the share file
' and downloads again. If that also fails, or Azure is off, it copies straight from the share and
' carries the access and write times across. The second FileCopy reads the whole source into
' memory and writes it out, with each side under its own impersonation. It reports failures
' through a ByRef exception instead of throwing, and passes sources over 100,000,000 bytes to
' LargeFileCopy once impersonation is released.
Imports System.Data.OleDb
Imports System.IO
Imports GalvoNix
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Threading
Imports KHAzureFunctions
Partial Public Class NetworkSecurity
	''' <summary>
	''' A track reference of 0 does nothing. Every failure in this method either ends it silently or
	''' is swallowed, so a caller can only judge success by looking at sTarget.
	''' </summary>
	Public Shared Sub FileCopy(ByVal nSourceTrackReference As Integer, ByVal nSourceVersion As Integer, ByVal sTarget As String, ByVal oTimeOut As TimeSpan)
		Dim bIsVersion As Boolean = False
		Dim bFromAzure As Boolean = False
		If nSourceTrackReference <> 0 Then
			Dim sDestination As String = String.Empty
			Dim sSource As String = String.Empty
			Dim sDocType As String = String.Empty
			' Two slots, indices 0 and 1, filled in the order TrackReference then Version to match
			' the stored procedure's parameters.
			Dim oParameters(1) As OleDbParameter
			Dim oParam1 As New OleDbParameter("TrackReference", OleDbType.Integer)
			oParam1.Value = nSourceTrackReference
			oParameters(0) = oParam1
			Dim oParam2 As New OleDbParameter("Version", OleDbType.Integer)
			oParam2.Value = nSourceVersion
			oParameters(1) = oParam2
			Dim oKHDFile As KHData = Nothing
			Try
				' A failure to get the data object is swallowed. The Nothing check below then
				' skips the whole copy.
				oKHDFile = GetKHD()
			Catch
			End Try
			If Not oKHDFile Is Nothing Then
				Try
					Dim oResultSet As DataSet = Nothing
					Try
						' Only the first row of the first table is used. If no rows come back,
						' sSource, sDestination and sDocType stay empty.
						oResultSet = oKHDFile.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", oParameters, False)
						If Not oResultSet Is Nothing AndAlso _
						oResultSet.Tables IsNot Nothing AndAlso _
						oResultSet.Tables.Count > 0 AndAlso _
						oResultSet.Tables(0).Rows IsNot Nothing AndAlso _
						oResultSet.Tables(0).Rows.Count > 0 Then
							With oResultSet.Tables(0).Rows(0)
								sSource = .Item("FilePath").ToString.Trim
								' Builds the blob name "MatterUniqueID\TrackReference" plus a
								' suffix. For matter M1, track 42 and source "a.docx", a current
								' row gives "M1\42.docx". A row with RetrievedVersion 3 gives
								' "M1\42_V3.docx".
								sDestination = .Item("MatterUniqueID").ToString.Trim & "\" & .Item("TrackReference").ToString.Trim
								sDocType = .Item("Type").ToString.Trim.ToLower()
								' A null IsCurrent counts as current, so that row gets no version
								' suffix and uses the main client folder.
								Dim bIsCurrent As Boolean = True
								If Not IsDBNull(.Item("IsCurrent")) Then
									bIsCurrent = CBool(.Item("IsCurrent"))
								End If
								If bIsCurrent = True Then
									Dim sExt As String = String.Empty
									' If GetExtension throws on the raw path, the sanitised path
									' is tried. If both fail, the name gets no extension.
									Try
										sExt = Path.GetExtension(sSource)
									Catch
										Try
											sExt = Path.GetExtension(MakeFilePathEvenSafer(sSource))
										Catch
										End Try
									End Try
									sDestination += sExt
								Else
									' Marks the copy as a version, which sends the Azure calls
									' below to the versions folder instead of the client folder.
									sDestination += "_V" + .Item("RetrievedVersion").ToString.Trim + Path.GetExtension(sSource)
									bIsVersion = True
								End If
							End With
						End If
					Catch
						' Any failure while reading the lookup abandons the copy. Exit Sub still
						' runs this Finally and the outer one, so both the result set and oKHDFile
						' are disposed.
						Exit Sub
					Finally
						If Not oResultSet Is Nothing Then
							Try
								oResultSet.Dispose()
							Catch
							End Try
						End If
						oResultSet = Nothing
					End Try
					Try
						' If the setting row is missing, indexing Rows(0) throws and the catch
						' abandons the copy. Only the value "True" turns Azure on.
						oResultSet = oKHDFile.FillDataSetFromStatementWithoutTransaction("select [SET].[KeyValue] FROM [dbo].[Settings] [SET] WHERE [SET].[KeyName] = 'UseAzureBlobStorage'")
						If oResultSet.Tables(0).Rows(0).Item("KeyValue") = "True" Then
							bFromAzure = True
						End If
					Catch exInner As Exception
						Exit Sub
					Finally
						If Not oResultSet Is Nothing Then
							Try
								oResultSet.Dispose()
							Catch
							End Try
							oResultSet = Nothing
						End If
					End Try
				Catch
					
				Finally
					If Not oKHDFile Is Nothing Then
						Try
							oKHDFile.Dispose()
						Catch
						End Try
						oKHDFile = Nothing
					End If
				End Try
				' The database enables Azure but the cached global flag does not, so ResetSettings
				' is called before the Globals Azure folder values below are read.
				If bFromAzure AndAlso Not Globals.UseAzureBlobStorage Then
					ResetSettings()
				End If
				' Entries of type "fol" never touch Azure. They are handled only by the
				' placeholder branch further down.
				If Not String.IsNullOrEmpty(sDocType) AndAlso Not sDocType = "fol" Then
					If bFromAzure Then
						If String.IsNullOrEmpty(sDestination) Then
							Exit Sub
						Else
							Dim oAzureResult As AzureResult
							If bIsVersion Then
								' The timeout is passed as whole seconds, so 2.6 s becomes 3 under
								' CInt rounding. Directory and file name of sTarget are passed
								' separately.
								oAzureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(sDestination, Globals.AzureBlobStorageClientVersionsFolder, CInt(oTimeOut.TotalSeconds), Path.GetDirectoryName(sTarget), Path.GetFileName(sTarget))
							Else
								oAzureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(sDestination, Globals.AzureBlobStorageClientFolder, CInt(oTimeOut.TotalSeconds), Path.GetDirectoryName(sTarget), Path.GetFileName(sTarget))
							End If
							'returns AzureResult.Success if file downloaded
							If oAzureResult.ErrorCode = AzureResult.AzureResultCode.Success OrElse (oAzureResult.Ex IsNot Nothing AndAlso oAzureResult.Ex.Message.IndexOf("timeout", 0, StringComparison.CurrentCultureIgnoreCase) > -1) Then
								Exit Sub
							End If
						End If
					End If
				End If
				If Not String.IsNullOrEmpty(sDocType) Then
					' A folder gets a small HTML placeholder at sTarget, written only if nothing
					' is there yet. Both branches end the method, so folders are never copied.
					If sDocType = "fol" Then
						If Not File.Exists(sTarget) Then
							Dim sCont As String = "<html><body>(folder)</body></html>"
							File.WriteAllText(sTarget, sCont)
						Else
							Exit Sub
						End If
						Exit Sub
					Else
						' A missing source is retried with a space after each path separator
						' removed, e.g. "\\srv\ docs\a.doc" becomes "\\srv\docs\a.doc". If it is
						' still missing, the copy stops. An empty sDocType skips this check.
						If Not FileExists(sSource) Then
							sSource = sSource.Replace("/ ", "/")
							sSource = sSource.Replace("\ ", "\")

							If Not FileExists(sSource) Then
								Exit Sub
							End If
						End If
					End If
				End If

				' Reached when Azure is on but the first download did not succeed. The share file
				' is uploaded, then downloaded into sTarget again. Any exception falls through to
				' the direct copy.
				If bFromAzure Then
					Try
						Dim oAzureResult As AzureResult
						If bIsVersion Then
							oAzureResult = AzureFunctions.UploadDocumentToAzure(sSource, sDestination, Globals.AzureBlobStorageClientVersionsFolder)
						Else
							' Only non-version uploads carry metadata, fetched for version 0 of
							' the track reference.
							Dim oMetaData As AzureMetaData = NetworkSecurity.GetAllFileMetadata(nSourceTrackReference, 0)

							oAzureResult = AzureFunctions.UploadDocumentToAzure(sSource, sDestination, Globals.AzureBlobStorageClientFolder, oMetaData)
						End If
						If Not String.IsNullOrEmpty(sDocType) AndAlso Not sDocType = "fol" Then
							If String.IsNullOrEmpty(sDestination) Then
								Exit Sub
							Else
								If bIsVersion Then
									oAzureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(sDestination, Globals.AzureBlobStorageClientVersionsFolder, CInt(oTimeOut.TotalSeconds), Path.GetDirectoryName(sTarget), Path.GetFileName(sTarget))
								Else
									oAzureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(sDestination, Globals.AzureBlobStorageClientFolder, CInt(oTimeOut.TotalSeconds), Path.GetDirectoryName(sTarget), Path.GetFileName(sTarget))
								End If
								'returns AzureResult.Success if file downloaded
								If oAzureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
									Exit Sub
								End If
							End If
						End If
					Catch
					End Try
				End If

				' An existing target is replaced only if it is older than the source. An equal or
				' newer target ends the method, and so does a failed delete.
				If File.Exists(sTarget) Then
					If File.GetLastWriteTime(sTarget) < FileGetLastWriteTime(sSource) Then
						Try
							DeleteFileHard(sTarget)
						Catch
							Exit Sub
						End Try
					Else
						Exit Sub
					End If
				End If

				'10.52 Changed to File Copy network code
				If oTimeOut <> TimeSpan.MinValue Then
					Try
						' A timeout of TimeSpan.MinValue selects LargeFileCopy in the Else branch.
						' Any other value uses the timed copy with overwrite on. Exceptions from
						' either are swallowed.
						NetworkSecurity.FileCopy(sSource, sTarget, True, oTimeOut, False)
					Catch
					End Try

				Else
					Try
						NetworkSecurity.LargeFileCopy(sSource, sTarget)
					Catch
					End Try
				End If

				' Copying the source's times onto the target makes the write-time check above
				' treat it as current on the next call. A failure here leaves the copied content
				' in place.
				Try
					NetworkSecurity.FileSetLastAccessTime(sTarget, NetworkSecurity.FileGetLastAccessTime(sSource))
				Catch

				End Try
				Try
					NetworkSecurity.FileSetLastWriteTime(sTarget, NetworkSecurity.FileGetLastWriteTime(sSource))
				Catch

				End Try
			End If
		End If
	End Sub


    ''' <summary>
    ''' oEx is not cleared on entry. It must arrive as Nothing, because both the final LargeFileCopy
    ''' handoff and the caller's success check depend on it staying Nothing.
    ''' </summary>
    Friend Shared Sub FileCopy(ByVal sSource As String, ByVal bSourceAsCDUser As Boolean, ByVal sTarget As String, ByVal bTargetAsCDUser As Boolean, ByVal bOverwrite As Boolean, ByRef oEx As Exception)
        Dim bSourceIsHuge As Boolean = False
        ' Starts as a zero-length array, so the Length checks further down are safe even when no
        ' read happened.
        Dim abBytes As Byte() = New Byte((-1)) {}
        Dim isSource As New ImpersonationClass(sSource)
        Dim isTarget As New ImpersonationClass(sTarget)
        ' The client documents account is used only when the path does not already need its own
        ' impersonation. A path that does is rejected at once.
        If bSourceAsCDUser Then
            If isSource.MustImpersonate = False Then
                isSource = New ImpersonationClass(String.Empty)
                isSource.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
            Else
                oEx = New Exception("Source path cannot be accessed as the client documents user")
                Exit Sub
            End If
        Else
            isSource.StartImpersonation()
        End If
        ' This check comes after impersonation has started, so both impersonation objects are
        ' disposed before leaving.
        If String.IsNullOrEmpty(sSource) Then
            Try
                Dim ex As New Exception("No Source specified")
                oEx = ex
            Catch

            End Try
            Try
                isSource.Dispose()
                isSource = Nothing
            Catch

            End Try
            Try
                isTarget.Dispose()
                isTarget = Nothing
            Catch

            End Try
            Exit Sub
        End If
        Dim oInfoSource As FileInfo = Nothing
        Dim iSourceSize As Integer = 0
        Try
            oInfoSource = New FileInfo(sSource)
        Catch
        End Try
        If Not oInfoSource Is Nothing Then
            ' Sources up to 100,000,000 bytes fit in an Integer for the in-memory path. Larger
            ' ones skip it entirely and are handed to LargeFileCopy at the end.
            If oInfoSource.Length > 100000000 Then
                bSourceIsHuge = True
            Else
                iSourceSize = CType(oInfoSource.Length, Integer)
            End If
        End If
        If iSourceSize > 100000000 Then bSourceIsHuge = True
        '10.33
        If bSourceIsHuge = False Then
            Try
                Dim sourcestream As FileStream = Nothing
                Dim br As BinaryReader = Nothing
                ' A size of 0 covers both a truly empty file and a FileInfo that could not be
                ' created. Either way the ReadAllBytes retry below gets a chance.
                If iSourceSize = 0 Then
                    abBytes = New Byte() {}
                Else
                    Try
                        ' FileShare.ReadWrite lets the source be read while another process still
                        ' has it open for writing.
                        sourcestream = New FileStream(sSource, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Catch
                    End Try

                    If sourcestream Is Nothing = False Then
                        Try
                            br = New BinaryReader(sourcestream)
                        Catch
                        End Try

                        If br Is Nothing = False Then
                            Try
                                ' ReadBytes can return fewer than iSourceSize bytes if the file
                                ' shrank after its length was taken. The shorter array is written
                                ' as it is.
                                abBytes = br.ReadBytes(iSourceSize)
                            Catch
                                abBytes = New Byte() {}
                            End Try

                        End If
                    End If
                End If
                If br Is Nothing = False Then
                    Try
                        br.Close()
                    Catch

                    End Try
                    Try
                        br.Dispose()
                    Catch

                    End Try
                    br = Nothing
                End If
                If sourcestream Is Nothing = False Then
                    Try
                        sourcestream.Close()
                    Catch

                    End Try
                    Try
                        sourcestream.Dispose()
                    Catch

                    End Try
                    sourcestream = Nothing
                End If
            Catch ex As Exception
                'store the exception message
                Try
                    oEx = ex
                Catch

                End Try
                Try
                    isSource.Dispose()
                    isSource = Nothing
                Catch

                End Try
                Try
                    isTarget.Dispose()
                    isTarget = Nothing
                Catch

                End Try
            End Try

            ' Second read attempt for when the stream read produced nothing, including the case
            ' where FileInfo failed. If this read also fails, oEx is set and the copy stops.
            If abBytes.Length = 0 Then
                Try
                    abBytes = System.IO.File.ReadAllBytes(sSource)
                Catch ex As Exception
                    abBytes = New Byte() {}
                    oEx = ex
                    Try
                        isSource.Dispose()
                        isSource = Nothing
                    Catch

                    End Try
                    Exit Sub
                End Try
            End If
            'release the impersonation so that the source volume can be disconnected
            Try
                isSource.Dispose()
                isSource = Nothing
            Catch

            End Try
            ' The same client documents account rule as for the source, applied to the target
            ' path.
            If bTargetAsCDUser Then
                If isTarget.MustImpersonate = False Then
                    isTarget = New ImpersonationClass(String.Empty)
                    isTarget.StartImpersonation(ClientDocumentsSecurityUser, ClientDocumentsSecurityDomain, ClientDocumentsSecurityPassword)
                Else
                    oEx = New Exception("Target path cannot be accessed as the client documents user")
                    Exit Sub
                End If

            Else
                isTarget.StartImpersonation()
            End If
            If String.IsNullOrEmpty(sTarget) Then
                Try
                    Dim ex As New Exception("No Target specified")
                    oEx = ex
                Catch


                End Try
                Try
                    isSource.Dispose()
                    isSource = Nothing
                Catch

                End Try
                Try
                    isTarget.Dispose()
                    isTarget = Nothing
                Catch

                End Try
                Exit Sub
            End If
            Dim bTargetExists As Boolean = False
            Dim bCopied As Boolean = False
            ' write out
            ' A source that still reads as empty is reported as an error, so zero-byte files are
            ' never written by this path.
            If abBytes.Length = 0 Then
                Try
                    isSource.Dispose()
                    isSource = Nothing
                Catch

                End Try
                Try
                    isTarget.Dispose()
                    isTarget = Nothing
                Catch

                End Try
                oEx = New Exception("Unable to read from Source file")
                Exit Sub
            End If
            '09.75
            Try
                ' Existence is checked under the target's impersonation, so it reflects what that
                ' account can see.
                bTargetExists = System.IO.File.Exists(sTarget)
            Catch ex As Exception
                Try
                    oEx = ex
                Catch

                End Try
                Try
                    isSource.Dispose()
                    isSource = Nothing
                Catch

                End Try
                Try
                    isTarget.Dispose()
                    isTarget = Nothing
                Catch

                End Try
                Exit Sub
            End Try
            ' Without overwrite, an existing target is an error. With overwrite, the target is
            ' deleted first.
            If bTargetExists Then
                If Not bOverwrite Then
                    Try
                        isSource.Dispose()
                        isSource = Nothing
                    Catch

                    End Try
                    Try
                        isTarget.Dispose()
                        isTarget = Nothing
                    Catch

                    End Try
                    oEx = New Exception("Target File Already Exists")
                    Exit Sub
                Else
                    If bOverwrite Then
                        Try
                            ' Deleting first matters because OpenOrCreate below does not truncate.
                            ' A longer old file would otherwise keep its trailing bytes after the
                            ' new content.
                            DeleteFileHard(sTarget)
                        Catch ex As Exception
                            Try
                                oEx = ex
                            Catch

                            End Try
                            Try
                                isSource.Dispose()
                                isSource = Nothing
                            Catch

                            End Try
                            Try
                                isTarget.Dispose()
                                isTarget = Nothing
                            Catch

                            End Try
                            Exit Sub
                        End Try
                    End If
                End If
            End If
            Try
                Try
                    If Not Directory.Exists(System.IO.Path.GetDirectoryName(sTarget)) Then
                        Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sTarget))
                    End If
                Catch

                End Try
                ' Up to three attempts, with a 50 ms pause after each failure. An attempt counts
                ' only if both the open and the full write succeed. For example, two failed opens
                ' and a third good one set bCopied after about 100 ms.
                Dim i As Int32 = 3
                While i > 0
                    Dim bSuccess As Boolean = False
                    Dim fsTarget As System.IO.FileStream = Nothing
                    Try
                        fsTarget = System.IO.File.Open(sTarget, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
                        bSuccess = True
                    Catch
                    End Try
                    If fsTarget Is Nothing = False Then
                        Try
                            fsTarget.Write(abBytes, 0, abBytes.Length)
                        Catch ex As Exception
                            'well this could be bad, the file we are writing may be defective
                            bSuccess = False
                        End Try
                        Try
                            fsTarget.Close()
                        Catch

                        End Try
                        Try
                            fsTarget.Dispose()
                        Catch

                        End Try
                        fsTarget = Nothing
                    End If
                    If bSuccess Then
                        bCopied = True
                        Exit While
                    End If
                    '08.33
                    i = i - 1
                    ' The pause also runs after the last failed attempt, before the loop ends with
                    ' bCopied still False.
                    Thread.Sleep(50)
                End While
            Catch ex As Exception
                oEx = ex
                Try
                    isSource.Dispose()
                    isSource = Nothing
                Catch

                End Try
                Try
                    isTarget.Dispose()
                    isTarget = Nothing
                Catch

                End Try
                Exit Sub
            End Try

            Try
                ' Final check. A missing target, a zero-length target or a loop that never
                ' succeeded is reported as not copied, and any leftover target is deleted.
                If System.IO.File.Exists(sTarget) = False Then
                    oEx = New Exception("File was not copied successfully")
                Else
                    ' Does target file length == 0?
                    If FileLength(sTarget, False) = 0 OrElse bCopied = False Then
                        ' A zero-length result is removed as well, so a failed write never leaves
                        ' an empty file behind.
                        Try
                            DeleteFileHard(sTarget)
                        Catch

                        End Try

                        oEx = New Exception("File was not copied successfully")
                    End If
                End If
            Catch ex As Exception
                oEx = ex
            End Try
            oInfoSource = Nothing
        End If
        ' For huge sources these disposals are the only work done before the handoff, so
        ' LargeFileCopy starts with no impersonation held here.
        Try
            isSource.Dispose()
            isSource = Nothing
        Catch

        End Try
        Try
            isTarget.Dispose()
            isTarget = Nothing
        Catch

        End Try
        If oEx Is Nothing = True Then
            ' The handoff runs only for sources over the size limit and only when no error has
            ' been recorded. It gets the same user flags and overwrite setting.
            If bSourceIsHuge Then
                LargeFileCopy(sSource, bSourceAsCDUser, sTarget, bTargetAsCDUser, bOverwrite, oEx)
            End If
        End If
    End Sub

End Class
