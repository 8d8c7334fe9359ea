' Auto-saves Excel workbooks that live outside the local machine as new versions in a document
' store, and also handles add-in errors, caches a database capability check and brings the host
' window forward. The auto-save routine works in stages: it saves the workbook and compares a hash
' against a recorded one, then makes a local backup and reads the track reference from a custom
' property. It then looks up the network path and version through a stored procedure, writes the
' track reference and next version back into custom properties, and uploads the backup. Any stage
' that fails leaves the workbook marked unsaved and stops. The stored-procedure check keeps its
' answer in a shared tri-state field that DoReset clears.
Imports System.IO
Imports System.Runtime.InteropServices

Imports AddinExpress.MSO

Imports GalvoNix
Imports GalvoNix.Enums

Imports KHCaseDocs.CaseDoc
Imports GarlaZo

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Imports System.Runtime.CompilerServices

Imports System.Windows.Forms
Imports GalvoNix.Utilities
Imports System.Data.SqlClient
Imports GalvoNix.Deployment
Imports KHCaseDocs
Imports ComponentLogon

Imports Microsoft.Win32

Partial Public Class AddinModule
    Inherits ADXAddinModule

    ''' <summary>
    ''' Runs only for non-local workbooks, and every failure returns quietly instead of throwing.
    ''' Most failure paths set Saved = False so that Excel still treats the workbook as dirty and
    ''' will prompt later. The workbook is never reassigned despite being ByRef.
    ''' </summary>
    Private Shared Sub AutoSaveExcelWorkbook(ByRef oEDoc As Excel.Workbook)

        Dim lTrackRef As Integer

        Dim sPath As String = String.Empty
        Dim bIsLocal As Boolean = False
        ' If FullName or the locality check throws, nothing is saved or changed.
        Try
            sPath = oEDoc.FullName
            bIsLocal = AddinModule.IsLocal(sPath, "EXCEL")
        Catch
            Return
        End Try

        If Not bIsLocal Then
            'Calling the Save method ALTERS the Saved property;
            'the expectation is that SAVING just does that!
            'Since we are about to set Saved = False, then save the existing state
            Dim bCurrentSavedState As Boolean = oEDoc.Saved
            Try
                ' The save happens before hashing, so the hash reflects the file just written; a
                ' failed save aborts before any backup or upload.
                oEDoc.Save()
            Catch
                Return
            End Try

            Dim yHash() As Byte = New Byte() {}

            Try
                yHash = GetHash(sPath)

                ' A matching hash ends the run with nothing uploaded; the pre-save Saved flag is
                ' put back only in PromptOnAllDocuments mode, otherwise Excel keeps the True that
                ' Save set. A mismatch restores the prior flag and carries on, as does any
                ' exception raised while hashing or checking.
                If CheckPathHash(sPath, yHash) Then
                    If CaseDoc.AutoSave = CaseDoc.AutoSaveSettings.PromptOnAllDocuments Then
                        oEDoc.Saved = bCurrentSavedState
                    End If

                    Return
                Else
                    oEDoc.Saved = bCurrentSavedState
                End If
            Catch

            End Try

            Dim sSourceBackupPath As String = String.Empty

            Try
                ' The backup path is the file that is later uploaded and then deleted; an
                ' exception is treated the same as an empty path.
                sSourceBackupPath = CreateAutoSaveBackup(sPath)
            Catch
                sSourceBackupPath = String.Empty
            End Try

            If String.IsNullOrEmpty(sSourceBackupPath) Then
                Try
                    oEDoc.Saved = False
                Catch

                End Try

                Return
            End If

            ' In PromptOnAllDocuments mode the backup is made but nothing is uploaded, and the workbook
            ' stays marked unsaved.
            If CaseDoc.AutoSave = CaseDoc.AutoSaveSettings.PromptOnAllDocuments Then
                Try
                    oEDoc.Saved = False
                Catch

                End Try

                Return
            End If

            Dim oProperties As Object = Nothing
            Dim oProperty As Object = Nothing

            Try
                ' Both COM objects are released in Finally whether or not the read succeeded, so
                ' the later property update starts from fresh references.
                oProperties = oEDoc.CustomDocumentProperties

                'AUDIT
                oProperty = oProperties.Item("EvlavelTrackReference")

                ' If the property is missing or unreadable, lTrackRef stays 0 and that is what the query
                ' receives as the track reference.
                lTrackRef = oProperty.Value
            Catch
            Finally
                If oProperty IsNot Nothing Then
                    Try
                        Marshal.ReleaseComObject(oProperty)
                    Catch ex As Exception

                    End Try
                    oProperty = Nothing
                End If

                If oProperties IsNot Nothing Then
                    Try
                        Marshal.ReleaseComObject(oProperties)
                    Catch ex As Exception

                    End Try

                    oProperties = Nothing
                End If
            End Try

            ' Without a logon handler there is no user to attribute the upload to, so the run
            ' stops here with the backup left in place.
            If String.IsNullOrEmpty(LogonHandler.sHandler) Then
                Try
                    oEDoc.Saved = False
                Catch

                End Try
                Return
            End If

            Dim oKHData As KHData = Nothing
            Dim oDS As DataSet = Nothing

            Dim sNetworkPath As String = Nothing
            Dim nRetrievedTrackReference As Integer
            Dim nRetrievedVersion As Integer

            Try
                ' Any failure from here on, including an empty result where Rows(0) throws, falls
                ' to the Catch, which marks the workbook unsaved. The DataSet and data object are
                ' disposed in Finally on every path, including the early Returns.
                oKHData = New KHData()

                If oKHData Is Nothing Then
                    Try
                        oEDoc.Saved = False
                    Catch

                    End Try

                    Return
                ElseIf oKHData.KHErrorCode() <> 0 Then
                    Try
                        oEDoc.Saved = False
                    Catch

                    End Try

                    Return
                End If

                Dim oPTrackReference As OleDb.OleDbParameter = New OleDb.OleDbParameter("TrackReference", OleDb.OleDbType.Integer)
                oPTrackReference.Value = lTrackRef

                Dim oPVersion As OleDb.OleDbParameter = New OleDb.OleDbParameter("Version", OleDb.OleDbType.Integer)
                oPVersion.Value = 0

                Dim params() As OleDb.OleDbParameter = New OleDb.OleDbParameter() {oPTrackReference, oPVersion}

                ' The Version parameter is always sent as 0; only FilePath and RetrievedVersion
                ' are read, and only from the first row.
                oDS = oKHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", params, False)

                With oDS.Tables(0).Rows(0)
                    sNetworkPath = .Item("FilePath").ToString().Trim()
                    ' The track reference written back is the one read from the workbook, not a
                    ' value taken from the query result.
                    nRetrievedTrackReference = lTrackRef
                    nRetrievedVersion = .Item("RetrievedVersion")
                End With
            Catch
                Try
                    oEDoc.Saved = False
                Catch

                End Try
                Return
            Finally
                If oDS IsNot Nothing Then
                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                End If
                If oKHData IsNot Nothing Then
                    Try
                        oKHData.Dispose()
                    Catch
                    End Try
                    oKHData = Nothing
                End If
            End Try

            ' A blank FilePath in the result means there is nowhere to upload, so the run stops
            ' before any property is touched.
            If String.IsNullOrEmpty(sNetworkPath) Then
                Try
                    oEDoc.Saved = False
                Catch

                End Try
                Return
            End If

            Try
                Dim bSuccess As Boolean = False

                oProperties = Nothing

                Try
                    ' A missing property makes Item throw, leaving oProperty Nothing, so the next
                    ' branch adds it as a string property instead.
                    oProperties = oEDoc.CustomDocumentProperties

                    Try
                        'AUDIT
                        oProperty = oProperties.Item("EvlavelTrackReference")
                    Catch
                    End Try

                    If oProperty Is Nothing Then
                        Try
                            oProperty = oProperties.Add(Name:="EvlavelTrackReference", LinkToContent:=False, Type:=MsoDocProperties.msoPropertyTypeString, Value:=nRetrievedTrackReference.ToString())
                        Catch
                        End Try
                    Else
                        oProperty.Value = nRetrievedTrackReference.ToString()
                    End If

                    ' Releasing right after each property keeps only one property reference alive
                    ' at a time; the Finally releases whatever is left if an exception cut this
                    ' short.
                    Try
                        Marshal.ReleaseComObject(oProperty)
                        oProperty = Nothing
                    Catch
                    End Try

                    Try
                        'VERSION NUMBER
                        oProperty = oProperties.Item("EvlavelVersionNumber")
                    Catch
                    End Try

                    If oProperty Is Nothing Then
                        Try
                            ' The stored version number is one past the retrieved one, so a
                            ' RetrievedVersion of 4 becomes "5". Both properties are changed in
                            ' memory only, and the workbook is not saved again in this method.
                            oProperty = oProperties.Add(Name:="EvlavelVersionNumber", LinkToContent:=False, Type:=MsoDocProperties.msoPropertyTypeString, Value:=(nRetrievedVersion + 1).ToString())
                        Catch
                        End Try
                    Else
                        oProperty.Value = (nRetrievedVersion + 1).ToString()
                    End If

                    Try
                        Marshal.ReleaseComObject(oProperty)
                        oProperty = Nothing
                    Catch

                    End Try

                Catch
                Finally
                    If oProperty IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(oProperty)
                        Catch ex As Exception

                        End Try
                        oProperty = Nothing
                    End If
                    If oProperties IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(oProperties)
                        Catch ex As Exception

                        End Try

                        oProperties = Nothing
                    End If
                End Try


                ' The upload uses the backup copy rather than the open workbook file, and the
                ' comment text names the logon handler.
                NetworkSecurity.FileSaveNewVersion(lTrackRef, sNetworkPath, sSourceBackupPath, LogonHandler.sHandler, "Auto Saved for " & LogonHandler.sHandler, bSuccess)

                If bSuccess Then
                    Try
                        ' Attributes are reset to Normal first so a read-only backup can still be
                        ' deleted; either failure is ignored.
                        IO.File.SetAttributes(sSourceBackupPath, IO.FileAttributes.Normal)
                    Catch

                    End Try

                    Try
                        IO.File.Delete(sSourceBackupPath)
                    Catch

                    End Try
                Else
                    ' A failed upload keeps the backup file and marks the workbook unsaved.
                    Try
                        oEDoc.Saved = False
                    Catch

                    End Try
                    Return
                End If
            Catch
                Try
                    oEDoc.Saved = False
                Catch

                End Try
                Return
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Builds a report from the HResult, message, inner exception and stack trace, copies it to the
    ''' clipboard and then shows a message box. Handled is set only after the clipboard copy
    ''' succeeds. A failure before that reaches the outer Catch, so no message appears and the error
    ''' stays unhandled.
    ''' </summary>
    Private Sub AddinModule_OnError(ByVal e As AddinExpress.MSO.ADXErrorEventArgs) Handles Me.OnError
        Try
            If e IsNot Nothing AndAlso e.ADXError IsNot Nothing Then

                Dim sText As String

                ' Errors with this HResult produce no report and are left unhandled.
                If e.ADXError.HResult <> -2146233088 Then ' 0x80131500
                    sText = e.ADXError.HResult.ToString() & ": " & e.ADXError.Message

                    If e.ADXError.InnerException IsNot Nothing Then
                        Try
                            ' The inner exception line is optional; a failure while reading it
                            ' keeps the text built so far.
                            sText = sText & vbCrLf & "  Inner Exception" & e.ADXError.InnerException.HResult.ToString() & " - " & e.ADXError.InnerException.Message
                        Catch

                        End Try
                    End If

                    If Not String.IsNullOrEmpty(e.ADXError.StackTrace) Then
                        sText = sText & vbCrLf & "Stack Trace:" & vbCrLf & e.ADXError.StackTrace
                    End If

                    Clipboard.SetText(sText)

                    e.Handled = True

                    MsgBox("Add-in Express encountered an error while loading the Evlavel add-in" &
                                vbCrLf & vbCrLf & "This may be a non-fatal error and you may be able to continue working" &
                                vbCrLf & vbCrLf & "The text of the error has been copied to your clipboard" &
                                vbCrLf & "PLEASE NOTE: DO NOT take a SCREEN SHOT of this message. The information we need has already been copied, and all you need to do is paste it into an Email, a Word document or another text editor." &
                                vbCrLf & vbCrLf & "Once you have pasted the information, click OK to try to continue", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "An error occurred")
                End If
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Clearing the cache to 0 makes the next HasSPGetDocumentFileData call query the database
    ''' again.
    ''' </summary>
    Public Shared Sub DoReset()
        mnHasSPGetDocumentFileData = 0
    End Sub

    ''' <summary>
    ''' Reports whether the stored procedure ky_NETSPGetDocumentFileData exists. The shared field
    ''' caches the answer: 0 means not yet known, 1 means absent and 2 means present.
    ''' </summary>
    Private Shared Function HasSPGetDocumentFileData() As Boolean
        ' The database is queried only while the cache is 0; a value of 1 or 2 is answered
        ' directly by the final If.
        If mnHasSPGetDocumentFileData = 0 Then
            Dim oDS As DataSet = Nothing
            Dim oKHData As KHData = Nothing

            Try
                Dim sSQL As String = "SELECT TOP 1 1 AS [OK] FROM sys.objects [SO] where [SO].[name] = 'ky_NETSPGetDocumentFileData' AND [SO].[type] = 'P'"

                Try
                    ' A logon failure is ignored and the query is still attempted; if it then
                    ' fails, the outer Catch returns False.
                    LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                Catch ex As Exception

                End Try

                oKHData = New KHData(True, True)
                oKHData.ApplicationName("KHDesktop_OfficeAddin")

                oDS = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)

                ' No rows means no procedure of type 'P' with that name exists, and 1 is cached so
                ' the query is not repeated.
                If oDS.Tables(0).Rows.Count = 0 Then
                    mnHasSPGetDocumentFileData = 1
                    Return False
                End If

                If oDS.Tables(0).Rows(0).Item("OK") = 0 Then
                    mnHasSPGetDocumentFileData = 1
                    Return False
                End If

                ' From here on, later calls return True without touching the database.
                mnHasSPGetDocumentFileData = 2
                Return True
            Catch
                ' An exception returns False but leaves the cache at 0, so the next call retries
                ' instead of remembering the failure.
                Return False
            Finally
                If oDS IsNot Nothing Then
                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                End If
                If oKHData IsNot Nothing Then
                    Try
                        oKHData.Dispose()
                    Catch
                    End Try
                    oKHData = Nothing
                End If
            End Try
        End If

        If mnHasSPGetDocumentFileData = 2 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub SetParent(ByVal oParent As Object)

    End Sub

    ''' <summary>
    ''' Hands the host application's active window to OLEWindow.BringToFore, skipping it when there
    ''' is no active window; any exception is swallowed.
    ''' </summary>
    Public Sub BringActiveWindowToFore()
        Dim oWindow As Object = Nothing

        Try
            oWindow = Me.HostApplication.ActiveWindow

            If oWindow IsNot Nothing Then
                OLEWindow.BringToFore(oWindow)
            End If
        Catch

        End Try
    End Sub

End Class
