' These commands connect the add-in to case documents through the shared moCaseDoc field. Each
' command first checks KHCaseDocs.CaseDoc.IsDBCompatible, then hands the work to the matching
' CaseDoc method. InsertTrackRefSub, ShowDocInfo, SaveToCase and FindInCase create moCaseDoc when
' it is Nothing and attach it to whichever of Word, Excel or PowerPoint is the host.
' UpdateDocFields and SaveAsVersion only return early while moCaseDoc is Nothing. CaseDoc results
' become message boxes, and SaveToCase also passes its integer code back to its caller.
Imports AddinExpress.MSO

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Case Doc Functionality"

    ''' <summary>
    ''' Passes bWithVersion on to CaseDoc.DocumentVersionInfo. Only when that returns True are the
    ''' document fields refreshed, through UpdateDocFields(False, True).
    ''' </summary>
    Private Sub InsertTrackRefSub(ByVal bWithVersion As Boolean)
        If KHCaseDocs.CaseDoc.IsDBCompatible() = False Then Exit Sub
        Dim fIsNothing As Boolean = True
        Try
            ' fIsNothing starts as True, so if the check itself throws, the code treats it as
            ' having no instance and builds a new one.
            fIsNothing = (moCaseDoc Is Nothing)
        Catch ex As Exception
        End Try
        If fIsNothing = True Then
            Try
                ' If the constructor throws, the HResult is shown in hex with the message and the
                ' command stops, leaving moCaseDoc as Nothing.
                moCaseDoc = New KHCaseDocs.CaseDoc
            Catch ex As Exception
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Exit Sub
            End Try
            Try
                ' TryCast gives Nothing when the host is not of that type, so only the field for
                ' the actual host application gets a reference.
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
            ' Each assignment failure is reported but does not stop the next one.
            fIsNothing = (moCaseDoc Is Nothing)
        End If
        ' This only happens when creation was attempted but moCaseDoc is still Nothing afterwards.
        If fIsNothing = True Then Exit Sub
        Dim sFilePath As String = String.Empty
        Dim sApp As String = String.Empty
        ' Documents whose path starts with this folder are first saved as a copy to a local
        ' temporary folder before versioning.
        Dim sSCWPFolder As String = Globals.SCWPFolder
        If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
            Try
                Try
                    ' If reading ReadOnly throws, the empty Catch below lets processing continue
                    ' as if the document were writable.
                    If CType(CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument, Microsoft.Office.Interop.Word._Document).ReadOnly = True Then
                        MsgBox("Your file is Read Only. In order to use this functionality you must first save it locally to your PC and then save it to Evlavel.", MsgBoxStyle.Exclamation, "Cannot Proceed")
                        Exit Sub
                    End If
                Catch ex As Exception
                End Try
                sFilePath = CType(CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument, Microsoft.Office.Interop.Word._Document).FullName
                sApp = "WINWORD"
                ' The length check keeps Substring from throwing. For example, with a 10-character
                ' folder and an 8-character path, Substring(0, 10) would fail, so the comparison
                ' is skipped.
                If sFilePath.Length >= sSCWPFolder.Length Then
                    ' The prefix comparison ignores case because both sides are lowered.
                    If sFilePath.Substring(0, sSCWPFolder.Length).ToLower = sSCWPFolder.ToLower Then
                        ' This builds LocalApplicationData\Evlavel\WINWORD\Temp\ plus a GUID with
                        ' its dashes removed, giving each call its own empty folder.
                        Dim sTempLocation As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", sApp, "Temp", Guid.NewGuid.ToString.Replace("-", ""))
                        Try
                            ' A failure here is ignored. The SaveAs2 below would then throw, and
                            ' the outer Catch swallows that too, so versioning still goes ahead.
                            System.IO.Directory.CreateDirectory(sTempLocation)
                        Catch ex As Exception
                        End Try
                        ' The copy keeps the document's name as returned by
                        ' GetUnversionedFilename.
                        sTempLocation = System.IO.Path.Combine(sTempLocation, KHCaseDocs.CaseDoc.GetUnversionedFilename(sFilePath))
                        ' In Word, SaveAs2 makes the active document point at the new file, so the
                        ' CaseDoc calls below work on the local copy.
                        CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.SaveAs2(sTempLocation)
                        sFilePath = sTempLocation
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
        ' This runs for every host, and for Word even after the read-only probe or the temporary
        ' save failed silently.
        If moCaseDoc.DocumentVersionInfo(bWithVersion) = True Then
            moCaseDoc.UpdateDocFields(False, True)
        End If
    End Sub

    ''' <summary>
    ''' Inserts the track reference without version information.
    ''' </summary>
    Public Sub InsertTrackRef()
        InsertTrackRefSub(False)
    End Sub

    ''' <summary>
    ''' Inserts the track reference together with version information.
    ''' </summary>
    Public Sub InsertTrackRefAndVersion()
        InsertTrackRefSub(True)
    End Sub

    ''' <summary>
    ''' This never creates moCaseDoc, so it returns False until another command or other code has
    ''' set it. It has no As clause, so the result is returned as Object.
    ''' </summary>
    Public Function UpdateDocFields()
        If KHCaseDocs.CaseDoc.IsDBCompatible() = False Then Return False
        Dim fIsNothing As Boolean = True
        Try
            fIsNothing = (moCaseDoc Is Nothing)
        Catch ex As Exception
        End Try
        If fIsNothing = True Then Return False
        If fIsNothing = True Then Return False
        Return moCaseDoc.UpdateDocFields()
    End Function

    ''' <summary>
    ''' Creates moCaseDoc on first use in the same way as InsertTrackRefSub, then lets CaseDoc
    ''' display the information.
    ''' </summary>
    Public Sub ShowDocInfo()
        If KHCaseDocs.CaseDoc.IsDBCompatible() = False Then Exit Sub
        Dim fIsNothing As Boolean = True
        Try
            fIsNothing = (moCaseDoc Is Nothing)
        Catch ex As Exception
        End Try
        If fIsNothing = True Then
            Try
                moCaseDoc = New KHCaseDocs.CaseDoc
            Catch ex As Exception
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Exit Sub
            End Try
            Try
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
            fIsNothing = (moCaseDoc Is Nothing)
        End If
        If fIsNothing = True Then Exit Sub
        moCaseDoc.ShowDocInfo()
    End Sub

    ''' <summary>
    ''' Returns -1 when the database check fails or no CaseDoc could be made. Otherwise it returns
    ''' the CaseDoc result, and nNewAzureTrackReference is passed ByRef straight through for CaseDoc
    ''' to fill.
    ''' </summary>
    Public Function SaveToCase(ByVal bAsPDF As Boolean, ByRef nNewAzureTrackReference As Integer) As Integer
        If KHCaseDocs.CaseDoc.IsDBCompatible() = False Then Return -1
        Dim fIsNothing As Boolean = True
        Try
            fIsNothing = (moCaseDoc Is Nothing)
        Catch ex As Exception
        End Try
        If fIsNothing = True Then
            Try
                moCaseDoc = New KHCaseDocs.CaseDoc
            Catch ex As Exception
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Return -1
            End Try
            Try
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
            fIsNothing = (moCaseDoc Is Nothing)
        End If
        If fIsNothing = True Then Return -1
        Dim nSaveResult As Integer = moCaseDoc.SaveToCase(bAsPDF, nNewAzureTrackReference)
        If nSaveResult <> 0 Then
            Select Case nSaveResult
                ' The range is inclusive. A result of -3998 shows nothing but is still returned. A
                ' result of 1 shows the login prompt. Any other nonzero value, such as -5, shows
                ' "Save To Result: -5".
                Case -3999 To -3996
                    ' don't need an error
                Case 1
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Exclamation, "Cannot proceed")
                Case Else
                    ' Error saving to case
                    Dim sMessage As String = "Error saving document to Case. Save To Result: " & nSaveResult.ToString
                    ' The extra error text is cleared after it is added, so a later failure will
                    ' not show it again.
                    If moCaseDoc.sKHDErrorString <> "" Then
                        sMessage = sMessage & vbCrLf & vbCrLf & moCaseDoc.sKHDErrorString
                        moCaseDoc.sKHDErrorString = ""
                    End If
                    MsgBox(sMessage, MsgBoxStyle.Exclamation, "Cannot proceed")
            End Select
            ' Every nonzero code goes back to the caller, including the ones that show no message.
            Return nSaveResult
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Creates moCaseDoc on first use, then turns each FindInCaseReturnCodes value into a matching
    ''' message.
    ''' </summary>
    Public Sub FindInCase()
        If KHCaseDocs.CaseDoc.IsDBCompatible() = False Then Exit Sub
        Dim fIsNothing As Boolean = True
        Try
            fIsNothing = (moCaseDoc Is Nothing)
        Catch ex As Exception
        End Try
        If fIsNothing = True Then
            Try
                moCaseDoc = New KHCaseDocs.CaseDoc
            Catch ex As Exception
                MsgBox(ConvertHResultToHexString(ex.HResult) & " - " & ex.Message)
                Exit Sub
            End Try
            Try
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
            fIsNothing = (moCaseDoc Is Nothing)
        End If
        If fIsNothing = True Then Exit Sub
        Dim nFindInCaseResult As KHCaseDocs.CaseDoc.FindInCaseReturnCodes = moCaseDoc.FindInCase()
        Select Case nFindInCaseResult
            ' Found needs no message.
            Case KHCaseDocs.CaseDoc.FindInCaseReturnCodes.Found
                ' Success
            Case KHCaseDocs.CaseDoc.FindInCaseReturnCodes.NotFound
                MsgBox("This document does not appear to exist in Case. You can try to find this document by Searching in Case", MsgBoxStyle.Information, "Cannot find document")
            Case KHCaseDocs.CaseDoc.FindInCaseReturnCodes.ApplicationNotSupported
                MsgBox("This application does not support Find in Case", MsgBoxStyle.Information, "Cannot find document")
            Case Else
                ' Enum ToString gives the member name, or the bare number when the value is not
                ' defined in the enum.
                MsgBox("Error: " & nFindInCaseResult.ToString, MsgBoxStyle.Information, "Cannot find document")
        End Select
    End Sub

    ''' <summary>
    ''' Never creates moCaseDoc and exits without any message while it is Nothing. Only the version
    ''' bookkeeping is done.
    ''' </summary>
    Public Sub SaveAsVersion()
        Dim nSaveToCaseResult As Integer
        ' Passed ByRef for CaseDoc to fill. This method does not use the value afterwards.
        Dim nNewAzureTrackReference As Int32 = 0
        Dim bIsNothing As Boolean
        If KHCaseDocs.CaseDoc.IsDBCompatible() = False Then Exit Sub
        bIsNothing = True
        Try
            bIsNothing = (moCaseDoc Is Nothing)
        Catch ex As Exception
        End Try
        If bIsNothing = True Then Exit Sub
        If bIsNothing = True Then Exit Sub

        ' Only do the version management, don't actually save the file
        nSaveToCaseResult = moCaseDoc.SaveAsVersion(nNewAzureTrackReference)
        ' Any nonzero result shows an untitled message box with the raw code and then ends the
        ' command.
        If nSaveToCaseResult <> 0 Then
            MsgBox("Error saving document to Case. Save To Result: " & nSaveToCaseResult.ToString)
            Exit Sub
        End If

    End Sub

#End Region

End Class
