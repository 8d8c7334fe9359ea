Option Strict Off

Imports System.IO
Imports System.Runtime.CompilerServices
Imports KHCommonControls.CommonClasses

Imports System.IO.Compression
Imports System.Security.Cryptography


Partial Public Class NetworkSecurity


#Region "TextExtraction"
    'File Text Extraction

    ''' <summary>
    ''' Returns text from a file
    ''' Current types: PDF,DOC,DOCX,HTM,HTML,RTF,PPT,PPTX,XLS,XLSX,JPG,JPE,JPEG,BMP,PNG,GIF,TIF,TIFF,WEBP,WMV,AVI,MOV,MP4,MP3,MP2,OGG,FLAC,WAV,MPG,MPEG,3GP,SWF,FLV,TXT,CSV
    ''' </summary>
    ''' <param name="sSource">The path of the source file</param>
    ''' <param name="bWithPrompt">A boolean value indicating if the function should prompt the user to open the file with an external viewer if it cannot be read directly</param>
    ''' <returns>A string containing the file text</returns>
    ''' <remarks></remarks>
    Public Shared Function FileText(ByVal sSource As String, ByVal bWithPrompt As Boolean) As String

        Dim sFileText As String = String.Empty
        Dim sFileExt As String = String.Empty
        Try
            ' Path.GetExtension can throw on a malformed path, and ToUpper throws on a null
            ' source. Either failure leaves the extension empty, so the file goes to the converter
            ' branch.
            sFileExt = Path.GetExtension(sSource).ToUpper()
        Catch
        End Try
        Select Case sFileExt
            Case ".JPG", ".JPEG", ".JPE", ".BMP", ".PNG", ".GIF", ".TIF", ".TIFF", ".WEBP"
                'do not attempt to get text for picture files
                sFileText = String.Empty
            Case ".AVI", ".WMV", ".MOV", ".MP4", ".MP3", ".MP2", ".OGG", ".FLAC", ".WAV", ".MPG", ".MPEG", ".3GP", ".SWF", ".FLV"
                'do not attempt to get text for media files
                sFileText = String.Empty
            Case ".TXT", ".CSV"
                'read simple text files
                Try
                    ' If ReadAllText fails for any reason, the file is read again through
                    ' FileReadAllText.
                    sFileText = System.IO.File.ReadAllText(sSource)
                Catch e As Exception
                    sFileText = FileReadAllText(sSource)
                End Try

            Case Else
                Dim objConverterResult As LanneVan.ConverterResult = Nothing
                Try
                    ' Any converter failure, a null result or a response other than ok leaves
                    ' the text empty, which can then trigger the prompt below.
                    objConverterResult = LanneVan.Pose.ConvertToText(sSource)
                    If Not objConverterResult Is Nothing Then
                        If objConverterResult.Response = LanneVan.Pose.ConverterResponse.ok Then
                            sFileText = objConverterResult.Data
                        End If
                    End If
                Catch
                End Try
        End Select

        ' An external viewer is offered only when every approach produced no text and the caller
        ' asked for prompting.
        If String.IsNullOrEmpty(sFileText) Then
            If bWithPrompt Then
                GetDocumentTextExternally(sSource, sFileText)
            End If
        End If

        ' Embedded NUL characters are removed, so the returned text never contains ChrW(0).
        Return sFileText.Replace(Microsoft.VisualBasic.ChrW(0), String.Empty)

    End Function
    ''' <summary>
    ''' Returns text from a file
    ''' Current types: PDF,DOC,DOCX,HTM,HTML,RTF,PPT,PPTX,XLS,XLSX
    ''' </summary>
    ''' <param name="nSourceTrackReference">The Track Reference of the file of which to return the text</param>
    ''' <param name="nSourceVersion">The Version of the file of which to return the text</param>
    ''' <returns>A string containing the file text</returns>
    ''' <remarks>
    ''' This overload is a 'wrapper' for:
    ''' FileText(ByVal sSource As String, ByVal bWithPrompt As Boolean) As String
    ''' </remarks>
    Public Shared Function FileText(ByVal nSourceTrackReference As Integer, ByVal nSourceVersion As Integer, ByVal bWithPrompt As Boolean) As String

        Dim bIsVersion As Boolean = False

        ' The ExtractText folder is emptied on every call. If it cannot be created, the result is
        ' empty before the database is queried.
        Dim sFolder As String = Globals.EvlavelTempFolderPath
        sFolder = Path.Combine(sFolder, "ExtractText")
        If Not Directory.Exists(sFolder) Then
            Try
                Directory.CreateDirectory(sFolder)
            Catch
            End Try
            If Not Directory.Exists(sFolder) Then
                Return String.Empty
            Else
                Try
                    Globals.ClearFolder(sFolder, False)
                Catch
                End Try
            End If
        Else
            Try
                Globals.ClearFolder(sFolder, False)
            Catch
            End Try
        End If

        ' A zero track reference returns empty, but only after the temp folder has already been
        ' cleared.
        If nSourceTrackReference = 0 Then Return String.Empty

        Dim sAzureBlobStorageClientFolder As String = String.Empty
        Dim sTempFile As String = String.Empty
        Dim sSourcePath As String = String.Empty
        Dim sDocumentType As String = String.Empty

        Dim os() As OleDb.OleDbParameter
        Dim osp0 As New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
        osp0.Value = nSourceTrackReference
        Dim osp1 As New OleDb.OleDbParameter("Version", OleDb.OleDbType.Integer)
        osp1.Value = nSourceVersion
        os = {osp0, osp1}

        Dim oKHD As GalvoNix.KHData = Nothing
        Dim oDS As DataSet = Nothing
        Try
            Try
                oKHD = GetKHD()
            Catch
            End Try
            If oKHD Is Nothing Then Return String.Empty
            Try
                oDS = oKHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", os, False)
            Catch
            End Try
            If Not oDS Is Nothing Then
                If Not oDS.Tables Is Nothing Then
                    If oDS.Tables.Count > 0 Then
                        If Not oDS.Tables(0).Rows Is Nothing Then
                            If oDS.Tables(0).Rows.Count > 0 Then
                                Dim oRow As DataRow = oDS.Tables(0).Rows(0)
                                sSourcePath = oRow("FilePath").ToString.Trim
                                ' This builds the blob name. For example, MatterUniqueID "M1",
                                ' TrackReference 42 and FilePath "a.docx" give "M1\42.docx" for a
                                ' current document, or "M1\42_V3.docx" when RetrievedVersion is 3.
                                sAzureBlobStorageClientFolder = oRow.Item("MatterUniqueID").ToString.Trim & "\" & oRow.Item("TrackReference").ToString.Trim
                                sDocumentType = oRow.Item("Type").ToString.Trim.ToLower
                                Dim bIsCurrent As Boolean = True
                                ' A null IsCurrent is treated as current, so the main client
                                ' folder is used instead of the versions folder.
                                If Not IsDBNull(oRow.Item("IsCurrent")) Then
                                    bIsCurrent = oRow.Item("IsCurrent")
                                End If
                                If bIsCurrent Then
                                    sAzureBlobStorageClientFolder = sAzureBlobStorageClientFolder & Path.GetExtension(sSourcePath)
                                Else
                                    sAzureBlobStorageClientFolder = sAzureBlobStorageClientFolder & "_V" & oRow.Item("RetrievedVersion").ToString.Trim & Path.GetExtension(sSourcePath)
                                    bIsVersion = True
                                End If
                                ' Backslashes become underscores so the temp file sits directly in
                                ' sFolder. For example, "M1\42_V3.docx" becomes "M1_42_V3.docx".
                                sTempFile = sAzureBlobStorageClientFolder.Replace("\", "_")
                                oRow = Nothing
                            End If
                        End If
                    End If
                End If
                Try
                    ' These objects are released as soon as the row is read. The Finally block
                    ' only catches those still alive after an exception.
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
            End If
            Try
                oKHD.Dispose()
            Catch
            End Try
            oKHD = Nothing

            ' Without Azure, a non-folder document is read straight from its stored path. With
            ' Azure, a successful download returns here, and a failed download falls through to
            ' the existence check and upload below.
            If Not String.IsNullOrEmpty(sDocumentType) Then
                If sDocumentType <> "fol" Then
                    'work with the actual file
                    If Globals.UseAzureBlobStorage Then
                        'will download it from client blob storage if required, then work with the now updated file

                        If String.IsNullOrEmpty(sAzureBlobStorageClientFolder) Then Return String.Empty

                        Dim objAzureResult As KHAzureFunctions.AzureResult = Nothing
                        If bIsVersion Then
                            objAzureResult = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzureIfNewer(sAzureBlobStorageClientFolder, Globals.AzureBlobStorageClientVersionsFolder, sFolder, sTempFile)
                        Else
                            objAzureResult = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzureIfNewer(sAzureBlobStorageClientFolder, Globals.AzureBlobStorageClientFolder, sFolder, sTempFile)
                        End If
                        If objAzureResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                            Return FileText(Path.Combine(sFolder, sTempFile), bWithPrompt)
                        End If
                    Else
                        Try
                            Return FileText(sSourcePath, bWithPrompt)
                        Catch ex As Exception
                            Return String.Empty
                        End Try
                    End If
                End If
            End If

            ' This point is reached only when the Azure download failed, the type is empty or the
            ' type is "fol". Folders and missing local files yield no text.
            If Not String.IsNullOrEmpty(sDocumentType) Then
                If sDocumentType <> "fol" Then
                    If FileExists(sSourcePath) Then
                        'good
                    Else
                        'do not attempt to get text from a file that doesn not exist
                        Return String.Empty
                    End If
                Else
                    'do not attempt to get text from a folder
                    Return String.Empty
                End If
            End If

            ' The local file is uploaded and then downloaded again, so the text comes from the blob
            ' copy, or from the local file if that fails. Versions go to the versions folder
            ' without metadata. Current documents carry metadata for version 0.
            If Globals.UseAzureBlobStorage Then
                Try
                    'must upload the file to the upload folder as at some point we may want to come back to the file
                    'if the file doesn't exist in azure then its ok - it can still get text from the old method
                    Dim objAzureResult As KHAzureFunctions.AzureResult = Nothing
                    If bIsVersion Then
                        objAzureResult = KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(sSourcePath, sAzureBlobStorageClientFolder, Globals.AzureBlobStorageClientVersionsFolder)
                    Else
                        Dim objAzureMetaData As KHAzureFunctions.AzureMetaData = GetAllFileMetadata(nSourceTrackReference, 0)
                        objAzureResult = KHAzureFunctions.AzureFunctions.UploadDocumentToAzure(sSourcePath, sAzureBlobStorageClientFolder, Globals.AzureBlobStorageClientFolder, objAzureMetaData)
                    End If

                    If Not String.IsNullOrEmpty(sDocumentType) Then
                        If sDocumentType <> "fol" Then
                            'work with the actual file

                            If String.IsNullOrEmpty(sAzureBlobStorageClientFolder) Then Return String.Empty

                            If bIsVersion Then
                                objAzureResult = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzureIfNewer(sAzureBlobStorageClientFolder, Globals.AzureBlobStorageClientVersionsFolder, sFolder, sTempFile)
                            Else
                                objAzureResult = KHAzureFunctions.AzureFunctions.DownloadDocumentFromAzureIfNewer(sAzureBlobStorageClientFolder, Globals.AzureBlobStorageClientFolder, sFolder, sTempFile)
                            End If
                            ' The upload result is overwritten here, so only the download result
                            ' decides whether text is extracted.
                            If objAzureResult.ErrorCode = KHAzureFunctions.AzureResult.AzureResultCode.Success Then
                                Return FileText(Path.Combine(sFolder, sTempFile), bWithPrompt)
                            End If
                        End If
                    End If
                Catch
                End Try
                If Not String.IsNullOrEmpty(sDocumentType) Then Return FileText(sSourcePath, bWithPrompt)
            End If
        Catch
        Finally

            ' Finally runs after a Return inside Try has already evaluated FileText. The
            ' downloaded temp file is therefore deleted only once its text has been read.
            If Not oDS Is Nothing Then
                Try
                    oDS.Dispose()
                Catch ex As Exception
                End Try
                oDS = Nothing
            End If

            If Not oKHD Is Nothing Then
                Try
                    oKHD.Dispose()
                Catch
                End Try
                oKHD = Nothing
            End If

            'delete the temp file if required
            If Not String.IsNullOrEmpty(sTempFile) Then
                Try
                    Dim sTempFilePath As String = Path.Combine(sFolder, sTempFile)
                    If IO.File.Exists(sTempFilePath) Then
                        DeleteFileHard(sTempFilePath)
                    End If
                Catch
                End Try
            End If

        End Try

        ' This is reached when no path above produced a file to read.
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns text from a file
    ''' Current types: PDF,DOC,DOCX,HTM,HTML,RTF,PPT,PPTX,XLS,XLSX,JPG,JPE,JPEG,BMP,PNG,GIF,TIF,TIFF
    ''' </summary>
    ''' <param name="nSourceTrackReference">The Track Reference of the file of which to return the text</param>
    ''' <param name="nSourceVersion">The Version of the file of which to return the text</param>
    ''' <returns>A string containing the file text</returns>
    ''' <remarks>
    ''' This overload is a 'wrapper' for:
    ''' FileText(ByVal sSource As String, ByVal bWithPrompt As Boolean) As String
    ''' </remarks>
    Public Shared Function FileText(ByVal nSourceTrackReference As Integer, ByVal nSourceVersion As Integer) As String
        ' This overload always prompts for an external viewer when no text is found.
        Return FileText(nSourceTrackReference, nSourceVersion, True)
    End Function

#End Region


    ''' <summary>
    ''' All DeleteFileHard overloads forward to the five-argument overload with a leading 0. Those
    ''' without bLogError always pass True for logging.
    ''' </summary>
    Public Overloads Shared Sub DeleteFileHard(ByVal sSource As String)
        DeleteFileHard(0, 0, 0, sSource, True)
    End Sub
    Public Overloads Shared Sub DeleteFileHard(ByVal sSource As String, ByVal bLogError As Boolean)
        DeleteFileHard(0, 0, 0, sSource, bLogError)
    End Sub
    ''' <summary>
    ''' Here the path is passed with the given track reference and version, and the leading argument
    ''' stays 0.
    ''' </summary>
    Public Overloads Shared Sub DeleteFileHard(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sPath As String)
        DeleteFileHard(0, nTrackReference, nVersion, sPath, True)
    End Sub
    Public Overloads Shared Sub DeleteFileHard(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sPath As String, ByVal bLogError As Boolean)
        DeleteFileHard(0, nTrackReference, nVersion, sPath, bLogError)
    End Sub

End Class
