' Declares the delegate types behind TellaNo's events, along with shared helpers for this part of
' the class. The delegates cover progress for generating, parsing and preparing files, prompts for
' missing fields, and editing of associates and contacts. UpdatePrecedent runs only when Azure
' blob storage is in use. It makes sure a precedent exists in the Azure templates folder and that
' its local copy under EvlavelDocGenFolderPath exists and is no more than 5 seconds older than the
' Azure copy. Cleanup disposes everything held in moGarbage, and MyAuthorisations shares a single
' HandlerAuthorisations through the WPF application resources. RevenueDebtBreakdownXML parses an
' embedded XML resource.
Imports System.Collections.Generic
Imports System.Xml
Imports System.Windows
Imports KHAzureFunctions
Imports SolveTra
Imports GarlaZo

Partial Public Class TellaNo

    ''' <summary>
    ''' The progress delegates take a current count and a total count. ByRef parameters in the
    ''' prompt and edit delegates (bSuccess, bCreated, sResult, bCancelled, the new associate code
    ''' and type) let the handler pass an answer back to whoever raised the event.
    ''' </summary>
    Public Delegate Sub ChangeGenProgressEventHandler(ByVal nCurrentFile As Integer, ByVal nTotalFiles As Integer)
    Public Delegate Sub ChangeParseProgressEventHandler(ByVal nCurrentFile As Integer, ByVal nTotalFiles As Integer)
    Public Delegate Sub ChangePrepareProgressEventHandler(ByVal nCurrentFile As Integer, ByVal nTotalFiles As Integer)
    Public Delegate Sub CheckForMissingFieldsEventHandler(ByVal oOwnerWindow As Window, ByVal oFieldsToCheck As List(Of XmlDocument), ByRef bSuccess As Boolean)
    Public Delegate Sub CloseGenProgressEventHandler()
    Public Delegate Sub CloseParseProgressEventHandler()
    Public Delegate Sub ClosePrepareProgressEventHandler()
    Public Delegate Sub CreateCaseAssociateTypeEventHandler(ByVal oOwner As Window, ByVal sCode As String, ByRef bCreated As Boolean)
    Public Delegate Sub DoSysFunctionEventHandler(ByVal oOwner As Window, ByVal sSysFunctionString As String, ByRef sResult As String)
    Public Delegate Sub EditCaseAssociateEventHandler(ByVal oOwner As Window, ByVal sNameCode As String, ByVal sAssociateType As String, ByVal nSeq As Integer)
    Public Delegate Sub EditClientContactEventHandler(ByVal oOwner As Window, ByVal ContactCode As String, ByVal OtherContactDetailsInitials As String, ByVal OtherContactDetailsFullName As String, ByVal OtherContactDetailsHomePhone As String, ByVal OtherContactDetailsFWorkPhone As String, ByVal OtherContactDetailsMobile As String, ByVal OtherContactDetailsFirstName As String, ByVal OtherContactDetailsSurname As String, ByVal OtherContactDetailsSalutation As String, ByVal OtherContactDetailsPPSNumber As String, ByVal OtherContactDetailsTitle As String, ByVal OtherContactDetailsAddress As String, ByVal OtherContactDetailsEamilAddress As String, ByVal OtherContactDetailsDOB As String, ByVal OtherContactDetailsMarriageDate As String, ByVal OtherContactDetailsOccupation As String, ByVal OtherContactDetailsDateofDeath As String, ByVal OtherContactDetailsMaritalStatus As String, ByVal OtherContactDetailsFaxNumber As String, ByVal OtherContactDetailsPostalCode As String, ByVal OtherContactDetailsCounty As String, ByVal OtherContactDetailsClientNumber As String)
    Public Delegate Sub ErrorUpdatingPrecedentEventHandler(ByVal oOwner As Window, ByVal sFilePath As String, ByVal oError As DocManagerResult)
    Public Delegate Sub FetchPrecedentEventHandler(ByVal oDTG As DocumentToGenerate)
    Public Delegate Sub LaunchPrecedentEventHandler(ByVal oDTG As DocumentToGenerate)
    Public Delegate Sub MaintainCaseAssociatesEventHandler(ByVal oOwner As Window, ByVal sAssociateType As String, ByVal nForceNewConnum As Integer, ByRef NewAssociateCode As String, ByRef NewAssociateType As String)
    Public Delegate Sub MaintainClientContactsEventHandler(ByVal oOwner As Window)
    Public Delegate Sub MaintainPopupParagraphsEventHandler(ByVal oOwner As Window)
    Public Delegate Sub PromptForMissingAUDEventHandler(ByVal sAUDFieldName As String, ByVal sAUDAssociateType As String, ByVal nAUDAssociateNumber As Integer)
    Public Delegate Sub PromptForMissingUDFEventHandler(ByVal sUDFFieldName As String, ByRef bCancelled As Boolean)
    Friend Delegate Sub RefocusEventHandler()
    Public Delegate Sub ShowGenProgressEventHandler()
    Public Delegate Sub ShowParseProgressEventHandler()
    Public Delegate Sub ShowPrepareProgressEventHandler()
    Public Delegate Sub StartDocAssistEventHandler()

    ''' <summary>
    ''' Pass Nothing as sLogProgress to turn logging off, since lines are appended only when it is
    ''' not Nothing. When UseAzureBlobStorage is False, the only effect is the two log lines. The
    ''' early exits below skip the "Update Precedent End" line.
    ''' </summary>
    Private Shared Sub UpdatePrecedent(ByVal oDTG As DocumentToGenerate, ByRef sLogProgress As String)
        If sLogProgress IsNot Nothing Then sLogProgress &= vbCrLf & "Update Precedent Start"

        If Globals.UseAzureBlobStorage Then
            Dim sFilePathRelative As String = String.Empty
            Dim bGotRelativeFilePath As Boolean = False
            Try
                If oDTG.FilePathUNC.IndexOf("\KHTemplateEmails\", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                    sFilePathRelative = System.IO.Path.GetFileName(oDTG.FilePath)
                    bGotRelativeFilePath = True
                ElseIf String.IsNullOrEmpty(oDTG.FilePathUNC) = False Then
                    ' The relative path comes from stripping the first root that matches,
                    ' case-insensitively, tried in this order: EvlavelDocGenFolderPath,
                    ' PrecedentFolder, PrecedentFolderUNC, then
                    ' LocalApplicationData\Evlavel\KHFramework\Precedents. For example,
                    ' "C:\Prec\Wills\A.docx" under root "C:\Prec" gives "\Wills\A.docx".
                    If oDTG.FilePathUNC.Length >= EvlavelDocGenFolderPath.Length Then
                        If oDTG.FilePathUNC.Substring(0, EvlavelDocGenFolderPath.Length).ToLower = EvlavelDocGenFolderPath.ToLower Then
                            sFilePathRelative = oDTG.FilePathUNC.Substring(EvlavelDocGenFolderPath.Length)
                            bGotRelativeFilePath = True
                        End If
                    End If
                    If bGotRelativeFilePath = False Then
                        If oDTG.FilePathUNC.Length >= Globals.PrecedentFolder.Length Then
                            If oDTG.FilePathUNC.Substring(0, Globals.PrecedentFolder.Length).ToLower = Globals.PrecedentFolder.ToLower Then
                                sFilePathRelative = oDTG.FilePathUNC.Substring(Globals.PrecedentFolder.Length)
                                bGotRelativeFilePath = True
                            End If
                        End If
                    End If
                    If bGotRelativeFilePath = False Then
                        If oDTG.FilePathUNC.Length >= Globals.PrecedentFolderUNC.Length Then
                            If oDTG.FilePathUNC.Substring(0, Globals.PrecedentFolderUNC.Length).ToLower = Globals.PrecedentFolderUNC.ToLower Then
                                sFilePathRelative = oDTG.FilePathUNC.Substring(Globals.PrecedentFolderUNC.Length)
                                bGotRelativeFilePath = True
                            End If
                        End If
                    End If
                    If bGotRelativeFilePath = False Then
                        Dim sLogicalPrecedentFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                        sLogicalPrecedentFolder = IO.Path.Combine(sLogicalPrecedentFolder, "Evlavel", "KHFramework", "Precedents")
                        If oDTG.FilePathUNC.Length >= sLogicalPrecedentFolder.Length Then
                            If oDTG.FilePathUNC.Substring(0, sLogicalPrecedentFolder.Length).ToLower = sLogicalPrecedentFolder.ToLower Then
                                sFilePathRelative = oDTG.FilePathUNC.Substring(sLogicalPrecedentFolder.Length)
                                bGotRelativeFilePath = True
                            End If
                        End If
                    End If
                End If
            Catch
            End Try
            If String.IsNullOrEmpty(sFilePathRelative) = False Then
                ' One leading backslash is removed, so "\Wills\A.docx" becomes "Wills\A.docx".
                ' That form serves both as the blob name in Azure and as the path under the local
                ' folder.
                If sFilePathRelative.Substring(0, 1) = "\" Then sFilePathRelative = sFilePathRelative.Substring(1)
            End If
            Dim bUploadFileToAzure As Boolean = False
            Dim oAzureResult As AzureResult = Nothing
            ' Paths containing \KHTemplateEmails\ leave the method at once, with no Azure or local
            ' work.
            If (oDTG.FilePathUNC.IndexOf("\KHTemplateEmails\", 0, StringComparison.InvariantCultureIgnoreCase) <= -1) Then
                Try
                    If String.IsNullOrEmpty(sFilePathRelative) = False Then
                        ' A file already in Azure needs no upload and counts as available. A
                        ' failed check leaves oAzureResult as Nothing, which leads to an upload
                        ' attempt instead.
                        oAzureResult = AzureFunctions.DocumentExistsInAzure(sFilePathRelative, Globals.AzureBlobStorageTemplatesFolder)
                    End If
                Catch
                End Try
                If (Not (oAzureResult) Is Nothing) Then
                    If oAzureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                        bUploadFileToAzure = True
                    End If
                End If
                If bUploadFileToAzure = False Then
                    ' An upload is tried only when the source file exists and the relative path
                    ' contains a backslash, meaning it sits in a subfolder. A file at the root of
                    ' a precedents folder is never uploaded, so the method exits at the Else
                    ' below.
                    If NetworkSecurity.FileExists(oDTG.FilePathUNC) Then
                        oAzureResult = Nothing
                        Try
                            If String.IsNullOrEmpty(sFilePathRelative) = False Then
                                If sFilePathRelative.IndexOf("\") > -1 Then
                                    oAzureResult = AzureFunctions.UploadDocumentToAzure(oDTG.FilePathUNC, sFilePathRelative, Globals.AzureBlobStorageTemplatesFolder)
                                End If
                            End If
                        Catch
                        End Try
                        If (Not (oAzureResult) Is Nothing) Then
                            If oAzureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                                bUploadFileToAzure = True
                            End If
                        End If
                    End If
                End If
            Else
                Exit Sub
            End If
            ' Despite its name, bUploadFileToAzure is True whenever the file is known to be in
            ' Azure, whether it was found there or just uploaded.
            If bUploadFileToAzure Then
                oAzureResult = Nothing
                Dim dAzureFilestamp As Date = Nothing
                Try
                    ' If this call throws, dAzureFilestamp keeps the Date default. That default is
                    ' never later than a local file time, so no stale-copy refresh happens.
                    dAzureFilestamp = AzureFunctions.GetDocumentFileTime(sFilePathRelative, Globals.AzureBlobStorageTemplatesFolder, AzureFunctions.FileTimeValue.LastWriteTime, oAzureResult)
                Catch
                End Try
                oAzureResult = Nothing
                Dim sLocalFilePath As String = EvlavelDocGenFolderPath
                Dim sLocalFileName As String = sFilePathRelative
                ' The path is walked one folder at a time, and each missing local folder is
                ' created. For example, "Wills\Irish\A.docx" gives the folder
                ' EvlavelDocGenFolderPath\Wills\Irish and the file name "A.docx". Errors while
                ' creating folders are ignored, so a later download may simply fail.
                Do Until sLocalFileName.IndexOf("\") = -1
                    sLocalFilePath = IO.Path.Combine(sLocalFilePath, sLocalFileName.Substring(0, sLocalFileName.IndexOf("\")))
                    sLocalFileName = sLocalFileName.Substring(sLocalFileName.IndexOf("\") + 1)
                    If NetworkSecurity.DirectoryExists(sLocalFilePath) = False Then
                        Try
                            NetworkSecurity.DirectoryCreate(sLocalFilePath)
                        Catch ex As Exception

                        End Try
                    End If
                Loop
                Dim bLocalFileExists As Boolean = False
                ' The file is downloaded only when there is no local copy. Stamping the local file
                ' with the Azure write time makes the staleness comparison below treat the two
                ' copies as equal.
                If System.IO.File.Exists(IO.Path.Combine(sLocalFilePath, sLocalFileName)) = False Then
                    oAzureResult = Nothing
                    Try
                        oAzureResult = AzureFunctions.DownloadDocumentFromAzure(sFilePathRelative, Globals.AzureBlobStorageTemplatesFolder, sLocalFilePath, sLocalFileName)
                    Catch ex As Exception

                    End Try
                    If (Not (oAzureResult) Is Nothing) Then
                        ' An ErrorCode of 0 is taken as a successful download.
                        If oAzureResult.ErrorCode = 0 Then
                            bLocalFileExists = True
                            Try
                                System.IO.File.SetLastWriteTime(IO.Path.Combine(sLocalFilePath, sLocalFileName), dAzureFilestamp)
                            Catch
                            End Try
                        End If
                    End If
                Else
                    bLocalFileExists = True
                End If
                If bLocalFileExists Then
                    ' The local copy is replaced only when the Azure copy is more than 5 seconds
                    ' newer. If Azure has 10:00:10 and the local copy has 10:00:04, then 10:00:09
                    ' < 10:00:10 and the file is fetched again. If the local copy has 10:00:06, it
                    ' is kept.
                    If dAzureFilestamp > System.IO.File.GetLastWriteTime(IO.Path.Combine(sLocalFilePath, sLocalFileName)).AddSeconds(5) Then
                        Try
                            ' A failed delete is ignored. The file still exists, so the Exists
                            ' check below skips the download and the older copy stays.
                            System.IO.File.Delete(IO.Path.Combine(sLocalFilePath, sLocalFileName))
                        Catch
                        End Try
                        bLocalFileExists = False
                        If System.IO.File.Exists(IO.Path.Combine(sLocalFilePath, sLocalFileName)) = False Then
                            oAzureResult = Nothing
                            Try
                                oAzureResult = AzureFunctions.DownloadDocumentFromAzure(sFilePathRelative, Globals.AzureBlobStorageTemplatesFolder, sLocalFilePath, sLocalFileName)
                            Catch ex As Exception

                            End Try
                            If (Not (oAzureResult) Is Nothing) Then
                                If oAzureResult.ErrorCode = 0 Then
                                    bLocalFileExists = True
                                    Try
                                        System.IO.File.SetLastWriteTime(IO.Path.Combine(sLocalFilePath, sLocalFileName), dAzureFilestamp)
                                    Catch
                                    End Try
                                End If
                            End If
                        End If

                    End If
                End If
            Else
                Exit Sub
            End If
        End If

        ' This line is reached when Azure storage is off, or when the file is in Azure and the
        ' local copy step has run.
        If sLogProgress IsNot Nothing Then sLogProgress &= vbCrLf & "Update Precedent End"

    End Sub

    ''' <summary>
    ''' Disposes every object in moGarbage and empties it. The keys are copied first because
    ''' removing entries while enumerating moGarbage.Keys would throw. If a Dispose throws, that
    ''' item and all later ones stay in the dictionary.
    ''' </summary>
    Public Shared Sub Cleanup()
        Dim oKeys As New List(Of Guid)
        For Each oKey In moGarbage.Keys
            oKeys.Add(oKey)
        Next
        For Each oKey In oKeys
            moGarbage.Item(oKey).Dispose()
            moGarbage.Remove(oKey)
        Next
        oKeys = Nothing
    End Sub

    ''' <summary>
    ''' On first use, one HandlerAuthorisations is stored in Application.Current.Resources under
    ''' "MyAuthorisations", so every caller shares its cache of answers. With no current WPF
    ''' application, or when the lookup fails, each call returns a fresh instance with an empty
    ''' cache.
    ''' </summary>
    Friend Shared ReadOnly Property MyAuthorisations As HandlerAuthorisations
        Get
            Dim oRet As HandlerAuthorisations = Nothing
            Try
                If (Not (System.Windows.Application.Current) Is Nothing) AndAlso (Not (System.Windows.Application.Current.Resources) Is Nothing) Then
                    If System.Windows.Application.Current.Resources.Contains("MyAuthorisations") = False Then
                        System.Windows.Application.Current.Resources.Add("MyAuthorisations", New HandlerAuthorisations)
                    End If
                End If
            Catch
            End Try
            Try
                If (Not (System.Windows.Application.Current) Is Nothing) AndAlso (Not (System.Windows.Application.Current.Resources) Is Nothing) Then
                    ' Resources!MyAuthorisations is the Visual Basic dictionary-access form of
                    ' Resources("MyAuthorisations"). TryCast yields Nothing if the entry holds
                    ' another type.
                    oRet = TryCast(System.Windows.Application.Current.Resources!MyAuthorisations, HandlerAuthorisations)
                End If
            Catch
            End Try
            If oRet Is Nothing Then oRet = New HandlerAuthorisations
            Return oRet
        End Get
    End Property

    ''' <summary>
    ''' Uses the first manifest resource whose name contains "revenuedebtbreakdown.xml". The match
    ''' is case-sensitive, and a new XmlDocument is built on every call. With no matching resource,
    ''' the result is an empty XmlDocument with no root element. Malformed XML makes LoadXml throw
    ''' out of the property.
    ''' </summary>
    Friend Shared ReadOnly Property RevenueDebtBreakdownXML As XmlDocument
        Get
            Dim sRDBXMLString As String = ""
            For Each sRes In System.Reflection.Assembly.GetCallingAssembly.GetManifestResourceNames
                If sRes.IndexOf("revenuedebtbreakdown.xml") > -1 Then
                    Dim oRes As New System.IO.StreamReader(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(sRes))
                    sRDBXMLString = oRes.ReadToEnd
                    oRes.Close()
                    oRes.Dispose()
                    oRes = Nothing
                    Exit For
                End If
            Next
            ' Assigning to the property's own name inside Get sets the value it returns, as in a
            ' Visual Basic Function.
            RevenueDebtBreakdownXML = New XmlDocument
            If String.IsNullOrEmpty(sRDBXMLString) = False Then RevenueDebtBreakdownXML.LoadXml(sRDBXMLString)
        End Get
    End Property

End Class
