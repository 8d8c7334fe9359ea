' KHCaseDocs.CaseDoc: the Office add-in's link between an open document and its Evlavel case record (track reference, version, checkout, saving back as a new version).
Imports System.IO
Imports System.Data.OleDb
Imports GalvoNix
Imports GarlaZo

Public Class CaseDoc

    Public Enum AutoSaveSettings
        None = 0
        SaveCurrent = 1
        PromptOnAllDocuments = 2
    End Enum

    Public Enum FindInCaseReturnCodes
        Found = 0
        NotFound = 1
        ApplicationNotSupported = 2
        NoActiveDocument = 3
        NotLoggedIn = 4
        DatabaseError = 5
    End Enum

    ' Document properties the add-in stamps on a document that belongs to a case.
    Public Const TrackReferenceProperty As String = "EvlavelTrackReference"
    Public Const VersionProperty As String = "EvlavelVersionNumber"
    Public Const SiteProperty As String = "EvlavelSiteID"
    Public Const FileLocationProperty As String = "EvlavelFileLocation"

    Public Shared Event AutoSaveSettingChanged()
    Public Shared Event SetFileAsTrackReference(oDoc As Object, nTrackReference As Integer)
    Public Shared Event OpenPDFFromTrackReference(nTrackReference As Integer)
    Public Shared Event OpenWordDocumentFromTrackReference(nTrackReference As Integer)
    Public Shared Event OpenExcelDocumentFromTrackReference(nTrackReference As Integer)
    Public Shared Event CheckConnection()

    Public moWordApp As Microsoft.Office.Interop.Word.Application
    Public moExcelApp As Microsoft.Office.Interop.Excel.Application
    Public moPowerPointApp As Microsoft.Office.Interop.PowerPoint.Application
    Public sKHDErrorString As String = ""

    Private msFieldText As String = ""

    Private Shared ReadOnly moPasswords As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend Shared mbDBCompatible As Boolean = False

#Region "Shared"
    ''' <summary>Remembers the open password of a file for the rest of the session.</summary>
    Public Shared Sub SavePassword(sFile As String, sPassword As String)
        If String.IsNullOrEmpty(sFile) Then Return
        SyncLock moPasswords
            moPasswords(sFile) = sPassword
        End SyncLock
    End Sub

    ''' <summary>True once the database holds the procedures the case documents use; a failed check is tried again next time.</summary>
    Public Shared Function IsDBCompatible() As Boolean
        If mbDBCompatible Then Return True
        Dim oData As KHData = Nothing
        Dim oDS As DataSet = Nothing
        Try
            oData = New KHData(True, True)
            oDS = oData.FillDataSetFromStatementWithoutTransaction("SELECT COUNT(1) AS [TOTAL] FROM sys.objects [SO] WHERE [SO].[type] = 'P' AND [SO].[name] IN ('ky_NETSPGetNextDocumentVersion2', 'ky_NETSPSetDocVersioningDate', 'ky_NETSPUndoCheckoutTrackReference')")
            mbDBCompatible = (CInt(oDS.Tables(0).Rows(0).Item("TOTAL")) = 3)
        Catch
            mbDBCompatible = False
        Finally
            If oDS IsNot Nothing Then oDS.Dispose()
            If oData IsNot Nothing Then oData.Dispose()
        End Try
        Return mbDBCompatible
    End Function

    ''' <summary>The file name without its folder and without a "_V&lt;number&gt;" version suffix: "\\s\Brief_V3.docx" gives "Brief.docx".</summary>
    Public Shared Function GetUnversionedFilename(sPath As String) As String
        If String.IsNullOrEmpty(sPath) Then Return String.Empty
        Dim sName As String = Path.GetFileName(sPath.Replace("\", Path.DirectorySeparatorChar).Replace("/", Path.DirectorySeparatorChar))
        Dim sExt As String = Path.GetExtension(sName)
        Dim sBase As String = Path.GetFileNameWithoutExtension(sName)
        Dim nIndex As Integer = sBase.LastIndexOf("_V", StringComparison.OrdinalIgnoreCase)
        Dim nVersion As Integer
        If nIndex > 0 AndAlso Integer.TryParse(sBase.Substring(nIndex + 2), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, nVersion) Then
            sBase = sBase.Substring(0, nIndex)
        End If
        Return sBase & sExt
    End Function

    ''' <summary>The name a checkout records as its local host (domain-machine, as GarlaZo's Checkout writes it).</summary>
    Public Shared Function CKName() As String
        Try
            Return Environment.UserDomainName & "-" & Environment.MachineName
        Catch
            Return Environment.MachineName
        End Try
    End Function

    ''' <summary>Releases the checkout of a case document that is being closed.</summary>
    Public Shared Sub UndoCheckout(nTrackReference As Integer, sFullName As String)
        If nTrackReference <= 0 Then Return
        NetworkSecurity.UndoCheckout(nTrackReference, ComponentLogon.LogonHandler.sHandler)
    End Sub

    ''' <summary>Records the last write time (UTC) of the case copy of a document as its versioning date.</summary>
    Public Shared Sub StoreLastWriteTime(nTrackReference As Integer, nVersion As Integer, dLastWrite As Date)
        If nTrackReference <= 0 Then Return
        Using oData As New KHData(True, True)
            Dim pTR As New OleDbParameter("TrackReference", OleDbType.Integer) With {.Value = nTrackReference}
            Dim pH As New OleDbParameter("Handler", OleDbType.VarChar, 10) With {.Value = ComponentLogon.LogonHandler.sHandler}
            Dim pD As New OleDbParameter("DateTime", OleDbType.VarChar, 20) With {.Value = dLastWrite.ToUniversalTime().ToString("yyyyMMdd HH:mm:ss")}
            oData.ExecuteNonQuery("[dbo].[ky_NETSPSetDocVersioningDate]", {pTR, pH, pD}, True)
        End Using
    End Sub

    ''' <summary>
    ''' Turns the typographic quote marks (‘ ’ “ ”) inside the document's tags ([…] and {…}, as TelleVia reads them) back into plain ones, then updates every field of every story.
    ''' Old-format tags (#BuyerName#) are not renamed to the new format ({CLIENT1NAME}): the suite holds no table of their new names.
    ''' </summary>
    Public Shared Sub UpdateWordTags(oDoc As Microsoft.Office.Interop.Word.Document)
        If oDoc Is Nothing Then Return
        For Each sTag As String In {"\[*\]", "\{*\}"}
            For Each oRange As Microsoft.Office.Interop.Word.Range In oDoc.StoryRanges
                Do While oRange.Find.Execute(FindText:=sTag, MatchWildcards:=True, Wrap:=Microsoft.Office.Interop.Word.WdFindWrap.wdFindStop)
                    Dim sPlain As String = oRange.Text.Replace("‘", "'").Replace("’", "'").Replace(ChrW(&H201C), """").Replace(ChrW(&H201D), """")
                    If sPlain <> oRange.Text Then oRange.Text = sPlain
                    oRange.Collapse(Microsoft.Office.Interop.Word.WdCollapseDirection.wdCollapseEnd)
                Loop
            Next
        Next
        For Each oRange As Object In oDoc.StoryRanges
            Try
                oRange.Fields.Update()
            Catch
            End Try
        Next
    End Sub

    ''' <summary>Records one field of a precedent (template) as a cross-reference of the template again, after ky_NETSPRemoveSUFDocumentXRefs cleared them (its counterpart procedure).</summary>
    Public Shared Sub ProcessDocumentField(oData As KHData, sTemplateCode As Object, sFieldId As String)
        If oData Is Nothing OrElse String.IsNullOrEmpty(sFieldId) Then Return
        Dim pT As New OleDbParameter("TemplateCode", OleDbType.VarChar, 10) With {.Value = CStr(sTemplateCode)}
        Dim pF As New OleDbParameter("FieldId", OleDbType.VarChar, 50) With {.Value = sFieldId}
        oData.ExecuteNonQuery("[dbo].[ky_NETSPAddSUFDocumentXRef]", {pT, pF}, True)
    End Sub

    Public Shared Property AutoSave As AutoSaveSettings
        Get
            Dim n As Integer
            Try
                Integer.TryParse(CStr(KHCommonControls.SharedProc.GetUserSetting("OfficeAutoSave", "0")), n)
            Catch
            End Try
            If n < AutoSaveSettings.None OrElse n > AutoSaveSettings.PromptOnAllDocuments Then n = AutoSaveSettings.None
            Return CType(n, AutoSaveSettings)
        End Get
        Set(value As AutoSaveSettings)
            KHCommonControls.SharedProc.SetUserSetting("OfficeAutoSave", CInt(value).ToString())
            RaiseEvent AutoSaveSettingChanged()
        End Set
    End Property

    ''' <summary>Minutes between auto-saves (10 unless the user set another whole number above 0).</summary>
    Public Shared Property AutoSaveInterval As Integer
        Get
            Dim n As Integer = 10
            Try
                If Not Integer.TryParse(CStr(KHCommonControls.SharedProc.GetUserSetting("OfficeAutoSaveInterval", "10")), n) OrElse n <= 0 Then n = 10
            Catch
                n = 10
            End Try
            Return n
        End Get
        Set(value As Integer)
            KHCommonControls.SharedProc.SetUserSetting("OfficeAutoSaveInterval", value.ToString())
            RaiseEvent AutoSaveSettingChanged()
        End Set
    End Property

    Friend Shared Function GetProperty(oDoc As Object, sName As String) As String
        Try
            Dim v As Object = oDoc.CustomDocumentProperties.Item(sName).Value
            Return If(v Is Nothing, String.Empty, v.ToString())
        Catch
            Return String.Empty
        End Try
    End Function

    Friend Shared Sub SetProperty(oDoc As Object, sName As String, sValue As String)
        Try
            oDoc.CustomDocumentProperties.Item(sName).Value = sValue
        Catch
            oDoc.CustomDocumentProperties.Add(sName, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, sValue)
        End Try
    End Sub

    Friend Shared Function GetIntProperty(oDoc As Object, sName As String) As Integer
        Dim n As Integer
        Integer.TryParse(GetProperty(oDoc, sName), n)
        Return n
    End Function
#End Region

#Region "Instance"
    ''' <summary>The document, workbook or presentation active in the host this object serves.</summary>
    Protected Function ActiveDocument() As Object
        Try
            If moWordApp IsNot Nothing Then Return moWordApp.ActiveDocument
            If moExcelApp IsNot Nothing Then Return moExcelApp.ActiveWorkbook
            If moPowerPointApp IsNot Nothing Then Return moPowerPointApp.ActivePresentation
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>Reads the case reference of the active document; with bWithVersion the version follows it. False (and a message) when the document is not in a case.</summary>
    Public Function DocumentVersionInfo(bWithVersion As Boolean) As Boolean
        msFieldText = String.Empty
        Dim oDoc As Object = ActiveDocument()
        Dim nTrackReference As Integer = If(oDoc Is Nothing, 0, GetIntProperty(oDoc, TrackReferenceProperty))
        If nTrackReference <= 0 Then
            MsgBox("This document has not been saved to Evlavel, so it has no track reference yet.", MsgBoxStyle.Information, "Cannot Proceed")
            Return False
        End If
        msFieldText = nTrackReference.ToString()
        If bWithVersion Then msFieldText &= "/" & Math.Max(1, GetIntProperty(oDoc, VersionProperty)).ToString()
        Return True
    End Function

    Public Function UpdateDocFields() As Boolean
        Return UpdateDocFields(True, False)
    End Function

    ''' <summary>With bInsert, types the reference that DocumentVersionInfo read at the Word selection; then updates the document's fields.</summary>
    Public Function UpdateDocFields(bShowMessage As Boolean, bInsert As Boolean) As Boolean
        If moWordApp Is Nothing Then
            If bShowMessage Then MsgBox("Document fields can only be updated in Word.", MsgBoxStyle.Information, "Cannot Proceed")
            Return False
        End If
        Dim oDoc As Microsoft.Office.Interop.Word.Document = moWordApp.ActiveDocument
        If oDoc Is Nothing Then Return False
        If bInsert AndAlso msFieldText <> String.Empty Then
            moWordApp.Selection.TypeText(msFieldText)
            msFieldText = String.Empty
        End If
        UpdateWordTags(oDoc)
        Return True
    End Function

    ''' <summary>Shows the case details the active document carries.</summary>
    Public Sub ShowDocInfo()
        Dim oDoc As Object = ActiveDocument()
        If oDoc Is Nothing Then Return
        MsgBox(DocInfoText(oDoc), MsgBoxStyle.Information, "Document Information")
    End Sub

    Friend Shared Function DocInfoText(oDoc As Object) As String
        Dim nTrackReference As Integer = GetIntProperty(oDoc, TrackReferenceProperty)
        Dim s As String = "File: " & CStr(oDoc.FullName)
        If nTrackReference <= 0 Then Return s & vbCrLf & "This document is not saved in Evlavel."
        s &= vbCrLf & "Track Reference: " & nTrackReference.ToString()
        s &= vbCrLf & "Version: " & Math.Max(1, GetIntProperty(oDoc, VersionProperty)).ToString()
        Dim sLocation As String = GetProperty(oDoc, FileLocationProperty)
        If sLocation <> String.Empty Then s &= vbCrLf & "Case location: " & sLocation
        Return s
    End Function

    ''' <summary>
    ''' Saves the active document and files it (bAsPDF: a PDF export of it) as a new document of its case; nNewTrackReference receives the new document's track reference.
    ''' 0 = filed; 1 = not logged in; -3999 = no document; -3998 = no case picked; -3997 = not saved to disk yet; -3996 = PDF export failed; 2 = the case or the store refused it (sKHDErrorString says why).
    ''' </summary>
    Public Function SaveToCase(bAsPDF As Boolean, ByRef nNewTrackReference As Integer) As Integer
        If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then Return 1
        Dim oDoc As Object = ActiveDocument()
        If oDoc Is Nothing Then Return -3999
        RaiseEvent CheckConnection()
        Dim sFile As String = CStr(oDoc.FullName)
        If Not File.Exists(sFile) Then Return -3997
        oDoc.Save()
        ' The diary step of the case document this file came from; else the user picks a case document to file it beside.
        sKHDErrorString = String.Empty
        Dim nActionID As Integer = CaseActionOf(oDoc, sFile)
        If sKHDErrorString <> String.Empty Then Return 2
        If nActionID <= 0 Then
            Try
                nActionID = ActionFromDocumentSelector()
            Catch ex As Exception
                sKHDErrorString = ex.Message
                Return 2
            End Try
        End If
        If nActionID <= 0 Then Return -3998
        If bAsPDF Then
            sFile = ExportPdf(oDoc)
            If sFile = String.Empty Then Return -3996
        End If
        Dim nTrackReference As Integer = FileToCase(nActionID, sFile)
        If nTrackReference <= 0 Then Return 2
        nNewTrackReference = nTrackReference
        Return 0
    End Function

    ''' <summary>The diary step of the case document behind sFile: by its track reference, or (when the add-in stripped that) by its record found by path; 0 when none.</summary>
    Private Function CaseActionOf(oDoc As Object, sFile As String) As Integer
        Dim nTrackReference As Integer = GetIntProperty(oDoc, TrackReferenceProperty)
        If nTrackReference <= 0 Then
            Dim oRow As DataRow = DocumentFileData(sFile, 0)
            If oRow IsNot Nothing Then Integer.TryParse(oRow.Item("EvlavelTrackReference").ToString(), nTrackReference)
        End If
        If nTrackReference <= 0 Then Return 0
        Dim sMatter As String = String.Empty
        Dim nActionID As Integer = 0
        NSDocItem.GetDocumentContext(nTrackReference, sMatter, nActionID)
        Return nActionID
    End Function

    ''' <summary>Opens the document selector (case search, then the case's documents) on a dispatcher of its own; the diary step of the document picked, or 0 when cancelled.</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function ActionFromDocumentSelector() As Integer
        Dim nType As KHDocumentSelector.DocumentSelector.DocumentType = KHDocumentSelector.DocumentSelector.DocumentType.Word
        Dim hOwner As IntPtr = IntPtr.Zero
        If moExcelApp IsNot Nothing Then
            nType = KHDocumentSelector.DocumentSelector.DocumentType.Excel
            Try
                hOwner = New IntPtr(moExcelApp.Hwnd)
            Catch
            End Try
        ElseIf moPowerPointApp IsNot Nothing Then
            nType = KHDocumentSelector.DocumentSelector.DocumentType.Powerpoint
        End If
        Dim nActionID As Integer = 0
        Dim oHost As New DispatcherHost()
        Try
            oHost.Dispatcher.Invoke(Sub()
                                        Dim oItem As KHDocumentSelector.DSDocumentListItem = KHDocumentSelector.DocumentSelector.SelectDocument(hOwner, nType)
                                        If oItem IsNot Nothing Then nActionID = oItem.ActionID
                                    End Sub)
        Finally
            oHost.Dispatcher.InvokeShutdown()
        End Try
        Return nActionID
    End Function

    ''' <summary>
    ''' Files sFile on diary step nActionID as a new document, as the Outlook add-in files an attachment: ky_NETSPCreateDiaryAttachmentXML records it and
    ''' gives its track reference, then NetworkSecurity copies the file to the store. 0 when either fails (sKHDErrorString says why).
    ''' </summary>
    Private Function FileToCase(nActionID As Integer, sFile As String) As Integer
        Dim sName As String = Path.GetFileNameWithoutExtension(sFile).Trim()
        Dim sNow As String = Date.UtcNow.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Dim sHandler As String = ComponentLogon.LogonHandler.sHandler
        Dim oXML As New Xml.XmlDocument()
        Dim oRoot As Xml.XmlElement = oXML.CreateElement("CreateDiaryAttachment")
        oXML.AppendChild(oRoot)
        Dim sAttributes(,) As String = {{"diaryid", nActionID.ToString()}, {"name", " "}, {"docname", sName}, {"document", If(sName = String.Empty, "(no name)", sName)},
                                        {"type", Path.GetExtension(sFile).TrimStart("."c)}, {"docclass", "GEN"}, {"dateentered", sNow}, {"enterby", sHandler},
                                        {"lastaccessed", sNow}, {"lastaccessedby", sHandler}, {"system", "N"}, {"dictationfile", String.Empty}, {"source", String.Empty}}
        For i As Integer = 0 To sAttributes.GetUpperBound(0)
            oRoot.SetAttribute(sAttributes(i, 0), sAttributes(i, 1))
        Next
        Dim nTrackReference As Integer = 0
        Using oData As New KHData(True, True)
            Dim pXML As New OleDbParameter("pXML", OleDbType.VarWChar, -1) With {.Value = oXML.OuterXml}
            Dim oDS As DataSet = oData.FillDataSet("[dbo].[ky_NETSPCreateDiaryAttachmentXML]", {pXML})
            If oDS Is Nothing OrElse oDS.Tables.Count = 0 OrElse oDS.Tables(0).Rows.Count = 0 Then
                sKHDErrorString = oData.KHError()
                Return 0
            End If
            With oDS.Tables(0).Rows(0)
                If .Item("ErrorCode").ToString() <> "0" OrElse IsDBNull(.Item("NewTrackReference")) Then
                    sKHDErrorString = "The case did not accept the document (error " & .Item("ErrorCode").ToString() & ")."
                    Return 0
                End If
                nTrackReference = CInt(.Item("NewTrackReference"))
            End With
        End Using
        Dim bOK As Boolean = False
        Dim oEx As Exception = Nothing
        NetworkSecurity.FileCopy(sFile, nTrackReference, 0, bOK, oEx)
        If Not bOK Then
            sKHDErrorString = If(oEx Is Nothing, "The document store did not accept the document.", oEx.Message)
            Return 0
        End If
        Try
            If NSIManageHandler.bImanageActive Then NSIManageHandler.StoreFile(nTrackReference.ToString())
        Catch
        End Try
        Return nTrackReference
    End Function

    Private Function ExportPdf(oDoc As Object) As String
        Dim sPdf As String = Path.Combine(Path.GetDirectoryName(CStr(oDoc.FullName)), Path.GetFileNameWithoutExtension(CStr(oDoc.FullName)) & ".pdf")
        Try
            If moWordApp IsNot Nothing Then
                oDoc.ExportAsFixedFormat(sPdf, Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)
            ElseIf moExcelApp IsNot Nothing Then
                oDoc.ExportAsFixedFormat(Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, sPdf)
            Else
                oDoc.ExportAsFixedFormat(sPdf, Microsoft.Office.Interop.PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF)
            End If
        Catch ex As Exception
            sKHDErrorString = ex.Message
            Return String.Empty
        End Try
        Return If(File.Exists(sPdf), sPdf, String.Empty)
    End Function

    Private Function SaveVersion(nTrackReference As Integer, sOriginalLocation As String, sModifiedLocation As String, sComment As String) As Boolean
        Dim bOK As Boolean = False
        Dim oEx As Exception = Nothing
        NetworkSecurity.FileSaveNewVersion(nTrackReference, sOriginalLocation, sModifiedLocation, True, ComponentLogon.LogonHandler.sHandler, sComment, bOK, oEx)
        If Not bOK Then sKHDErrorString = If(oEx Is Nothing, "The document store did not accept the new version.", oEx.Message)
        Return bOK
    End Function

    ''' <summary>Finds the active document's case record (by its track reference, or by its path when it has none) and opens the case copy (Word, Excel or PDF) in the host.</summary>
    Public Function FindInCase() As FindInCaseReturnCodes
        If moPowerPointApp IsNot Nothing Then Return FindInCaseReturnCodes.ApplicationNotSupported
        Dim oDoc As Object = ActiveDocument()
        If oDoc Is Nothing Then Return FindInCaseReturnCodes.NoActiveDocument
        Dim nTrackReference As Integer = GetIntProperty(oDoc, TrackReferenceProperty)
        If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then Return FindInCaseReturnCodes.NotLoggedIn
        RaiseEvent CheckConnection()
        sKHDErrorString = String.Empty
        Dim oRow As DataRow = DocumentFileData(CStr(oDoc.FullName), nTrackReference)
        If oRow Is Nothing Then Return If(sKHDErrorString = String.Empty, FindInCaseReturnCodes.NotFound, FindInCaseReturnCodes.DatabaseError)
        Dim nFound As Integer
        Integer.TryParse(oRow.Item("EvlavelTrackReference").ToString(), nFound)
        ' As the add-in reads the record: a known track reference must be the one found.
        If nFound <= 0 OrElse (nTrackReference > 0 AndAlso nFound <> nTrackReference) Then Return FindInCaseReturnCodes.NotFound
        Select Case Path.GetExtension(oRow.Item("EvlavelFileLocation").ToString()).ToLowerInvariant()
            Case ".pdf" : RaiseEvent OpenPDFFromTrackReference(nFound)
            Case ".xls", ".xlsx", ".xlsm", ".csv" : RaiseEvent OpenExcelDocumentFromTrackReference(nFound)
            Case Else : RaiseEvent OpenWordDocumentFromTrackReference(nFound)
        End Select
        Return FindInCaseReturnCodes.Found
    End Function

    ''' <summary>The case record of a file as ky_NETSPGetDocumentFileData gives it (EvlavelTrackReference, CurrentVersion, EvlavelFileLocation…), by track reference or, when that is 0, by path; Nothing when none (sKHDErrorString then holds any database error).</summary>
    Private Function DocumentFileData(sFullName As String, nTrackReference As Integer) As DataRow
        Using oData As New KHData(True, True)
            Dim pFP As New OleDbParameter("FilePath", OleDbType.VarChar, 500) With {.Value = sFullName}
            Dim pTR As New OleDbParameter("TrackReference", OleDbType.Integer) With {.Value = nTrackReference}
            Dim oDS As DataSet = oData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetDocumentFileData]", {pFP, pTR})
            If oData.KHErrorCode() <> 0 Then
                sKHDErrorString = oData.KHError()
                Return Nothing
            End If
            If oDS Is Nothing OrElse oDS.Tables.Count = 0 OrElse oDS.Tables(0).Rows.Count = 0 Then Return Nothing
            Return oDS.Tables(0).Rows(0)
        End Using
    End Function

    ''' <summary>Takes the next version number for the active document's case record and stamps it on the document (the file itself is not saved).</summary>
    Public Function SaveAsVersion(ByRef nTrackReference As Integer) As Integer
        If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then Return 1
        Dim oDoc As Object = ActiveDocument()
        If oDoc Is Nothing Then Return -3999
        nTrackReference = GetIntProperty(oDoc, TrackReferenceProperty)
        If nTrackReference <= 0 Then Return -3998
        Using oData As New KHData(True, True)
            Dim pTR As New OleDbParameter("@TrackReference", OleDbType.Integer) With {.Value = nTrackReference}
            Dim pH As New OleDbParameter("@Handler", OleDbType.VarChar, 10) With {.Value = ComponentLogon.LogonHandler.sHandler}
            Dim pC As New OleDbParameter("@Comment", OleDbType.VarChar, -1) With {.Value = "New version from Office"}
            Dim oDS As DataSet = oData.FillDataSet("[dbo].[ky_NETSPGetNextDocumentVersion2]", {pTR, pH, pC}, True)
            If oDS Is Nothing OrElse oDS.Tables.Count = 0 OrElse oDS.Tables(0).Rows.Count = 0 Then
                sKHDErrorString = oData.KHError()
                Return 2
            End If
            SetProperty(oDoc, VersionProperty, CStr(oDS.Tables(0).Rows(0).Item("id")))
        End Using
        Return 0
    End Function

    ''' <summary>Saves the active case document back to its case as a new version; nDocumentId receives its track reference.</summary>
    Public Function SaveDocument(ByRef nDocumentId As Integer, sComment As String) As Boolean
        Dim oDoc As Object = ActiveDocument()
        If oDoc Is Nothing Then Return False
        Dim nTrackReference As Integer = GetIntProperty(oDoc, TrackReferenceProperty)
        If nTrackReference <= 0 OrElse String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then Return False
        oDoc.Save()
        If Not SaveVersion(nTrackReference, GetProperty(oDoc, FileLocationProperty), CStr(oDoc.FullName), If(String.IsNullOrEmpty(sComment), "Saved from Office", sComment)) Then
            MsgBox("The document could not be saved to Evlavel." & vbCrLf & vbCrLf & sKHDErrorString, MsgBoxStyle.Exclamation, "Cannot Proceed")
            Return False
        End If
        nDocumentId = nTrackReference
        Return True
    End Function
#End Region

End Class
