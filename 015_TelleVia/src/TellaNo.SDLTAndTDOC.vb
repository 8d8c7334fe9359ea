Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Windows
Imports System.Windows.Forms
Imports System.Xml
Imports GalvoNix.PCC
Imports SolveTra.Classes
Imports SolveTra.Classes.FileManipulations
Imports SolveTra.Classes.TellaNo.Support
Imports SolveTra.TelleVia
Imports ZenroTro.Classes
Imports KHDocumentClassControls.Utility
Imports GarlaZo.NetworkSecurity
Imports KHAzureFunctions
Imports System.Text
Imports LanneVan
Imports ComponentLogon

Partial Public Class TellaNo
#Region "Public variables"

#End Region

#Region "Events"
    Public Shared Event ClosePrepareProgress As ClosePrepareProgressEventHandler
    Public Shared Event ShowParseProgress As ShowParseProgressEventHandler
    Public Shared Event ChangeParseProgress As ChangeParseProgressEventHandler
    Public Shared Event CloseParseProgress As CloseParseProgressEventHandler
    Public Shared Event ShowGenProgress As ShowGenProgressEventHandler
    Public Shared Event ChangeGenProgress As ChangeGenProgressEventHandler
    Public Shared Event CloseGenProgress As CloseGenProgressEventHandler
    Public Shared Event ErrorUpdatingPrecedent As ErrorUpdatingPrecedentEventHandler
    Public Shared Event CreateCaseAssociateType As CreateCaseAssociateTypeEventHandler
#End Region


#Region "Public Methods"
    ''' <summary>
    ''' This will replace functions GetClientDetails and GenerateSdlt within TellaNo
    ''' </summary>
    ''' <param name="oOwner">The owner window for launching any documents in modal message boxes</param>
    ''' <param name="nSDLTFormID">TableID within Evlavel.FW_ActionTemplateTableName, usual value = 7000 but could vary, passed from QBS as TableId</param>
    ''' <returns>A List(Of DocumentToGenerate) of the generated SDLT and FA forms</returns>
    ''' <remarks>Both generated SDLT and FA forms are channelled into the Precedent List generation processes</remarks>
    Public Shared Function GetSDLTsToGenerate(ByVal oOwner As Window,
                                 ByVal nSDLTFormID As Int32, ByVal nActionID As Int32) As List(Of DocumentToGenerate)
        'Bring busy cursor to front and keep it there
        BusyOrNot.SetBusy()
        ' If the registry value is absent, "no" is used.
        ShowDockedOutPreview = RegCode.GetAppRegistryKey().GetValue("DockOutPreview", "no")
        If LogonHandler.LogonToEvlavel("KHFramework") Then
            'Initialise Evlavel
            GetCK()
            ' The handler is read once here and passed into generation, so every thread works
            ' with the same handler.
            msCurrentHandler = LogonHandler.sHandler    'Need to ensure we use a consistent handler for multi-threading
            GetSupervisorStatusAndPrivileges()

            'Get minimal details from CaseData 
            Dim sCaseCode As String = String.Empty
            Try
                ' Any failure here leaves the case code empty, and the case details lookup
                ' below still runs with that empty code.
                sCaseCode = GetCaseCode(nActionID)
            Catch
                'Do nothing and sCaseCode remains empty
            End Try
            Dim sMatterDesc As String = String.Empty
            Dim sClientName As String = String.Empty
            GetCaseDetails(sCaseCode, sClientName, sMatterDesc)
            CaseCode = sCaseCode
            ClientName = sClientName
            MatterDescription = sMatterDesc

            'Call table of SDLT items for returned SDLTFormId from QBS 
            Dim oSDLTItems As List(Of SDLTItem)
            Dim oSDLTToGenerate As DocumentToGenerate
            Dim sTempPath As String
            Dim oXMLDoc As XmlDocument
            Dim oXMLdec As XmlDeclaration
            Dim oRoot As XmlElement
            Dim oData As XmlElement
            Dim oFillerElement As XmlElement
            Dim oAttribute As XmlAttribute

            Dim sTempFile As String

            Dim oDocsToGen As New List(Of DocumentToGenerate)
            oSDLTItems = SDLTItem.ListSDLTItems(nSDLTFormID)

            oSDLTToGenerate = New DocumentToGenerate

            'Create new folder in temp area to hold SDLT and generated SDLT/FA form
            sTempPath = CreateATempFolder(False)

            oXMLDoc = New XmlDocument
            oXMLdec = oXMLDoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
            ' The declaration states utf-8, and saving to a file name writes the document in
            ' that encoding.
            oXMLdec.Encoding = Encoding.UTF8.WebName
            oXMLDoc.AppendChild(oXMLdec)
            oRoot = oXMLDoc.CreateElement("SDLTXML")
            oXMLDoc.AppendChild(oRoot)

            oData = oXMLDoc.CreateElement("SDLT")
            oRoot.AppendChild(oData)

            ' With no items the SDLT element stays empty and Document and Name are never set,
            ' yet the document is still saved and passed on for generation.
            If oSDLTItems.Count > 0 Then      'should be only 1 record in list so we've taken the first record
                ' Only the first item supplies the form name, but every item supplies a field
                ' below.
                oSDLTToGenerate.Document = oSDLTItems(0).sFormName  'Doc code comes from list returned from QBS

                ' The name is form name, made-safe case code and a timestamp of day, month,
                ' year, then 24-hour hour, minute and second, so two runs in the same second
                ' give the same name.
                oSDLTToGenerate.Name = oSDLTItems(0).sFormName & "_" &
                                       MakeFilePathEvenSafer(sCaseCode) & "_" &
                                       Date.Now.ToString("ddMMyyyy_HHmmss")
                oSDLTToGenerate.IsOptional = False
                oSDLTToGenerate.IncludeDocument = True

                For Each oItem As SDLTItem In oSDLTItems
                    oFillerElement = oXMLDoc.CreateElement(oItem.sFieldName)
                    oData.AppendChild(oFillerElement)
                    oAttribute = oXMLDoc.CreateAttribute("isText")
                    oAttribute.Value = oItem.bIsText.ToString
                    oFillerElement.Attributes.SetNamedItem(oAttribute)
                    oAttribute = oXMLDoc.CreateAttribute("Value")
                    oAttribute.Value = oItem.sFieldValue.ToString
                    If Not oItem.bIsText Then
                        ' Non-text values have every ": " collapsed to ":" and are wrapped in
                        ' square brackets only where a bracket is missing, so "a: b" becomes
                        ' "[a:b]" and "[a:b]" is left as it is. An empty value stays empty.
                        oAttribute.Value = oAttribute.Value.Replace(": ", ":")
                        If oAttribute.Value.Length > 0 Then
                            If oAttribute.Value.Substring(0, 1) <> "[" Then
                                oAttribute.Value = "[" & oAttribute.Value
                            End If
                            If oAttribute.Value.Substring(oAttribute.Value.Length - 1, 1) <> "]" Then
                                oAttribute.Value = oAttribute.Value & "]"
                            End If
                        End If
                    End If
                    ' This replaces nothing, because the element so far holds only isText, so
                    ' each field element carries exactly two attributes.
                    oFillerElement.Attributes.SetNamedItem(oAttribute)
                Next
            End If
            oSDLTToGenerate.TempLocation = sTempPath

            ' The file name is fixed, and each run gets a new temp folder for it.
            sTempFile = Path.Combine(sTempPath, "SDLT.sdlt")
            oSDLTToGenerate.FilePath = sTempFile
            oSDLTToGenerate.OverrideFilePathUNC(oSDLTToGenerate.FilePath)

            ' TempFile is set only after the override so that it matches the possibly changed
            ' FilePath.
            oSDLTToGenerate.TempFile = oSDLTToGenerate.FilePath

            ' The file is written to FilePath as it stands after OverrideFilePathUNC, so the
            ' saved file, FilePath and TempFile all name the same location.
            oXMLDoc.Save(oSDLTToGenerate.FilePath)  'sTempFile path needs to be the FilePath otherwise the generation code does not work!
            oDocsToGen.Add(oSDLTToGenerate)

            BusyOrNot.SetBusy()
            Dim oDocsGenerated As List(Of DocumentToGenerate) = GetDocumentsToGenerate(oDocsToGen, oOwner, nActionID, sCaseCode, msCurrentHandler)

            Try
                If moDockedOutPreview IsNot Nothing Then
                    moDockedOutPreview.Close()
                    moDockedOutPreview = Nothing
                End If
            Catch
                'Do Nothing
            End Try
            Return oDocsGenerated
        End If
        ' Failed logon gives Nothing, not an empty list, so callers must check for both.
        Return Nothing
    End Function

    ''' <summary>
    ''' This will replace GetDocumentsToGenerate in the SolveTra.Classes.TellaNo
    ''' This is called by KHQBS_TDOCGen in TellaNo
    ''' </summary>
    ''' <param name="oOwner">The owner window for launching any documents in modal message boxes</param>
    ''' <param name="sDocumentCodeToGenerate">The code in Templates that documents are to be generated from</param>
    ''' <returns>A List(Of DocumentToGenerate) of the generated documents</returns>
    Public Shared Function GetDocumentsToGenerateForTDOC(ByVal oOwner As Window, ByVal nActionID As Int32,
                                                         ByVal sDocumentCodeToGenerate As String) As List(Of DocumentToGenerate)
        Dim oSupplementaryData As String = Nothing
        Dim sCaseCode As String
        Dim sMatterDesc As String
        Dim sClientName As String
        Dim oDocs As List(Of DocumentToGenerate)
        Dim oDocsToGenerate As List(Of DocumentToGenerate)
        Dim oMoreInfoWindow As SelectDocumentsWindow
        Dim bMoreInfoRequired As Boolean
        Dim oIncompleteDocumentsWindow As SetDocumentNameAndClassDialog
        Dim oDocsGenerated As List(Of DocumentToGenerate)

        Dim saveAsFolder As String

        Do
            ' Redo is cleared at the start of every pass, so the whole logon, selection and
            ' generation sequence repeats only if Redo is set again during that pass.
            Redo = False
            'Initialise Evlavel
            'Bring busy cursor to front and keep it there
            BusyOrNot.SetBusy()

            ShowDockedOutPreview = RegCode.GetAppRegistryKey().GetValue("DockOutPreview", "no")
            If Not LogonHandler.LogonToEvlavel("KHFramework") Then
                Return Nothing
            End If
            GetCK()
            msCurrentHandler = LogonHandler.sHandler    'Need to ensure we use a consistent handler for multi-threading
            GetSupervisorStatusAndPrivileges()

            'Get minimal details from CaseData
            sCaseCode = String.Empty
            Try
                sCaseCode = GetCaseCode(nActionID)
            Catch
                'Do nothing and sCaseCode remains empty
            End Try

            sMatterDesc = String.Empty
            sClientName = String.Empty
            GetCaseDetails(sCaseCode, sClientName, sMatterDesc)
            CaseCode = sCaseCode
            ClientName = sClientName
            MatterDescription = sMatterDesc
            oDocsToGenerate = DocumentToGenerate.ListDocuments(sDocumentCodeToGenerate)
            'Check whether more info is required for any optional documents (signified by Allow change at addhoc time or by missing Templates) 
            'i.e. if any document requires manually dynamic supp data or does not have a template in Templates folder
            bMoreInfoRequired = False
            For Each oDoc As DocumentToGenerate In oDocsToGenerate
                ' The dialog is shown if any one document is excluded by default, may have its
                ' inclusion changed, or has no precedent. One such document is enough.
                If Not oDoc.IncludeDocument Or oDoc.AllowIncludeChange Or Not oDoc.PrecedentExists Then
                    bMoreInfoRequired = True
                    Exit For    'we know at least one more info window needs to appear so exit the loop
                End If
            Next

            If bMoreInfoRequired Then
                'Show more info form
                oMoreInfoWindow = New SelectDocumentsWindow(nActionID)
                oMoreInfoWindow.Owner = oOwner
                oMoreInfoWindow.ShowDialog()

                If Not oMoreInfoWindow.Cancelled Then
                    oDocsToGenerate = oMoreInfoWindow.DocumentsToGenerate
                    ' A missing list is turned into an empty one so that the name check below
                    ' can still loop over it.
                    If oDocsToGenerate Is Nothing Then
                        oDocsToGenerate = New List(Of DocumentToGenerate)
                    End If
                Else
                    'User cancelled more info screen so dont generate any docs
                    oDocsToGenerate = New List(Of DocumentToGenerate)
                End If

                oMoreInfoWindow = Nothing
            Else
                'Docs to generate dont need any more info 
                'We must get these docs from the network and copy to a the temp prior to generation as all processing/population happens in temp
                oDocs = PrepareDocuments(oOwner, oDocsToGenerate, oSupplementaryData)
                oDocsToGenerate = oDocs
            End If

            'Trap any DemandingForm (i.e. name contains ?) by showing a dialog for each such document
            For Each oDoc As DocumentToGenerate In oDocsToGenerate
                ' A "?" in the name marks a document that needs a name and class. Cancelling
                ' any one of these returns an empty list at once, so nothing is generated,
                ' renamed or closed.
                If oDoc.Name.IndexOf("?") > -1 Then
                    oIncompleteDocumentsWindow = New SetDocumentNameAndClassDialog(oDoc, sCaseCode, sMatterDesc, sClientName)
                    oIncompleteDocumentsWindow.Owner = oOwner
                    oIncompleteDocumentsWindow.ShowDialog()
                    If oIncompleteDocumentsWindow.Cancelled Then
                        'Document cancelled from the dialog so we must exit
                        Return New List(Of DocumentToGenerate)
                    End If
                End If
            Next

            BusyOrNot.SetBusy()
            ' Only the list from the last pass of the loop is renamed and returned.
            oDocsGenerated = GetDocumentsToGenerate(oDocsToGenerate, oOwner, nActionID, sCaseCode, msCurrentHandler)

        Loop While Redo

        'rename files for docs that have a file path, file downloaded from share point and saved successfully To temp.
        For Each oDoc As DocumentToGenerate In oDocsGenerated
            If Not String.IsNullOrEmpty(oDoc.DocNaming) Then
                ' Despite its name, this holds a file path: the generated file's folder, the
                ' made-safe DocNaming and the generated file's extension. For example, if the
                ' safe name is Letter and the file ends in .docx, the result is Letter.docx in
                ' TempGenLocation.
                saveAsFolder = Path.Combine(oDoc.TempGenLocation, MakeFilePathEvenSafer(oDoc.DocNaming) + Path.GetExtension(oDoc.TempGenFile))
                ' The name changes before the copy is tried, so it stays changed even if the
                ' copy fails.
                oDoc.Name = oDoc.DocNaming
                Try
                    ' The file is copied, not moved, and an existing file of that name is kept
                    ' rather than overwritten. TempGenFile still points to it in both cases.
                    If GarlaZo.NetworkSecurity.FileExists(saveAsFolder) = False Then
                        GarlaZo.NetworkSecurity.FileCopy(oDoc.TempGenFile, saveAsFolder)
                    End If
                    ' If the copy throws, this is skipped and TempGenFile keeps the original
                    ' generated file.
                    oDoc.TempGenFile = saveAsFolder
                Catch
                End Try
            End If
        Next

        Try
            ' Errors while closing the preview are swallowed so that the generated list is
            ' still returned.
            If moDockedOutPreview IsNot Nothing Then
                moDockedOutPreview.Close()
                moDockedOutPreview = Nothing
            End If
        Catch
        End Try
        Return oDocsGenerated
    End Function
#End Region

End Class  'TellaNo
