' Opens case documents by track reference, either as a local read-only PDF copy started in its
' default application or through the Word and Excel list-item openers. The Word and Excel openers
' must pass an authentication check and then a connection check before the lookup runs. A separate
' routine takes an open Word document, Excel workbook or PowerPoint presentation, writes the track
' reference into its custom document properties, and saves it under a per-user temp folder in the
' format it already has. Another routine shows an Excel document selector on the dispatcher
' thread, owned by the Excel window. Errors are caught and dropped throughout, so callers get no
' failure signal.
Imports AddinExpress.MSO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Runtime.InteropServices
Imports KHCaseDocs
Imports GarlaZo
Imports KHDocumentSelector

Partial Public Class AddinModule
    Inherits ADXAddinModule

#Region "NetDocGen"
#End Region

#Region "Open PDF"

    ''' <summary>
    ''' Any failure while looking up or opening the list item ends the call quietly.
    ''' </summary>
    Private Sub OpenPDFFromTrackReference(nTrackReference As Integer)
        Try
            OpenPDFFromListItem(DSDocumentListItem.GetDocument(nTrackReference))
        Catch ex As Exception
            Return
        End Try
    End Sub

    Private Sub OpenPDFFromListItem(oDocument As DSDocumentListItem)
        Try
            If oDocument IsNot Nothing Then
                If Not String.IsNullOrEmpty(oDocument.FilePath) Then

                    ' The copy goes under the local application data folder. CreateDirectory
                    ' builds every missing level at once, and a failure is ignored so that the
                    ' Exists check below decides what happens.
                    Dim sLocalFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "KHFramework", "Temp", "ReadOnlyTemp")
                    Try
                        If Not IO.Directory.Exists(sLocalFile) Then
                            IO.Directory.CreateDirectory(sLocalFile)
                        End If
                    Catch
                    End Try

                    ' The copy and launch run only when the folder really exists.
                    If IO.Directory.Exists(sLocalFile) Then
                        ' Only the file name of the stored path is kept. For example,
                        ' ...\A\report.pdf and ...\B\report.pdf both become
                        ' ReadOnlyTemp\report.pdf, so the later copy replaces the earlier one.
                        sLocalFile = Path.Combine(sLocalFile, Path.GetFileName(oDocument.FilePath))
                        ' The document's current version is copied to the local path before
                        ' Process.Start opens it with the application the shell links to its
                        ' extension.
                        NetworkSecurity.FileCopy(oDocument.TrackReference, oDocument.CurrentVersion, sLocalFile)
                        Process.Start(sLocalFile)
                    End If

                End If
            End If
        Catch

        End Try
    End Sub

#End Region

    Public Sub OpenWordDocumentFromTrackReference(nTrackReference As Integer)

        ' The flag starts as False, so the open goes ahead only when the authentication check sets
        ' it to True. The connection check runs after it.
        Dim blnAzureAuthenticationCheckOk As Boolean = False
        CheckAzureAuthentication(moCaseDoc, HostApplication, blnAzureAuthenticationCheckOk)
        If blnAzureAuthenticationCheckOk = False Then Exit Sub

        If CheckConnectionValid() = False Then
            Exit Sub
        End If

        Try
            OpenWordDocumentFromListItem(DSDocumentListItem.GetDocument(nTrackReference))
        Catch ex As Exception
            Return
        End Try
    End Sub

    ''' <summary>
    ''' The untyped Office object is cast to Word, then Excel, then PowerPoint. The reference that
    ''' succeeds is the only non-null one, and every later step branches on it. If no cast matches,
    ''' no properties are set and nothing is saved.
    ''' </summary>
    Private Sub SetFileAsTrackReference(oDoc As Object, nTrackReference As Integer)

        Dim sFullPath As String = String.Empty

        Dim oWordDoc As Word.Document = Nothing
        Dim oExcelDoc As Excel.Workbook = Nothing
        Dim oPowerPointDoc As PowerPoint.Presentation = Nothing

        Try
            oWordDoc = TryCast(oDoc, Word.Document)
            If oWordDoc IsNot Nothing Then
                sFullPath = oWordDoc.FullName
            Else
                oExcelDoc = TryCast(oDoc, Excel.Workbook)
                If oExcelDoc IsNot Nothing Then
                    sFullPath = oExcelDoc.FullName
                Else
                    oPowerPointDoc = TryCast(oDoc, PowerPoint.Presentation)
                    If oPowerPointDoc IsNot Nothing Then
                        sFullPath = oPowerPointDoc.FullName
                    End If
                End If
            End If
        Catch
        End Try

        'Set a file path to LocalApplicationData\Evlavel\KHFramework\Temp\MoveActionTemp\
        Dim sSavePath As String = String.Empty
        ' The MoveActionTemp folder is built one level at a time. Each level is created only if it
        ' is missing, and a failure at any level is ignored.
        sSavePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel")
        Try
            If Not String.IsNullOrEmpty(sSavePath) AndAlso Not IO.Directory.Exists(sSavePath) Then
                IO.Directory.CreateDirectory(sSavePath)
            End If
        Catch
        End Try
        sSavePath = Path.Combine(sSavePath, "KHFramework")
        Try
            If Not String.IsNullOrEmpty(sSavePath) AndAlso Not IO.Directory.Exists(sSavePath) Then
                IO.Directory.CreateDirectory(sSavePath)
            End If
        Catch
        End Try
        sSavePath = Path.Combine(sSavePath, "Temp")
        Try
            If Not String.IsNullOrEmpty(sSavePath) AndAlso Not IO.Directory.Exists(sSavePath) Then
                IO.Directory.CreateDirectory(sSavePath)
            End If
        Catch
        End Try
        sSavePath = Path.Combine(sSavePath, "MoveActionTemp")
        Try
            If Not String.IsNullOrEmpty(sSavePath) AndAlso Not IO.Directory.Exists(sSavePath) Then
                IO.Directory.CreateDirectory(sSavePath)
            End If
        Catch
        End Try
        ' The current file name is reused. An unsaved document may have a name with no extension,
        ' such as Document1.
        sSavePath = Path.Combine(sSavePath, Path.GetFileName(sFullPath))

        'Check if the path got a file extension or not
        Try
            ' For example, Document1 becomes MoveActionTemp\Document1.docx for Word, and gets
            ' .xlsx or .pptx for Excel or PowerPoint. A name that already has an extension keeps
            ' it.
            If Path.GetExtension(sSavePath) = String.Empty Then
                If oWordDoc IsNot Nothing Then
                    sSavePath = sSavePath & ".docx"
                ElseIf oExcelDoc IsNot Nothing Then
                    sSavePath = sSavePath & ".xlsx"
                ElseIf oPowerPointDoc IsNot Nothing Then
                    sSavePath = sSavePath & ".pptx"
                End If
            End If
        Catch ex As Exception
        End Try

        'Set CaseDocProps as MoveAction is selected
        Dim oCustomDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
        ' The properties are written before the save below, so the saved copy carries the track
        ' reference.
        Try
            Try
                If oWordDoc IsNot Nothing Then
                    oCustomDocProps = oWordDoc.CustomDocumentProperties
                ElseIf oExcelDoc IsNot Nothing Then
                    oCustomDocProps = oExcelDoc.CustomDocumentProperties
                ElseIf oPowerPointDoc IsNot Nothing Then
                    oCustomDocProps = oPowerPointDoc.CustomDocumentProperties
                End If
            Catch ex As Exception
            End Try
            If oCustomDocProps IsNot Nothing Then
                Try
                    SetCaseDocProps(oCustomDocProps, nTrackReference, 1)
                Catch
                End Try
            End If
        Catch
        Finally
            ' The properties wrapper is released in Finally, so it is freed even when reading or
            ' writing the properties fails.
            If oCustomDocProps IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(oCustomDocProps)
                Catch
                End Try
                oCustomDocProps = Nothing
            End If
        End Try

        'Save the file as in the save path
        If oWordDoc IsNot Nothing Then
            Try
                oWordDoc.Saved = False
                ' The document's current save format is kept, so an existing .doc file stays in
                ' that format. Only a failed read falls back to the default document format.
                Dim nSaveFormat As Integer = Word.WdSaveFormat.wdFormatDocumentDefault
                Try
                    nSaveFormat = oWordDoc.SaveFormat
                Catch
                    nSaveFormat = Word.WdSaveFormat.wdFormatDocumentDefault
                End Try
                oWordDoc.SaveAs2(sSavePath, nSaveFormat)
            Catch
            End Try
        Else
            If oExcelDoc IsNot Nothing Then
                Try
                    oExcelDoc.Saved = False
                Catch
                End Try
                Try
                    ' This mirrors the Word branch: the workbook's own file format is used, with
                    ' the default OpenXML workbook format as the fallback.
                    Dim nSaveFormat As Integer = Excel.XlFileFormat.xlOpenXMLWorkbook
                    Try
                        nSaveFormat = oExcelDoc.FileFormat
                    Catch
                        nSaveFormat = Excel.XlFileFormat.xlOpenXMLWorkbook
                    End Try
                    oExcelDoc.SaveAs(sSavePath, nSaveFormat)
                Catch ex As Exception
                End Try
            ElseIf oPowerPointDoc IsNot Nothing Then
                Try
                    oPowerPointDoc.Saved = MsoTriState.msoFalse
                Catch
                End Try
                Try
                    'http://support.microsoft.com/kb/316939
                    'http://msdn.microsoft.com/en-us/library/microsoft.office.interop.powerpoint._presentation.saveas.aspx
                    Dim nSaveFormat As Integer = PowerPoint.PpSaveAsFileType.ppSaveAsDefault
                    Try
                        ' The PowerPoint format is inferred from the extension of the current full
                        ' name. For example, .ppt maps to ppSaveAsPresentation and .odp to the
                        ' OpenDocument type. Every other extension, including .pptx or none at
                        ' all, uses the default type.
                        Dim sFileExtension = Path.GetExtension(oPowerPointDoc.FullName).ToLower()
                        Select Case sFileExtension
                            Case ".ppt"
                                nSaveFormat = PowerPoint.PpSaveAsFileType.ppSaveAsPresentation
                            Case ".pptx"
                                nSaveFormat = PowerPoint.PpSaveAsFileType.ppSaveAsDefault
                            Case ".odp"
                                nSaveFormat = PowerPoint.PpSaveAsFileType.ppSaveAsOpenDocumentPresentation
                            Case Else
                                'Unknown format
                                nSaveFormat = PowerPoint.PpSaveAsFileType.ppSaveAsDefault
                        End Select
                    Catch
                        nSaveFormat = PowerPoint.PpSaveAsFileType.ppSaveAsDefault
                    End Try
                    oPowerPointDoc.SaveAs(sSavePath, nSaveFormat)
                Catch
                End Try
            End If
        End If

    End Sub

    Private Sub OpenExcelDocumentFromCase(HostApplication As Object)
        Dim xlApp As Excel.Application = TryCast(HostApplication, Excel.Application)
        Dim handle As System.IntPtr = System.IntPtr.Zero
        Try
            ' If HostApplication is not an Excel application, xlApp is Nothing and reading Hwnd
            ' throws. The handle then stays IntPtr.Zero and is passed to the selector anyway.
            handle = New System.IntPtr(xlApp.Hwnd)
        Catch ex As Exception
        End Try
        Dim sMsg As String = String.Empty
        Try
            Dim oDocument As DSDocumentListItem = Nothing
            Try
                ' Dispatcher.Invoke runs the selector synchronously, so oDocument has been
                ' assigned by the time the next line uses it.
                oDH.Dispatcher.Invoke(Sub() oDocument = KHDocumentSelector.DocumentSelector.SelectDocument(handle, KHDocumentSelector.DocumentSelector.DocumentType.Excel))

                OpenExcelDocumentFromListItem(oDocument)
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This uses the same gates as the Word opener: authentication first, then the connection
    ''' check, and only then the lookup by track reference.
    ''' </summary>
    Public Sub OpenExcelDocumentFromTrackReference(nTrackReference As Integer)
        Dim blnAzureAuthenticationCheckOk As Boolean = False
        CheckAzureAuthentication(moCaseDoc, HostApplication, blnAzureAuthenticationCheckOk)
        If blnAzureAuthenticationCheckOk = False Then Exit Sub

        If CheckConnectionValid() = False Then
            Exit Sub
        End If

        Try
            OpenExcelDocumentFromListItem(DSDocumentListItem.GetDocument(nTrackReference))
        Catch
            Return
        End Try
    End Sub

End Class
