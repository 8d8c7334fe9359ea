' Handles the ribbon Save button for Word, Excel and PowerPoint. It first works out where the
' active file lives, then either saves it in place or hands it to the shared moCaseDoc object for
' filing. Each host branch reads the file's path, and Word and Excel also read a precedent code
' from a custom document property. Files under Globals.SCWPFolder are first re-saved to a fresh
' GUID-named folder under LocalApplicationData, so the later path tests send them to filing.
' Network, web and other-location paths set bJustSave, with an extra cross-reference rebuild for
' precedents. The filing path may reset and re-authenticate the shared logon state, and a
' successful filing ends by clearing backups and setting properties for the new document id.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports AddinExpress.MSO
Imports GarlaZo.NetworkSecurity
Imports GalvoNix

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Ribbon Control Events"

    ''' <summary>
    ''' Saves the active Word, Excel or PowerPoint document. Network, web and ordinary local paths
    ''' are just saved, and precedents there also get their cross-references refreshed. Documents in
    ''' Evlavel's own temp folders, including those moved there from the working folder, are filed
    ''' into the case store through moCaseDoc.
    ''' </summary>
    Private Sub btnWordSave_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)
        ' This check runs before the host-specific ReadOnly tests below, so an item it flags is
        ' stopped here with a message and none of the save paths are reached.
        If IsActiveItemReadOnly() Then
            MsgBox("Your file is Read Only. In order to save it to Evlavel you must first save it locally to your PC.", MsgBoxStyle.Exclamation, "Cannot Proceed")
            Exit Sub
        End If

        ' Holds the precedent code read from the document's custom properties. Only the Word and
        ' Excel branches fill it, and an empty value turns off every cross-reference rebuild
        ' below.
        Dim lPrecedentCode As String = String.Empty
        ' Set True by each path test that only needs an in-place save. It stays False for files in
        ' the recognised temp folders and for paths that match no test, and those go on to the
        ' reset and filing steps.
        Dim bJustSave As Boolean = False

        Dim sDocPath As String = String.Empty
        Dim sAppKeyName As String = String.Empty
        ' Files whose path begins with this folder are re-saved into a new temp folder before
        ' classification, so they are filed rather than saved in place.
        Dim sSCWPFolder As String = Globals.SCWPFolder
        ' Holds the new GUID folder first and then, in the Word branch, that folder joined with
        ' the unversioned file name.
        Dim sTempPathForApp As String
        Dim sNewDocStorePath As String

        ' Only one of these three branches runs, chosen by the host type. If the host is none of
        ' them, sDocPath stays empty and no file is read.
        If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
            Try
                ' TryCast cannot give Nothing here because the TypeOf test above has already
                ' matched.
                With TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application)
                    Dim oWordDoc As Microsoft.Office.Interop.Word.Document = .ActiveDocument
                    ' A read-only document gets the ReadOnlyFile dialog, with "%01" in its Text
                    ' replaced by the application name, and the handler ends without saving.
                    If oWordDoc.ReadOnly Then
                        Dim oReadOnly As New ReadOnlyFile
                        oReadOnly.Text = oReadOnly.Text.Replace("%01", "Word")
                        oReadOnly.ShowDialog()
                        Try
                            ' Disposal errors are ignored because the dialog has already been
                            ' shown and closed.
                            oReadOnly.Dispose()
                        Catch
                        End Try
                        oReadOnly = Nothing
                        Exit Sub
                    End If

                    ' For a saved document FullName is the full path, and every later folder test
                    ' is made against this string.
                    sDocPath = oWordDoc.FullName

                    ' Used as the application folder name under LocalApplicationData. It is also
                    ' used in the later test that decides whether a file in that area belongs to
                    ' this application.
                    sAppKeyName = "WINWORD"

                    Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
                    Try
                        ' The collection and the single property are both released with
                        ' Marshal.ReleaseComObject in the Finally blocks, so the COM references
                        ' are dropped even when the lookup fails.
                        oDocProps = DirectCast(oWordDoc.CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)
                        Dim oPropPrecedent As Microsoft.Office.Core.DocumentProperty = Nothing
                        Try
                            ' Item throws when the document has no EvlavelPrecedentCode property.
                            ' That exception is swallowed and lPrecedentCode stays empty, which
                            ' turns off the precedent refresh later.
                            oPropPrecedent = oDocProps.Item("EvlavelPrecedentCode")
                            If oPropPrecedent IsNot Nothing Then
                                lPrecedentCode = oPropPrecedent.Value
                            End If
                        Catch
                        Finally
                            If oPropPrecedent IsNot Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oPropPrecedent)
                                Catch
                                End Try
                                oPropPrecedent = Nothing
                            End If
                        End Try
                    Catch
                    Finally
                        If oDocProps IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oDocProps)
                            Catch
                            End Try
                            oDocProps = Nothing
                        End If
                    End Try

                    ' Case-insensitive prefix test. The length check stops Substring from throwing
                    ' on a path shorter than the folder. For example, with SCWPFolder set to
                    ' C:\Work, the path C:\WORK\Letter.docx matches.
                    If sDocPath.Length >= sSCWPFolder.Length AndAlso sDocPath.Substring(0, sSCWPFolder.Length).ToLower() = sSCWPFolder.ToLower Then
                        ' Builds a path under LocalApplicationData ending in WINWORD\Temp and a
                        ' new GUID with its hyphens removed (32 hex characters), so each save gets
                        ' its own folder and two saves of the same name never collide.
                        sTempPathForApp = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sAppKeyName, "Temp", Guid.NewGuid.ToString.Replace("-", ""))
                        Try
                            ' CreateDirectory also creates any missing parent folders, so the
                            ' whole chain is built in one call. A failure here is ignored and
                            ' would then show up as an error from SaveAs2.
                            Directory.CreateDirectory(sTempPathForApp)
                        Catch
                        End Try
                        ' sTempPathForApp becomes the file path inside the new folder, named by
                        ' KHCaseDocs.CaseDoc.GetUnversionedFilename from the current path.
                        sTempPathForApp = Path.Combine(sTempPathForApp, KHCaseDocs.CaseDoc.GetUnversionedFilename(sDocPath))
                        ' The extension is forced to .docx to match the wdFormatDocumentDefault
                        ' format used in the save. For example, an unversioned name Letter.doc
                        ' would be stored as Letter.docx in the same GUID folder.
                        sNewDocStorePath = Path.Combine(Path.GetDirectoryName(sTempPathForApp), Path.GetFileNameWithoutExtension(sTempPathForApp) & ".docx")
                        ' After SaveAs2 the open document is the new copy, so the later save and
                        ' filing steps work on the file in the temp folder, not on the original.
                        oWordDoc.SaveAs2(sNewDocStorePath, Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatDocumentDefault)
                        ' From here on sDocPath is the copy under
                        ' LocalApplicationData\Evlavel\WINWORD\Temp. That path contains both
                        ' "\Evlavel\" and "\WINWORD\", so none of the just-save branches below
                        ' match and the document goes on to be filed into the case store.
                        sDocPath = sNewDocStorePath
                    End If

                    ' Only the local reference is cleared. Later steps reach the active document
                    ' again through HostApplication.
                    oWordDoc = Nothing
                End With
            Catch ex As Exception
                ' Any COM or IO error in the Word branch is shown as the HResult passed through
                ' ConvertHResultToHexString plus the message, and the handler stops.
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Exit Sub
            End Try
        ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
            Try
                With TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application)
                    Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = .ActiveWorkbook
                    If oWorkbook.ReadOnly Then
                        Dim oReadOnly As New ReadOnlyFile
                        oReadOnly.Text = oReadOnly.Text.Replace("%01", "Excel")
                        oReadOnly.ShowDialog()
                        Try
                            oReadOnly.Dispose()
                        Catch
                        End Try
                        oReadOnly = Nothing
                        Exit Sub
                    End If

                    Try
                        ' Marks the workbook as having unsaved changes, so Excel treats it as
                        ' changed for the saves that follow. A failure here is ignored.
                        oWorkbook.Saved = False
                    Catch
                    End Try

                    Try
                        ' AutoRecover test: the path must start with Excel's AutoRecover folder
                        ' and contain "(version" after its last backslash. With AutoRecover.Path
                        ' set to C:\AR, C:\AR\Budget(version 1).xlsx matches.
                        ' C:\AR\(version)\Budget.xlsx does not, because its "(version" at position
                        ' 6 lies before the last backslash at position 14.
                        If oWorkbook.FullName.IndexOf(oWorkbook.Application.AutoRecover.Path) = 0 AndAlso oWorkbook.FullName.LastIndexOf("(version", StringComparison.CurrentCultureIgnoreCase) > oWorkbook.FullName.LastIndexOf("\", StringComparison.CurrentCultureIgnoreCase) Then
                            ' Each level down to EXCEL\Temp and a new GUID folder is created only
                            ' if it is missing, ending in a fresh folder for this one save.
                            Dim sAppTempPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

                            sAppTempPath = IO.Path.Combine(sAppTempPath, "Evlavel")
                            If Not IO.Directory.Exists(sAppTempPath) Then
                                IO.Directory.CreateDirectory(sAppTempPath)
                            End If
                            sAppTempPath = IO.Path.Combine(sAppTempPath, "EXCEL")
                            If Not IO.Directory.Exists(sAppTempPath) Then
                                IO.Directory.CreateDirectory(sAppTempPath)
                            End If
                            sAppTempPath = IO.Path.Combine(sAppTempPath, "Temp")
                            If Not IO.Directory.Exists(sAppTempPath) Then
                                IO.Directory.CreateDirectory(sAppTempPath)
                            End If
                            sAppTempPath = IO.Path.Combine(sAppTempPath, Guid.NewGuid.ToString.Replace("-", ""))
                            If Not IO.Directory.Exists(sAppTempPath) Then
                                IO.Directory.CreateDirectory(sAppTempPath)
                            End If

                            Dim sTempPathFileName As String = IO.Path.GetFileNameWithoutExtension(oWorkbook.FullName)
                            ' Cuts the name at the last "(version" and then adds the original
                            ' extension back, so Budget(version 1) becomes Budget.xlsx inside the
                            ' new folder.
                            sTempPathFileName = sTempPathFileName.Substring(0, sTempPathFileName.LastIndexOf("(version", StringComparison.CurrentCultureIgnoreCase))
                            sTempPathFileName = sTempPathFileName & IO.Path.GetExtension(oWorkbook.FullName)
                            sTempPathFileName = IO.Path.Combine(sAppTempPath, sTempPathFileName)

                            ' After SaveAs the workbook's FullName is the new temp path. Any
                            ' failure in this block is swallowed, and the workbook keeps its
                            ' AutoRecover path.
                            oWorkbook.SaveAs(sTempPathFileName)
                        End If
                    Catch
                    End Try

                    ' Same precedent-code lookup and COM release as in the Word branch.
                    Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
                    Try
                        oDocProps = DirectCast(oWorkbook.CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)
                        Dim oPropPrecedent As Microsoft.Office.Core.DocumentProperty = Nothing
                        Try
                            oPropPrecedent = oDocProps.Item("EvlavelPrecedentCode")
                            If oPropPrecedent IsNot Nothing Then
                                lPrecedentCode = oPropPrecedent.Value
                            End If
                        Catch
                        Finally
                            If oPropPrecedent IsNot Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oPropPrecedent)
                                Catch
                                End Try
                                oPropPrecedent = Nothing
                            End If
                        End Try
                    Catch
                    Finally
                        If oDocProps IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oDocProps)
                            Catch
                            End Try
                            oDocProps = Nothing
                        End If
                    End Try

                    ' Read only after the AutoRecover re-save, so a recovered workbook is
                    ' classified by its new path under the EXCEL temp folder and goes on to
                    ' filing.
                    sDocPath = oWorkbook.FullName
                    sAppKeyName = "EXCEL"
                    If sDocPath.Length >= sSCWPFolder.Length AndAlso sDocPath.Substring(0, sSCWPFolder.Length).ToLower() = sSCWPFolder.ToLower Then
                        sTempPathForApp = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sAppKeyName, "Temp", Guid.NewGuid.ToString.Replace("-", ""))
                        Try
                            Directory.CreateDirectory(sTempPathForApp)
                        Catch
                        End Try
                        ' Unlike Word, the unversioned name keeps its own extension and SaveAs is
                        ' given no format, so the workbook is saved under that name in the new
                        ' GUID folder.
                        sNewDocStorePath = Path.Combine(sTempPathForApp, KHCaseDocs.CaseDoc.GetUnversionedFilename(sDocPath))
                        oWorkbook.SaveAs(sNewDocStorePath)
                        sDocPath = sNewDocStorePath
                    End If

                    oWorkbook = Nothing
                End With
            Catch ex As Exception
                ' Same error report as the Word branch; the handler stops without saving or
                ' filing.
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Exit Sub
            End Try
        ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.PowerPoint.Application Then
            Try
                With TryCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application)
                    Dim oPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = .ActivePresentation
                    ' The PowerPoint branch does no precedent-code lookup, so lPrecedentCode stays
                    ' empty here.
                    If oPresentation.ReadOnly Then
                        Dim oReadOnly As New ReadOnlyFile
                        oReadOnly.Text = oReadOnly.Text.Replace("%01", "Powerpoint")
                        oReadOnly.ShowDialog()
                        Try
                            oReadOnly.Dispose()
                        Catch
                        End Try
                        oReadOnly = Nothing
                        Exit Sub
                    End If

                    sDocPath = oPresentation.FullName
                    sAppKeyName = "POWERPOINT"
                    If sDocPath.Length >= sSCWPFolder.Length AndAlso sDocPath.Substring(0, sSCWPFolder.Length).ToLower() = sSCWPFolder.ToLower Then
                        sTempPathForApp = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sAppKeyName, "Temp", Guid.NewGuid.ToString.Replace("-", ""))
                        Try
                            Directory.CreateDirectory(sTempPathForApp)
                        Catch
                        End Try
                        sNewDocStorePath = Path.Combine(sTempPathForApp, KHCaseDocs.CaseDoc.GetUnversionedFilename(sDocPath))
                        ' After this save the presentation is open from the new path, and sDocPath
                        ' follows it.
                        oPresentation.SaveAs(sNewDocStorePath, Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsDefault)
                        sDocPath = sNewDocStorePath
                    End If

                    oPresentation = Nothing
                End With
            Catch ex As Exception
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Exit Sub
            End Try
        End If

        Dim sDocFolder As String = String.Empty
        Try
            ' GetDirectoryName errors are caught and leave an empty folder. An unsaved document
            ' whose FullName is only a name, such as Document1, also gives an empty folder.
            sDocFolder = Path.GetDirectoryName(sDocPath)
        Catch
            sDocFolder = String.Empty
        End Try
        ' Nothing is done for an empty folder here. A name-only path matches none of the tests
        ' below, so bJustSave stays False and the document goes on to filing.
        If String.IsNullOrEmpty(sDocFolder) Then
            'the document does not exist in the location - save as required
        End If

        ' IndexOf("\\") = 0 means the path starts with two backslashes, as a UNC path such as
        ' \\server\share\Letter.docx does; VB does not treat the backslash as an escape.
        If sDocPath.IndexOf("\\") = 0 Then
            'doc to be saved is in network folder
            bJustSave = True
            ' The PowerPoint branch never reads EvlavelPrecedentCode, so lPrecedentCode stays
            ' empty there. This precedent refresh therefore only ever runs for Word or Excel
            ' documents under PrecedentsFolder.
            If Not String.IsNullOrEmpty(lPrecedentCode) AndAlso sDocPath.IndexOf(PrecedentsFolder & "\", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                'update xrefs in precedent doc = just update the word tags
                'save doc
                Dim bSavedOK As Boolean = False
                ' The document is tagged and saved before the database step, so the field scan
                ' below is given the path of the file as just written.
                If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
                    ' -1 means no selection was read. If reading Start fails, the value stays -1
                    ' and the caret is not restored.
                    Dim iSelPos As Integer = -1
                    Try
                        iSelPos = TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Selection.Start
                    Catch ex As Exception
                    End Try
                    ' The caret offset is captured before UpdateWordTags and put back afterwards,
                    ' collapsed to a single point by SetRange with equal start and end.
                    KHCaseDocs.CaseDoc.UpdateWordTags(TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument)
                    Try
                        If iSelPos > -1 Then
                            TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Selection.SetRange(iSelPos, iSelPos)
                        End If
                    Catch ex As Exception
                    End Try
                    TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.Save()
                    bSavedOK = True
                ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
                    ' Excel has no tag update; the workbook is only saved before the database
                    ' step.
                    TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.Save()
                    bSavedOK = True
                End If
                If bSavedOK Then
                    Dim oPrecedentDAL As KHData = Nothing
                    Try
                        oPrecedentDAL = New KHData
                        ' The data object is tied to this add-in's application name and to the
                        ' logged-on handler code before it runs the stored procedure.
                        oPrecedentDAL.ApplicationName("KHDesktop_OfficeAddin")
                        oPrecedentDAL.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                        ' TemplateCode is a 10-character VarChar carrying the precedent code.
                        Dim oParam As New System.Data.OleDb.OleDbParameter("TemplateCode", System.Data.OleDb.OleDbType.VarChar, 10)
                        oParam.Value = lPrecedentCode
                        Dim oParams As System.Data.OleDb.OleDbParameter() = {oParam}
                        ' The stored procedure runs for this template code before any field is
                        ' looked at. The loop below then hands each field id to
                        ' ProcessDocumentField.
                        oPrecedentDAL.ExecuteNonQuery("[dbo].[ky_NETSPRemoveSUFDocumentXRefs]", oParams, True)
                        ' Only .docx and .xlsx files are scanned for fields. Other extensions,
                        ' such as .doc or .xlsm, get only the stored procedure call.
                        Select Case IO.Path.GetExtension(sDocPath).ToLower
                            Case ".xlsx", ".docx"
                                Dim oDocToGen As New TelleVia.DocumentToGenerate
                                oDocToGen.Document = sDocPath
                                oDocToGen.TempFile = sDocPath
                                ' GetDocumentFields fills oDocToGen.Fields, and the ids come from
                                ' the children of its first child node. A missing first node
                                ' raises an exception that the Catch below absorbs, ending the
                                ' rebuild.
                                TelleVia.TellaNo.GetDocumentFields(Nothing, oDocToGen)
                                For Each oNewFieldNode As XmlElement In oDocToGen.Fields.ChildNodes.Item(0).ChildNodes
                                    ' Each field has its own Try, so one failing field id does not
                                    ' stop the rest.
                                    Try
                                        ' GetAttribute returns an empty string when the id
                                        ' attribute is missing, and that empty id is still passed
                                        ' on.
                                        Dim sDocFieldId As String = oNewFieldNode.GetAttribute("id")
                                        KHCaseDocs.CaseDoc.ProcessDocumentField(oPrecedentDAL, lPrecedentCode, sDocFieldId)
                                    Catch
                                    End Try
                                Next
                        End Select
                    Catch
                        'just carry on as the file is save to the network
                    Finally
                        ' The data object is disposed whether the rebuild succeeded or not.
                        If oPrecedentDAL IsNot Nothing Then
                            oPrecedentDAL.Dispose()
                        End If
                        oPrecedentDAL = Nothing
                    End Try
                End If
            End If
        ElseIf sDocPath.IndexOf("http", 0, StringComparison.CurrentCultureIgnoreCase) = 0 Then
            'Doc Library
            bJustSave = True
        ElseIf sDocPath.IndexOf(":\") >= 0 Then
            'doc is a physical file on the PCs Harddrive
            If sDocPath.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                'this is a saved docuemnt outside the SUF
                bJustSave = True
                ' Same precedent check and rebuild as for network paths, here for local files
                ' outside LocalApplicationData.
                If Not String.IsNullOrEmpty(lPrecedentCode) AndAlso sDocPath.IndexOf(PrecedentsFolder & "\", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                    'update xrefs in precedent doc = just update the word tags
                    'save doc
                    Dim bSavedOK As Boolean = False
                    If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
                        Dim iSelPos As Integer = -1
                        Try
                            iSelPos = TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Selection.Start
                        Catch ex As Exception
                        End Try
                        KHCaseDocs.CaseDoc.UpdateWordTags(TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument)
                        Try
                            If iSelPos > -1 Then
                                TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Selection.SetRange(iSelPos, iSelPos)
                            End If
                        Catch ex As Exception
                        End Try
                        ' The document is saved here and then saved once more by the in-place save
                        ' step at the end of the handler.
                        TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.Save()
                        bSavedOK = True
                    ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
                        TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.Save()
                        bSavedOK = True
                    End If
                    If bSavedOK Then
                        Dim oPrecedentDAL As KHData = Nothing
                        Try
                            oPrecedentDAL = New KHData
                            oPrecedentDAL.ApplicationName("KHDesktop_OfficeAddin")
                            oPrecedentDAL.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                            Dim oParam As New System.Data.OleDb.OleDbParameter("TemplateCode", System.Data.OleDb.OleDbType.VarChar, 10)
                            oParam.Value = lPrecedentCode
                            Dim oParams As System.Data.OleDb.OleDbParameter() = {oParam}
                            oPrecedentDAL.ExecuteNonQuery("[dbo].[ky_NETSPRemoveSUFDocumentXRefs]", oParams, True)
                            Select Case IO.Path.GetExtension(sDocPath).ToLower
                                Case ".xlsx", ".docx"
                                    Dim oDocToGen As New TelleVia.DocumentToGenerate
                                    oDocToGen.Document = sDocPath
                                    oDocToGen.TempFile = sDocPath
                                    TelleVia.TellaNo.GetDocumentFields(Nothing, oDocToGen)
                                    For Each oNewFieldNode As XmlElement In oDocToGen.Fields.ChildNodes.Item(0).ChildNodes
                                        Try
                                            Dim sDocFieldId As String = oNewFieldNode.GetAttribute("id")
                                            KHCaseDocs.CaseDoc.ProcessDocumentField(oPrecedentDAL, lPrecedentCode, sDocFieldId)
                                        Catch
                                        End Try
                                    Next
                            End Select
                        Catch
                            'just carry on as the file is save to the network
                        Finally
                            If oPrecedentDAL IsNot Nothing Then
                                oPrecedentDAL.Dispose()
                            End If
                            oPrecedentDAL = Nothing
                        End Try
                    End If
                End If
            ElseIf sDocPath.IndexOf("\Evlavel\") < 0 Then
                'this is a saved doc not within an SUF location
                bJustSave = True
            ElseIf sDocPath.IndexOf("\" & sAppKeyName & "\") < 0 AndAlso sDocPath.IndexOf("\AzurePrecedents\") < 0 AndAlso sDocPath.IndexOf("\MoveActionTemp\") < 0 Then
                'this is a saved doc in a Evlavel location but the current SUF is different
                bJustSave = True
                ' This point is reached for a path under a Evlavel folder that names neither this
                ' application nor AzurePrecedents or MoveActionTemp. These folder tests are
                ' case-sensitive.
                If Not String.IsNullOrEmpty(lPrecedentCode) AndAlso sDocPath.IndexOf(PrecedentsFolder & "\", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                    'update xrefs in precedent doc = just update the word tags
                    'save doc
                    Dim bSavedOK As Boolean = False
                    ' Third copy of the rebuild, for files under LocalApplicationData whose folder
                    ' names none of the recognised subfolders.
                    If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
                        Dim iSelPos As Integer = -1
                        Try
                            iSelPos = TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Selection.Start
                        Catch ex As Exception
                        End Try
                        KHCaseDocs.CaseDoc.UpdateWordTags(TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument)
                        Try
                            If iSelPos > -1 Then
                                TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Selection.SetRange(iSelPos, iSelPos)
                            End If
                        Catch ex As Exception
                        End Try
                        TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.Save()
                        bSavedOK = True
                    ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
                        TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.Save()
                        bSavedOK = True
                    End If
                    If bSavedOK Then
                        Dim oPrecedentDAL As KHData = Nothing
                        Try
                            oPrecedentDAL = New KHData
                            oPrecedentDAL.ApplicationName("KHDesktop_OfficeAddin")
                            oPrecedentDAL.CurrentHandlerCode = ComponentLogon.LogonHandler.sHandler
                            Dim oParam As New System.Data.OleDb.OleDbParameter("TemplateCode", System.Data.OleDb.OleDbType.VarChar, 10)
                            oParam.Value = lPrecedentCode
                            Dim oParams As System.Data.OleDb.OleDbParameter() = {oParam}
                            oPrecedentDAL.ExecuteNonQuery("[dbo].[ky_NETSPRemoveSUFDocumentXRefs]", oParams, True)
                            Select Case IO.Path.GetExtension(sDocPath).ToLower
                                Case ".xlsx", ".docx"
                                    Dim oDocToGen As New TelleVia.DocumentToGenerate
                                    oDocToGen.Document = sDocPath
                                    oDocToGen.TempFile = sDocPath
                                    TelleVia.TellaNo.GetDocumentFields(Nothing, oDocToGen)
                                    For Each oNewFieldNode As XmlElement In oDocToGen.Fields.ChildNodes.Item(0).ChildNodes
                                        Try
                                            Dim sDocFieldId As String = oNewFieldNode.GetAttribute("id")
                                            KHCaseDocs.CaseDoc.ProcessDocumentField(oPrecedentDAL, lPrecedentCode, sDocFieldId)
                                        Catch
                                        End Try
                                    Next
                            End Select
                        Catch
                            'just carry on as the file is save to the network
                        Finally
                            If oPrecedentDAL IsNot Nothing Then
                                oPrecedentDAL.Dispose()
                            End If
                            oPrecedentDAL = Nothing
                        End Try
                    End If
                End If
            End If
        End If

        ' A successful save ends the handler. A failed one shows the error, and because bJustSave is
        ' still True the reset and filing steps below are skipped too.
        If bJustSave Then
            ' Saves the active item in place through its host; on success the handler returns
            ' here.
            If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
                Try
                    TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.Save()
                    Exit Sub
                Catch ex As Exception
                    MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                End Try
            ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
                Try
                    TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.Save()
                    Exit Sub
                Catch ex As Exception
                    MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                End Try
            ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.PowerPoint.Application Then
                Try
                    ' PowerPoint reaches this save for network, web and other-location paths,
                    ' always without a precedent rebuild.
                    TryCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation.Save()
                    Exit Sub
                Catch ex As Exception
                    MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                End Try
            End If
        End If

        ' Only the filing path can reset: the shared logon and settings state below is cleared
        ' before authenticating again. When MustReset is False, the current logon and moCaseDoc
        ' are reused as they are.
        If Not bJustSave AndAlso Globals.MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()

            ' If CheckAzureBlobStorage returns False after a reset, the handler ends without
            ' filing.
            If Globals.CheckAzureBlobStorage() Then
                Dim bAuthenticated As Boolean = False
                ' bAuthenticated starts False and is checked after the call; False ends the
                ' handler.
                CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bAuthenticated)
                If Not bAuthenticated Then
                    Exit Sub
                Else
                    ' The handler code can still be empty after authentication. Two sources are
                    ' then tried in turn: the handler code on the object from
                    ' Globals.GetGalvoNixObject, and then the LogonHandler logon call.
                    If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                        'the http auth may need us to reload the UI - if its done in a seperate browser instance it will logon automatically 
                        'and as a result of this the component logon does not get reset
                        Dim oKHDA As KHData = Nothing
                        Dim bLoggedOnToEvlavel As Boolean = False
                        Try
                            oKHDA = Globals.GetGalvoNixObject
                            ' Copying the code into LogonHandler.sHandler means code that reads
                            ' that field, such as the KHData setup above, sees the same user.
                            If Not String.IsNullOrEmpty(oKHDA.CurrentHandlerCode) Then
                                'we have logged on via the AzureAuthentication process
                                ComponentLogon.LogonHandler.sHandler = oKHDA.CurrentHandlerCode
                                bLoggedOnToEvlavel = True
                            Else
                                ' Logon errors are ignored; success is judged only by whether
                                ' sHandler is set afterwards.
                                Try
                                    'try to set the component logon
                                    ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                                Catch
                                End Try
                                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                    'we have logged on via the AzureAuthentication process
                                    bLoggedOnToEvlavel = True
                                End If
                            End If
                        Catch
                        Finally
                            ' The object from GetGalvoNixObject is disposed in Finally, after its
                            ' handler code has been read.
                            If oKHDA IsNot Nothing Then
                                Try
                                    oKHDA.Dispose()
                                Catch
                                End Try
                                oKHDA = Nothing
                            End If
                        End Try
                        ' With no handler code from either source, the user is told to log in and
                        ' nothing is filed.
                        If Not bLoggedOnToEvlavel Then
                            MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                            Exit Sub
                        End If
                    End If
                    ' The connection check through CheckConnectionValid must pass before filing
                    ' goes ahead.
                    If Not CheckConnectionValid(moCaseDoc, Me.HostApplication) Then
                        Exit Sub
                    End If
                End If
            Else
                Exit Sub
            End If
        End If

        ' moCaseDoc is created once and kept in the class field, so later clicks reuse it with its
        ' host references. This block is not guarded by bJustSave, so it also runs after a failed
        ' in-place save.
        If moCaseDoc Is Nothing Then
            Try
                moCaseDoc = New KHCaseDocs.CaseDoc
            Catch ex As Exception
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Exit Sub
            End Try
            Try
                ' TryCast gives Nothing for hosts that do not match, so only the field for the
                ' running host gets a reference. Each assignment has its own Try, so one failure
                ' still lets the others run.
                moCaseDoc.moWordApp = TryCast(Me.HostApplication, Microsoft.Office.Interop.Word.Application)
            Catch ex As Exception
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            End Try
            Try
                moCaseDoc.moExcelApp = TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application)
            Catch ex As Exception
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            End Try
            Try
                moCaseDoc.moPowerPointApp = TryCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application)
            Catch ex As Exception
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
            End Try
        End If

        If Not bJustSave Then
            Dim lDocumentId As Integer = 0
            ' lDocumentId starts at 0 and is passed to SaveDocument with an empty string. The
            ' cleanup below runs only on a True result and uses the id as it stands after the
            ' call.
            If moCaseDoc.SaveDocument(lDocumentId, String.Empty) Then
                Try
                    ' Backups are cleared for sDocPath, which for a moved file is the temp copy
                    ' rather than the place the file was first opened.
                    ClearAutoSaveBackup(sDocPath)
                Catch
                    'just catch any exception and do nothing
                End Try
                Try
                    ClearBackupRecovery(sDocPath)
                Catch
                    'just catch any exception and do nothing
                End Try
                Try
                    ' Each cleanup step has its own Try, so a failure in one does not stop the
                    ' next. SetNewDocAzureProps receives the id together with the value 1.
                    SetNewDocAzureProps(lDocumentId, 1)
                Catch
                End Try
            End If
        End If
    End Sub

#End Region

End Class
