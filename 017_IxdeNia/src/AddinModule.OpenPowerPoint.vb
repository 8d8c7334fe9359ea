' Opens a stored PowerPoint document from its list item by copying it into a local temp folder and
' opening the copy in the host application. When the checkout feature is enabled, it first asks
' the user how to handle a checkout held by another handler or another machine. Choosing read-only
' copies the file into a separate folder and sets its ReadOnly attribute. After opening, the
' presentation is stamped with tracking properties, with a timer-driven retry if reading them back
' fails. The ribbon handler at the end resets and re-authenticates when a global flag asks for it,
' then dispatches to the Excel or PowerPoint open routine by host type.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports GalvoNix
Imports GalvoNix.KHData
Imports KHCaseDocs
Imports KHCommonControls
Imports KHDocumentSelector
Imports TelleVia
Imports GarlaZo
Imports KHConnectionChecker.FileDownloader
Imports System.ComponentModel
Imports KHDocumentSelector.DocSelector


Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Office = Microsoft.Office.Core

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    'Use same trick as Open from Case
    Private Sub OpenPowerpointDocumentFromListItem(ByVal oDocument As DSDocumentListItem)
        ' Every failure in the method is swallowed by this outer Try, so the caller never sees an
        ' exception. A Nothing item or an empty FilePath does nothing at all.
        Try
            If oDocument IsNot Nothing AndAlso Not String.IsNullOrEmpty(oDocument.FilePath) Then

                Dim sTargetFile As String = oDocument.FilePath

                ' Keeps the stored path so that property retrieval later uses it and not the temp
                ' copy's path.
                Dim sOrgFullFileName As String = sTargetFile

                ' The temp folder is built one level at a time, ending in
                ' ...\LocalApplicationData\Evlavel\KHFramework\Temp\MoveActionTemp. If any level
                ' cannot be created, the path is blanked and the method exits silently.
                Dim sTempFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel")
                If IO.Directory.Exists(sTempFolder) = False Then
                    Try
                        IO.Directory.CreateDirectory(sTempFolder)
                    Catch
                        sTempFolder = String.Empty
                    End Try
                End If

                If String.IsNullOrEmpty(sTempFolder) Then
                    Exit Sub
                End If

                sTempFolder = IO.Path.Combine(sTempFolder, "KHFramework")
                If IO.Directory.Exists(sTempFolder) = False Then
                    Try
                        IO.Directory.CreateDirectory(sTempFolder)
                    Catch
                        sTempFolder = String.Empty
                    End Try
                End If

                If String.IsNullOrEmpty(sTempFolder) Then
                    Exit Sub
                End If

                sTempFolder = IO.Path.Combine(sTempFolder, "Temp")
                If IO.Directory.Exists(sTempFolder) = False Then
                    Try
                        IO.Directory.CreateDirectory(sTempFolder)
                    Catch
                        sTempFolder = String.Empty
                    End Try
                End If

                If String.IsNullOrEmpty(sTempFolder) Then
                    Exit Sub
                End If

                sTempFolder = IO.Path.Combine(sTempFolder, "MoveActionTemp")
                If IO.Directory.Exists(sTempFolder) = False Then
                    Try
                        IO.Directory.CreateDirectory(sTempFolder)
                    Catch
                        sTempFolder = String.Empty
                    End Try
                End If

                If String.IsNullOrEmpty(sTempFolder) Then
                    Exit Sub
                End If

                ' Read before any copying so the prefix test after the copy can compare the final
                ' target path against it.
                Dim sSCWPFolder As String = Globals.SCWPFolder()

                Dim bReadOnly As Boolean = False

                ' Without the checkout feature, the loop is skipped and the document is always
                ' copied to MoveActionTemp and opened writable.
                If NetworkSecurity.UseCheckoutFunctionality = True Then

                    ' Only Exit While or Exit Sub ends the loop. Choosing to override undoes the
                    ' other checkout and then loops, so Checkout is called again and the new
                    ' status is checked.
                    While (1 = 1)
                        Dim oCoStatus As CheckoutStatus = Nothing
                        Dim sErrorMessage As String = String.Empty
                        Try
                            ' The checkout destination is the file name under MoveActionTemp. For
                            ' example, a FilePath ending in Plan.pptx gives
                            ' ...\MoveActionTemp\Plan.pptx.
                            oCoStatus = NetworkSecurity.Checkout(oDocument.TrackReference, IO.Path.Combine(sTempFolder, IO.Path.GetFileName(oDocument.FilePath)), ComponentLogon.LogonHandler.sHandler)
                        Catch ex As Exception
                            sErrorMessage = ex.Message
                        End Try
                        ' A Nothing status means the checkout could not be read. Any exception
                        ' text is appended to a fixed message, the user is warned and nothing is
                        ' opened.
                        If oCoStatus Is Nothing Then
                            If String.IsNullOrEmpty(sErrorMessage) Then
                                sErrorMessage = "Unable to check your document's Checked Out status"
                            Else
                                sErrorMessage = "Unable to check your document's Checked Out status" & vbCrLf & vbCrLf & "An error occurred" & vbCrLf & sErrorMessage
                            End If
                            MsgBox(sErrorMessage, MsgBoxStyle.Exclamation, "Cannot open document from Evlavel")
                            Exit Sub
                        End If
                        ' The checkout belongs to a different handler. Declining the first
                        ' question (No is the default button) stops the open.
                        If Not oCoStatus.sCheckedOutToHandler = ComponentLogon.LogonHandler.sHandler Then
                            sErrorMessage = "The document is currently Checked Out by " & oCoStatus.sCheckedOutBy & " on " & oCoStatus.sCheckedOutLocalHost & vbCrLf & vbCrLf & "Do you want to open the document anyway?"
                            If MsgBox(sErrorMessage, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Cannot open document from Evlavel") = MsgBoxResult.No Then
                                Exit Sub
                            End If
                            sErrorMessage = "You can open the document as Read Only or you can Override the checkout, which may lead to %01 losing the changes they are currently making to the document." & vbCrLf & vbCrLf & _
                                            "To open the document as Read Only, click Yes" & vbCrLf & vbCrLf & _
                                            "To Override the checkout, click No" & vbCrLf & vbCrLf & _
                                            "Click Cancel if you do not wish to open the document at all"
                            ' %01 is a placeholder that is replaced with the name of whoever holds
                            ' the checkout.
                            sErrorMessage = sErrorMessage.Replace("%01", oCoStatus.sCheckedOutBy)
                            ' DefaultButton3 makes Cancel the default. Yes opens a read-only copy,
                            ' No overrides the checkout and loops again, and any other result
                            ' leaves the loop to open normally.
                            Dim iCheckResult As Integer = MsgBox(sErrorMessage, MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel + MsgBoxStyle.DefaultButton3, "How do you wish to open the document?")
                            Select Case iCheckResult
                                Case MsgBoxResult.Cancel
                                    Exit Sub
                                Case MsgBoxResult.Yes
                                    ' Read-only copies go to a sibling ReadOnlyTemp folder, so
                                    ' they never share a path with the writable MoveActionTemp
                                    ' copy.
                                    sTempFolder = IO.Path.Combine(New String() {Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "ReadOnlyTemp"})
                                    If IO.Directory.Exists(sTempFolder) = False Then
                                        Try
                                            IO.Directory.CreateDirectory(sTempFolder)
                                        Catch
                                            sTempFolder = String.Empty
                                        End Try
                                    End If
                                    If String.IsNullOrEmpty(sTempFolder) Then
                                        Exit Sub
                                    End If
                                    bReadOnly = True
                                    Exit While
                                Case MsgBoxResult.No
                                    ' undo check out of other user
                                    NetworkSecurity.UndoCheckout(oDocument.TrackReference, oCoStatus.sCheckedOutToHandler)
                                Case Else
                                    Exit While
                            End Select
                        Else
                            ' The same handler holds the checkout on the machine named by
                            ' CaseDoc.CKName(), so the open continues with no prompt.
                            If oCoStatus.sCheckedOutLocalHost = CaseDoc.CKName() Then
                                ' nothing to do here
                                Exit While
                            End If
                            ' The same handler holds the checkout but on another machine. The user
                            ' gets the same confirm-then-choose sequence as for another handler.
                            sErrorMessage = "You already Checked Out this document on " & oCoStatus.sCheckedOutLocalHost & vbCrLf & vbCrLf & "Do you want to open the document anyway?"
                            If MsgBox(sErrorMessage, MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Cannot open document from Evlavel") = MsgBoxResult.No Then
                                Exit Sub
                            End If
                            sErrorMessage = "You can open the document as Read Only or you can Override the checkout, which may lead to %01 losing the changes they are currently making to the document." & vbCrLf & vbCrLf & _
                                            "To open the document as Read Only, click Yes" & vbCrLf & vbCrLf & _
                                            "To Override the checkout, click No" & vbCrLf & vbCrLf & _
                                            "Click Cancel if you do not wish to open the document at all"
                            sErrorMessage = sErrorMessage.Replace("%01", oCoStatus.sCheckedOutBy)
                            Dim iCheckResult As Integer = MsgBox(sErrorMessage, MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel + MsgBoxStyle.DefaultButton3, "How do you wish to open the document?")
                            Select Case iCheckResult
                                Case MsgBoxResult.Cancel
                                    Exit Sub
                                Case MsgBoxResult.Yes
                                    ' In this branch the read-only flag is set before the folder
                                    ' is created. If creation fails, the method still exits before
                                    ' anything is opened.
                                    bReadOnly = True
                                    sTempFolder = IO.Path.Combine(New String() {Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "ReadOnlyTemp"})
                                    If IO.Directory.Exists(sTempFolder) = False Then
                                        Try
                                            IO.Directory.CreateDirectory(sTempFolder)
                                        Catch
                                            sTempFolder = String.Empty
                                        End Try
                                    End If
                                    If String.IsNullOrEmpty(sTempFolder) Then
                                        Exit Sub
                                    End If
                                    Exit While
                                Case MsgBoxResult.No
                                    ' undo check out of other user
                                    NetworkSecurity.UndoCheckout(oDocument.TrackReference, oCoStatus.sCheckedOutToHandler)
                                Case Else
                                    Exit While
                            End Select
                        End If
                    End While

                End If

                ' The target is the chosen temp folder plus the stored file name, either
                ' MoveActionTemp or ReadOnlyTemp.
                sTargetFile = IO.Path.Combine(sTempFolder, IO.Path.GetFileName(oDocument.FilePath))

                ' The ReadOnly attribute is cleared first because a copy left read-only by an
                ' earlier open would otherwise block the delete. If the delete still fails, the
                ' old copy stays and the copy step below is skipped.
                If IO.File.Exists(sTargetFile) Then
                    Try
                        IO.File.SetAttributes(sTargetFile, IO.FileAttributes.Normal)
                        IO.File.Delete(sTargetFile)
                    Catch
                    End Try
                End If

                If IO.File.Exists(sTargetFile) = False Then
                    Try
                        ' Fetches the document's current version by tracking reference, rather
                        ' than reading the stored path directly.
                        NetworkSecurity.FileCopy(oDocument.TrackReference, oDocument.CurrentVersion, sTargetFile)
                        If bReadOnly Then
                            Try
                                ' Adds ReadOnly to the existing attributes with Or, so any other
                                ' attribute flags on the file are kept.
                                IO.File.SetAttributes(sTargetFile, IO.File.GetAttributes(sTargetFile) Or IO.FileAttributes.ReadOnly)
                            Catch ex As Exception
                                'SetAttribute Failure - Do not fail if we could not write the attribute
                            End Try
                        End If
                    Catch
                        ' An empty target makes the prefix test below false, so the later open
                        ' fails and the user is told by the outer handler.
                        sTargetFile = String.Empty
                    End Try
                End If

                '## Start of Windows Server 2008 roaming profiles manipulation ##
                If sTargetFile.Length > sSCWPFolder.Length AndAlso sTargetFile.Substring(0, sSCWPFolder.Length).ToLower = sSCWPFolder.ToLower Then
                    ' Runs only when the target lies under the SCWP folder and is longer than it.
                    ' Any failure inside leaves the target path unchanged.
                    Try

                        Dim sPath As String = sTempFolder

                        ' If the folder still does not exist after this, sPath stays a folder path
                        ' and the copy below targets that path.
                        Try
                            IO.Directory.CreateDirectory(sPath)
                        Catch
                        End Try
                        If IO.Directory.Exists(sPath) Then
                            sPath = IO.Path.Combine(sPath, IO.Path.GetFileName(sTargetFile))
                        End If

                        ' The copy reports failure through oError or an exception. The target is
                        ' switched to sPath only when neither occurred.
                        Dim oError As Exception = Nothing
                        Try
                            NetworkSecurity.FileCopy(sTargetFile, sPath, True, oError)
                        Catch ex As Exception
                            oError = ex
                        End Try
                        If oError Is Nothing Then
                            sTargetFile = sPath
                        End If
                    Catch
                    End Try
                End If
                '## End of Windows Server 2008 roaming profiles manipulation ##


                ' open the file
                Try
                    Try

                        ' Access is logged only for a nonzero tracking reference, and a logging
                        ' failure never blocks the open.
                        If oDocument IsNot Nothing AndAlso oDocument.TrackReference <> 0 Then
                            Try
                                NetworkSecurity.LogDocumentAccess(oDocument.TrackReference, ComponentLogon.LogonHandler.sHandler, "Open Document")
                            Catch ex As Exception

                            End Try
                        End If

                        ' Arguments are ReadOnly False, Untitled False and WithWindow True.
                        ' Read-only protection therefore comes only from the file attribute set
                        ' earlier, not from PowerPoint.
                        TryCast(Me.HostApplication, PowerPoint.Application).Presentations.Open(sTargetFile, Office.MsoTriState.msoFalse, Office.MsoTriState.msoFalse, Office.MsoTriState.msoTrue)

                        ' now mark the file as being from Evlavel
                        SetDocPropsTrackReferenceAndFileLocation(TryCast(Me.HostApplication, PowerPoint.Application).ActivePresentation, NetworkSecurity.SiteGuid, oDocument.TrackReference, oDocument.CurrentVersion, oDocument.FilePath)

                        ' If the properties cannot be read back right away, a WinForms timer
                        ' retries every 1000 ms. It carries the original path and an Attempt count
                        ' of 5 in its Tag for the tick handler.
                        If RetrieveEvlavelDocProperties((TryCast(Me.HostApplication, PowerPoint.Application).ActivePresentation), sOrgFullFileName) = False Then
                            Dim oRetryParams As New RetrieveEvlavelPropertiesClass
                            oRetryParams.FullName = sOrgFullFileName
                            oRetryParams.Attempt = 5

                            Dim oTimer As System.Windows.Forms.Timer = New System.Windows.Forms.Timer()
                            oTimer.Tag = oRetryParams

                            AddHandler oTimer.Tick, AddressOf mtGetEvlavelProperties_Tick
                            oTimer.Interval = 1000
                            oTimer.Start()
                        Else
                            Dim oDocProps As Office.DocumentProperties = Nothing
                            Try
                                Try
                                    ' The presentation is reached through ActivePresentation,
                                    ' which relies on the presentation just opened being the
                                    ' active one.
                                    oDocProps = TryCast(TryCast(Me.HostApplication, PowerPoint.Application).ActivePresentation.CustomDocumentProperties, Office.DocumentProperties)
                                    SetCaseDocProps(oDocProps, oDocument.TrackReference, oDocument.CurrentVersion)
                                Catch

                                End Try
                            Finally
                                ' The properties COM object is released in Finally so it is
                                ' released even when SetCaseDocProps throws.
                                If oDocProps IsNot Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(oDocProps)
                                    Catch
                                    End Try
                                End If
                                oDocProps = Nothing
                            End Try
                        End If

                    Catch
                        ' Rethrows so that every open or stamping failure reaches the single user
                        ' message in the outer handler.
                        Throw
                    End Try
                Catch ex As Exception
                    Try
                        ' The message appears when the target is empty or the file exists. A
                        ' non-empty path whose file is missing produces no message.
                        If String.IsNullOrEmpty(sTargetFile) OrElse IO.File.Exists(sTargetFile) Then
                            MsgBox("PowerPoint could not (re)open the document" & vbCrLf & vbCrLf & "You may be able to open the document from Evlavel instead", MsgBoxStyle.Information, "Cannot (re)open document")
                        End If
                    Catch
                    End Try
                End Try

            End If
        Catch
        End Try
    End Sub

        ''' <summary>
        ''' Only when Globals.MustReset is set does it clear the login and settings state and
        ''' re-authenticate. If CheckAzureBlobStorage is false in that case, it exits without
        ''' opening anything. It then opens from case in whichever host, Excel or PowerPoint, loaded
        ''' the add-in.
        ''' </summary>
        Private Sub btnExcelOpenFromCase_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)
            If Globals.MustReset Then
                AzureEmailAddress = String.Empty
                ' Clears the stored address and resets the data, logon, shared and network
                ' settings before any authentication is retried.
                KHData.FullReset(True)

                ComponentLogon.LogonHandler.Reset()
                SharedProc.ResetSettings()
                NetworkSecurity.ResetSettings()

                If Globals.CheckAzureBlobStorage Then
                    Dim bAuthenticated As Boolean = False
                    ' bAuthenticated is filled in by the call. If it stays False, the click ends
                    ' with no message from this method.
                    CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bAuthenticated)
                    If bAuthenticated = False Then
                        Exit Sub
                    End If
                    'If this is a Azure login need to check if need to logon to KH2013 component
                    If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                        Dim doKHData As KHData = Nothing
                        Dim bHaveLoggedOn As Boolean

                        Try
                            doKHData = Globals.GetGalvoNixObject()
                            If Not String.IsNullOrEmpty(doKHData.CurrentHandlerCode) Then
                                ComponentLogon.LogonHandler.sHandler = doKHData.CurrentHandlerCode
                                bHaveLoggedOn = True
                            Else
                                Try
                                    ' A failed logon is ignored here. Success is judged only by
                                    ' whether sHandler is non-empty afterwards.
                                    ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                                Catch

                                End Try
                                If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                                    bHaveLoggedOn = True
                                End If
                            End If
                        Catch

                        Finally
                            ' The data object is disposed in Finally, so it is released even when
                            ' reading the handler code or logging on throws.
                            If doKHData IsNot Nothing Then
                                Try
                                    doKHData.Dispose()
                                Catch

                                End Try
                                doKHData = Nothing
                            End If
                        End Try

                        ' Neither source produced a handler, so the user is told a login is
                        ' required and nothing is opened.
                        If Not bHaveLoggedOn Then
                            MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                            Exit Sub
                        End If

                    End If
                Else
                    Exit Sub
                End If
            End If

            ' Host applications other than Excel and PowerPoint fall through both tests and the
            ' click does nothing.
            If TypeOf Me.HostApplication Is Excel.Application Then
                'This is Excel
                OpenExcelDocumentFromCase(Me.HostApplication)
            Else
                If TypeOf Me.HostApplication Is PowerPoint.Application Then
                    'This is PowerPoint
                    OpenPowerpointDocumentFromCase(Me.HostApplication)
                End If
            End If
        End Sub

End Class
