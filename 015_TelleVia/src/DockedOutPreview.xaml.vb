' Shows, in a separate window, a preview of the precedent file for one DocumentToGenerate along
' with matter details read from TellaNo. The precedent label and preview are refreshed from the
' current DTG: AfterLoad does this for the value passed to the constructor, and the DTG setter
' does it for later changes. The open button asks TellaNo to launch the document and start doc
' assist. Docking in stores "no" in the registry and in TellaNo, then raises DockInPreview for the
' listening code. Closing the window clears TellaNo.moDockedOutPreview.
Imports System.Windows
Imports KHCommonControls

Partial Friend Class DockedOutPreviewDialog
    Implements IDialog

    Public Sub New(oDTG As DocumentToGenerate)
        ZenroTro.PreviewControl.AdobePreviewer = Globals.GetAdobeViewer()

        InitializeComponent()
        tbMatterLabel.Text = TellaNo.MatterLabel
        ' The field is set directly rather than through DTG, so no preview loads yet; AfterLoad
        ' shows it.
        moDTG = oDTG
        dcLoad.DoLoaded(Me)
    End Sub

    Private moDTG As DocumentToGenerate
    Public Property DTG As DocumentToGenerate
        Get
            Return moDTG
        End Get
        Set(ByVal value As DocumentToGenerate)
            moDTG = value
            ' Nothing empties both the label and the preview, so the window can be reused with no
            ' document selected.
            If moDTG Is Nothing Then
                rPrecedentType.Text = String.Empty
                pvPreview.Clear()
            Else
                ' For example, Name "Lease " and Document " Lease.docx" become "Lease
                ' (Lease.docx)".
                rPrecedentType.Text = moDTG.Name.Trim & " (" & moDTG.Document.Trim & ")"
                pvPreview.PreviewFile(moDTG.Name, moDTG.FilePathUNC, TellaNo.GetFileTypeForPreview(moDTG.FilePathUNC), "", 0)
            End If
        End Set
    End Property

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        Cancelled = True
        btnOpenPrecedent.ToolTip = "Show the Precedent from which the document will be generated." & ControlChars.CrLf & ControlChars.CrLf & "Please note that if you make changes to the Precedent while you are generating documents the changes will not apply to the documents you are currently generating." & vbCrLf & vbCrLf & "If you wish to generate documents based on the modified precedent, please re-start the Document Generation process."

        btnDockIn.ToolTip = "Dock to dialogs"

        ' This repeats the DTG setter's refresh because the constructor bypassed the property.
        If moDTG Is Nothing Then
            rPrecedentType.Text = String.Empty
            pvPreview.Clear()
        Else
            rPrecedentType.Text = moDTG.Name.Trim & " (" & moDTG.Document.Trim & ")"
            pvPreview.PreviewFile(moDTG.Name, moDTG.FilePathUNC, TellaNo.GetFileTypeForPreview(moDTG.FilePathUNC), "", 0)
        End If

        tbMatterCode.Text = TellaNo.CaseCode
        tbClientName.Text = TellaNo.ClientName
        tbMatterDescription.Text = TellaNo.MatterDescription
    End Sub
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        SaveWindowState()
        Close()
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        SaveWindowState()
        Close()
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        dcLoad.SaveWindowState()
    End Sub

    Private Sub btnOpenPrecedent_Click(sender As Object, e As RoutedEventArgs) Handles btnOpenPrecedent.Click
        TellaNo.RaiseLaunchDocument(moDTG)
        TellaNo.RaiseStartDocAssist()
    End Sub

    Public Event DockInPreview()
    Private Sub btnDockIn_Click(sender As Object, e As RoutedEventArgs) Handles btnDockIn.Click
        ' The registry value and the in-memory flag are both set, so the choice persists beyond
        ' this session and also applies now.
        RegCode.GetAppRegistryKey.SetValue("DockOutPreview", "no")
        TellaNo.ShowDockedOutPreview = "no"
        RaiseEvent DockInPreview()
    End Sub

    Private Sub DockedOutPreview_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' This drops TellaNo's reference to the closed window.
        TellaNo.moDockedOutPreview = Nothing
    End Sub
End Class
