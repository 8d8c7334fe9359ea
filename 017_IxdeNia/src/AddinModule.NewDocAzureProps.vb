' Renames and saves the active Word document, Excel workbook or PowerPoint presentation so that
' its file name ends in an underscore and a tracking reference. It then passes the custom document
' properties to SetCaseDocProps and saves once more. The host is chosen by testing the type of
' HostApplication, and only the first matching branch runs. The order matters: the file is saved
' under its new name, then its properties are read and changed, the COM reference is released, and
' a final save keeps the changes.
Imports KHLowLevel
Imports System.IO
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports AddinExpress.MSO.Integrations.OBA.M365
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint

Partial Public Class AddinModule
    Inherits ADXAddinModule

#Region "Microsoft Compat Functions"

    Private Sub SetNewDocAzureProps(ByVal nNewAzureTrackReference As Integer, ByVal nNewAzureVersion As Integer)

        ' A reference of zero means no rename, no property change and no save.
        If (nNewAzureTrackReference = 0) Then
            Return
        End If

        ' This stays Nothing if the host is not one of the three types, there is no active
        ' document, or reading the properties fails, and then the SetCaseDocProps step is skipped.
        Dim xDP As DocumentProperties = Nothing

        ' Select Case True runs the first Case whose TypeOf test is true, so exactly one host
        ' branch or none runs.
        Select Case True

            Case TypeOf HostApplication Is Microsoft.Office.Interop.Word.Application

                Dim wrdDoc As Microsoft.Office.Interop.Word.Document = CType(HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument

                If Not wrdDoc Is Nothing Then

                    Try
                        Dim strNewDocPath As String = String.Empty
                        Dim strNewDocControlled As String = String.Empty
                        Dim bAlreadyExists As Boolean = False

                        strNewDocPath = System.IO.Path.GetFileNameWithoutExtension(wrdDoc.FullName)
                        ' The length check makes the name already carry the suffix only if it is
                        ' longer than the reference digits. With reference 1234, "Report_1234" (11
                        ' characters) ends in "_1234" and is saved in place, while "Report"
                        ' becomes "Report_1234".
                        If strNewDocPath.Length > nNewAzureTrackReference.ToString.Trim.Length Then
                            If Right(strNewDocPath, Len("_" & nNewAzureTrackReference.ToString.Trim)) = "_" & nNewAzureTrackReference.ToString.Trim Then
                                bAlreadyExists = True
                            End If
                        End If
                        If Not bAlreadyExists Then strNewDocPath = strNewDocPath & "_" & nNewAzureTrackReference.ToString.Trim
                        ' The new path keeps the original folder and extension, so
                        ' "C:\Cases\Report.docx" becomes "C:\Cases\Report_1234.docx".
                        strNewDocPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(wrdDoc.FullName), strNewDocPath & System.IO.Path.GetExtension(wrdDoc.FullName))

                        If Not bAlreadyExists Then
                            ' After SaveAs2 the Word document refers to the new file, so the later
                            ' Save calls write there.
                            wrdDoc.SaveAs2(strNewDocPath)
                        Else
                            wrdDoc.Save()
                        End If

                    Catch ex As Exception
                    End Try

                    Try
                        ' The properties are read after the save-as so they belong to the document
                        ' as it is now named.
                        xDP = wrdDoc.CustomDocumentProperties
                    Catch exOuter As Exception
                    End Try

                End If

            Case TypeOf HostApplication Is Microsoft.Office.Interop.Excel.Application


                Dim exlVirginWB As Microsoft.Office.Interop.Excel.Workbook = CType(HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook
                If Not exlVirginWB Is Nothing Then

                    Try
                        Dim strNewDocPath As String = String.Empty
                        Dim strNewDocControlled As String = String.Empty
                        Dim bAlreadyExists As Boolean = False

                        strNewDocPath = System.IO.Path.GetFileNameWithoutExtension(exlVirginWB.FullName)
                        If strNewDocPath.Length > nNewAzureTrackReference.ToString.Trim.Length Then
                            If Right(strNewDocPath, Len("_" & nNewAzureTrackReference.ToString.Trim)) = "_" & nNewAzureTrackReference.ToString.Trim Then
                                bAlreadyExists = True
                            End If
                        End If
                        If Not bAlreadyExists Then strNewDocPath = strNewDocPath & "_" & nNewAzureTrackReference.ToString.Trim
                        strNewDocPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(exlVirginWB.FullName), strNewDocPath & System.IO.Path.GetExtension(exlVirginWB.FullName))

                        If Not bAlreadyExists Then
                            ' Only a file name is passed, so Excel picks the file format itself.
                            exlVirginWB.SaveAs(strNewDocPath)
                        Else
                            exlVirginWB.Save()
                        End If

                    Catch ex As Exception
                    End Try

                    Try
                        xDP = exlVirginWB.CustomDocumentProperties
                    Catch exOuter As Exception
                    End Try

                End If

            Case TypeOf HostApplication Is Microsoft.Office.Interop.PowerPoint.Application

                Dim ppApp As Microsoft.Office.Interop.PowerPoint.Application = CType(HostApplication, Microsoft.Office.Interop.PowerPoint.Application)
                Dim pptPresActive As Microsoft.Office.Interop.PowerPoint.Presentation = ppApp.ActivePresentation
                If Not pptPresActive Is Nothing Then

                    Try
                        Dim strNewDocPath As String = String.Empty
                        Dim strNewDocControlled As String = String.Empty

                        ' As for Word and Excel, the rename is skipped when the name already ends
                        ' in the reference. "Deck_1234" is left as it is and saved below.
                        If Not System.IO.Path.GetFileNameWithoutExtension(pptPresActive.FullName).EndsWith("_" & nNewAzureTrackReference.ToString.Trim) Then
                            strNewDocPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(pptPresActive.FullName), System.IO.Path.GetFileNameWithoutExtension(pptPresActive.FullName) & "_" & nNewAzureTrackReference.ToString.Trim & System.IO.Path.GetExtension(pptPresActive.FullName))
                            ' ppSaveAsDefault saves in the application's default format under the
                            ' suffixed name.
                            pptPresActive.SaveAs(strNewDocPath, PpSaveAsFileType.ppSaveAsDefault)
                        End If

                    Catch ex As Exception
                    End Try

                    Try
                        ' These properties come from the same presentation object that was just
                        ' renamed.
                        xDP = pptPresActive.CustomDocumentProperties
                    Catch exOuter As Exception
                    End Try

                End If

        End Select

        If Not xDP Is Nothing Then

            Try
                ' Errors from SetCaseDocProps are swallowed so that the COM release below still
                ' runs.
                SetCaseDocProps(xDP, nNewAzureTrackReference, nNewAzureVersion)
            Catch
            End Try

            Try
                ' Releasing the properties collection drops the hold on the COM object, and
                ' clearing the variable stops it being used again.
                Marshal.ReleaseComObject(xDP)
            Catch
            End Try
            xDP = Nothing

        End If

        ' The active document is fetched again because the earlier variables exist only inside the
        ' first Select block. The saves here have no Try, so their exceptions reach the caller.
        Select Case True

            Case TypeOf HostApplication Is Microsoft.Office.Interop.Word.Application
                Dim wrdDoc As Microsoft.Office.Interop.Word.Document = CType(HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument
                If Not wrdDoc Is Nothing Then
                    ' This save keeps the property changes in the renamed file.
                    wrdDoc.Save()
                End If


            Case TypeOf HostApplication Is Microsoft.Office.Interop.Excel.Application

                Dim exlVirginWB As Microsoft.Office.Interop.Excel.Workbook = CType(HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook
                If Not exlVirginWB Is Nothing Then
                    exlVirginWB.Save()
                End If

            Case TypeOf HostApplication Is Microsoft.Office.Interop.PowerPoint.Application

                Dim ppApp As Microsoft.Office.Interop.PowerPoint.Application = CType(HostApplication, Microsoft.Office.Interop.PowerPoint.Application)
                Dim pptPresActive As Microsoft.Office.Interop.PowerPoint.Presentation = ppApp.ActivePresentation
                If Not pptPresActive Is Nothing Then
                    'Add-in Express 4.10.092 won't let you do a ppt.save()
                    'So this is a horrible work around
                    'NB Belt and braces as it may not be fixed
                    pptPresActive.Saved = MsoTriState.msoFalse
                    ' Because Saved was set to false first, PowerPoint treats the presentation as
                    ' changed and writes it.
                    pptPresActive.Save()
                    ' Setting Saved back to true marks the presentation as unchanged once it has
                    ' been written.
                    pptPresActive.Saved = MsoTriState.msoTrue
                End If

        End Select

    End Sub

#End Region

End Class
