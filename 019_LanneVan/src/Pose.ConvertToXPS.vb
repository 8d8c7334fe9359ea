' Converts a file, given by path or URL, to XPS by choosing a conversion branch from its
' extension. Most branches use an Aspose library and first obtain that library's licence. The
' method returns at once if the source path is already the target path. Otherwise PrepareConverter
' supplies the result object and must answer ok before any work starts. For a local source, the
' file attributes are set to Normal for the duration of the conversion and then put back. Success
' is finally judged by whether sToFileName exists, and cr.Action names the step reached, so a
' failure reports where it stopped.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms
Imports System.Xml.Serialization

Imports Aspose
Imports Aspose.Cells
Imports Aspose.Email
Imports Aspose.Html
Imports Aspose.Pdf
Imports Aspose.Slides
Imports Aspose.Words

Imports PdfFileWriter

Partial Public Class Pose

#Region " Dot NET Libraries"

    ''' <summary>
    ''' 2011 11 26
    ''' Dot Net Library will convert a file to xps format
    ''' 
    ''' XPS DOC DOCX DOCM RTF ODT TXT CSV HTML HTM PDF XLS XLSX XLSB XLT XLTX XLTM XLSM
    ''' ODS TSV MSG EML OXPS PPT PPTX PPTM
    ''' </summary>
    ''' <param name="sFile">File to be converted</param>
    ''' <param name="sToFolder">Location for converted file</param>
    ''' <param name="sToFileName">Optional Name for converted file
    ''' <para>If left blank the source filename will be used</para></param>
    ''' <param name="bOverWriteIfExists">If target file already exists should it be overwritten</param>
    ''' <returns>ConverterResult</returns>
    Public Overloads Shared Function ConvertToXPS(ByVal sFile As String,
                                        ByVal sToFolder As String,
                                        ByVal sToFileName As String,
                                        ByVal bOverWriteIfExists As Boolean) As ConverterResult

        ' Holds the whole source path in lower case, not just its extension, so the test below
        ' compares complete paths.
        Dim sExt As String = sFile.ToLower

        ' The target path is built from the folder plus either the source base name or
        ' sToFileName, always with the extension ".xps".
        Dim sNewFile As String = sToFolder
        Dim cr As ConverterResult = Nothing

        Try
            If String.IsNullOrEmpty(sToFileName) Then
                sNewFile = Path.Combine(sToFolder, Path.GetFileNameWithoutExtension(sFile) & ".xps")
            Else
                sNewFile = Path.Combine(sToFolder, sToFileName & ".xps")
            End If

            ' The comparison ignores case. For example, source C:\A\Report.XPS with folder C:\a
            ' and a blank name gives target c:\a\report.xps, which matches, so nothing is
            ' converted and ConvertedFile gets the lower-cased path.
            If sExt = sNewFile.ToLower Then
                cr = New ConverterResult
                cr.ConvertedFile = sExt
                Return cr
            End If
        Catch

        End Try

        ' The original folder, name and overwrite flag are handed on together with the target
        ' extension "xps".
        cr = PrepareConverter(sFile, sToFolder, sToFileName, bOverWriteIfExists, "xps")

        ' Any response other than ok from PrepareConverter is passed back unchanged, and no file
        ' is touched.
        If Not cr.Response = ConverterResponse.ok Then
            ' something has gone wrong so exit the function
            Return cr
        End If

        Dim bFileExists As Boolean

        ' Path.GetExtension returns the extension with its leading dot. The dot is stripped and
        ' the text lower-cased so that it matches the Case labels, for example ".DOCX" becomes
        ' "docx".
        Dim sExtension As String = Path.GetExtension(sFile)

        If Not String.IsNullOrEmpty(sExtension) Then
            sExtension = sExtension.Substring(1).ToLower
        End If

        ' This flag becomes True only after the original attributes have been read into fa and
        ' reset. Every later restore is guarded by it, so the attributes are never written back
        ' from an unread fa.
        Dim bFileIsLocked As Boolean = False
        Dim fa As FileAttributes

        Dim sCheckExt As String

        ' Sources beginning with "http" are treated as addresses, and no file attributes are read
        ' for them.
        If sFile.ToLower.StartsWith("http") Then
            sCheckExt = sExtension
            If sCheckExt = "html" _
            Or sCheckExt = "htm" _
            Or sCheckExt = "xhtml" _
            Or sCheckExt = "mhtml" _
            Or sCheckExt = String.Empty Then
                If sFile.ToLower.IndexOf("http://") = 0 Then
                    sExtension = "webpage"
                ElseIf sFile.ToLower.IndexOf("https://") = 0 Then
                    sExtension = "webpage"
                End If
            End If
        Else
            ' Resetting the source to Normal clears flags such as read-only or hidden before a
            ' library opens it. If either call throws, the flag stays False and the attributes are
            ' left as they are.
            Try
                fa = File.GetAttributes(sFile)
                File.SetAttributes(sFile, FileAttributes.Normal)
                bFileIsLocked = True
            Catch ex As Exception

            End Try
        End If


        ' An extension with no matching Case, including the "webpage" marker, runs no conversion.
        ' It goes straight to the shared restore and the existence check after the Select.
        Select Case sExtension

            Case "xps"
                cr.Action = "Simply copy the XPS"
                Try
                    ' This File.Copy overload does not overwrite, so an existing target raises an
                    ' exception. The attributes are then restored here, because the Return skips
                    ' the shared restore after the Select.
                    File.Copy(sFile, sToFileName)
                Catch ex As Exception
                    If bFileIsLocked Then
                        Try
                            File.SetAttributes(sFile, fa)
                        Catch

                        End Try
                    End If
                    cr.Data = ex.Message
                    cr.Response = ConverterResponse.unknownerror
                    Return cr
                End Try

            Case "doc" _
            , "docx" _
            , "docm" _
            , "rtf" _
            , "odt" _
            , "txt" _
            , "csv"
                ' one of the words processing formats

                cr.Action = "Load Word Processing Document"
                ' Each branch obtains its library licence before creating any document objects.
                GetWordsLicence()

                Dim doc As Aspose.Words.Document = Nothing

                Try
                    Try
                        doc = New Aspose.Words.Document(sFile)
                    Catch ex As Exception
                        cr.Data = ex.Message
                        cr.Response = ConverterResponse.unknownerror
                        Return cr
                    End Try

                    cr.Action = "Save Word Processing Document to XPS"
                    Try
                        ' Save writes straight to sToFileName, the same path the existence check
                        ' tests after the Select.
                        doc.Save(sToFileName, Aspose.Words.SaveFormat.Xps)
                    Catch ex As Exception
                        cr.Data = ex.Message
                        cr.Response = ConverterResponse.unknownerror
                        Return cr
                    End Try
                Catch

                Finally
                    ' This Finally restores the attributes whether the load and save succeeded or
                    ' returned early. The empty outer Catch swallows any other exception, which
                    ' leaves the verdict to the existence check.
                    doc = Nothing
                    If bFileIsLocked Then
                        Try
                            File.SetAttributes(sFile, fa)
                        Catch ex As Exception

                        End Try
                    End If
                End Try

            Case "html" _
            , "htm"

                cr.Action = "Load HTML"
                GetHTMLLicence()

                Dim hd As Aspose.Html.HTMLDocument = Nothing
                Dim hdsaveoptions As Aspose.Html.Saving.XpsSaveOptions = Nothing

                Try
                    hd = New Aspose.Html.HTMLDocument(sFile)
                    hdsaveoptions = New Aspose.Html.Saving.XpsSaveOptions
                    ' The HTML converter writes the XPS output directly to sToFileName. The
                    ' cleanup below disposes only the HTML document, and on the success path the
                    ' attributes are restored after the Select.
                    Aspose.Html.Converters.Converter.ConvertHTML(hd, hdsaveoptions, sToFileName)
                Catch ex As Exception
                    cr.Data = ex.Message
                    cr.Response = ConverterResponse.unknownerror
                    Return cr
                Finally
                    If hdsaveoptions IsNot Nothing Then hdsaveoptions = Nothing
                    If hd IsNot Nothing Then
                        Try
                            hd.Dispose()
                        Catch

                        End Try
                        hd = Nothing
                    End If
                End Try


            Case "pdf"

                cr.Action = "Load PDF"
                GetPDFLicence()

                Dim pdfDoc As Aspose.Pdf.Document = Nothing
                Dim pdfDocB As Aspose.Pdf.Document = Nothing

                Try
                    Try

                        ' These values estimate how many pages fit into about 1,500,000 bytes,
                        ' judged by the source file's average bytes per page.
                        Dim lTotalBytes As Long = 0
                        Dim lBytesPerPage As Long = 0
                        Dim MaxSizeBytes As Long = 0

                        Try
                            Dim fi As FileInfo = New FileInfo(sFile)
                            Dim lFileSize As Long = fi.Length
                            pdfDoc = New Aspose.Pdf.Document(sFile)
                            lTotalBytes = pdfDoc.Pages.Count
                            ' Dividing two Longs with "/" produces a Double, which is then rounded
                            ' when stored in a Long. For example, 1,000,000 bytes over 4 pages
                            ' gives 250,000 bytes per page, so the limit is 6 pages.
                            lBytesPerPage = lFileSize / lTotalBytes
                            ' Another example: 3,000,000 bytes over 20 pages gives 150,000 bytes
                            ' per page and a limit of 10. Since 20 is more than 10, the document
                            ' is cut down below.
                            MaxSizeBytes = 1500000 / lBytesPerPage
                        Catch ex As Exception
                            ' Any failure in the estimate gives a limit of 10 pages. Examples are
                            ' an unreadable file, or zero pages, where the division gives infinity
                            ' and storing it in a Long overflows. If pdfDoc itself failed to load
                            ' it stays Nothing, and the next line throws into the Catch that
                            ' returns unknownerror.
                            MaxSizeBytes = 10
                        End Try

                        pdfDocB = New Aspose.Pdf.Document()

                        ' Documents within the limit are saved whole. Larger ones are replaced by
                        ' a new document that holds only their leading pages.
                        If pdfDoc.Pages.Count > MaxSizeBytes Then
                            Try
                                Dim i As Integer = 0
                                ' Aspose.Pdf page numbers start at 1, so i is incremented before
                                ' indexing. The loop stops at page 10 or at the last page,
                                ' whichever comes first, whatever MaxSizeBytes holds.
                                Do While i < pdfDoc.Pages.Count
                                    i += 1
                                    Dim page As Aspose.Pdf.Page = pdfDoc.Pages(i)
                                    pdfDocB.Pages.Add(page)
                                    If i = 10 Then Exit Do
                                Loop
                            Catch ex As Exception

                            End Try
                        Else
                            ' When the whole document is kept, pdfDocB and pdfDoc refer to the
                            ' same object. The Finally then disposes it through both references,
                            ' and each call sits in its own Try.
                            pdfDocB = pdfDoc
                        End If
                    Catch ex As Exception
                        cr.Data = ex.Message
                        cr.Response = ConverterResponse.unknownerror
                        Return cr
                    End Try

                    cr.Action = "Save Word Processing Document to XPS"
                    Try
                        ' The shortened or full document is written as XPS to sToFileName.
                        pdfDocB.Save(sToFileName, Aspose.Pdf.SaveFormat.Xps)
                    Catch ex As Exception
                        cr.Data = ex.Message
                        cr.Response = ConverterResponse.unknownerror
                        Return cr
                    End Try
                Catch

                Finally
                    If pdfDocB IsNot Nothing Then
                        Try
                            pdfDocB.Dispose()
                        Catch

                        End Try
                        pdfDocB = Nothing
                    End If
                    If pdfDoc IsNot Nothing Then
                        Try
                            pdfDoc.Dispose()
                        Catch

                        End Try
                        pdfDoc = Nothing
                    End If
                    If bFileIsLocked Then
                        Try
                            File.SetAttributes(sFile, fa)
                        Catch ex As Exception

                        End Try
                    End If
                End Try


            ' Spreadsheet formats, including OpenDocument and tab-separated text, are all loaded
            ' through Aspose.Cells.Workbook.
            Case "xls" _
            , "xlsx" _
            , "xlsb" _
            , "xlt" _
            , "xltx" _
            , "xltm" _
            , "xlsm" _
            , "ods" _
            , "tsv"

                'Spreadsheet
                cr.Action = "Load Spreadsheet Document"
                GetCellsLicence()

                Dim bk As Aspose.Cells.Workbook = Nothing

                Try
                    ' A load failure restores the attributes here, because the Return bypasses
                    ' both the Finally further down and the shared restore.
                    bk = New Aspose.Cells.Workbook(sFile)
                Catch ex As Exception
                    If bFileIsLocked Then
                        Try
                            File.SetAttributes(sFile, fa)
                        Catch

                        End Try
                    End If
                    cr.Data = ex.Message
                    cr.Response = ConverterResponse.unknownerror
                    Return cr
                End Try

                cr.Action = "Save Spreasheet Document as xps"

                Try
                    bk.Save(sToFileName, Aspose.Cells.SaveFormat.Xps)
                Catch ex As Exception
                    cr.Data = ex.Message
                    cr.Response = ConverterResponse.unknownerror
                    Return cr
                Finally
                    Try
                        ' The Finally runs only after the workbook loaded, so bk is set when
                        ' Dispose is called. It restores the attributes on both the success path
                        ' and the error path.
                        bk.Dispose()
                    Catch

                    End Try
                    bk = Nothing

                    If bFileIsLocked Then
                        Try
                            File.SetAttributes(sFile, fa)
                        Catch

                        End Try
                    End If
                End Try


            ' Mail is converted in three steps: message to HTML in memory, HTML to a PDF through
            ' Aspose.Words, then PDF to XPS through Aspose.Pdf. This is why three licences are
            ' obtained.
            Case "msg" _
              , "eml"
                cr.Action = "Instantiate Mail Reader"

                GetEmailLicence()

                GetWordsLicence()

                GetPDFLicence()

                Dim MyMsg As Aspose.Email.MailMessage = Nothing
                Dim HtmlSaveOption As Aspose.Email.HtmlSaveOptions = Nothing
                Dim sourceStream As MemoryStream = Nothing
                Dim doc3 As Aspose.Words.Document = Nothing
                Dim loadOptions As Aspose.Words.Loading.LoadOptions = Nothing

                Try
                    MyMsg = Aspose.Email.MailMessage.Load(sFile)
                    HtmlSaveOption = New Aspose.Email.HtmlSaveOptions
                    HtmlSaveOption.HtmlFormatOptions = CType(67, Aspose.Email.HtmlFormatOptions)
                    HtmlSaveOption.MailMessageSaveType = Aspose.Email.MailMessageSaveType.HtmlFormat

                    sourceStream = New MemoryStream()

                    ' The message is rendered as HTML into a MemoryStream, so no intermediate HTML
                    ' file is written. Aspose.Words then loads that stream, told by loadOptions to
                    ' treat it as HTML.
                    MyMsg.Save(sourceStream, HtmlSaveOption)

                    loadOptions = New Aspose.Words.Loading.LoadOptions()
                    loadOptions.LoadFormat = Aspose.Words.LoadFormat.Html
                    doc3 = New Aspose.Words.Document(sourceStream, loadOptions)
                    cr.Action = "Save Email as pdf"

                    Try
                        ' The intermediate PDF goes next to the target with the same base name.
                        ' For example, target D:\out\mail.xps gives D:\out\mail.pdf.
                        doc3.Save(Path.Combine(Path.GetDirectoryName(sToFileName),
                               Path.GetFileNameWithoutExtension(sToFileName) & ".pdf"), Aspose.Words.SaveFormat.Pdf)
                    Catch ex As Exception
                        cr.Data = ex.Message
                        cr.Response = ConverterResponse.unknownerror
                        Return cr
                    End Try

                    Try
                        ' Any failure while converting the intermediate PDF to XPS is swallowed by
                        ' the empty Catch below. The outcome then rests on the existence check
                        ' after the Select.
                        Dim pdfdoc As New Aspose.Pdf.Document(Path.Combine(Path.GetDirectoryName(sToFileName), _
                                                               Path.GetFileNameWithoutExtension(sToFileName) & ".pdf"))
                        Dim lastpage As Aspose.Pdf.Page = pdfdoc.Pages(pdfdoc.Pages.Count)
                        ' Page numbers start at 1, so Pages.Count addresses the last page. That
                        ' page is removed when IsBlank reports it as blank at threshold 0.
                        If lastpage.IsBlank(0) Then pdfdoc.Pages.Delete(pdfdoc.Pages.Count)
                        pdfdoc.Save(sToFileName, Aspose.Pdf.SaveFormat.Xps)
                        Try
                            pdfdoc.Dispose()
                        Catch ex As Exception

                        End Try
                        pdfdoc = Nothing
                        ' The intermediate PDF is deleted once the XPS is saved. If the delete
                        ' fails it is ignored, and the PDF stays beside the target.
                        Try
                            File.Delete(Path.Combine(Path.GetDirectoryName(sToFileName), _
                                    Path.GetFileNameWithoutExtension(sToFileName) & ".pdf"))
                        Catch ex As Exception

                        End Try
                    Catch

                    End Try

                Catch ex As Exception

                Finally
                    ' The Finally releases the stream and the message and restores the attributes,
                    ' whichever step failed. The Catch above swallows errors from loading or
                    ' rendering the mail.
                    If loadOptions IsNot Nothing Then loadOptions = Nothing
                    If doc3 IsNot Nothing Then doc3 = Nothing
                    If sourceStream IsNot Nothing Then
                        Try
                            sourceStream.Close()
                        Catch

                        End Try
                        Try
                            sourceStream.Dispose()
                        Catch

                        End Try
                        sourceStream = Nothing
                    End If
                    If HtmlSaveOption IsNot Nothing Then HtmlSaveOption = Nothing
                    If MyMsg IsNot Nothing Then
                        Try
                            MyMsg.Dispose()
                        Catch ex As Exception

                        End Try
                        MyMsg = Nothing
                    End If
                    If bFileIsLocked Then
                        Try
                            File.SetAttributes(sFile, fa)
                        Catch

                        End Try
                    End If
                End Try

            Case "oxps"

                cr.Action = "Get XPS"
                GetPDFLicence()

                Dim loadoptions As Aspose.Pdf.XpsLoadOptions = Nothing
                Dim doc2 As Aspose.Pdf.Document = Nothing

                Try
                    Try
                        ' An OpenXPS source is read by Aspose.Pdf using its XPS load options and
                        ' written out again in that library's XPS save format.
                        loadoptions = New Aspose.Pdf.XpsLoadOptions
                    Catch ex As Exception
                        cr.Data = ex.Message
                        cr.Response = ConverterResponse.unknownerror
                        Return cr
                    End Try

                    Try
                        doc2 = New Aspose.Pdf.Document(sFile, loadoptions)
                    Catch ex As Exception
                        cr.Data = ex.Message
                        cr.Response = ConverterResponse.unknownerror
                        Return cr
                    End Try

                    Try
                        doc2.Save(sToFileName, Aspose.Pdf.SaveFormat.Xps)
                    Catch ex As Exception
                        cr.Data = ex.Message
                        cr.Response = ConverterResponse.unknownerror
                        Return cr
                    End Try
                Catch

                Finally
                    If doc2 IsNot Nothing Then
                        Try
                            doc2.Dispose()
                        Catch

                        End Try
                        doc2 = Nothing
                    End If
                    If loadoptions IsNot Nothing Then
                        loadoptions = Nothing
                    End If
                    If bFileIsLocked Then
                        Try
                            File.SetAttributes(sFile, fa)
                        Catch

                        End Try
                    End If
                End Try

            Case "ppt" _
              , "pptx" _
              , "pptm"

                GetSlidesLicence()
                Dim pres As Aspose.Slides.Presentation = Nothing

                Try
                    ' Exceptions from loading or saving the presentation are swallowed by the
                    ' empty Catch. A failed conversion shows up only as a missing target file in
                    ' the check below.
                    pres = New Aspose.Slides.Presentation(sFile)
                    pres.Save(sToFileName, Aspose.Slides.Export.SaveFormat.Xps)
                Catch
                Finally
                    If pres IsNot Nothing Then

                        Try
                            pres.Dispose()
                        Catch

                        End Try
                    End If
                End Try
                pres = Nothing

        End Select

        ' This shared restore covers branches whose own cleanup does not restore attributes, and
        ' the case where no branch matched. For the other branches it writes the same attributes a
        ' second time.
        If bFileIsLocked Then
            Try
                File.SetAttributes(sFile, fa)
            Catch ex As Exception

            End Try
        End If

        cr.Action = "Check that target file exists after conversion"

        bFileExists = False

        Try
            ' File.Exists returns False instead of throwing for most unusable paths. Existence is
            ' the test of success because several branches swallow their exceptions.
            bFileExists = File.Exists(sToFileName)
        Catch ex As Exception
            cr.Data = ex.Message
            cr.Response = ConverterResponse.unknownerror
            Return cr
        End Try

        ' A missing target is reported as unknownerror with an explanatory message, even though no
        ' exception surfaced.
        If Not bFileExists Then
            cr.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            cr.Response = ConverterResponse.unknownerror

            Return cr
        End If
        ' Every earlier assignment of unknownerror is followed by a Return, so Response here is
        ' still the ok from PrepareConverter. Action and Data are cleared, leaving ConvertedFile
        ' as the only payload.
        cr.Action = String.Empty
        cr.Data = String.Empty
        cr.ConvertedFile = sToFileName
        Return cr

    End Function

#End Region

End Class
