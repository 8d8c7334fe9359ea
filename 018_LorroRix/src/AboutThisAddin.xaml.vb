' A settings dialog that also shows version details. Callers set its public properties before
' showing it; the Loaded handler copies them into the controls, and the OK handler copies the
' controls back into the properties before closing. Callers read Cancelled after the window
' closes. It starts True in the constructor, only the OK and uninstall paths set it False, and the
' Closing handler resets it when the window closes any other way. bButtonCloseClick links those
' handlers, because every Close() raises Closing. Screen scaling skips the properties and is read
' from and written to a registry value directly.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarlaZo

Public Class AboutThisAddin

    ''' <summary>
    ''' Tick count taken when the instance is constructed, not when it is shown; the Closed handler
    ''' subtracts it from the close time.
    ''' </summary>
    Private mnDialogLoaded As Long = Date.Now.Ticks
    ''' <summary>
    ''' Set True by the OK, Cancel and uninstall paths just before Close(), so the Closing handler
    ''' can tell them from a title bar close, which leaves it False.
    ''' </summary>
    Private bButtonCloseClick As Boolean
    Private mnLastHeaderLeftButtonUp As Boolean

#Region "Properties"
    ''' <summary>
    ''' Reads False only after OK or a confirmed uninstall; callers treat every other close as a
    ''' cancel.
    ''' </summary>
    Public Property Cancelled As Boolean
    Public Property RestoreQuestionPrompt As Boolean
    Public Property AutoSaveToCase As Boolean
    Public Property AutoSaveWithAttToCase As Boolean
    Public Property AutoSaveWithOptions As Boolean
    Public Property StripEmailChain As Boolean
    Public Property ApplyEmailDateToAllAttachments As Boolean
    Public Property GroupEmailToAction As Boolean
    Public Property IgnoreImages As Boolean
    Public Property IgnoreImagesAtt As Boolean
    ''' <summary>
    ''' Minimum image size in pixels. It is shown as text on load and parsed back with Val on OK,
    ''' falling back to 1000 if the conversion throws.
    ''' </summary>
    Public Property IIMinWidth As Integer
    Public Property IIMinHeight As Integer
    Public Property IgnoreEmbeddedImagesOnly As Boolean
    Public Property IgnoreLocalAddresses As Boolean
    Public Property IgnoreAllAddresses As Boolean
    Public Property WarnPotentiallyMissing As Boolean
    Public Property ConvertToPDF As Boolean
    Public Property IncludeTrackChanges As Boolean
    Public Property Uninstall As Boolean
    Public Property SaveCaseCode As Boolean
    Public Property SaveClientName As Boolean
    Public Property SaveCaseDescription As Boolean
    Public Property ApplySaveCaseChanges As Boolean
    Public Property ReprocessItemsChanges As Boolean
    Public Property SetSubjectLine As Boolean
    Public Property AppendToExistingSubjectLine As Boolean
    Public Property SubjectPrefix As String
    Public Property SubjectLine As String
    Public Property AutoNavigateCaseDiary As Boolean
    Public Property UncompleteActionsWithFollowon As Boolean
    Public Property ShowSaveNotifications As Boolean
    Public Property TurnOffReprocessing As Boolean
    Public Property UncompleteFutureAppointments As Boolean
    ''' <summary>
    ''' Words that replace the literal "Case", "Client" and "Associate" in control captions and
    ''' tooltips, supplied through the constructor.
    ''' </summary>
    Private Property CaseLabel As String
    Private Property ClientLabel As String
    Private Property AssociateLabel As String
#End Region

    ''' <summary>
    ''' Write-only, with no backing field, so the value is not kept. It acts on controls created by
    ''' InitializeComponent and must be set after construction.
    ''' </summary>
    Public WriteOnly Property AllowOverride As Boolean
        Set(value As Boolean)
            If value = True Then
                cbCaseCode.IsEnabled = True
                cbClientname.IsEnabled = True
                cbCaseDescription.IsEnabled = True
            Else
                cbCaseCode.IsEnabled = False
                cbClientname.IsEnabled = False
                cbCaseDescription.IsEnabled = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' sVersion fills the version label. bEnabled False makes the content grid inert and leaves
    ''' btnOK unclickable and dimmed to 40% opacity. The last flag reveals the connectivity button.
    ''' </summary>
    Public Sub New(ByVal sVersion As String,
                   ByVal sCaseLabel As String,
                   ByVal sClientLabel As String,
                   ByVal sAssociateLabel As String,
                   ByVal bEnabled As Boolean,
                   ByVal bIsEvlavel365 As Boolean)

        ' Stored before InitializeComponent but used only after it, once the controls they rename
        ' exist.
        CaseLabel = sCaseLabel
        ClientLabel = sClientLabel
        AssociateLabel = sAssociateLabel


        ' This call is required by the designer.
        InitializeComponent()

        'version handling: get .Net version label and content.
        If bIsEvlavel365 Then
            btnConnectivity.Visibility = Visibility.Visible
        End If
        If bEnabled = False Then
            gContent.IsHitTestVisible = False
            gContent.Focusable = False
            gContent.IsEnabled = False
            btnOK.IsHitTestVisible = False
            btnOK.Opacity = 0.4
        End If

        ' Scans this assembly's own attributes for TargetFrameworkAttribute. TryCast returns
        ' Nothing instead of throwing for other types, so they are skipped, and if several
        ' matched, the last one's display name would remain.
        Dim attributes() As Object = System.Reflection.Assembly.GetExecutingAssembly().GetCustomAttributes(False)
        Dim i As Integer
        For i = 0 To attributes.Length - 1 Step 1
            Dim attribute As Object = attributes(i)
            Dim dn As System.Runtime.Versioning.TargetFrameworkAttribute = Nothing

            Try
                dn = TryCast(attribute, System.Runtime.Versioning.TargetFrameworkAttribute)
            Catch
            End Try

            If dn IsNot Nothing Then
                tbDotNetVersion.Text = dn.FrameworkDisplayName
            End If
        Next

        ' Replace is case sensitive, so only the capitalised word is substituted; the diary
        ' tooltip does a second pass with the lower-cased label. ToolTip.ToString() suits
        ' plain-text tooltips, while the warning tooltip is a TextBlock, so its Text is edited
        ' instead.
        tbCaseInformationOptions.Text = tbCaseInformationOptions.Text.Replace("Case", CaseLabel)
        cbCaseCode.Content = cbCaseCode.Content.ToString().Replace("Case", CaseLabel)
        cbClientname.Content = cbClientname.Content.ToString().Replace("Client", ClientLabel)
        cbCaseDescription.Content = cbCaseDescription.Content.ToString().Replace("Case", CaseLabel)
        cbStripEmailChain.ToolTip = cbStripEmailChain.ToolTip.ToString().Replace("Case", CaseLabel)
        cbIgnoreLocalAddresses.ToolTip = cbIgnoreLocalAddresses.ToolTip.ToString().Replace("Case", CaseLabel)
        cbConvertToPDF.ToolTip = cbConvertToPDF.ToolTip.ToString().Replace("Case", CaseLabel)
        cbIgnoreAllAddresses.ToolTip = cbIgnoreAllAddresses.ToolTip.ToString().Replace("Case", CaseLabel)
        cbNavigateToDiary.Content = cbNavigateToDiary.Content.ToString().Replace("Case", CaseLabel)
        cbNavigateToDiary.ToolTip = cbNavigateToDiary.ToolTip.ToString().Replace("Case", CaseLabel).Replace("case", CaseLabel.ToLower())
        CType(cbWarnPotentiallyMissing.ToolTip, TextBlock).Text = CType(cbWarnPotentiallyMissing.ToolTip, TextBlock).Text.Replace("Case", CaseLabel)

        ' Runs after the Case pass on the same two tooltips, so their final text has both words
        ' replaced.
        cbIgnoreLocalAddresses.ToolTip = cbIgnoreLocalAddresses.ToolTip.ToString().Replace("Associate", sAssociateLabel)
        cbIgnoreAllAddresses.ToolTip = cbIgnoreAllAddresses.ToolTip.ToString().Replace("Associate", sAssociateLabel)

        lblVersionContent.Text = sVersion

        ' Defaults to cancelled so any close that bypasses OK and uninstall reports a cancel.
        Cancelled = True

        RestoreQuestionPrompt = False

        Dim oScaling As Object
        ' Defaults to "100" when the value is absent. Mapping: index 0=100, 1=125, 2=150, 3=200,
        ' and it must stay in step with the Select Case in btnOK_Click. Any unrecognised value
        ' selects index 0.
        oScaling = GetKHOUTLRegistryKey.GetValue("ScreenScaling", "100")
        If oScaling = "125" Then
            cboScreenScaling.SelectedIndex = 1
        ElseIf oScaling = "150" Then
            cboScreenScaling.SelectedIndex = 2
        ElseIf oScaling = "200" Then
            cboScreenScaling.SelectedIndex = 3
        Else
            cboScreenScaling.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Measures from construction to close. A dialog open 150 seconds gives TotalMinutes 2.5, which
    ''' exceeds 2, so it is passed to DoAskToLog with the minutes as text, whether or not the user
    ''' interacted.
    ''' </summary>
    Private Sub AboutThisAddin_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        'log if dialog has been ignored for longer than two minutes
        Dim nDialogClosed As Long = Date.Now.Ticks
        Dim t As TimeSpan = New TimeSpan(nDialogClosed - mnDialogLoaded)
        If t.TotalMinutes > 2 Then
            DoAskToLog(TypeName(Me), "Dialog ignored for " & t.TotalMinutes.ToString & " minutes", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Raised for every Close(), including the button handlers. Those set bButtonCloseClick first,
    ''' so the Cancelled value they chose survives.
    ''' </summary>
    Private Sub AboutThisAddin_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        'another way of closing the window -- clicking the close button in the title bar.
        'here, just set Cancelled to True so calling code won't think that dialog was confirmed by user
        'in case it reads Cancelled flag.
        If bButtonCloseClick = False Then
            Cancelled = True
            RestoreQuestionPrompt = False
        End If
    End Sub

    ''' <summary>
    ''' Runs after the caller has assigned the properties, which is why the copying into controls
    ''' happens here and not in the constructor.
    ''' </summary>
    Private Sub AboutThisAddin_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'bind Ui elements to boolean properties of class

        If IgnoreAllAddresses Then
            IgnoreLocalAddresses = True
            cbIgnoreLocalAddresses.IsChecked = True
            cbIgnoreAllAddresses.IsChecked = True
        Else
            cbIgnoreAllAddresses.IsChecked = False
            cbIgnoreLocalAddresses.IsChecked = IgnoreLocalAddresses
        End If

        If UncompleteActionsWithFollowon Then
            cbUncompleteActionsWithFollowon.IsChecked = True
        Else
            cbUncompleteActionsWithFollowon.IsChecked = False
        End If

        If UncompleteFutureAppointments Then
            cbUncompleteFutureAppointments.IsChecked = True
        Else
            cbUncompleteFutureAppointments.IsChecked = False
        End If

        If WarnPotentiallyMissing Then
            cbWarnPotentiallyMissing.IsChecked = True
        Else
            cbWarnPotentiallyMissing.IsChecked = False
        End If

        cbConvertToPDF.IsChecked = ConvertToPDF
        cbIncludeTrackChanges.IsChecked = IncludeTrackChanges
        cbStripEmailChain.IsChecked = StripEmailChain
        cbUseEmailDateForAttachments.IsChecked = ApplyEmailDateToAllAttachments
        cbGroupEmailsToAction.IsChecked = GroupEmailToAction
        cbNavigateToDiary.IsChecked = AutoNavigateCaseDiary

        ' AutoSaveToCase wins if both save flags are True; if neither is, the save-with-options
        ' radio is selected.
        If AutoSaveToCase Then
            radSaveWithOptions.IsChecked = False
            radSaveAttToCase.IsChecked = False
            radSaveToCase.IsChecked = True
        ElseIf AutoSaveWithAttToCase Then
            radSaveWithOptions.IsChecked = False
            radSaveToCase.IsChecked = False
            radSaveAttToCase.IsChecked = True
        Else
            radSaveToCase.IsChecked = False
            radSaveAttToCase.IsChecked = False
            radSaveWithOptions.IsChecked = True
        End If

        cbIgnoreImages.IsChecked = IgnoreImages
        ' This handler has no Handles clause, so it is called directly here to show or hide the
        ' image detail panel to match the checkbox just set.
        HideOrShowIgnoreImagesInfo(Nothing, Nothing)
        cbIgnoreImagesAtt.IsChecked = IgnoreImagesAtt
        cbIgnoreEmbedded.IsChecked = IgnoreEmbeddedImagesOnly

        ' Integers become text here and are parsed back with Val on OK.
        txtMinPixelsWidth.Text = IIMinWidth.ToString
        txtMinPixelsHeight.Text = IIMinHeight.ToString

        cbCaseCode.IsChecked = SaveCaseCode
        cbClientname.IsChecked = SaveClientName
        cbCaseDescription.IsChecked = SaveCaseDescription
        cbApplyCaseInformationChanges.IsChecked = False 'this is never restored - meant for instance only.
        cbReprocessItemsChanges.IsChecked = ReprocessItemsChanges

        cbNotifications.IsChecked = ShowSaveNotifications
        cbDoNotThreadReprocess.IsChecked = TurnOffReprocessing

        cbSetSubjectLine.IsChecked = SetSubjectLine
        cbAppendSubjectLine.IsChecked = AppendToExistingSubjectLine
        tbPrefix.Text = SubjectPrefix
        tbSubject.Text = SubjectLine

    End Sub

    ''' <summary>
    ''' Asks for confirmation with No as the default button, then looks for UninstallUAC.bat beside
    ''' the executing assembly. It falls back to the current directory and then the 32-bit system
    ''' folder. It only sets flags and closes; the batch file is not started here.
    ''' </summary>
    Private Sub btnUninstall_Click(sender As Object, e As RoutedEventArgs) Handles btnUninstall.Click

        Dim r As MsgBoxResult = MsgBox("PLEASE NOTE: Outlook must be closed for this process to proceed." & vbNewLine _
                         & "If you choose ""Yes"", Outlook will be closed forcibly and you" & vbNewLine _
                         & "will lose any work that you have not saved." & vbNewLine & vbNewLine _
                         & "Are you sure you want to uninstall this product right now?", MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Uninstalling Evlavel Outlook Integration")

        If r = MsgBoxResult.Yes Then
            Dim sBatPath As String = ""
            Dim nLastBS As Integer

            Dim sUrl As String = ""
            Try
                ' The full assembly name is cut at its first comma, leaving the simple name.
                sUrl = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString
                If String.IsNullOrEmpty(sUrl) Then
                    sUrl = ""
                End If
                If sUrl.IndexOf(",") >= 0 Then
                    sUrl = sUrl.Substring(0, sUrl.IndexOf(","))
                End If
                ' CodeBase is a file URI; LocalPath gives a Windows path, and cutting at the last
                ' backslash keeps the folder, so C:\a\b\x.dll becomes C:\a\b.
                Dim uriBuilder As New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
                sBatPath = uriBuilder.LocalPath
                nLastBS = sBatPath.LastIndexOf("\")
                If nLastBS >= 0 Then
                    sBatPath = sBatPath.Substring(0, nLastBS)
                End If
            Catch ex As Exception
            End Try

            ' Fallbacks apply only when the earlier step produced an empty path, including when it
            ' threw.
            If sBatPath = "" Then
                Try
                    sBatPath = System.IO.Directory.GetCurrentDirectory()
                Catch ex As Exception
                End Try
            End If


            If sBatPath = "" Then
                Try
                    sBatPath = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)
                Catch ex As Exception
                    sBatPath = ""
                End Try
            End If

            ' Without the batch file in the resolved folder, the user is pointed to the Control
            ' Panel and the dialog stays open.
            If Not NetworkSecurity.FileExists(sBatPath & "\" & "UninstallUAC.bat") Then
                MsgBox("Could not find the Uninstaller. Uninstall cannot proceed. You can still uninstall this product through your Control Panel.", MsgBoxStyle.Exclamation, "Cannot uninstall")
                Exit Sub
            End If

            ' Sets Cancelled False and Uninstall True, and marks the close as button-driven so the
            ' Closing handler keeps those values.
            If sBatPath <> "" Then
                Try
                    Cancelled = False
                    Uninstall = True
                    bButtonCloseClick = True
                    Me.Close()
                    Exit Sub
                Catch ex As Exception
                End Try
            End If

            MsgBox("Could not find the Uninstaller. Uninstall cannot proceed. You can still uninstall this product through your Control Panel.", MsgBoxStyle.Exclamation, "Cannot uninstall")
            Return
        End If
    End Sub

    ''' <summary>
    ''' Local addresses fall under all addresses, so checking All forces Local on and locks it.
    ''' </summary>
    Private Sub cbIgnoreAllAddresses_Checked(sender As Object, e As RoutedEventArgs) Handles cbIgnoreAllAddresses.Checked
        cbIgnoreLocalAddresses.IsChecked = True
        cbIgnoreLocalAddresses.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Unchecking All only unlocks Local; it stays checked until the user clears it.
    ''' </summary>
    Private Sub cbIgnoreAllAddresses_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbIgnoreAllAddresses.Unchecked
        cbIgnoreLocalAddresses.IsEnabled = True
    End Sub

    ''' <summary>
    ''' GetValueOrDefault treats an indeterminate (Nothing) state as unchecked, which collapses the
    ''' size panel and the embedded-only option.
    ''' </summary>
    Private Sub HideOrShowIgnoreImagesInfo(sender As Object, e As RoutedEventArgs)
        Dim bIsChecked As Boolean = cbIgnoreImages.IsChecked.GetValueOrDefault
        If bIsChecked Then
            bdrIgnoreImages.Visibility = Windows.Visibility.Visible
            gIgnoreImages.Visibility = Windows.Visibility.Visible
            cbIgnoreEmbedded.Visibility = Windows.Visibility.Visible
        Else
            bdrIgnoreImages.Visibility = Windows.Visibility.Collapsed
            gIgnoreImages.Visibility = Windows.Visibility.Collapsed
            cbIgnoreEmbedded.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Sets the flag before Close so the Closing handler leaves these cancel values as set.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As MouseButtonEventArgs)
        Cancelled = True
        RestoreQuestionPrompt = False
        bButtonCloseClick = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Copies every control back into its property and writes registry values, then closes.
    ''' Cancelled is set first, and bButtonCloseClick just before Close.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As MouseButtonEventArgs)

        Cancelled = False

        ' The same key receives both the prompt resets and the scaling value.
        Dim oRestoreQuestionPrompt As Microsoft.Win32.RegistryKey = GetKHOUTLRegistryKey()

        ' IsChecked is Nullable(Of Boolean). Comparing it with True holds only for a checked box,
        ' so an indeterminate box counts as unchecked.
        If cbRestoreQuestionPrompt.IsChecked = True Then
            RestoreQuestionPrompt = True
            ' answers to all Question prompts.
            oRestoreQuestionPrompt.SetValue("RecipientLinkWarning_DoNotShowAgain", "no", Microsoft.Win32.RegistryValueKind.String)
            oRestoreQuestionPrompt.SetValue("SendWithOptionsCancelReadAndUnderstood", "False")
            oRestoreQuestionPrompt.SetValue("SendWithOptionsDeselectReadAndUnderstood", "False")
            DoAskToLog(TypeName(System.Windows.Window.GetWindow(Me)), "Reinstated Question Prompts", Nothing)
        Else
            RestoreQuestionPrompt = False
        End If

        If Not oRestoreQuestionPrompt Is Nothing Then
            ' Inverse of the constructor mapping; an index of -1 (nothing selected) also writes
            ' "100".
            Select Case cboScreenScaling.SelectedIndex
                Case 1
                    oRestoreQuestionPrompt.SetValue("ScreenScaling", "125")
                Case 2
                    oRestoreQuestionPrompt.SetValue("ScreenScaling", "150")
                Case 3
                    oRestoreQuestionPrompt.SetValue("ScreenScaling", "200")
                Case Else
                    oRestoreQuestionPrompt.SetValue("ScreenScaling", "100")
            End Select
        End If


        If cbStripEmailChain.IsChecked = True Then
            StripEmailChain = True
        Else
            StripEmailChain = False
        End If

        If cbUseEmailDateForAttachments.IsChecked = True Then
            ApplyEmailDateToAllAttachments = True
        Else
            ApplyEmailDateToAllAttachments = False
        End If

        If cbGroupEmailsToAction.IsChecked = True Then
            GroupEmailToAction = True
        Else
            GroupEmailToAction = False
        End If

        ' Mirrors the Loaded rule: All implies Local, whatever the Local checkbox shows.
        If cbIgnoreAllAddresses.IsChecked = True Then
            IgnoreLocalAddresses = True
            IgnoreAllAddresses = True
        Else
            IgnoreAllAddresses = False

            If cbIgnoreLocalAddresses.IsChecked = True Then
                IgnoreLocalAddresses = True
            Else
                IgnoreLocalAddresses = False
            End If
        End If

        If cbUncompleteFutureAppointments.IsChecked = True Then
            UncompleteFutureAppointments = True
        Else
            UncompleteFutureAppointments = False
        End If

        If cbUncompleteActionsWithFollowon.IsChecked = True Then
            UncompleteActionsWithFollowon = True
        Else
            UncompleteActionsWithFollowon = False
        End If

        If cbWarnPotentiallyMissing.IsChecked = True Then
            WarnPotentiallyMissing = True
        Else
            WarnPotentiallyMissing = False
        End If

        If cbNavigateToDiary.IsChecked = True Then
            AutoNavigateCaseDiary = True
        Else
            AutoNavigateCaseDiary = False
        End If

        If cbConvertToPDF.IsChecked = True Then
            ConvertToPDF = True
        Else
            ConvertToPDF = False
        End If

        If cbIncludeTrackChanges.IsChecked = True Then
            IncludeTrackChanges = True
        Else
            IncludeTrackChanges = False
        End If

        If cbIgnoreImages.IsChecked = True Then
            IgnoreImages = True
        Else
            IgnoreImages = False
        End If

        If cbIgnoreImagesAtt.IsChecked = False Then
            IgnoreImagesAtt = False
        Else
            IgnoreImagesAtt = True
        End If

        If cbIgnoreEmbedded.IsChecked = True Then
            IgnoreEmbeddedImagesOnly = True
        Else
            IgnoreEmbeddedImagesOnly = False
        End If

        If cbCaseCode.IsChecked = True Then
            SaveCaseCode = True
        Else
            SaveCaseCode = False
        End If

        If cbClientname.IsChecked = True Then
            SaveClientName = True
        Else
            SaveClientName = False
        End If

        If cbCaseDescription.IsChecked = True Then
            SaveCaseDescription = True
        Else
            SaveCaseDescription = False
        End If

        ' Its checkbox is always cleared on load, so this is True only when the user checked it
        ' during this showing.
        If cbApplyCaseInformationChanges.IsChecked = True Then
            ApplySaveCaseChanges = True
        Else
            ApplySaveCaseChanges = False
        End If

        If cbReprocessItemsChanges.IsChecked = True Then
            ReprocessItemsChanges = True
        Else
            ReprocessItemsChanges = False
        End If

        ' The nullable value is used directly as the condition, and Nothing counts as False.
        If cbNotifications.IsChecked Then
            ShowSaveNotifications = True
        Else
            ShowSaveNotifications = False
        End If

        If cbDoNotThreadReprocess.IsChecked Then
            TurnOffReprocessing = True
        Else
            TurnOffReprocessing = False
        End If

        ' Val reads the leading number and ignores the rest: "640px" gives 640, "abc" gives 0, and
        ' rounding away from zero turns "12.5" into 13. The 1000 default survives only if CInt
        ' throws, for a value outside Integer range.
        IIMinWidth = 1000
        Try
            IIMinWidth = CInt(Math.Round(Microsoft.VisualBasic.Val(txtMinPixelsWidth.Text), 0, MidpointRounding.AwayFromZero))
        Catch ex As Exception
        End Try

        IIMinHeight = 1000
        Try
            IIMinHeight = CInt(Math.Round(Microsoft.VisualBasic.Val(txtMinPixelsHeight.Text), 0, MidpointRounding.AwayFromZero))
        Catch ex As Exception
        End Try

        ' The three radios share one group, so normally exactly one of these flags comes out True.
        AutoSaveWithOptions = radSaveWithOptions.IsChecked
        AutoSaveToCase = radSaveToCase.IsChecked
        AutoSaveWithAttToCase = radSaveAttToCase.IsChecked

        SetSubjectLine = cbSetSubjectLine.IsChecked
        AppendToExistingSubjectLine = cbAppendSubjectLine.IsChecked
        SubjectPrefix = tbPrefix.Text
        SubjectLine = tbSubject.Text

        bButtonCloseClick = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Opens UseAPI modally, owned by this dialog's window. The button is visible only when the
    ''' constructor's last flag was True.
    ''' </summary>
    Private Sub btnConnectivity_Click(sender As Object, e As RoutedEventArgs) Handles btnConnectivity.Click
        Dim wndUseApi As New UseAPI()
        wndUseApi.Owner = System.Windows.Window.GetWindow(Me)
        wndUseApi.ShowDialog()
    End Sub
End Class
