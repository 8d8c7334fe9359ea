' Runs the Word and Excel ribbon button handlers, putting each command behind a
' reset-and-reconnect sequence before the command itself. When MustReset() is True, a handler
' clears the Azure email address and the settings held by GalvoNix.KHData,
' ComponentLogon.LogonHandler, KHCommonControls.SharedProc and GarlaZo.NetworkSecurity. It then
' runs, in order, the blob storage check, Azure authentication, the handler-code lookup and the
' connection check. The handler code in ComponentLogon.LogonHandler.sHandler is shared state: it
' comes from the KHData object's CurrentHandlerCode or, failing that, from a logon call. The About
' handlers show About() whatever those steps return, while the other handlers stop at the first
' failed step.
Imports KHCaseDocs.CaseDocEnums
Imports System.Windows.Forms
Imports System.IO

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Imports AddinExpress.MSO

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "WORD RIBBON"


#Region "Common to Word and Excel"
    ''' <summary>
    ''' Runs the reset sequence only when MustReset() asks for it, but reads none of the check
    ''' results, so About() is shown even when reconnecting fails.
    ''' </summary>
    Private Sub btnWordAbout_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)

        ' The resets all come before any check, so the storage, authentication and handler steps
        ' below start from cleared settings rather than from values held over from the previous
        ' session.
        If MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            CheckAzureBlobStorage()

            Dim CheckAuth_blnOK As Boolean
            CheckAuth_blnOK = False
            CheckAzureAuthentication(moCaseDoc, HostApplication, CheckAuth_blnOK)
            ' A handler code is looked up only when none is held after authentication. The KHData
            ' object's CurrentHandlerCode is tried first, and the logon call is the fallback.
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHData As GalvoNix.KHData = Nothing
                Try

                    ' Whichever branch runs, the object obtained here is disposed in the Finally
                    ' block, including when reading CurrentHandlerCode throws.
                    oKHData = GetGalvoNixObject()

                    If Not String.IsNullOrEmpty(oKHData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
                    Else
                        ' Logon exceptions are swallowed; whether the logon worked can only be
                        ' seen from sHandler being filled afterwards.
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                        Catch
                        End Try
                        If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                        End If
                    End If

                Catch
                Finally
                    ' Errors from Dispose are swallowed so that cleanup cannot raise an exception
                    ' out of the click handler.
                    If Not (oKHData Is Nothing) Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If
                End Try
            End If
            CheckConnectionValid(moCaseDoc, HostApplication)
        End If

        ' About() runs whether or not MustReset() was True and whatever the checks above returned.
        About()

    End Sub
#End Region
#Region "Word only"


    ''' <summary>
    ''' Puts FindInCase behind the reset sequence. Each failed step returns before the command runs.
    ''' When MustReset() is False, none of the checks run and FindInCase is called directly.
    ''' </summary>
    Private Sub btnWordFindInCase_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)

        If MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            ' A failed storage check returns at once, so authentication and the handler lookup are
            ' never attempted.
            If Not CheckAzureBlobStorage() Then
                Return
            End If
            Dim Authenticated As Boolean = False
            ' Authenticated starts False and is read straight after this call; the handler stops
            ' unless it is True at that point.
            CheckAzureAuthentication(moCaseDoc, HostApplication, Authenticated)
            If Not Authenticated Then
                Return
            End If
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHData As GalvoNix.KHData = Nothing
                ' blnOK records whether either route produced a handler code. An exception from
                ' GetGalvoNixObject or CurrentHandlerCode is caught with blnOK still False, which
                ' leads to the logon message below.
                Dim blnOK As Boolean = False
                Try

                    oKHData = GetGalvoNixObject()

                    If Not String.IsNullOrEmpty(oKHData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
                        blnOK = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                        Catch
                        End Try
                        ' After the logon attempt, success is judged only by sHandler now holding
                        ' a value.
                        If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                            blnOK = True
                        End If

                    End If

                Catch
                Finally
                    If Not (oKHData Is Nothing) Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If
                End Try
                ' Without a handler code the user is told to log in, and the connection check and
                ' the command are both skipped.
                If blnOK = False Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            ' The connection check is the last step; only after it passes does the command run.
            If Not CheckConnectionValid(moCaseDoc, HostApplication) Then
                Return
            End If
        End If

        ' Reached either with all checks passed or with MustReset() False, in which case no check
        ' was made.
        FindInCase()

    End Sub

    ''' <summary>
    ''' Uses the same sequence as btnWordFindInCase_OnClick. InsertTrackRef runs only when every
    ''' step passes or when no reset was needed.
    ''' </summary>
    Private Sub btnWordInsertTrackRef_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)

        If MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            If Not CheckAzureBlobStorage() Then
                Return
            End If
            Dim Authenticated As Boolean = False
            CheckAzureAuthentication(moCaseDoc, HostApplication, Authenticated)
            If Not Authenticated Then
                Return
            End If
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHData As GalvoNix.KHData = Nothing
                Dim blnOK As Boolean = False
                Try

                    oKHData = GetGalvoNixObject()

                    If Not String.IsNullOrEmpty(oKHData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
                        blnOK = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                        Catch
                        End Try
                        If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                            blnOK = True
                        End If

                    End If

                Catch
                Finally
                    If Not (oKHData Is Nothing) Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If
                End Try
                If blnOK = False Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            If Not CheckConnectionValid(moCaseDoc, HostApplication) Then
                Return
            End If
        End If

        InsertTrackRef()

    End Sub

    ''' <summary>
    ''' Uses the same sequence as btnWordFindInCase_OnClick, ending in InsertTrackRefAndVersion
    ''' instead.
    ''' </summary>
    Private Sub btnWordInsertTrackRefAndVersion_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)

        If MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            If Not CheckAzureBlobStorage() Then
                Return
            End If
            Dim Authenticated As Boolean = False
            CheckAzureAuthentication(moCaseDoc, HostApplication, Authenticated)
            If Not Authenticated Then
                Return
            End If
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHData As GalvoNix.KHData = Nothing
                Dim blnOK As Boolean = False
                Try

                    oKHData = GetGalvoNixObject()

                    If Not String.IsNullOrEmpty(oKHData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
                        blnOK = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                        Catch
                        End Try
                        If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                            blnOK = True
                        End If

                    End If

                Catch
                Finally
                    If Not (oKHData Is Nothing) Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If
                End Try
                If blnOK = False Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            If Not CheckConnectionValid(moCaseDoc, HostApplication) Then
                Return
            End If
        End If

        InsertTrackRefAndVersion()

    End Sub

    ''' <summary>
    ''' Uses the same sequence as btnWordFindInCase_OnClick, ending in UpdateDocFields.
    ''' </summary>
    Private Sub btnWordUpdateDocFields_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)

        If MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            If Not CheckAzureBlobStorage() Then
                Return
            End If
            Dim Authenticated As Boolean = False
            CheckAzureAuthentication(moCaseDoc, HostApplication, Authenticated)
            If Not Authenticated Then
                Return
            End If
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHData As GalvoNix.KHData = Nothing
                Dim blnOK As Boolean = False
                Try

                    oKHData = GetGalvoNixObject()

                    If Not String.IsNullOrEmpty(oKHData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
                        blnOK = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                        Catch
                        End Try
                        If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                            blnOK = True
                        End If

                    End If

                Catch
                Finally
                    If Not (oKHData Is Nothing) Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If
                End Try
                If blnOK = False Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            If Not CheckConnectionValid(moCaseDoc, HostApplication) Then
                Return
            End If
        End If

        If Not UpdateDocFields() Then
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Uses the same sequence as btnWordFindInCase_OnClick, ending in ShowDocInfo.
    ''' </summary>
    Private Sub btnWordDocInfo_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)

        If MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            If Not CheckAzureBlobStorage() Then
                Return
            End If
            Dim Authenticated As Boolean = False
            CheckAzureAuthentication(moCaseDoc, HostApplication, Authenticated)
            If Not Authenticated Then
                Return
            End If
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHData As GalvoNix.KHData = Nothing
                Dim blnOK As Boolean = False
                Try

                    oKHData = GetGalvoNixObject()

                    If Not String.IsNullOrEmpty(oKHData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
                        blnOK = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                        Catch
                        End Try
                        If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                            blnOK = True
                        End If

                    End If

                Catch
                Finally
                    If Not (oKHData Is Nothing) Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If
                End Try
                If blnOK = False Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            If Not CheckConnectionValid(moCaseDoc, HostApplication) Then
                Return
            End If
        End If


        ShowDocInfo()

    End Sub

#End Region
#End Region

#Region "EXCEL RIBBON"


    ''' <summary>
    ''' Saves the active Excel workbook to the case. The steps are: refuse read-only items, run the
    ''' reset sequence if needed, and confirm the connection. Then it decides whether the workbook
    ''' must be prepared (temp copy and removal of custom properties), calls SaveToCase, and on a 0
    ''' result updates properties and clears backups.
    ''' </summary>
    Private Sub btnExcelSaveToCase_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)

        Dim strFullName As String = String.Empty

        ' The read-only check comes before the reset sequence, so a read-only item is refused
        ' without clearing any settings.
        If IsActiveItemReadOnly() Then
            MsgBox("Your file is Read Only. In order to save it to Evlavel you must first save it locally to your PC.", MsgBoxStyle.Exclamation, "Cannot Proceed")
            Exit Sub
        End If

        If MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            If Not CheckAzureBlobStorage() Then
                Return
            End If
            Dim Authenticated As Boolean = False
            CheckAzureAuthentication(moCaseDoc, HostApplication, Authenticated)
            If Not Authenticated Then
                Return
            End If
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHData As GalvoNix.KHData = Nothing
                Dim blnOK As Boolean = False
                Try

                    oKHData = GetGalvoNixObject()

                    If Not String.IsNullOrEmpty(oKHData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
                        blnOK = True
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                        Catch
                        End Try
                        If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                            blnOK = True
                        End If

                    End If

                Catch
                Finally
                    If Not (oKHData Is Nothing) Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If
                End Try
                If blnOK = False Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            If Not CheckConnectionValid(moCaseDoc, HostApplication) Then
                Return
            End If
        End If

        ' lngPrecedent starts at 0 and is passed to SaveToCase, then on to SetNewDocAzureProps.
        Dim lngPrecedent As Integer = 0
        ' This connection check runs even when MustReset() was False, so every save path checks
        ' the connection before anything is written.
        If CheckConnectionValid(moCaseDoc, HostApplication) Then

            ' save precedent
            If Not HostApplication Is Nothing Then

                ' A host that is not Excel skips the workbook preparation but still reaches
                ' SaveToCase below.
                If TypeOf HostApplication Is Excel.Application Then
                    Dim oWB As Excel.Workbook = TryCast(HostApplication, Excel.Application).ActiveWorkbook
                    ' With no active workbook the handler ends silently and SaveToCase is never
                    ' called.
                    If oWB Is Nothing Then Exit Sub

                    Dim bNeedSaveAs As Boolean = False
                    Dim bAlreadyInSCWP As Boolean = False
                    Dim strOldProductVal As String = String.Empty
                    ' strSCWPFolder is matched below as a case-insensitive prefix of the
                    ' workbook's full name.
                    Dim strSCWPFolder As String = SCWPFolder()
                    Dim strFileFolder As String

                    If TypeOf HostApplication Is Excel.Application Then

                        Try
                            TryCast(HostApplication, Excel.Application).ActiveWorkbook.Saved = False
                        Catch
                        End Try
                        ' Any error while reading FullName is swallowed, leaving strFullName empty
                        ' and bAlreadyInSCWP False; the empty name then counts as needing a
                        ' save-as.
                        Try
                            strFullName = TryCast(HostApplication, Excel.Application).ActiveWorkbook.FullName

                            ' strOldProductVal supplies the folder segment "\EXCEL\" that the path
                            ' tests below look for.
                            strOldProductVal = "EXCEL"
                            ' The length check keeps Substring from throwing on names shorter than
                            ' the folder path. For example, with folder "C:\A\B" (6 characters)
                            ' and name "c:\a\b\x.xlsx", the first 6 characters match after
                            ' lowering, so bAlreadyInSCWP becomes True.
                            If strFullName.Length >= strSCWPFolder.Length Then
                                If (strFullName.Substring(0, strSCWPFolder.Length)).ToLower = strSCWPFolder.ToLower Then
                                    ' already in SCWP folder - don't need 'save as'
                                    bAlreadyInSCWP = True
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    strFileFolder = String.Empty
                    Try
                        ' GetDirectoryName may throw or return Nothing for an empty or malformed
                        ' name; both cases leave strFileFolder empty for the next test.
                        strFileFolder = System.IO.Path.GetDirectoryName(strFullName)
                    Catch ex As Exception
                        strFileFolder = String.Empty
                    End Try

                    ' The tests run in order and the first match wins. A name starting with "\\"
                    ' or "http" needs a save-as. A name containing ":\" avoids one only if it
                    ' starts with the LocalApplicationData folder (case-insensitive), contains
                    ' "\Evlavel\", and contains "\EXCEL\", "\AzurePrecedents\" or
                    ' "\MoveActionTemp\" (case-sensitive). For example, a file under
                    ' LocalApplicationData\Evlavel\EXCEL\ keeps bNeedSaveAs False, but the same
                    ' file under the user's Documents folder sets it True. A name that matches no
                    ' branch also keeps it False.
                    If String.IsNullOrEmpty(strFileFolder) Then
                        ' empty or invalid file path
                        bNeedSaveAs = True
                    ElseIf strFullName.IndexOf("\\") = 0 Then
                        ' UNC path
                        bNeedSaveAs = True
                    ElseIf strFullName.IndexOf("http", 0, StringComparison.InvariantCultureIgnoreCase) = 0 Then
                        ' cloud-based path
                        bNeedSaveAs = True
                    ElseIf strFullName.IndexOf(":\") >= 0 Then
                        ' local path

                        If strFullName.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 0, StringComparison.CurrentCultureIgnoreCase) <> 0 Then
                            ' not in LocalApplicationData folder
                            bNeedSaveAs = True
                        ElseIf strFullName.IndexOf("\Evlavel\") < 0 Then
                            ' not in a Evlavel folder
                            bNeedSaveAs = True
                        ElseIf (strFullName.IndexOf("\" & strOldProductVal & "\") < 0) AndAlso (strFullName.IndexOf("\AzurePrecedents\") < 0) AndAlso (strFullName.IndexOf("\MoveActionTemp\") < 0) Then
                            ' not in a temp "explorer" folder - "EXCEL" can be replaced for portability between products
                            bNeedSaveAs = True
                        End If
                    End If

                    Dim IsReadOnlyDoc As Boolean
                    IsReadOnlyDoc = TryCast(HostApplication, Excel.Application).ActiveWorkbook.ReadOnly
                    ' Preparation runs when the workbook is read-only or needs a save-as, and
                    ' never when its name already lies under the SCWP folder.
                    If (IsReadOnlyDoc Or bNeedSaveAs) And Not bAlreadyInSCWP Then
                        Try

                            Dim sTempPath As String

                            If IsReadOnlyDoc Then
                                sTempPath = System.IO.Path.GetTempPath
                                ' A read-only workbook is first saved under the same file name in
                                ' the user's temp folder, so the active workbook becomes that temp
                                ' copy before its properties are removed.
                                TryCast(HostApplication.ActiveWorkbook, Excel.Workbook).SaveAs(System.IO.Path.Combine(sTempPath, System.IO.Path.GetFileName(TryCast(HostApplication.ActiveWorkbook, Excel.Workbook).FullName)))
                            End If

                            Dim oCustDocProps As DocumentProperties = Nothing
                            Try

                                oCustDocProps = TryCast(HostApplication.ActiveWorkbook, Excel.Workbook).CustomDocumentProperties
                                ' The loop always deletes Item(1), so the collection shrinks on
                                ' each pass until Count reaches 0. If fetching or deleting a
                                ' property throws, the loop exits instead of retrying the same
                                ' property forever.
                                While oCustDocProps.Count > 0

                                    Dim oCustDocProp As DocumentProperty = Nothing
                                    Try
                                        oCustDocProp = oCustDocProps.Item(1)

                                        oCustDocProp.Delete()
                                    Catch
                                        Exit While

                                    Finally
                                        ' Each property and the collection are released with
                                        ' ReleaseComObject once used, so no COM references to them
                                        ' remain from this handler.
                                        If Not (oCustDocProp Is Nothing) Then
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oCustDocProp)
                                            Catch ex As Exception
                                            End Try
                                            oCustDocProp = Nothing
                                        End If
                                    End Try

                                End While

                            Catch
                            Finally
                                If Not (oCustDocProps Is Nothing) Then
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oCustDocProps)
                                    Catch
                                    End Try
                                    oCustDocProps = Nothing
                                End If

                            End Try
                            ' The workbook is marked as unsaved after its properties are removed.
                            ' Errors anywhere in this preparation are swallowed and SaveToCase
                            ' still runs.
                            TryCast(HostApplication.ActiveWorkbook, Excel.Workbook).Saved = False

                        Catch
                        End Try
                    End If

                End If

                ' 0 = saved document
                ' 1 = created precedent
                '-1 = aborted

                If SaveToCase(False, lngPrecedent) = 0 Then

                    ' Only a SaveToCase result of 0 leads to these follow-up steps; 1 and -1 skip
                    ' them. Each step has its own Try, so a failure in one does not stop the next.
                    ' Both clean-up calls receive the name read before any temp SaveAs, not the
                    ' temp copy's name.
                    Try
                        ' The precedent number from SaveToCase is passed together with the value
                        ' 1.
                        SetNewDocAzureProps(lngPrecedent, 1)
                    Catch
                    End Try

                    Try
                        ClearAutoSaveBackup(strFullName)
                    Catch
                    End Try

                    Try
                        ClearBackupRecovery(strFullName)
                    Catch
                    End Try

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Mirrors btnWordAbout_OnClick: it runs the reset sequence when needed, reads none of its
    ''' results, and always shows About().
    ''' </summary>
    Private Sub btnExcelAbout_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)

        If MustReset() Then
            AzureEmailAddress = String.Empty
            GalvoNix.KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            KHCommonControls.SharedProc.ResetSettings()
            GarlaZo.NetworkSecurity.ResetSettings()
            ' The storage result is not used here, and the steps below run whatever it returned.
            CheckAzureBlobStorage()
            Dim CheckAuth_blnOK As Boolean
            CheckAuth_blnOK = False
            CheckAzureAuthentication(moCaseDoc, HostApplication, CheckAuth_blnOK)
            ' As in the Word About handler, CurrentHandlerCode is preferred and the logon call is
            ' the fallback. Failures are swallowed, and the KHData object is disposed in the
            ' Finally block.
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHData As GalvoNix.KHData = Nothing
                Try

                    oKHData = GetGalvoNixObject()

                    If Not String.IsNullOrEmpty(oKHData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
                    Else
                        Try
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                        Catch
                        End Try
                        If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                        End If
                    End If

                Catch
                Finally
                    If Not (oKHData Is Nothing) Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If
                End Try
            End If
            CheckConnectionValid(moCaseDoc, HostApplication)
        End If

        ' About() is shown whether or not MustReset() was True.
        About()

    End Sub

#End Region

End Class
