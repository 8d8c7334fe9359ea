''' <summary>
''' Turns a stored document version into a PDF by first copying it into a local temp folder and then
''' exporting it through an external converter or through Office automation. The public ConvertToPDF
''' copies the file out via GarlaZo.NetworkSecurity and passes its path and extension to the private
''' overload, which picks a route by extension. Outlook saves .MSG files as RTF for Word to export.
''' Word-processing and workbook files try LanneVan.Pose before falling back to Word or Excel, and
''' presentations go through PowerPoint. GetOrCreateCOMObject supplies the Word, Excel and Outlook
''' instances, reusing a running one when it can; msTempFolder must be set before any call, and the
''' ByRef bKillWord flag reports when this code quit Word itself.
''' </summary>
Friend Class PDFConverter
    ''' <summary>
    ''' Shared working folder for both the copies and the exported PDFs, read by every call. An
    ''' empty value makes the public ConvertToPDF return an empty string before any copying. The
    ''' private overload also uses it as a case-insensitive path prefix to decide whether a file is
    ''' already local.
    ''' </summary>
    Public Shared msTempFolder As String
    'Converts a file/parent to PDF format and returns the path of the converted file
    Public Shared Function ConvertToPDF(ByVal myDispatcher As System.Windows.Threading.Dispatcher, ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal bIncludeTrackChanges As Boolean, ByRef bKillWord As Boolean) As String
        ' Holds the local copy's path. It stays empty if the copy step throws, and it becomes the
        ' result when conversion produces nothing.
        Dim strTempFile As String = String.Empty

        ' Every early Exit Function below therefore returns an empty string, meaning nothing was
        ' copied or the copy cannot be routed.
        ConvertToPDF = String.Empty
        If String.IsNullOrEmpty(msTempFolder) = True Then
            Exit Function
        End If

        Dim strTempDir As String

        strTempDir = msTempFolder
        Try
            ' The track reference and version select the stored file that is copied into the temp
            ' folder. Any exception ends the call with an empty result instead of propagating to
            ' the caller.
            strTempFile = GarlaZo.NetworkSecurity.FileCopyToFolder2(nTrackReference, nVersion, strTempDir)
        Catch ex As Exception
            Exit Function
        End Try

        Try
            ' A copy call that returned without error may still not have produced a file, so its
            ' existence is checked before any conversion is attempted.
            If Not GarlaZo.NetworkSecurity.FileExists(strTempFile) Then
                Exit Function
            End If
        Catch ex As Exception
            Exit Function
        End Try

        Dim extension As String = String.Empty
        Try
            ' Lower-cased only for the emptiness test below; the private overload upper-cases the
            ' raw extension itself when it chooses a route.
            extension = System.IO.Path.GetExtension(strTempFile).ToLower
        Catch ex As Exception
            Exit Function
        End Try

        ' A file with no extension cannot be routed, so it yields an empty result even though the
        ' copy exists.
        If String.IsNullOrEmpty(extension) Then
            Exit Function
        End If

        Dim strPDFFile As String = String.Empty
        Try
            ' Exceptions from the conversion are caught and treated like an empty result, so the
            ' caller still receives the copied file below.
            strPDFFile = ConvertToPDF(strTempFile, System.IO.Path.GetExtension(strTempFile), bIncludeTrackChanges, bKillWord)
        Catch ex As Exception
            strPDFFile = String.Empty
        End Try

        If Not String.IsNullOrEmpty(strPDFFile) Then
            Return strPDFFile
        End If

        ' Reached when conversion returned empty, so the caller gets the unconverted local copy.
        ' For example, a .ppt on a machine whose PowerPoint reports a version below 14 comes back
        ' as its own .ppt path.
        Return strTempFile
    End Function

    ''' <summary>
    ''' Exports one file to a PDF and returns that PDF's path. It returns an empty string when the
    ''' export fails, and the input path unchanged for extensions it does not handle. The PDF name
    ''' replaces everything from the last dot, so "C:\Tmp\Report.v2.docx" becomes
    ''' "C:\Tmp\Report.v2.PDF".
    ''' </summary>
    Private Shared Function ConvertToPDF(ByVal strOriginalFileDoc As String, _
                                  ByVal strExtension As String, _
                                  ByVal bIncludeTrackChanges As Boolean, _
                                  ByRef bKillWord As Boolean) As String

        Dim strAppFilename As String = ""

        ConvertToPDF = ""

        ' A file outside msTempFolder is copied into it under the same file name, so the PDF is
        ' written in the temp folder. A failed copy is ignored and the original path is kept.
        If strOriginalFileDoc <> "" Then
            strAppFilename = System.IO.Path.GetFileName(strOriginalFileDoc)
            Try
                Dim bLocalFile As Boolean = False
                ' Case-insensitive prefix test. With msTempFolder "C:\Temp" (7 characters),
                ' "c:\temp\a.doc" counts as local because its first 7 characters match. The length
                ' guard keeps Substring from throwing on shorter paths.
                If (strOriginalFileDoc.Length > msTempFolder.Length) Then
                    If (strOriginalFileDoc.ToLower.Substring(0, msTempFolder.Length) = msTempFolder.ToLower) Then
                        bLocalFile = True
                    End If
                End If
                If (bLocalFile = True) Then
                Else
                    GarlaZo.NetworkSecurity.FileCopy(strOriginalFileDoc, System.IO.Path.Combine(msTempFolder, strAppFilename), True) 'Copy network file to the local temp folder
                    strOriginalFileDoc = System.IO.Path.Combine(msTempFolder, strAppFilename)
                End If
            Catch ex As Exception

            End Try
        End If

        ' Upper-casing makes the match case-insensitive, so ".docx" and ".DOCX" take the same
        ' route.
        Select Case strExtension.ToUpper

            ' The message is saved as RTF next to the .msg, under its full name plus ".RTF", and
            ' Word then exports that RTF. The PDF name is still derived from the .msg path, so
            ' "a.msg" gives "a.PDF".
            Case ".MSG" 'Outlook
                Dim oMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
                Dim oWord As Microsoft.Office.Interop.Word.Application = Nothing
                Dim oOutlook As Microsoft.Office.Interop.Outlook.Application = Nothing
                ' True when Word already had documents open before this call. Such an instance
                ' only has this call's reference released at the end, instead of being quit.
                Dim bWordApplicationAlreadyOpen As Boolean = False

                Try
                    ' A failure leaves oOutlook as Nothing, which skips opening the message. Word
                    ' is still asked to open the RTF, and the missing PDF then makes this route
                    ' return empty.
                    oOutlook = GetOrCreateCOMObject("Outlook.Application")
                Catch ex As Exception

                End Try

                Try
                    If (oOutlook IsNot Nothing) Then
                        Try
                            ' OpenSharedItem loads a .msg file straight from disk.
                            oMailItem = oOutlook.Session.OpenSharedItem(strOriginalFileDoc)
                        Catch ex As Exception
                        End Try
                    End If


                    If (oMailItem IsNot Nothing) Then
                        Try
                            oMailItem.SaveAs(strOriginalFileDoc & ".RTF", Microsoft.Office.Interop.Outlook.OlSaveAsType.olRTF)
                            ' Closing with olDiscard drops the in-memory item without writing
                            ' changes back to the .msg.
                            oMailItem.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                        Catch ex As Exception

                        End Try


                        Try
                            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oMailItem)
                        Catch ex As Exception
                        End Try

                    End If

                    Try
                        oMailItem = Nothing
                    Catch ex As Exception
                    End Try

                    Try
                        ' Outlook gets a single ReleaseComObject and no Quit, so an Outlook
                        ' session that was already running stays open.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oOutlook)
                    Catch ex As Exception

                    End Try

                    oOutlook = Nothing


                    oWord = GetOrCreateCOMObject("Word.Application")


                    ' Open documents are taken as the sign of a Word session already in use. A
                    ' Word with zero documents, such as one just created by GetOrCreateCOMObject,
                    ' is treated as owned by this call and is quit afterwards.
                    If oWord IsNot Nothing AndAlso oWord.Documents IsNot Nothing AndAlso oWord.Documents.Count > 0 Then
                        bWordApplicationAlreadyOpen = True
                    End If


                    ' The two branches differ only in the export item: with track changes the PDF
                    ' includes markup (wdExportDocumentWithMarkup), otherwise it holds only the
                    ' document content.
                    If (bIncludeTrackChanges = True) Then
                        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
                        Try
                            oDoc = oWord.Documents.Open(strOriginalFileDoc & ".RTF")
                        Catch ex As Exception

                        End Try


                        If oDoc IsNot Nothing Then
                            Try

                                ' Marking the document saved, both before and after the export,
                                ' keeps Word from treating it as modified when it is closed
                                ' without saving.
                                oDoc.Saved = True
                                ' Exports to the source path with its last extension replaced by
                                ' ".PDF", optimised for print over the whole-document range,
                                ' without opening the file afterwards.
                                oDoc.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, False, Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument, 1, 1, Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentWithMarkup, False, True, 0, True, True, False)
                                oDoc.Saved = True
                                oDoc.Close(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)

                            Catch ex As Exception

                            End Try


                            Try
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oDoc)
                            Catch ex As Exception

                            End Try


                            oDoc = Nothing
                        End If

                        ' A Word found in use only has this call's reference released. Otherwise
                        ' Word is quit without saving and bKillWord is raised, so the caller knows
                        ' through the ByRef parameter that the instance is gone.
                        If bWordApplicationAlreadyOpen Then

                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                            Catch ex As Exception

                            End Try


                            oWord = Nothing
                        Else
                            Try
                                oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                bKillWord = True
                            Catch ex As Exception

                            End Try


                            Try
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oWord)
                            Catch ex As Exception

                            End Try
                            oWord = Nothing
                        End If
                    Else
                        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
                        Try
                            ' Same open, export, close and release sequence as the track-changes
                            ' branch, but exporting content without markup.
                            oDoc = oWord.Documents.Open(strOriginalFileDoc & ".RTF")
                        Catch ex As Exception

                        End Try

                        If oDoc IsNot Nothing Then
                            Try

                                oDoc.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, False, Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument, 1, 1, Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentContent, False, True, 0, True, True, False)
                                oDoc.Close(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)

                            Catch ex As Exception

                            End Try


                            Try
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oDoc)
                            Catch ex As Exception

                            End Try


                            oDoc = Nothing
                        End If

                        If bWordApplicationAlreadyOpen Then

                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                            Catch ex As Exception
                            End Try


                            oWord = Nothing
                        Else
                            Try
                                oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                bKillWord = True
                            Catch ex As Exception

                            End Try


                            Try
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oWord)
                            Catch ex As Exception

                            End Try
                            oWord = Nothing
                        End If
                    End If

                    ' Success is judged by the PDF existing on disk, not by the export calls,
                    ' because their exceptions were swallowed above. A check that itself throws
                    ' counts as failure.
                    Dim bPDFCopied As Boolean = False
                    Try
                        bPDFCopied = GarlaZo.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        Return String.Empty
                    End Try
                    If bPDFCopied = True Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return String.Empty
                    End If

                Catch ex As Exception

                    ' Any unexpected exception in the Outlook and Word sequence lands here. Word
                    ' is quit only if it was not found in use, and each step is wrapped so that
                    ' cleanup errors cannot escape.
                    Try
                        If bWordApplicationAlreadyOpen = False Then
                            Try
                                oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                bKillWord = True
                            Catch ex1 As Exception

                            End Try


                            Try
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oWord)
                            Catch ex1 As Exception

                            End Try
                            oWord = Nothing
                        Else
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                            Catch ex1 As Exception

                            End Try
                            oWord = Nothing
                        End If
                    Catch ex2 As Exception

                    End Try


                    ' A failed run returns nothing partial, so the public caller falls back to the
                    ' copied .msg.
                    Return String.Empty

                End Try

            ' Word-processing and web formats first go to LanneVan.Pose.ConvertToPDF, writing into
            ' the file's own folder with the track-changes choice passed on. Only a non-OK
            ' response or an exception falls through to Word automation.
            Case ".DOC", ".DOCX", ".RTF", ".TXT", ".HTM", ".HTML", ".ODT", ".MHT", ".MHTML"
                Dim oResult As LanneVan.ConverterResult = Nothing

                Try
                    oResult = LanneVan.Pose.ConvertToPDF(strOriginalFileDoc, IO.Path.GetDirectoryName(strOriginalFileDoc), bIncludeTrackChanges)

                    ' If oResult came back Nothing, reading Response throws; the exception is
                    ' caught below and also leads to the Word fallback.
                    If oResult.Response = LanneVan.Pose.ConverterResponse.OK Then 'on success, return it
                        Return oResult.ConvertedFile
                    End If


                Catch ex As Exception

                End Try

                ' This fallback mirrors the Word steps of the .MSG route but opens the original
                ' file directly instead of an RTF copy.
                Dim oWord As Microsoft.Office.Interop.Word.Application = Nothing
                Dim bWordApplicationAlreadyOpen As Boolean = False
                Try
                    oWord = GetOrCreateCOMObject("Word.Application")

                    ' Same in-use test as the .MSG route: a Word with at least one open document
                    ' is left running after this call.
                    If oWord IsNot Nothing AndAlso oWord.Documents IsNot Nothing AndAlso oWord.Documents.Count > 0 Then
                        bWordApplicationAlreadyOpen = True
                    End If

                    If (bIncludeTrackChanges = True) Then
                        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
                        Try
                            oDoc = oWord.Documents.Open(strOriginalFileDoc)
                        Catch ex As Exception

                        End Try


                        If oDoc IsNot Nothing Then
                            Try

                                oDoc.Saved = True
                                ' The track-changes export includes markup; the branch below uses
                                ' identical arguments except for exporting content only.
                                oDoc.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, False, Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument, 1, 1, Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentWithMarkup, False, True, 0, True, True, False)
                                oDoc.Saved = True
                                oDoc.Close(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)

                            Catch ex As Exception

                            End Try


                            Try
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oDoc)
                            Catch ex As Exception

                            End Try


                            oDoc = Nothing
                        End If

                        If bWordApplicationAlreadyOpen Then

                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                            Catch ex As Exception

                            End Try


                            oWord = Nothing
                        Else
                            Try
                                oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                bKillWord = True
                            Catch ex As Exception

                            End Try


                            Try
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oWord)
                            Catch ex As Exception

                            End Try
                            oWord = Nothing
                        End If
                    Else
                        Dim oDoc As Microsoft.Office.Interop.Word.Document = Nothing
                        Try
                            oDoc = oWord.Documents.Open(strOriginalFileDoc)
                        Catch ex As Exception

                        End Try

                        If oDoc IsNot Nothing Then
                            Try

                                oDoc.Saved = True
                                oDoc.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF, False, Microsoft.Office.Interop.Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Microsoft.Office.Interop.Word.WdExportRange.wdExportAllDocument, 1, 1, Microsoft.Office.Interop.Word.WdExportItem.wdExportDocumentContent, False, True, 0, True, True, False)
                                oDoc.Saved = True
                                oDoc.Close(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)

                            Catch ex As Exception

                            End Try


                            Try
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oDoc)
                            Catch ex As Exception

                            End Try


                            oDoc = Nothing
                        End If

                        If bWordApplicationAlreadyOpen Then

                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                            Catch ex As Exception
                            End Try


                            oWord = Nothing
                        Else
                            Try
                                oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                bKillWord = True
                            Catch ex As Exception

                            End Try


                            Try
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oWord)
                            Catch ex As Exception

                            End Try
                            oWord = Nothing
                        End If
                    End If


                    ' The same on-disk check as the .MSG route decides between the PDF path and an
                    ' empty string.
                    Dim bPDFCopied As Boolean = False
                    Try
                        bPDFCopied = GarlaZo.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bPDFCopied = True Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return ""
                    End If


                Catch ex As Exception

                    ' On failure, a Word that this call owned is quit and fully released, while a
                    ' Word found in use has only one reference dropped; the route then returns
                    ' empty.
                    Try
                        If bWordApplicationAlreadyOpen = False Then

                            Try
                                oWord.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                                bKillWord = True
                            Catch ex1 As Exception

                            End Try


                            Try
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oWord)
                            Catch ex1 As Exception

                            End Try
                            oWord = Nothing
                        Else
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oWord)
                            Catch
                            End Try

                            oWord = Nothing
                        End If
                    Catch ex2 As Exception

                    End Try
                    Return String.Empty
                End Try

            ' There is no external converter attempt for presentations. PowerPoint is always
            ' started with New rather than through GetOrCreateCOMObject, and it is quit when the
            ' route ends.
            Case ".PPT", ".PPTX"
                'Convert Presentation to PDF

                Dim oPowerPointApplication As Microsoft.Office.Interop.PowerPoint.Application = Nothing
                Dim oPowerPointDoc As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

                Try

                    oPowerPointApplication = New Microsoft.Office.Interop.PowerPoint.Application

                    ' DoEvents lets pending window messages on this thread run between automation
                    ' steps.
                    System.Windows.Forms.Application.DoEvents()

                    Dim iPowerPointVersion As Integer = 0
                    Dim strVersion As String
                    Try
                        strVersion = oPowerPointApplication.Version
                        ' The major version is the text before the first dot, so "16.0" gives 16.
                        ' If Version cannot be read or parsed, the value stays 0.
                        iPowerPointVersion = CInt(strVersion.Substring(0, strVersion.IndexOf(".")))
                    Catch ex As Exception
                    End Try
                    ' Versions below 14, including the 0 left by a failed parse, end this route.
                    ' PowerPoint is quit and an empty string is returned, so the public caller
                    ' falls back to the unconverted copy.
                    If iPowerPointVersion < 14 Then
                        Try
                            If oPowerPointApplication IsNot Nothing Then
                                oPowerPointApplication.Quit()
                            End If
                            oPowerPointApplication = Nothing
                        Catch ex As Exception
                        End Try
                        Return ""
                    End If


                    ' Opened with ReadOnly and Untitled both false and WithWindow true.
                    oPowerPointDoc = oPowerPointApplication.Presentations.Open(strOriginalFileDoc, Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                                               Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                                               Microsoft.Office.Core.MsoTriState.msoTrue)

                    System.Windows.Forms.Application.DoEvents()

                    Try
                        ' Writes the source path with its last extension replaced by ".PDF", with
                        ' print intent, slide output and all slides. Export errors are swallowed,
                        ' and the file check after cleanup decides the result.
                        oPowerPointDoc.ExportAsFixedFormat(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", Microsoft.Office.Interop.PowerPoint.PpFixedFormatType.ppFixedFormatTypePDF, _
                                                     Microsoft.Office.Interop.PowerPoint.PpFixedFormatIntent.ppFixedFormatIntentPrint, Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                     Microsoft.Office.Interop.PowerPoint.PpPrintHandoutOrder.ppPrintHandoutVerticalFirst, _
                                                     Microsoft.Office.Interop.PowerPoint.PpPrintOutputType.ppPrintOutputSlides, _
                                                     Microsoft.Office.Core.MsoTriState.msoFalse, _
                                                     Nothing, Microsoft.Office.Interop.PowerPoint.PpPrintRangeType.ppPrintAll, _
                                                     "", _
                                                     False, _
                                                     True, True, True, _
                                                     False, _
                                                     System.Reflection.Missing.Value)
                    Catch ex As Exception

                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    ' Pauses of 500 ms with message pumping, after the export and after Quit, give
                    ' PowerPoint time between steps before the file check runs.
                    System.Threading.Thread.Sleep(500)
                    Try
                        oPowerPointDoc.Close()
                    Catch ex As Exception

                    End Try
                    System.Windows.Forms.Application.DoEvents()

                    Try
                        oPowerPointApplication.Quit()
                    Catch ex As Exception

                    End Try
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(500)

                Catch ex As Exception

                    ' On any failure, the presentation reference is dropped and PowerPoint is quit
                    ' if it was created; the route then returns empty.
                    Try
                        oPowerPointDoc = Nothing
                    Catch ex1 As Exception

                    End Try
                    Try
                        If oPowerPointApplication IsNot Nothing Then
                            Try
                                oPowerPointApplication.Quit()
                            Catch ex1 As Exception
                            End Try
                        End If
                        oPowerPointApplication = Nothing
                    Catch ex1 As Exception

                    End Try

                    Return ""

                End Try

                ' Reached after a normal run. PowerPoint is asked to quit once more here, with any
                ' error ignored, before the PDF check.
                Try
                    oPowerPointDoc = Nothing
                Catch ex As Exception

                End Try
                Try
                    If oPowerPointApplication IsNot Nothing Then
                        Try
                            oPowerPointApplication.Quit()
                        Catch ex As Exception
                        End Try
                    End If
                    oPowerPointApplication = Nothing
                Catch ex As Exception

                End Try

                ' The same existence check as the other routes decides between the PDF path and an
                ' empty string.
                Dim bPDFCopied As Boolean = False
                Try
                    bPDFCopied = GarlaZo.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                Catch ex As Exception
                    Return ""
                End Try
                If bPDFCopied = True Then
                    Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                Else
                    Return ""
                End If

            ' Spreadsheet formats try LanneVan.Pose.ConvertToPDF first, with no track-changes
            ' argument. They fall back to Excel automation on a non-OK response or an exception.
            Case ".XLS", ".XLSX", ".CSV", ".ODC", ".ODS"
                'Convert Workbook to PDF
                Dim oResult As LanneVan.ConverterResult = Nothing

                Try
                    oResult = LanneVan.Pose.ConvertToPDF(strOriginalFileDoc, IO.Path.GetDirectoryName(strOriginalFileDoc))

                    If oResult.Response = LanneVan.Pose.ConverterResponse.OK Then 'on success, return it
                        Return oResult.ConvertedFile
                    End If


                Catch ex As Exception

                End Try

                Dim oExcelApplication As Microsoft.Office.Interop.Excel.Application = Nothing
                Dim oWorkbook As Microsoft.Office.Interop.Excel.Workbook = Nothing

                Try
                    Dim bExcelApplicationAlreadyOpen As Boolean = False

                    oExcelApplication = GetOrCreateCOMObject("Excel.Application")

                    ' Open workbooks mark an Excel instance as already in use. An instance found
                    ' that way is neither quit nor released at the end of a successful run.
                    If oExcelApplication IsNot Nothing AndAlso oExcelApplication.Workbooks IsNot Nothing AndAlso oExcelApplication.Workbooks.Count > 0 Then
                        bExcelApplicationAlreadyOpen = True
                    End If

                    ' Every optional Open argument is passed as Missing.Value so Excel uses its
                    ' defaults; only the path is given.
                    oWorkbook = oExcelApplication.Workbooks.Open( _
                        strOriginalFileDoc, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value, _
                        System.Reflection.Missing.Value)

                    ' Saved is set before and after the export so the later Close(False) has no
                    ' changes to deal with and the source file is left untouched.
                    oWorkbook.Saved = True

                    ' The PDF goes to the source path with its last extension replaced by ".PDF";
                    ' options after the quality value are left to Excel's defaults.
                    oWorkbook.ExportAsFixedFormat( _
                        Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, _
                        strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF", _
                        0, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value)

                    oWorkbook.Saved = True

                    oWorkbook.Close(False) 'already handled commit
                    Try
                        If oWorkbook IsNot Nothing Then
                            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oWorkbook)
                        End If
                        oWorkbook = Nothing
                    Catch ex As Exception

                    End Try

                    If (bExcelApplicationAlreadyOpen = False) Then
                        oExcelApplication.Quit()
                        Try
                            If oExcelApplication IsNot Nothing Then
                                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(oExcelApplication)
                            End If
                            oExcelApplication = Nothing
                        Catch ex As Exception

                        End Try
                    End If 'Else: Leave Excel app alone for other users

                    ' The same on-disk check as the other routes decides between the PDF path and
                    ' an empty string.
                    Dim bPDFCopied As Boolean = False
                    Try
                        bPDFCopied = GarlaZo.NetworkSecurity.FileExists(strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF")
                    Catch ex As Exception
                        Return ""
                    End Try
                    If bPDFCopied = True Then
                        Return strOriginalFileDoc.Substring(0, strOriginalFileDoc.LastIndexOf(".")) & ".PDF"
                    Else
                        Return ""
                    End If

                Catch ex As Exception
                    ' Failure cleanup closes and releases the workbook if one was opened. It then
                    ' quits and releases Excel whether or not the instance was found already in
                    ' use, and returns empty.
                    Try
                        If oWorkbook IsNot Nothing Then
                            oWorkbook.Saved = True
                        End If
                    Catch ex1 As Exception

                    End Try

                    Try
                        If oWorkbook IsNot Nothing Then
                            oWorkbook.Close(False) 'already handled commit
                        End If
                    Catch ex1 As Exception

                    End Try

                    Try
                        If oWorkbook IsNot Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oWorkbook)
                        End If
                        oWorkbook = Nothing
                    Catch Ex1 As Exception

                    End Try

                    Try
                        If oExcelApplication IsNot Nothing Then
                            oExcelApplication.Quit()
                        End If
                    Catch Ex1 As Exception

                    End Try

                    Try
                        If oExcelApplication IsNot Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcelApplication)
                        End If
                        oExcelApplication = Nothing
                    Catch Ex1 As Exception

                    End Try


                    Return ""
                End Try
            ' Unsupported extensions are returned untouched, so the public caller receives the
            ' copied file's path unchanged.
            Case Else
                Return strOriginalFileDoc

        End Select
    End Function


    ''' <summary>
    ''' Returns a COM automation object for a ProgID by trying three sources in order: a running
    ''' instance, then GetObject with an empty path, then CreateObject. Each attempt's exception is
    ''' swallowed, and Nothing is returned when all three fail. DebuggerHidden keeps the debugger
    ''' from stepping into this method.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden()>
    Public Shared Function GetOrCreateCOMObject(ByVal sTypeName As String) As Object
        Dim o As Object = Nothing

        Try
            ' GetActiveObject finds an instance registered as running, which lets callers reuse a
            ' Word, Excel or Outlook that is already open.
            o = System.Runtime.InteropServices.Marshal.GetActiveObject(sTypeName)
        Catch

        End Try

        If o IsNot Nothing Then
            Return o
        End If

        Try
            ' GetObject with an empty path string asks for a new instance of the named class.
            o = GetObject("", sTypeName)
        Catch

        End Try

        If o IsNot Nothing Then
            Return o
        End If

        Try
            ' CreateObject with an empty server name creates the object on the local machine.
            o = CreateObject(sTypeName, "")
        Catch

        End Try

        ' Nothing here means no instance could be found or created. Callers go on to dereference
        ' the result inside their own Try blocks.
        Return o
    End Function

End Class
