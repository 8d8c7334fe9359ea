' Opens documents held in Evlavel inside the Office host: an Excel workbook from a selected list
' item, and PowerPoint documents chosen in the document selector or looked up by track reference.
' The Excel path runs in a fixed order. It first settles any checkout with the user, then picks a
' local folder and reuses an already open workbook where it can. Otherwise it refreshes the local
' copy, opens it, and then stamps and reads the Evlavel document properties. The PowerPoint entry
' points only obtain a DSDocumentListItem and pass it to OpenPowerpointDocumentFromListItem. Most
' failures are caught and either ignored or reported in message boxes.
Option Strict On
Option Explicit On
Option Infer Off

Imports AddinExpress.XL
Imports AddinExpress.PPT
Imports AddinExpress.MSO

Imports System
Imports System.Runtime.InteropServices
Imports KHDocumentSelector
Imports office = Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports System.IO
Imports System.Diagnostics

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' sLocalDir decides where the local copy lives: MoveActionTemp by default, or ReadOnlyTemp
    ''' when the user chooses read-only over an existing checkout. Any exception not handled further
    ''' in is caught at the end and shown in a message box, not thrown to the caller.
    ''' </summary>
    Private Sub OpenExcelDocumentFromListItem(ByVal oDocument As KHDocumentSelector.DSDocumentListItem)

        Try
            ' A missing item or an empty path ends the method silently, before any checkout or
            ' file work.
            If oDocument Is Nothing OrElse String.IsNullOrEmpty(oDocument.FilePath) Then
                Exit Sub
            End If

            '   Take a copy of the name  
            Dim sFilename As String = oDocument.FilePath
            ' Keeps the original server path, because sFilename is later rewritten to the local
            ' copy while property retrieval and its retry timer need the original name.
            Dim sFoundFilename As String = sFilename

            Dim sLocalDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "MoveActionTemp")
            ' Used further down to detect a file lying under this folder, by a case-insensitive
            ' prefix match.
            Dim sNetDir As String = SCWPFolder()

            Dim bIsReadonly As Boolean = False

            'Check out the spreadsheet 
            If GarlaZo.NetworkSecurity.UseCheckoutFunctionality Then
                ' Repeats until the checkout outcome is settled: Exit Do goes on to open the file,
                ' Exit Sub abandons it, and Continue Do calls Checkout again after the user
                ' overrides a checkout.
                Do
                    'Attempt the checkout 
                    Dim oCheckoutStatus As GarlaZo.CheckoutStatus = Nothing
                    Dim sMessage As String = String.Empty

                    Try
                        ' Requests the checkout for this user's handler, naming the local path the
                        ' copy will occupy; if the call throws, only the exception's message text
                        ' is kept.
                        oCheckoutStatus = GarlaZo.NetworkSecurity.Checkout(oDocument.TrackReference, Path.Combine(sLocalDir, Path.GetFileName(oDocument.FilePath)), ComponentLogon.LogonHandler.sHandler)
                    Catch excpt As Exception
                        sMessage = excpt.Message
                    End Try

                    'If we got no checkout status then tell the user and stop 
                    If oCheckoutStatus Is Nothing Then
                        ' A null status ends the open whether Checkout threw or returned nothing;
                        ' the error text is appended only when there was one.
                        If String.IsNullOrEmpty(sMessage) Then
                            sMessage = "Unable to check your spreadsheet's Checked Out status"
                        Else
                            sMessage = "Unable to check your spreadsheet's Checked Out status" & ControlChars.CrLf & ControlChars.CrLf & "An error occurred" & ControlChars.CrLf & sMessage
                        End If

                        MsgBox(sMessage, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Cannot open spreadsheet from Evlavel")

                        Exit Sub
                    End If

                    'Deal with the case when it is already checked out 
                    If oCheckoutStatus.sCheckedOutToHandler <> ComponentLogon.LogonHandler.sHandler Then
                        sMessage = "The spreadsheet is currently Checked Out by " & oCheckoutStatus.sCheckedOutBy & " on " & oCheckoutStatus.sCheckedOutLocalHost & ControlChars.CrLf & ControlChars.CrLf & "Do you want to open the spreadsheet anyway?"

                        ' DefaultButton2 makes No the default answer, so pressing Enter does not
                        ' open the spreadsheet.
                        If MsgBox(sMessage, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Cannot open spreadsheet from Evlavel") = MsgBoxResult.No Then
                            Exit Sub
                        End If

                        ' %01 is a placeholder that the next line replaces with the name of the
                        ' current holder.
                        sMessage = "You can open the spreadsheet as Read Only or you can Override the checkout, which may lead to %01 losing the changes they are currently making to the spreadsheet." & ControlChars.CrLf & ControlChars.CrLf & "To open the spreadsheet as Read Only, click Yes" & ControlChars.CrLf & ControlChars.CrLf & "To Override the checkout, click No" & ControlChars.CrLf & ControlChars.CrLf & "Click Cancel if you do not wish to open the spreadsheet at all"
                        sMessage = sMessage.Replace("%01", oCheckoutStatus.sCheckedOutBy)

                        ' DefaultButton3 makes Cancel the default answer.
                        Select Case MsgBox(sMessage, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton3, "How do you wish to open the spreadsheet?")
                            Case MsgBoxResult.Yes
                                sLocalDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "ReadOnlyTemp")

                                ' If the read-only folder cannot be created, the open is abandoned
                                ' instead of falling back to the checkout folder.
                                If Not Directory.Exists(sLocalDir) Then
                                    Try
                                        Directory.CreateDirectory(sLocalDir)
                                    Catch
                                        sLocalDir = String.Empty
                                    End Try
                                End If

                                If String.IsNullOrEmpty(sLocalDir) Then
                                    Exit Sub
                                End If

                                ' Makes the fetched copy receive the ReadOnly attribute further
                                ' down.
                                bIsReadonly = True

                                Exit Do

                            Case MsgBoxResult.No
                                ' Releases the other handler's checkout; Continue Do then calls
                                ' Checkout again and re-evaluates the fresh status.
                                GarlaZo.NetworkSecurity.UndoCheckout(oDocument.TrackReference, oCheckoutStatus.sCheckedOutToHandler)
                                Continue Do

                            Case MsgBoxResult.Cancel
                                Exit Sub

                            Case Else
                                Exit Do
                        End Select

                        'Deal with the case where it is checked out on this machine by us (we never log in to more than once at once) 
                    ElseIf oCheckoutStatus.sCheckedOutLocalHost = KHCaseDocs.CaseDoc.CKName() Then
                        Exit Do
                    Else
                        ' Same handler but a different host; the user gets the same two prompts as
                        ' in the other-handler branch.
                        sMessage = "You already Checked Out this spreadsheet on " & oCheckoutStatus.sCheckedOutLocalHost & ControlChars.CrLf & ControlChars.CrLf & "Do you want to open the spreadsheet anyway?"

                        If MsgBox(sMessage, MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, "Cannot open spreadsheet from Evlavel") = MsgBoxResult.No Then
                            Exit Sub
                        End If

                        sMessage = "You can open the spreadsheet as Read Only or you can Override the checkout, which may lead to %01 losing the changes they are currently making to the spreadsheet." & ControlChars.CrLf & ControlChars.CrLf & "To open the spreadsheet as Read Only, click Yes" & ControlChars.CrLf & ControlChars.CrLf & "To Override the checkout, click No" & ControlChars.CrLf & ControlChars.CrLf & "Click Cancel if you do not wish to open the spreadsheet at all"
                        sMessage = sMessage.Replace("%01", oCheckoutStatus.sCheckedOutBy)

                        Select Case MsgBox(sMessage, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton3, "How do you wish to open the spreadsheet?")
                            Case MsgBoxResult.Yes
                                bIsReadonly = True
                                sLocalDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "ReadOnlyTemp")

                                If Not Directory.Exists(sLocalDir) Then
                                    Try
                                        Directory.CreateDirectory(sLocalDir)
                                    Catch
                                        sLocalDir = String.Empty
                                    End Try
                                End If

                                If String.IsNullOrEmpty(sLocalDir) Then
                                    Exit Sub
                                End If

                                Exit Do

                            Case MsgBoxResult.No
                                ' Overrides this handler's own checkout on the other host; the
                                ' loop then retries Checkout.
                                GarlaZo.NetworkSecurity.UndoCheckout(oDocument.TrackReference, oCheckoutStatus.sCheckedOutToHandler)
                                Continue Do

                            Case MsgBoxResult.Cancel
                                Exit Sub

                            Case Else
                                Exit Do
                        End Select
                    End If
                Loop
            End If

            'Get the new filename 
            sFilename = Path.Combine(sLocalDir, Path.GetFileName(oDocument.FilePath))

            'If the workbook is already open in Excel then activate it 
            Try
                ' Searches the open workbooks for the local copy. The COM collection is 1-based,
                ' so nDocCount is incremented before indexing and visits 1 through Count. The
                ' FullName comparison is exact and case-sensitive. A match is activated, and
                ' nothing is fetched, logged or reopened. Errors are ignored, including the null
                ' reference raised when the host is not Excel.
                Dim wDocs As Excel.Workbooks = (TryCast(HostApplication, Excel.Application)).Workbooks
                Dim nCount As Integer = wDocs.Count
                Dim nDocCount As Integer = 0

                While (nDocCount < nCount)
                    nDocCount += 1
                    If CType(wDocs(nDocCount), Excel._Workbook).FullName = sFilename Then
                        CType(wDocs(nDocCount), Excel._Workbook).Activate()
                        Exit Sub
                    End If
                End While

                wDocs = Nothing
            Catch
            End Try

            'Remove any old local copy 
            If File.Exists(sFilename) Then
                Try
                    ' Clears any ReadOnly attribute left by an earlier read-only open, since it
                    ' would make Delete fail. If deletion still fails, the stale file remains, the
                    ' fetch below is skipped, and that old copy is opened.
                    File.SetAttributes(sFilename, FileAttributes.Normal)
                    File.Delete(sFilename)

                Catch
                End Try
            End If

            'Fetch the document into sLocalDir if need be 
            If Not File.Exists(sFilename) Then
                'first copy 
                Try
                    'Copy the file from the source.  Do so in a manner that gets the most recent copy (in case someone is moving the signet to us 
                    'while we attempt to pull down the file 
                    GarlaZo.NetworkSecurity.FileCopy(oDocument.TrackReference, oDocument.CurrentVersion, sFilename)

                    'Set READONLY on sFilename
                    If bIsReadonly Then
                        Try
                            ' Adds ReadOnly while keeping the attributes the copy already has; if
                            ' this fails, the file simply opens writable.
                            File.SetAttributes(sFilename, File.GetAttributes(sFilename) Or FileAttributes.ReadOnly)
                        Catch ex As Exception
                        End Try
                    End If

                Catch
                    ' An empty name makes the later Workbooks.Open throw, and that exception
                    ' reaches the handler around the open.
                    sFilename = String.Empty
                End Try
            End If

            'If the file is in the network folder then work on a local copy 
            If sFilename.Length > sNetDir.Length AndAlso sFilename.Substring(0, sNetDir.Length).ToLower = sNetDir.ToLower Then

                ' Applies only when sFilename lies under sNetDir. The Length test keeps Substring
                ' in range, and both sides are lower-cased before comparing. For example, with an
                ' sNetDir of 9 characters, only names longer than 9 whose first 9 characters match
                ' qualify.
                Try
                    Dim sTemp As String = sLocalDir
                    Try
                        System.IO.Directory.CreateDirectory(sTemp)
                    Catch
                    End Try

                    ' If the folder still does not exist, sTemp stays as the folder path itself
                    ' and becomes the copy's destination name.
                    If Directory.Exists(sTemp) Then
                        sTemp = Path.Combine(sTemp, Path.GetFileName(sFilename))
                    End If

                    ' Collects any copy failure, either through this argument or through the Catch
                    ' clause below, which assigns a thrown exception to the same variable;
                    ' sFilename switches to the local copy only if it stays Nothing.
                    Dim bException As Exception = Nothing
                    'Copy the file to the local directory before any manipulations 
                    Try
                        GarlaZo.NetworkSecurity.FileCopy(sFilename, sTemp, True, bException)
                    Catch bException
                    End Try

                    If bException Is Nothing Then
                        sFilename = sTemp
                    End If

                Catch
                End Try
            End If

            Try
                Try
                    'Log in the database 
                    If Not oDocument Is Nothing AndAlso oDocument.TrackReference <> 0 Then
                        Try
                            ' Access is logged only for items with a nonzero track reference, and
                            ' a logging failure never blocks the open.
                            GarlaZo.NetworkSecurity.LogDocumentAccess(oDocument.TrackReference, ComponentLogon.LogonHandler.sHandler, "Open Document")
                        Catch excpt As Exception
                            'Do Nothing if we cannot log 
                        End Try
                    End If

                    ' The following steps read ActiveWorkbook, relying on the workbook just opened
                    ' being the active one.
                    TryCast(HostApplication, Excel.Application).Workbooks.Open(sFilename)


                    'Store the Evlavel Document ID in the document 
                    SetDocPropsTrackReferenceAndFileLocation((TryCast(HostApplication, Excel.Application)).ActiveWorkbook, GarlaZo.NetworkSecurity.SiteGuid, oDocument.TrackReference, oDocument.CurrentVersion, oDocument.FilePath)

                    'Get the Evlavel Properties 
                    If Not RetrieveEvlavelDocProperties((TryCast(HostApplication, Excel.Application)).ActiveWorkbook, sFoundFilename) Then
                        ' RetrieveEvlavelDocProperties returned False, so a WinForms timer retries
                        ' through mtGetEvlavelProperties_Tick every 1000 ms. Its Tag carries the
                        ' original name and an attempt count of 5.
                        Dim oRetryParams As New RetrieveEvlavelPropertiesClass
                        oRetryParams.FullName = sFoundFilename
                        oRetryParams.Attempt = 5
                        Dim tmrRetry As New Timer
                        tmrRetry.Tag = oRetryParams
                        AddHandler tmrRetry.Tick, New System.EventHandler(AddressOf mtGetEvlavelProperties_Tick)
                        tmrRetry.Interval = 1000
                        tmrRetry.Start()
                    Else
                        Dim oDocProps As office.DocumentProperties = Nothing
                        Try
                            ' Writes the track reference and version into the custom properties,
                            ' ignoring any error; the Finally releases the COM wrapper in every
                            ' case.
                            oDocProps = TryCast(TryCast(Me.HostApplication, Excel.Application).ActiveWorkbook.CustomDocumentProperties, office.DocumentProperties)
                            SetCaseDocProps(oDocProps, oDocument.TrackReference, oDocument.CurrentVersion)
                        Catch
                        Finally
                            If Not oDocProps Is Nothing Then
                                Try
                                    Marshal.ReleaseComObject(oDocProps)
                                Catch
                                End Try
                            End If
                            oDocProps = Nothing
                        End Try
                    End If
                Catch
                    ' Rethrows the exception unchanged, so the handler below decides what the user
                    ' sees.
                    Throw
                End Try

            Catch moExcept As Exception
                ' When no file exists at sFilename, including the empty name set after a failed
                ' fetch, the exception passes on to the general handler. Otherwise Excel failed on
                ' an existing file, and the user is told that another copy may be open.
                If Not File.Exists(sFilename) Then Throw
                Try
                    If (File.Exists(sFilename)) Then
                        MsgBox("Excel could not (re)open the workbook" & ControlChars.CrLf & ControlChars.CrLf & "This can happen when you have already opened another copy of the same workbook" & ControlChars.CrLf & ControlChars.CrLf & "If this is the case, please close the other copy, and then re-open the workbook from Evlavel", MsgBoxStyle.Information, "Cannot (re)open workbook")

                    End If
                Catch
                End Try
            End Try
        Catch oExcept As Exception
            ' Catches everything not handled above, including the rethrows, and shows the
            ' exception's message.
            MsgBox("Unable to open the spreadsheet from Evlavel" & ControlChars.CrLf & ControlChars.CrLf & "An error occurred" & ControlChars.CrLf & oExcept.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Cannot open spreadsheet from Evlavel")
        End Try

    End Sub

    ''' <summary>
    ''' Finds the main window of the current process among processes named powerpnt, so the selector
    ''' can be parented to it; if none match, IntPtr.Zero is passed.
    ''' </summary>
    Private Sub OpenPowerpointDocumentFromCase(ByVal HostApplication As Object)

        Dim processes() As Process = Diagnostics.Process.GetProcessesByName("powerpnt")
        Dim hWndMainWindow As IntPtr = IntPtr.Zero
        For Each p As Process In processes
            If p.SessionId = System.Diagnostics.Process.GetCurrentProcess().SessionId AndAlso p.Id = System.Diagnostics.Process.GetCurrentProcess().Id Then
                hWndMainWindow = p.MainWindowHandle
            End If
        Next
        Dim sCaseId As String = String.Empty

        Try
            Dim oDocument As KHDocumentSelector.DSDocumentListItem = Nothing
            Try
                ' Invoke runs the selection synchronously on the dispatcher of oDH, and the lambda
                ' writes the choice into oDocument before it is opened; exceptions from either
                ' step are discarded.
                oDH.Dispatcher.Invoke(Sub() oDocument = KHDocumentSelector.DocumentSelector.SelectDocument(hWndMainWindow, KHDocumentSelector.DocumentSelector.DocumentType.Powerpoint))
                OpenPowerpointDocumentFromListItem(oDocument)
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens only after two gates: CheckAzureAuthentication must leave bContinue True, and
    ''' CheckConnectionValid must return True. Failing either one returns with no message from this
    ''' method.
    ''' </summary>
    Public Sub OpenPowerpointDocumentFromTrackReference(ByVal nTrackReference As Integer)
        Dim bContinue As Boolean = False
        CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bContinue)
        If Not bContinue Then
            Exit Sub
        Else
            If CheckConnectionValid() = False Then Exit Sub
        End If

        Dim oDocument As DSDocumentListItem
        Try
            ' Lookup and open failures are swallowed, so a bad reference opens nothing.
            oDocument = DSDocumentListItem.GetDocument(nTrackReference)
            OpenPowerpointDocumentFromListItem(oDocument)
        Catch ex As Exception
        End Try
    End Sub
End Class
