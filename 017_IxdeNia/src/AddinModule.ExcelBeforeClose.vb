' Intercepts Excel's WorkbookBeforeClose to decide whether a closing workbook should go through
' the case-document save flow, and holds timers that close presentations and quit a PowerPoint
' host. The Excel handler reads the EvlavelTrackReference custom property and the file path to
' classify the workbook. It then checks Azure sign-in and the connection, and asks through
' WantToSave whether to save, discard or cancel. Checkout is undone with the tracked reference
' once the outcome is settled. The shared mdtLastBeforeClose timestamp is set in the later
' activation branches and around the dialog, so a repeat close fired within a second is cancelled.
' tpPPClose's tick closes presentations and, when only one is open, arms tpPPQuit, whose tick
' quits PowerPoint and ends the process.
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Windows.Forms
Imports System.Threading

Imports AddinExpress.MSO
Imports System.Xml.Serialization

Imports GalvoNix

Imports KHCaseDocs
Imports LanneVan
Imports TelleVia

Imports Reg = Microsoft.Win32.Registry
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports Microsoft.Office.Core

Imports ComponentLogon

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Private moCaseDoc As KHCaseDocs.CaseDoc"
#End Region
#Region "Private Shared mdtLastBeforeClose As Date"
#End Region
#Region "Private Property tpExcelQuit As Timer"
#End Region

#Region "Private Sub AdxExcelAppEvents1_WorkbookBeforeClose(ByVal sender As Object, ByVal e As AddinExpress.MSO.ADXHostBeforeActionEventArgs)"
    ''' <summary>
    ''' Leaving e.Cancel False lets Excel finish closing. Every branch that needs the user to act
    ''' again, or that has already closed the workbook itself, sets e.Cancel True first.
    ''' </summary>
    Private Sub AdxExcelAppEvents1_WorkbookBeforeClose(ByVal sender As Object, ByVal e As AddinExpress.MSO.ADXHostBeforeActionEventArgs)

        Dim oXL As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim lCaseDocumentId As Integer = 0
        Dim bOutsideLocals As Boolean = False
        Dim bMadeInOutlook As Boolean = False
        Dim sFile As String = String.Empty
        Dim sProjectName As String = String.Empty
        Dim sSCWP As String = String.Empty
        Dim iTrackReference As Integer = 0
        Dim sPrimaryPath As String = String.Empty
        Dim sUnversionedFN As String

        Try
            oXL = TryCast(e.HostObject, Microsoft.Office.Interop.Excel.Workbook)
            ' A host object that is not an Excel workbook is never allowed to close through this
            ' handler.
            If (oXL Is Nothing) Then
                e.Cancel = True
                Return
            End If

            Try
                ' An unsaved workbook that is not the active one is brought forward, restoring a
                ' minimized window, and its close is refused. The user then closes it again once
                ' it is visible. Errors from the window calls are swallowed, so the checks further
                ' down still run.
                If (oXL IsNot oXL.Application.ActiveWorkbook) Then
                    If (oXL.Saved = False) Then
                        If (oXL.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized) Then
                            oXL.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
                            oXL.Activate()
                        End If
                        e.Cancel = True
                        Return
                    End If
                End If
            Catch
            End Try

            ' Debounce: a close that arrives within a second of the last prompt or activation done
            ' by this handler is cancelled rather than prompting twice. Date.MinValue means no
            ' such prompt has happened yet.
            If (mdtLastBeforeClose > Date.MinValue) Then
                If (DateDiff(DateInterval.Second, mdtLastBeforeClose, Date.Now) < 1) Then
                    e.Cancel = True
                    Return
                End If
            End If

            If (Not (oXL Is Nothing)) Then
                Dim oCDPs As Object = Nothing
                Dim oCDP As Object = Nothing
                Try
                    oCDPs = oXL.CustomDocumentProperties

                    Dim i As Integer = 0
                    Dim iCount As Integer = oCDPs.Count

                    ' Custom document properties are 1-based, so i is incremented before the
                    ' lookup, giving indices 1 through iCount.
                    While (i < iCount)
                        i += 1
                        Try
                            oCDP = oCDPs.item(i)
                            ' On a match the loop exits while oCDP still holds the property. Every
                            ' non-matching property is released and set to Nothing, so after the
                            ' loop oCDP is non-null only when the tracking property was found.
                            If (oCDP.Name = "EvlavelTrackReference") Then
                                Exit While
                            End If
                            If (Not (oCDP Is Nothing)) Then
                                Try
                                    Marshal.ReleaseComObject(oCDP)
                                Catch
                                End Try
                                oCDP = Nothing
                            End If
                        Catch
                            If (Not (oCDP Is Nothing)) Then
                                Try
                                    Marshal.ReleaseComObject(oCDP)
                                Catch
                                End Try
                                oCDP = Nothing
                            End If
                        End Try
                    End While

                    ' iTrackReference and sPrimaryPath stay 0 and empty when the workbook carries
                    ' no tracking property. Those values are still passed to UndoCheckout and the
                    ' backup-clearing calls later.
                    If (Not (oCDP Is Nothing)) Then
                        iTrackReference = oCDP.Value
                        sPrimaryPath = oXL.FullName
                    End If
                Catch
                Finally
                    ' The Finally releases the matched property and the collection on every path,
                    ' including when reading Value throws.
                    If (Not (oCDP Is Nothing)) Then
                        Try
                            Marshal.ReleaseComObject(oCDP)
                        Catch ex As Exception
                        End Try
                        oCDP = Nothing
                    End If

                    If (Not (oCDPs Is Nothing)) Then
                        Try
                            Marshal.ReleaseComObject(oCDPs)
                        Catch ex As Exception
                        End Try
                        oCDPs = Nothing
                    End If
                End Try
            End If

            ' An already saved workbook only needs its checkout undone before Excel closes it. No
            ' prompt is shown.
            If (oXL.Saved = True) Then
                CaseDoc.UndoCheckout(iTrackReference, sPrimaryPath)
                Return
            End If
            sFile = oXL.FullName
            sProjectName = "EXCEL"
        Catch
            Return
        End Try

        sUnversionedFN = String.Empty
        Try
            ' The directory part decides the classification below. An empty result, for example a
            ' name with no folder, counts as outside the local case area.
            sUnversionedFN = Path.GetDirectoryName(sFile)
        Catch ex As Exception
            sUnversionedFN = String.Empty
        End Try

        If (String.IsNullOrEmpty(sUnversionedFN) = True) Then
            bOutsideLocals = True
        ElseIf (sFile.IndexOf("\\") = 0) Then
            bOutsideLocals = True
        ElseIf (sFile.IndexOf(":\") >= 0) Then
            ' For a drive path to count as local, it must start with LocalApplicationData,
            ' ignoring case. It must also contain \Evlavel\ and one of \EXCEL\, \AzurePrecedents\
            ' or \MoveActionTemp\. Failing any one of these marks it outside.
            If (sFile.IndexOf(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), 0, StringComparison.CurrentCultureIgnoreCase) <> 0) Then
                bOutsideLocals = True
            ElseIf (sFile.IndexOf("\Evlavel\") < 0) Then
                bOutsideLocals = True
            ElseIf ((sFile.IndexOf("\" & sProjectName & "\") < 0) AndAlso (sFile.IndexOf("\AzurePrecedents\") < 0) AndAlso (sFile.IndexOf("\MoveActionTemp\") < 0)) Then
                bOutsideLocals = True
            End If
        End If

        ' bMadeInOutlook can only become True for a path that passed the local checks above.
        If (bOutsideLocals = False) Then
            sSCWP = Globals.SCWPFolder()
            If (sFile.Length >= sSCWP.Length) Then
                ' This is a case-insensitive prefix test against the SCWP folder. The length guard
                ' stops Substring from throwing on a path shorter than the folder.
                If (sFile.Substring(0, sSCWP.Length).ToLower = sSCWP.ToLower) Then
                    bMadeInOutlook = True
                End If
            End If
        End If

        ' Only unsaved workbooks in the local case area, or made in Outlook, get the custom
        ' prompt. Any other unsaved workbook falls through with e.Cancel False, so Excel's own
        ' close handling applies.
        If ((oXL.Saved = False) AndAlso ((bOutsideLocals = False) Or (bMadeInOutlook = True))) Then

            Dim bAuthenticated As Boolean = False
            ' Without Azure authentication the close is refused, so unsaved case work is not lost.
            CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bAuthenticated)
            If Not bAuthenticated Then
                e.Cancel = True
                Return
            End If

            If Not CheckConnectionValid(moCaseDoc, Me.HostApplication) Then
                If MsgBox("Close this workbook without saving?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Close anyway?") = MsgBoxResult.Yes Then
                    ' If the user agrees to discard, the workbook is marked saved and closed
                    ' directly. When it was the only open workbook, a 500 ms timer is also
                    ' started.
                    If (oXL.Application.Workbooks.Count = 1) Then
                        oXL.Saved = True
                        oXL.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges, System.Reflection.Missing.Value, System.Reflection.Missing.Value)
                        tpExcelQuit = New System.Windows.Forms.Timer
                        tpExcelQuit.Interval = 500
                        tpExcelQuit.Start()
                    Else
                        oXL.Saved = True
                        oXL.Close(Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges, System.Reflection.Missing.Value, System.Reflection.Missing.Value)

                    End If
                End If
                ' The close is cancelled here in both cases: either the user declined, or the
                ' workbook has already been closed by the code above.
                e.Cancel = True
                Return
            End If

            Dim sTitle As String
            sTitle = "this workbook"
            Try
                sTitle = oXL.Name
            Catch
            End Try

            Try
                ' A minimized window is restored and brought to the front, and the close is
                ' cancelled. The dialog is therefore never shown over a hidden workbook, and the
                ' user closes again from the visible window.
                If (oXL.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized) Then
                    oXL.Application.ActiveWindow.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
                    OLEWindow.BringToFore(oXL.Application.ActiveWindow)
                    e.Cancel = True
                    mdtLastBeforeClose = Date.Now
                    Return
                End If
            Catch
            End Try

            ' The Save branch saves through ActiveWorkbook. Making this workbook active first, and
            ' cancelling this close, keeps that save aimed at the right file.
            If (oXL IsNot oXL.Application.ActiveWorkbook) Then
                oXL.Activate()
                e.Cancel = True
                mdtLastBeforeClose = Date.Now
                Return
            End If

            ' Both the caption and the label carry a %01 placeholder: the caption gets the
            ' application name and the label gets the workbook name.
            Dim oWTS As New WantToSave
            oWTS.Text = oWTS.Text.Replace("%01", "Excel")
            oWTS.Label1.Text = oWTS.Label1.Text.Replace("%01", sTitle)

            ' The timestamp is stamped before and after the modal dialog. A second close event
            ' raised while the dialog is open, or right after it, is then caught by the debounce.
            mdtLastBeforeClose = Date.Now
            oWTS.ShowDialog()
            mdtLastBeforeClose = Date.Now
            Dim eResult As WantToSave.WantToSaveResult = oWTS.Result
            Try
                oWTS.Dispose()
            Catch
            End Try

            oWTS = Nothing

            ' The dialog can shift focus, so the workbook is re-activated and brought forward.
            ' DoEvents lets Excel process the activation before the save below uses
            ' ActiveWorkbook.
            If (oXL IsNot oXL.Application.ActiveWorkbook) Then
                oXL.Activate()

                Try
                    System.Windows.Forms.Application.DoEvents()
                Catch
                End Try

                OLEWindow.BringToFore(oXL.ActiveWindow)

                Try
                    System.Windows.Forms.Application.DoEvents()
                Catch
                End Try
            End If

            ' DoNotSave and a successful Save both leave e.Cancel False, so Excel closes the
            ' workbook afterwards. Cancel keeps it open.
            Select Case (eResult)
                Case WantToSave.WantToSaveResult.Cancel
                    e.Cancel = True
                    Return
                Case WantToSave.WantToSaveResult.DoNotSave
                    Try
                        ' Marking the workbook saved stops Excel from raising its own save prompt
                        ' when the close continues. Each cleanup step is wrapped separately, so
                        ' one failure does not skip the others.
                        oXL.Saved = True
                        CaseDoc.UndoCheckout(iTrackReference, sPrimaryPath)
                        Try
                            ClearAutoSaveBackup(sPrimaryPath)
                        Catch
                        End Try
                        Try
                            ClearBackupRecovery(sPrimaryPath)
                        Catch
                        End Try
                    Catch
                    End Try
                    Exit Select
                Case WantToSave.WantToSaveResult.Save

                    ' Authentication and the connection are checked again, because they may have
                    ' lapsed while the dialog was open.
                    Dim bSaveAuthenticated As Boolean = False
                    CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bSaveAuthenticated)
                    If Not bSaveAuthenticated Then
                        e.Cancel = True
                        Return
                    End If

                    If Not CheckConnectionValid(moCaseDoc, Me.HostApplication) Then
                        e.Cancel = True
                        Return
                    End If

                    ' The copy is first saved under LocalApplicationData\Evlavel\EXCEL\Temp\ in a
                    ' new folder named by a GUID without dashes (32 hex digits). SaveAs acts on
                    ' ActiveWorkbook, which the activation above makes this workbook.
                    If (bMadeInOutlook = True) Then
                        Dim sTempFolder As String = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "Evlavel", sProjectName, "Temp", Guid.NewGuid().ToString().Replace("-", ""))

                        Try
                            Directory.CreateDirectory(sTempFolder)
                        Catch
                        End Try

                        sTempFolder = Path.Combine(sTempFolder, CaseDoc.GetUnversionedFilename(sFile))
                        TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.SaveAs(sTempFolder)

                        sFile = sTempFolder
                    End If

                    ' lCaseDocumentId is still 0 at this point. On failure the close is cancelled
                    ' and the workbook is flagged unsaved again, so the user's changes are not
                    ' treated as stored.
                    If ((moCaseDoc.SaveDocument(lCaseDocumentId, String.Empty)) = False) Then
                        e.Cancel = True
                        TryCast(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.Saved = False
                        Return
                    End If

                    Try
                        ' The confirmation form is built with 250, and its errors are ignored so
                        ' they cannot block the close.
                        Dim oSD As New frmSaved(250)
                        oSD.ShowDialog()
                    Catch
                    End Try

                    ' After a successful save the same cleanup runs as for DoNotSave: undo the
                    ' checkout, then clear the auto-save and recovery backups for the primary
                    ' path.
                    Try
                        CaseDoc.UndoCheckout(iTrackReference, sPrimaryPath)
                    Catch
                    End Try
                    Try
                        ClearAutoSaveBackup(sPrimaryPath)
                    Catch
                    End Try
                    Try
                        ClearBackupRecovery(sPrimaryPath)
                    Catch
                    End Try
                    Exit Select
            End Select

        End If

    End Sub
#End Region

#Region "Private WithEvents tpPPClose As Timer"
    ''' <summary>
    ''' Runs once per start. The tick handler stops and disposes this timer before doing any work.
    ''' </summary>
    Private WithEvents tpPPClose As System.Windows.Forms.Timer
#End Region
#Region "Private WithEvents tpPPQuit As Timer"
    ''' <summary>
    ''' Started only by tpPPClose_Tick, when a single presentation was just closed. It gives
    ''' PowerPoint 500 ms before the quit.
    ''' </summary>
    Private WithEvents tpPPQuit As System.Windows.Forms.Timer
#End Region

#Region "Private tpPPClose_Tick(ByVal sender As Object, ByVal e As EventArgs)"
    ''' <summary>
    ''' The timer is torn down first, so a slow close cannot cause the tick to fire again.
    ''' </summary>
    Private Sub tpPPClose_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tpPPClose.Tick

        If Not (tpPPClose Is Nothing) Then
            Try
                tpPPClose.Stop()
            Catch
            End Try
            Try
                tpPPClose.Dispose()
            Catch
            End Try

            tpPPClose = Nothing
        End If

        Try
            ' With exactly one presentation open, closing it leaves PowerPoint empty. So after the
            ' close, the COM reference is released, a collection is forced and the quit timer is
            ' armed. With more than one open, only the active presentation is closed.
            If (TryCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).Presentations.Count = 1) Then
                Dim oPP As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing
                Try
                    oPP = TryCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).Presentations.Item(1)
                Catch ex As Exception
                End Try

                Try
                    ' Setting Saved to msoTrue before Close stops PowerPoint from asking to save
                    ' changes.
                    oPP.Saved = MsoTriState.msoTrue
                Catch
                End Try

                Try
                    oPP.Close()
                Catch
                End Try

                Try
                    Marshal.FinalReleaseComObject(oPP)
                Catch
                End Try
                oPP = Nothing

                GC.Collect()

                ' The quit is deferred to a separate tick instead of running here, so the close
                ' can complete first.
                tpPPQuit = New System.Windows.Forms.Timer
                tpPPQuit.Interval = 500
                tpPPQuit.Start()

            Else
                ' The cast to _Presentation reaches Saved and Close on the active presentation.
                ' Errors anywhere in this method are swallowed by the outer Try.
                CType(TryCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Saved = MsoTriState.msoTrue
                CType(TryCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation, Microsoft.Office.Interop.PowerPoint._Presentation).Close()
            End If
        Catch
        End Try

    End Sub
#End Region

#Region "Private tpPPQuit_Tick(ByVal sender As Object, ByVal e As EventArgs)"
    ''' <summary>
    ''' Quits PowerPoint and then ends the current process. The process kill runs whether or not
    ''' Quit succeeds, because each step has its own Try.
    ''' </summary>
    Private Sub tpPPQuit_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tpPPQuit.Tick

        ' The timer is stopped and disposed, then set to Nothing, so this quit runs only once per
        ' start.
        If Not (tpPPQuit Is Nothing) Then
            Try
                tpPPQuit.Stop()
            Catch
            End Try
            Try
                tpPPQuit.Dispose()
            Catch
            End Try

            tpPPQuit = Nothing
        End If

        Try
            Dim oPPs As Microsoft.Office.Interop.PowerPoint.Application = Nothing
            Try
                oPPs = TryCast(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application)
            Catch
            End Try

            Try
                ' The Presentations collection and the application object are fully released, and
                ' a collection is forced. This drops the add-in's COM references before and after
                ' Quit.
                Marshal.FinalReleaseComObject(oPPs.Presentations)
            Catch
            End Try

            Try
                oPPs.Quit()
            Catch ex As Exception
            End Try

            Try
                Marshal.FinalReleaseComObject(oPPs)
            Catch
            End Try
            oPPs = Nothing

            GC.Collect()

            Try
                ' The current process is terminated outright once PowerPoint has been asked to
                ' quit and its references have been released.
                Process.GetCurrentProcess.Kill()
            Catch ex As Exception
            End Try
        Catch
        End Try

    End Sub
#End Region

End Class
