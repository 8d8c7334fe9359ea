' Converts spreadsheet files into XLSX copies in a subfolder of the system temp folder, and
' converts documents, spreadsheets, presentations and e-mails into HTML or MHTML, using the Aspose
' Cells, Words, Slides and Email libraries. Both public conversions follow the same order: work
' out the source extension, get a ConverterResult from PrepareConverter, clear the source file's
' attributes, convert, put the attributes back, then confirm the target file exists before
' reporting success. A failure returns early with Response set to unknownerror and the reason in
' Data. The Words conversion runs on a separate task so that a hanging conversion can be abandoned
' after ten seconds.
Imports System.IO

Partial Public Class Pose
    ''' <summary>
    ''' When the input already is .xlsx, no copy is made and the result is ok with Data holding the
    ''' input path. Otherwise a converted copy is written and ConvertedFile names it. An .xlsx that
    ''' fails to open with a password-related message still counts as ok, but any other load error
    ''' does not.
    ''' </summary>
    Public Shared Function ConvertToXLSX(ByVal sFile As String) As ConverterResult
        sFile.ToLower()

        ' Starts as the temp folder path and is extended step by step, first to the working folder
        ' and then to the full target path.
        Dim sDestinationFile As String = System.IO.Path.GetTempPath()
        Dim ConvertResult As ConverterResult = Nothing
        Dim xlDoc As Aspose.Cells.Workbook = Nothing

        Dim sExt = String.Empty
        Try
            '         check extension first
            sExt = System.IO.Path.GetExtension(sFile).ToLower
            If sExt = ".xlsx" Then
                GetCellsLicence()
                Try
                    ' Opening the workbook only checks that it can be read. The workbook is
                    ' disposed in Finally without being saved.
                    xlDoc = New Aspose.Cells.Workbook(sFile)
                Catch ex As Exception
                    ' An error message that mentions a password is treated as an encrypted but
                    ' valid XLSX, so the file is handed back unchanged with ok.
                    If ex.Message.IndexOf("password", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                        ConvertResult = New ConverterResult
                        ConvertResult.Response = ConverterResponse.ok
                        ConvertResult.Data = sFile
                        Return ConvertResult
                    Else
                        ConvertResult = New ConverterResult
                        ConvertResult.Data = ex.Message
                        ConvertResult.Response = ConverterResponse.unknownerror
                        Return ConvertResult
                    End If
                Finally
                    Try
                        ' If the constructor threw, xlDoc is still Nothing and this call raises an
                        ' exception, which the empty Catch absorbs.
                        xlDoc.Dispose()
                    Catch
                    End Try
                    xlDoc = Nothing
                End Try
                ConvertResult = New ConverterResult
                ConvertResult.Response = ConverterResponse.ok
                ConvertResult.Data = sFile
                Return ConvertResult
            End If
        Catch
            ConvertResult = New ConverterResult
            ConvertResult.Response = ConverterResponse.unknownerror
            ConvertResult.Data = "Cannot check XLSX"
            Return ConvertResult
        End Try

        ' Only these source types go on to conversion. Anything else, including a path with no
        ' extension, stops here.
        Select Case sExt
            Case ".xls", ".xlsb", ".xlt", ".xltx", ".xltm", ".xlsm", ".ods", ".tsv"
            Case Else
                ConvertResult = New ConverterResult
                ConvertResult.Response = ConverterResponse.unknownerror
                ConvertResult.Data = "Cannot convert to XLSX"
                Return ConvertResult
        End Select

        ' Test if folder exists
        Try
            ' The temp folder must exist before the working subfolder can be created inside it.
            If Not Directory.Exists(sDestinationFile) Then
                ConvertResult = New ConverterResult
                ConvertResult.Response = ConverterResponse.unknownerror
                ConvertResult.Data = "Missing Temp Folder"
                Return ConvertResult
            End If

            ' All XLSX outputs share this one subfolder, so sources with the same base name, such
            ' as a.xls and a.ods, map to the same target file.
            sDestinationFile = System.IO.Path.Combine(sDestinationFile, "IxraRa")
            ' try to create folder within tempfolder
            If Not Directory.Exists(sDestinationFile) Then
                Directory.CreateDirectory(sDestinationFile)
            End If

            If Not Directory.Exists(sDestinationFile) Then
                ConvertResult = New ConverterResult
                ConvertResult.Response = ConverterResponse.unknownerror
                ConvertResult.Data = "Missing Temp Folder"
                Return ConvertResult
            End If
        Catch
            ' If an exception is raised after the subfolder was made, the method carries on. It
            ' fails only if the folder is still absent.
            If Not Directory.Exists(sDestinationFile) Then
                ConvertResult = New ConverterResult
                ConvertResult.Response = ConverterResponse.unknownerror
                ConvertResult.Data = "Missing Temp Folder"
                Return ConvertResult
            End If
        End Try


        Dim sFileName As String
        Try
            ' Example: C:\data\Report.xls gives "Report" and the target path
            ' <temp>\IxraRa\Report.xlsx.
            sFileName = System.IO.Path.GetFileNameWithoutExtension(sFile)
            sDestinationFile = System.IO.Path.Combine(sDestinationFile, sFileName & ".xlsx")
        Catch ex As Exception
            ' If either call fails, sDestinationFile still holds the subfolder, which exists by
            ' now. This branch therefore returns only if that folder is missing; otherwise
            ' execution continues with the folder path.
            If Not Directory.Exists(sDestinationFile) Then
                ConvertResult = New ConverterResult
                ConvertResult.Response = ConverterResponse.unknownerror
                ConvertResult.Data = "Error determining target filename: "
                Try
                    ConvertResult.Data = String.Concat(ConvertResult.Data, ex.Message)
                Catch
                End Try
                Return ConvertResult
            End If
        End Try

        Select Case sExt
            Case ".xls", ".xlsb", ".xlt", ".xltx", ".xltm", ".xlsm", ".ods", ".tsv"
            Case Else
                ConvertResult = New ConverterResult
                ConvertResult.Response = ConverterResponse.unknownerror
                ConvertResult.Data = "Cannot convert to XLSX"
                Return ConvertResult
        End Select

        Dim sFromFolder As String
        Dim sToFileName As String
        ' Splits the target back into a folder and a base name for PrepareConverter. With the
        ' example above, sFromFolder is <temp>\IxraRa and sToFileName is Report.
        sFromFolder = Path.GetDirectoryName(sDestinationFile)
        sToFileName = Path.GetFileNameWithoutExtension(sDestinationFile)
        ' Overwrite is requested as True and the target type as xlsx. Any response other than ok
        ' is returned unchanged; otherwise this result object later carries Action, Data and
        ' ConvertedFile.
        ConvertResult = PrepareConverter(sFile, sFromFolder, sToFileName, True, "xlsx")
        If ConvertResult.Response <> ConverterResponse.ok Then
            Return ConvertResult
        End If


        ' if file is http file, then extension may not be identifiable. This is important
        ' for converting olther Microsoft documents like ppt
        Dim sExtension As String
        ' Holds the extension without its dot, in lower case, so ".XLS" becomes "xls". It stays
        ' empty when the path has no extension.
        sExtension = Path.GetExtension(sFile)
        If Not String.IsNullOrEmpty(sExtension) Then
            sExtension = sExtension.Substring(1).ToLower
        End If

        Dim bFileAttributesWereChanged As Boolean = False
        Dim attributes As System.IO.FileAttributes

        ' Attributes are never touched for paths starting with http. An http address whose
        ' extension is empty or an HTML type is tagged as webpage, a value that none of the
        ' spreadsheet cases below handle.
        If sFile.ToLower().StartsWith("http") Then
            Select Case sExtension
                Case "html", "htm", "xhtml", "mhtml", String.Empty
                    ' No proper extension provided
                    ' try to determine real file type
                    ' identify webpages

                    If sFile.ToLower.IndexOf("http://") = 0 Then
                        sExtension = "webpage"
                    Else
                        If sFile.ToLower.IndexOf("https://") = 0 Then
                            sExtension = "webpage"
                        End If
                    End If

            End Select
        Else
            ' Remove "ReadOnly" status, of the file is set to ReadOnly
            ' ReadOnly prevents saving it with the same filename
            Try
                ' The original attributes are kept so that the later exits can put them back. If
                ' reading or clearing them fails, the flag stays False and nothing is restored.
                attributes = IO.File.GetAttributes(sFile)
                IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
                bFileAttributesWereChanged = True
            Catch ex As Exception
            End Try
        End If


        Select Case sExtension
            Case "xls", "xlsx", "xlsb", "xlt", "xltx", "xltm", "xlsm", "ods", "tsv"

                ConvertResult.Action = "Load Spreadsheet Document"

                GetCellsLicence()

                Dim xlResult As Aspose.Cells.Workbook = Nothing
                Try
                    ' On a load failure the source attributes are restored here, because the
                    ' restore step after the Select is not reached from this return.
                    xlResult = New Aspose.Cells.Workbook(sFile)
                Catch ex As Exception
                    If bFileAttributesWereChanged Then
                        Try
                            File.SetAttributes(sFile, attributes)
                        Catch
                        End Try
                    End If
                    ConvertResult.Data = ex.Message
                    ConvertResult.Response = ConverterResponse.unknownerror
                    Return ConvertResult
                End Try

                ConvertResult.Action = "Save Spreasheet Document as xlsx"

                Try
                    ' Saves to the path held in sToFileName after PrepareConverter. The Finally
                    ' disposes the workbook and restores the attributes whether or not the save
                    ' worked.
                    xlResult.Save(sToFileName, Aspose.Cells.SaveFormat.Xlsx)
                Catch ex As Exception
                    ConvertResult.Data = ex.Message
                    ConvertResult.Response = ConverterResponse.unknownerror
                    Return ConvertResult
                Finally
                    Try
                        xlResult.Dispose()
                    Catch
                    End Try
                    xlResult = Nothing
                    If bFileAttributesWereChanged Then
                        Try
                            File.SetAttributes(sFile, attributes)
                        Catch
                        End Try
                    End If
                End Try
        End Select

        ' Covers paths that did not go through the spreadsheet branch. After a successful save,
        ' the attributes are simply set again to the same value.
        If bFileAttributesWereChanged Then
            Try
                File.SetAttributes(sFile, attributes)
            Catch ex As Exception
            End Try
        End If

        ConvertResult.Action = "Check that target file exists after conversion"

        Dim bFileExists As Boolean = False
        Try
            ' A save that returned without error is accepted only once the file is actually
            ' present on disk.
            bFileExists = File.Exists(sToFileName)
        Catch ex As Exception
            ConvertResult.Data = ex.Message
            ConvertResult.Response = ConverterResponse.unknownerror
            Return ConvertResult
        End Try

        If Not bFileExists Then
            ConvertResult.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            ConvertResult.Response = ConverterResponse.unknownerror
            Return ConvertResult
        End If


        ' Action and Data are cleared so that a caller sees no leftover step text on success.
        ConvertResult.Response = ConverterResponse.ok
        ConvertResult.Action = String.Empty
        ConvertResult.Data = String.Empty
        ConvertResult.ConvertedFile = sToFileName
        Return ConvertResult

    End Function


    ''' <summary>
    ''' This overload passes bHTMLOnly as False, so output is MHTML except for ppt, pptx, pptm and
    ''' eml sources.
    ''' </summary>
    Public Shared Function ConvertToHTML(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal bOverWriteIfExists As Boolean) As ConverterResult
        Return ConvertToHTML(sFile, sToFolder, sToFileName, False, bOverWriteIfExists)
    End Function

    ''' <summary>
    ''' Converts sFile to HTML or MHTML at the target prepared by PrepareConverter. For web pages
    ''' and local HTML files, it instead returns the source itself as ConvertedFile. Conversion
    ''' errors for spreadsheets, presentations and e-mails are swallowed, so their success is judged
    ''' only by whether the target file exists afterwards.
    ''' </summary>
    Public Shared Function ConvertToHTML(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal bHTMLOnly As Boolean, ByVal bOverWriteIfExists As Boolean) As ConverterResult

        Dim sDestinationExtension As String = String.Empty

        ' Find out correct file extension
        Dim sExtension As String
        sExtension = Path.GetExtension(sFile)
        If Not String.IsNullOrEmpty(sExtension) Then
            sExtension = sExtension.Substring(1).ToLower
        End If


        ' Example: with bHTMLOnly False, report.xlsx gives mhtml, while slides.pptx and mail.eml
        ' give html, matching the plain HTML that the Slides and Email saves below write.
        If bHTMLOnly Then
            sDestinationExtension = "html"
        Else
            If sExtension = "ppt" OrElse sExtension = "pptx" OrElse sExtension = "pptm" OrElse sExtension = "eml" Then
                sDestinationExtension = "html"
            Else
                sDestinationExtension = "mhtml"
            End If
        End If


        Dim ConvertResult As ConverterResult
        ' Response is never set to ok later in this method, so a successful result depends on
        ' PrepareConverter having returned ok here.
        ConvertResult = PrepareConverter(sFile, sToFolder, sToFileName, bOverWriteIfExists, sDestinationExtension)

        If ConvertResult.Response <> ConverterResponse.ok Then
            Return ConvertResult
        End If

        Dim bFileAttributesWereChanged As Boolean = False
        Dim attributes As System.IO.FileAttributes

        ' Only local paths get their attributes cleared. An http address with an empty or HTML
        ' extension is tagged webpage and handled without conversion.
        If sFile.ToLower().StartsWith("http") Then

            Select Case sExtension
                Case "html", "htm", "xhtml", "mhtml", String.Empty
                    ' No proper extension provided
                    ' try to determine real fie type
                    ' identify webpages
                    If sFile.ToLower.IndexOf("http://") = 0 Then
                        ' Webpage
                        sExtension = "webpage"
                    Else
                        If sFile.ToLower.IndexOf("https://") = 0 Then
                            ' Webpage
                            sExtension = "webpage"
                        End If
                    End If

            End Select
        Else
            ' Remove "ReadOnly" status, of the file is set to ReadOnly
            ' ReadOnly prevents saving it with the same filename
            Try
                attributes = IO.File.GetAttributes(sFile)
                IO.File.SetAttributes(sFile, IO.FileAttributes.Normal)
                bFileAttributesWereChanged = True
            Catch ex As Exception
            End Try
        End If

        ' Web pages produce no target file, so nothing is deleted for them. For every other
        ' source, the old target is made writable and then deleted when overwriting is requested,
        ' so a read-only target can still be replaced.
        If sExtension <> "webpage" Then
            'Remove existing file (if exists)
            If bOverWriteIfExists Then
                Try
                    If File.Exists(sToFileName) Then
                        File.SetAttributes(sToFileName, IO.FileAttributes.Normal)
                        File.Delete(sToFileName)
                    End If
                Catch ex As Exception
                    If bFileAttributesWereChanged Then
                        Try
                            File.SetAttributes(sFile, attributes)
                        Catch
                        End Try
                    End If
                    ConvertResult.Data = ex.Message
                    ConvertResult.Response = ConverterResponse.unknownerror
                    Return ConvertResult
                End Try
            End If
        End If

        Select Case sExtension
            Case "webpage"
                ' A web page is passed through: its URL becomes ConvertedFile, and the existence
                ' check below is skipped.
                sToFileName = sFile
            Case "rtf", "doc", "docx", "docm", "ini", "txt"
                GetWordsLicence()

                ' Another options would be to use Aspose.Pdf to do direct conversion
                ' from RTF to HTML, but that is about 40% slower. When using Aspose.Word to do convertion from
                ' RTF->PDF->HTML, using Aspose.Word to do the HTML export (there is kind of
                ' backwards compatibility reasons for doing it like this but it is still faster)
                ' See http://www.aspose.com/docs/display/wordscppnet/Converting+Document+to+Other+Formats


                ' conversion can loop forever, so we do a time out
                Dim oTask As System.Threading.Tasks.Task = New System.Threading.Tasks.Task(Sub() ConvertDocumentToHtml(sFile, sToFileName, bHTMLOnly))
                ' The Words conversion runs on its own task. Wait(10000) blocks this method for at
                ' most ten seconds; after a timeout the method returns, but the task itself is not
                ' stopped.
                oTask.Start()
                oTask.Wait(10000)
                If Not oTask.IsCompleted Then
                    ' The source attributes are restored before the timeout return, because the
                    ' shared restore step further down is skipped.
                    If bFileAttributesWereChanged Then
                        Try
                            File.SetAttributes(sFile, attributes)
                        Catch
                        End Try
                    End If
                    ConvertResult.Response = ConverterResponse.unknownerror
                    ConvertResult.Data = "Converting document to HTML timed out"
                    Return ConvertResult
                End If
            Case "xls", "xlsx", "xlsm"
                GetCellsLicence()
                Dim xlDoc As Aspose.Cells.Workbook = Nothing
                Try
                    ' Any load or save error is ignored here. A missing target is reported
                    ' afterwards by the existence check.
                    xlDoc = New Aspose.Cells.Workbook(sFile)
                    If bHTMLOnly Then
                        ' The save format follows bHTMLOnly, matching the html or mhtml extension
                        ' chosen at the start.
                        xlDoc.Save(sToFileName, Aspose.Cells.SaveFormat.Html)
                    Else
                        xlDoc.Save(sToFileName, Aspose.Cells.SaveFormat.MHtml)
                    End If
                Catch
                Finally
                    If xlDoc IsNot Nothing Then
                        Try
                            xlDoc.Dispose()
                        Catch ex As Exception
                        End Try
                    End If
                End Try
                xlDoc = Nothing

            Case "ppt", "pptx", "pptm"
                GetSlidesLicence()
                Dim PPT As Aspose.Slides.Presentation = Nothing
                Try
                    PPT = New Aspose.Slides.Presentation(sFile)
                    ' Slides always writes plain HTML, which is why presentations were given the
                    ' html extension regardless of bHTMLOnly.
                    PPT.Save(sToFileName, Aspose.Slides.Export.SaveFormat.Html)
                Catch
                Finally
                    If PPT IsNot Nothing Then
                        Try
                            PPT.Dispose()
                        Catch
                        End Try
                    End If
                End Try
                PPT = Nothing
            Case "html", "htm", "mhtml"
                ' Local HTML and MHTML sources are not converted. The source path is returned, so
                ' the existence check then tests the source file.
                sToFileName = sFile
            Case "eml"
                GetEmailLicence()
                Dim oEml As Aspose.Email.MailMessage = Nothing
                Dim HoToptions As Aspose.Email.HtmlSaveOptions = Nothing

                Try
                    oEml = Aspose.Email.MailMessage.Load(sFile)

                    HoToptions = New Aspose.Email.HtmlSaveOptions()
                    ' The HTML output includes the message header, an outline of the attachments
                    ' and the complete BCC address list.
                    HoToptions.HtmlFormatOptions = Aspose.Email.HtmlFormatOptions.WriteHeader Or Aspose.Email.HtmlFormatOptions.WriteOutlineAttachments Or Aspose.Email.HtmlFormatOptions.WriteCompleteBccEmailAddress
                    HoToptions.MailMessageSaveType = Aspose.Email.MailMessageSaveType.HtmlFormat
                    ' The message is saved as HTML in all cases, matching the html extension
                    ' chosen for eml at the start.
                    oEml.Save(sToFileName, HoToptions)
                Catch ex As Exception
                    ' ignore errors (so we can convert emails whoese integrated attachments cause errors when
                    ' converting to HTML
                Finally
                    If HoToptions IsNot Nothing Then
                        HoToptions = Nothing
                    End If

                    If oEml IsNot Nothing Then
                        Try
                            oEml.Dispose()
                        Catch
                        End Try
                        oEml = Nothing
                    End If

                End Try

        End Select

        If bFileAttributesWereChanged Then
            ' Reset ReadOnly value to what it was, before file was converted to
            ' prevent possible problems
            Try
                File.SetAttributes(sFile, attributes)
            Catch ex2 As Exception
            End Try
        End If

        ' An extension matched by no case above writes nothing. For such a source, the check below
        ' succeeds only if a file already sits at sToFileName.
        ConvertResult.Action = "Check that target file exists after conversion"

        Dim bFileExists As Boolean = False
        Try
            If sExtension <> "webpage" Then
                bFileExists = File.Exists(sToFileName)
            Else
                bFileExists = True
            End If
        Catch ex As Exception
            ConvertResult.Data = ex.Message
            ConvertResult.Response = ConverterResponse.unknownerror
            Return ConvertResult
        End Try

        If Not bFileExists Then
            ConvertResult.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            ConvertResult.Response = ConverterResponse.unknownerror
            Return ConvertResult
        End If


        ConvertResult.Action = String.Empty
        ConvertResult.Data = String.Empty
        ConvertResult.ConvertedFile = sToFileName
        Return ConvertResult
    End Function

    ''' <summary>
    ''' Runs on the task started by ConvertToHTML. It loads the document with Aspose.Words, sets an
    ''' AsposeWordsRenderPageLayoutCallback on its layout options, and saves as HTML or MHTML
    ''' depending on bHTMLOnly. It catches no exceptions itself.
    ''' </summary>
    Private Shared Sub ConvertDocumentToHtml(ByVal sFile As String, ByVal sToFileName As String, ByVal bHTMLOnly As Boolean)
        Dim oDoc As New Aspose.Words.Document(sFile)
        oDoc.LayoutOptions.Callback = New AsposeWordsRenderPageLayoutCallback()
        oDoc.Save(sToFileName, If(bHTMLOnly, Aspose.Words.SaveFormat.Html, Aspose.Words.SaveFormat.Mhtml))
    End Sub


End Class
