' IxdeNia's AddinModule parts that its other files call but that were missing: the Word open-from-case twin, the property-retry and recovery/autosave timer handlers, and the Word Save To Case button.
Imports System.IO
Imports AddinExpress.MSO
Imports KHDocumentSelector
Imports GarlaZo
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>What a property-retry timer carries in its Tag: the document's store path and the attempts left.</summary>
Friend Class RetrieveEvlavelPropertiesClass
    ''' <summary>
    ''' FullName is the path given to RetrieveEvlavelDocProperties on every retry. The open handlers
    ''' sometimes store only the file name here, not the full path.
    ''' </summary>
    Public Property FullName As String = String.Empty
    ''' <summary>
    ''' Each tick lowers this by one, and the timer stops once it reaches zero or less. Callers
    ''' start it at 5, so there are at most five tries, one second apart.
    ''' </summary>
    Public Property Attempt As Integer
End Class

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>The Word twin of OpenExcelDocumentFromListItem: checkout, copy into MoveActionTemp (ReadOnlyTemp when read only), open, stamp.</summary>
    Private Sub OpenWordDocumentFromListItem(ByVal oDocument As DSDocumentListItem)
        ' With no path there is nothing to check out, copy or open.
        If oDocument Is Nothing OrElse String.IsNullOrEmpty(oDocument.FilePath) Then Exit Sub
        ' This is the same Temp root whose MoveActionTemp folder the open handlers test for, so a
        ' file copied here is treated as a moved case file when it opens.
        Dim sTemp As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp")
        Dim bReadOnly As Boolean = False
        If NetworkSecurity.UseCheckoutFunctionality Then
            ' The checkout always names the MoveActionTemp path, even when the copy later goes to
            ' ReadOnlyTemp instead.
            Dim oStatus As CheckoutStatus = NetworkSecurity.Checkout(oDocument.TrackReference, Path.Combine(sTemp, "MoveActionTemp", Path.GetFileName(oDocument.FilePath)), ComponentLogon.LogonHandler.sHandler)
            If oStatus Is Nothing Then
                MsgBox("Unable to check your document's Checked Out status", MsgBoxStyle.Exclamation, "Cannot open document from Evlavel")
                Exit Sub
            End If
            ' A mismatch in either the handler or the machine name counts as checked out
            ' elsewhere. The same handler on another machine still gets only the read-only offer.
            If oStatus.sCheckedOutToHandler <> ComponentLogon.LogonHandler.sHandler OrElse oStatus.sCheckedOutLocalHost <> KHCaseDocs.CaseDoc.CKName() Then
                ' DefaultButton2 makes No the default, so pressing Enter cancels the open rather
                ' than opening read only.
                If MsgBox("The document is currently Checked Out by " & oStatus.sCheckedOutBy & " on " & oStatus.sCheckedOutLocalHost & vbCrLf & vbCrLf & "Do you want to open it as Read Only?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Cannot open document from Evlavel") = MsgBoxResult.No Then Exit Sub
                bReadOnly = True
            End If
        End If
        ' For example, Brief.docx opened read only lands in
        ' ...\KHFramework\Temp\ReadOnlyTemp\Brief.docx. Otherwise it lands in
        ' ...\MoveActionTemp\Brief.docx.
        Dim sTargetFile As String = Path.Combine(sTemp, If(bReadOnly, "ReadOnlyTemp", "MoveActionTemp"), Path.GetFileName(oDocument.FilePath))
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(sTargetFile))
            If File.Exists(sTargetFile) Then
                ' An earlier read-only open may have left this copy marked read only. File.Delete
                ' throws on a read-only file, so the attributes are cleared first.
                File.SetAttributes(sTargetFile, FileAttributes.Normal)
                File.Delete(sTargetFile)
            End If
            NetworkSecurity.FileCopy(oDocument.TrackReference, oDocument.CurrentVersion, sTargetFile)
            ' The ReadOnly flag is ORed onto the file's existing attributes rather than replacing
            ' them.
            If bReadOnly Then File.SetAttributes(sTargetFile, File.GetAttributes(sTargetFile) Or FileAttributes.ReadOnly)
        Catch
        End Try
        ' Copy errors are swallowed above, so the file's presence is the only test that the copy
        ' worked.
        If Not File.Exists(sTargetFile) Then
            MsgBox("Word could not open the document" & vbCrLf & vbCrLf & "You may be able to open the document from Evlavel instead", MsgBoxStyle.Information, "Cannot open document")
            Exit Sub
        End If
        Try
            ' A failed access log does not stop the document from opening.
            NetworkSecurity.LogDocumentAccess(oDocument.TrackReference, ComponentLogon.LogonHandler.sHandler, "Open Document")
        Catch
        End Try
        Try
            Dim oDoc As Word.Document = TryCast(HostApplication, Word.Application).Documents.Open(sTargetFile, [ReadOnly]:=bReadOnly)
            SetDocPropsTrackReferenceAndFileLocation(oDoc, NetworkSecurity.SiteGuid, oDocument.TrackReference, oDocument.CurrentVersion, oDocument.FilePath)
            ' SetCaseDocProps runs only when the properties are read at once. On the timer path it
            ' is never called, and the retries only store the last-write time.
            If RetrieveEvlavelDocProperties(oDoc, oDocument.FilePath) Then
                SetCaseDocProps(TryCast(oDoc.CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties), oDocument.TrackReference, oDocument.CurrentVersion)
            Else
                ' For example, with Attempt 5 and a 1000 ms interval, retries happen at about 1 to
                ' 5 seconds and then stop.
                Dim oTimer As New Timer With {.Tag = New RetrieveEvlavelPropertiesClass With {.FullName = oDocument.FilePath, .Attempt = 5}, .Interval = 1000}
                AddHandler oTimer.Tick, AddressOf mtGetEvlavelProperties_Tick
                oTimer.Start()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>Retries reading the Evlavel properties of the active document once a second until they are read or the attempts run out.</summary>
    Private Sub mtGetEvlavelProperties_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim oTimer As Timer = TryCast(sender, Timer)
        If oTimer Is Nothing Then Return
        Dim oParams As RetrieveEvlavelPropertiesClass = TryCast(oTimer.Tag, RetrieveEvlavelPropertiesClass)
        ' A timer without retry state in its Tag is stopped on its first tick.
        Dim bDone As Boolean = (oParams Is Nothing)
        If Not bDone Then
            Dim oDoc As Object = Nothing
            Try
                ' The active item is fetched fresh on every tick. If the user has switched
                ' windows, the properties are read from whichever document is then active.
                If TypeOf HostApplication Is Word.Application Then
                    oDoc = CType(HostApplication, Word.Application).ActiveDocument
                ElseIf TypeOf HostApplication Is Excel.Application Then
                    oDoc = CType(HostApplication, Excel.Application).ActiveWorkbook
                ElseIf TypeOf HostApplication Is PowerPoint.Application Then
                    oDoc = CType(HostApplication, PowerPoint.Application).ActivePresentation
                End If
            Catch
            End Try
            ' The count is lowered before the test, so the tick that brings 5 down to 0 is the
            ' last one whether or not the read succeeded.
            oParams.Attempt -= 1
            bDone = (oDoc IsNot Nothing AndAlso RetrieveEvlavelDocProperties(oDoc, oParams.FullName)) OrElse oParams.Attempt <= 0
        End If
        If bDone Then
            oTimer.Stop()
            ' The handler is removed and the timer disposed, so this timer fires no more ticks
            ' after the retries end.
            RemoveHandler oTimer.Tick, AddressOf mtGetEvlavelProperties_Tick
            oTimer.Dispose()
        End If
    End Sub

    ''' <summary>The recovery check's background thread: clears recovery backups older than 30 days.</summary>
    Private Sub mtHandleRecoveryFiles()
        CleanRecoveryBackupFolder(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "RecoveryBackup"))
    End Sub

    ''' <summary>Auto-saves every open Word document or Excel workbook (PowerPoint has no auto-save routine), then waits for the next interval.</summary>
    Private Shared Sub mtAutoSaveTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mtAutoSaveTimer.Tick
        ' The timer is stopped while documents are saved, so a slow save cannot overlap the next
        ' tick. The early return below skips the restart at the end, which leaves the timer
        ' stopped.
        mtAutoSaveTimer.Stop()
        If KHCaseDocs.CaseDoc.AutoSave = KHCaseDocs.CaseDoc.AutoSaveSettings.None Then Return
        ' This method is Shared, so it reaches the host through CurrentInstance. With no instance,
        ' neither branch runs and the timer is simply restarted.
        Dim oHost As Object = If(CurrentInstance Is Nothing, Nothing, CurrentInstance.HostApplication)
        If TypeOf oHost Is Word.Application Then
            For Each oDoc As Word.Document In CType(oHost, Word.Application).Documents
                AutoSaveWordDocument(oDoc)
            Next
        ElseIf TypeOf oHost Is Excel.Application Then
            For Each oWorkbook As Excel.Workbook In CType(oHost, Excel.Application).Workbooks
                AutoSaveExcelWorkbook(oWorkbook)
            Next
        End If
        If mtAutoSaveTimer IsNot Nothing Then mtAutoSaveTimer.Start()
    End Sub

    ''' <summary>Word's Save To Case button: after the same reset and logon gate as Excel's, files the active document and stamps the track reference it gets.</summary>
    Private Sub btnWordSaveToCase_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)
        ' Checked before any reset or logon work, so a read-only item never triggers the reset
        ' below.
        If IsActiveItemReadOnly() Then
            MsgBox("Your file is Read Only. In order to save it to Evlavel you must first save it locally to your PC.", MsgBoxStyle.Exclamation, "Cannot Proceed")
            Exit Sub
        End If
        ' The reset clears every cached session setting, then rebuilds storage access,
        ' authentication and the handler, in that order.
        If MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            If Not CheckAzureBlobStorage() Then Return
            Dim bAuthenticated As Boolean = False
            CheckAzureAuthentication(moCaseDoc, HostApplication, bAuthenticated)
            If Not bAuthenticated Then Return
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHData As GalvoNix.KHData = Nothing
                Dim bOK As Boolean = False
                Try
                    oKHData = GetGalvoNixObject()
                    ' The handler code already held by the GalvoNix data is used first. An
                    ' interactive logon is tried only when that code is empty.
                    If Not String.IsNullOrEmpty(oKHData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
                        bOK = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                        Catch
                        End Try
                        ' Logon errors are swallowed, so success is judged only by whether a
                        ' handler is now set.
                        bOK = Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler)
                    End If
                Catch
                Finally
                    ' The data object is disposed in every case, including when reading the
                    ' handler code threw.
                    If oKHData IsNot Nothing Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                    End If
                End Try
                If Not bOK Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            If Not CheckConnectionValid(moCaseDoc, HostApplication) Then Return
        End If
        Dim nTrackReference As Integer = 0
        ' SetNewDocAzureProps runs only when SaveToCase returns 0. It is given version 1 for the
        ' newly filed item, and it does nothing if the track reference is still 0.
        If CheckConnectionValid(moCaseDoc, HostApplication) AndAlso SaveToCase(False, nTrackReference) = 0 Then SetNewDocAzureProps(nTrackReference, 1)
    End Sub

End Class
