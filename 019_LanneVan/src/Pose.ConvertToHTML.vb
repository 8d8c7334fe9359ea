' Converts local documents, spreadsheets, presentations and .eml messages to HTML or MHTML with
' the Aspose libraries, and rewrites .msg files so they look sent. ConvertToHTML and
' ConvertToHTMLText follow the same path. Each picks an output kind from the extension, gets a
' ConverterResult from PrepareConverter, and clears the source's attributes. It then runs a
' library save whose exceptions are swallowed, restores the attributes, and judges success only by
' whether the target file exists. ConvertToHTMLText also reads the produced HTML into Data and
' deletes the temporary file. HTML sources and http(s) pages pass through unconverted.
Imports System.IO

Partial Public Class Pose

#Region "Conversions using Aspose"
    ''' <summary>
    ''' Returns a ConverterResult whose ConvertedFile is the written target, or the source path or
    ''' URL when it is already HTML. bHTMLOnly chooses HTML over MHTML where the library allows it.
    ''' bForPreview trims spreadsheets before conversion.
    ''' </summary>
    Public Shared Function ConvertToHTML(ByVal sFile As String, ByVal sToFolder As String, ByVal sToFileName As String, ByVal bHTMLOnly As Boolean, ByVal bOverWriteIfExists As Boolean, ByVal bForPreview As Boolean) As ConverterResult
        Dim oOldFileAttributes As FileAttributes
        Dim sContext As String = String.Empty

        ' The extension is reduced to lower case without its dot, so "Report.DOCX" gives "docx". A
        ' path with no extension leaves it empty, and it then falls to Case Else below unless it
        ' is an http address.
        Dim sExt As String = Path.GetExtension(sFile)
        If String.IsNullOrEmpty(sExt) = False Then
            sExt = sExt.Substring(1).ToLower
        End If

        ' The context string is passed to PrepareConverter. HTML is forced when bHTMLOnly is set;
        ' otherwise only the formats named below are limited to HTML.
        If bHTMLOnly Then
            sContext = "html"
        ElseIf sExt = "ppt" OrElse sExt = "pptx" OrElse sExt = "pptm" OrElse sExt = "eml" Then
            'Aspose.Slides does not support converting into MHTML,
            'aspose.email does not support converting pptx into MHTML
            sContext = "html"
        Else
            sContext = "mhtml"
        End If

        'make reference to converter result
        Dim oConverterResult As ConverterResult = PrepareConverter(sFile, sToFolder, sToFileName, bOverWriteIfExists, sContext)
        ' A PrepareConverter failure is returned unchanged, before any file attribute or target is
        ' touched.
        If oConverterResult.Response <> ConverterResponse.ok Then
            Return oConverterResult
        End If

        'Had to reset attributed since acrobat produces readonly XML files
        '  And this leads to error when trying to delete them.

        Dim bFileAttributesOK As Boolean = False
        If sFile.ToLower().StartsWith("http") Then
            Select Case sExt
                Case "html", "htm", "xhtml", "mhtml", String.Empty
                    If sFile.ToLower.IndexOf("http://") = 0 Then
                        sExt = "webpage"
                    ElseIf sFile.ToLower.IndexOf("https://") = 0 Then
                        sExt = "webpage"
                    End If
            End Select
        Else
            Try
                ' The old attributes are kept so the source can be put back after conversion.
                ' bFileAttributesOK marks that restoring is needed.
                oOldFileAttributes = File.GetAttributes(sFile)
                File.SetAttributes(sFile, FileAttributes.Normal)
                bFileAttributesOK = True
            Catch oException As Exception
                'do nothing if this fails
            End Try
        End If

        ' A webpage writes no target, so there is nothing to clear.
        If sExt <> "webpage" Then
            If bOverWriteIfExists Then
                'If a file with the name of the target file already exists,
                'then delete it if user wants to over-write
                Try
                    ' When bOverWriteIfExists is False, an existing target stays in place, and the
                    ' final existence check will find it.
                    If IO.File.Exists(sToFileName) Then
                        File.SetAttributes(sToFileName, FileAttributes.Normal)
                        File.Delete(sToFileName)
                    End If
                Catch oException As Exception
                    'the old target cannot be replaced, so restore the source and report the error
                    If bFileAttributesOK Then
                        Try
                            File.SetAttributes(sFile, oOldFileAttributes)
                        Catch
                        End Try
                    End If
                    ' The restored source and this early return leave no conversion attempted.
                    oConverterResult.Data = oException.Message
                    oConverterResult.Response = ConverterResponse.unknownerror
                    Return oConverterResult
                End Try
            End If
        End If

        ' Each branch writes sToFileName or, for sources already in HTML, points it at the source.
        ' Library exceptions are swallowed, so a failed save shows up only in the existence check
        ' after the Select.
        Select Case sExt
            Case "webpage"
                ' The URL itself becomes the converted file.
                sToFileName = sFile

            Case "docx", "doc", "docm", "rtf", "ini", "txt"
                GetWordsLicence()
                Dim oDoc As Aspose.Words.Document = Nothing
                Try
                    Dim oOptions As New Aspose.Words.Loading.LoadOptions
                    ' Metafiles are turned into PNG while loading, and a layout callback is
                    ' attached before saving.
                    oOptions.ConvertMetafilesToPng = True
                    oDoc = New Aspose.Words.Document(sFile, oOptions)
                    oDoc.LayoutOptions.Callback = New AsposeWordsRenderPageLayoutCallback()
                    If bHTMLOnly Then
                        oDoc.Save(sToFileName, Aspose.Words.SaveFormat.Html)
                    Else
                        oDoc.Save(sToFileName, Aspose.Words.SaveFormat.Mhtml)
                    End If
                Catch
                End Try
                oDoc = Nothing
            ' csv is accepted here but not in ConvertToHTMLText.
            Case "xls", "xlsx", "xlsm", "csv"
                GetCellsLicence()
                Dim bSplitAfter As Boolean = False
                Dim oExcel As Aspose.Cells.Workbook = Nothing

                Try
                    oExcel = New Aspose.Cells.Workbook(sFile)

                    ' A preview keeps only the first sheet, its first 30 rows and its first 20
                    ' columns. With three sheets and 100 rows, sheets two and three are removed by
                    ' name, then the row at index 30 is removed until 30 remain. Any trimming sets
                    ' bSplitAfter.
                    If bForPreview Then
                        Do While oExcel.Worksheets.Count > 1
                            bSplitAfter = True
                            oExcel.Worksheets.RemoveAt(oExcel.Worksheets.Item(1).Name)
                        Loop

                        If oExcel.Worksheets.Count = 1 Then
                            Do While oExcel.Worksheets.Item(0).Cells.Rows.Count > 30
                                bSplitAfter = True
                                oExcel.Worksheets.Item(0).Cells.Rows.RemoveAt(30)
                            Loop
                            Do While oExcel.Worksheets.Item(0).Cells.Columns.Count > 20
                                bSplitAfter = True
                                oExcel.Worksheets.Item(0).Cells.Columns.RemoveAt(20)
                            Loop
                        End If
                    End If

                    ' A trimmed workbook is not saved as HTML here. It is written as an .xls next
                    ' to the target name and converted by the recursive call below.
                    If bSplitAfter Then
                        oExcel.Save(System.IO.Path.ChangeExtension(sToFileName, ".xls"), Aspose.Cells.SaveFormat.Excel97To2003)
                    Else
                        If bHTMLOnly Then
                            oExcel.Save(sToFileName, Aspose.Cells.SaveFormat.Html)
                        Else
                            oExcel.Save(sToFileName, Aspose.Cells.SaveFormat.MHtml)
                        End If
                    End If

                Catch
                Finally
                    ' The workbook is disposed even when loading or saving threw. A dispose
                    ' failure is ignored.
                    If oExcel IsNot Nothing Then
                        Try
                            oExcel.Dispose()
                        Catch oEx As Exception
                        End Try
                    End If
                End Try
                oExcel = Nothing
                If bSplitAfter Then
                    ' For a target "C:\out\book.mhtml", the trimmed copy is "C:\out\book.xls". The
                    ' recursion receives that file and the bare name "book". The trimmed copy has
                    ' a single sheet, so the recursion does not set bSplitAfter and takes the HTML
                    ' save path. Its result is discarded, and this call still checks for
                    ' sToFileName.
                    ConvertToHTML(System.IO.Path.ChangeExtension(sToFileName, ".xls"), sToFolder, System.IO.Path.GetFileNameWithoutExtension(sToFileName), bHTMLOnly, bOverWriteIfExists, bForPreview)
                End If
            ' Presentations are always saved as HTML, matching the "html" context chosen above.
            Case "ppt", "pptx", "pptm"
                GetSlidesLicence()
                Dim oPresentation As Aspose.Slides.Presentation = Nothing
                Try
                    oPresentation = New Aspose.Slides.Presentation(sFile)
                    oPresentation.Save(sToFileName, Aspose.Slides.Export.SaveFormat.Html)
                Catch
                Finally
                    If oPresentation IsNot Nothing Then
                        Try
                            oPresentation.Dispose()
                        Catch
                        End Try
                    End If
                End Try
                oPresentation = Nothing


            ' Nothing is written, and the result points at the source.
            Case "html", "htm", "mhtml" 'these are already html format
                sToFileName = sFile
            ' The saved HTML includes the header block and full sender and recipient addresses.
            Case "eml"
                GetEmailLicence()
                Dim oMSG As Aspose.Email.MailMessage = Nothing
                Dim oHTMLOptions As Aspose.Email.HtmlSaveOptions = Nothing
                Try
                    oMSG = Aspose.Email.MailMessage.Load(sFile)
                    oHTMLOptions = New Aspose.Email.HtmlSaveOptions
                    oHTMLOptions.HtmlFormatOptions = Aspose.Email.HtmlFormatOptions.WriteHeader Or Aspose.Email.HtmlFormatOptions.WriteCompleteEmailAddress Or Aspose.Email.HtmlFormatOptions.WriteCompleteToEmailAddress
                    oHTMLOptions.MailMessageSaveType = Aspose.Email.MailMessageSaveType.HtmlFormat
                    oMSG.Save(sToFileName, oHTMLOptions)
                Catch oEx As Exception
                Finally
                    If oHTMLOptions IsNot Nothing Then
                        oHTMLOptions = Nothing
                    End If
                    If oMSG IsNot Nothing Then
                        Try
                            oMSG.Dispose()
                        Catch
                        End Try
                        oMSG = Nothing
                    End If
                End Try

            ' Nothing is written, so the existence check below reports an error unless the target
            ' already existed.
            Case Else
                'cannot handle this extension
        End Select

        'reset attributes on source file
        If bFileAttributesOK Then
            ' The source attributes are restored after every branch, whether or not the conversion
            ' succeeded.
            Try
                File.SetAttributes(sFile, oOldFileAttributes)
            Catch oException As Exception
                'do nothing if this fails
            End Try
        End If

        'check whether new file exists
        oConverterResult.Action = "Check that target file exists after conversion"
        ' A webpage counts as found without a file check, since its target is a URL.
        Dim bOK As Boolean = False
        Try
            If sExt <> "webpage" Then
                bOK = File.Exists(sToFileName)
            Else
                bOK = True
            End If

        Catch oException As Exception
            oConverterResult.Data = oException.Message
            oConverterResult.Response = ConverterResponse.unknownerror
            Return oConverterResult
        End Try

        ' A missing target is the only sign that a swallowed library exception occurred.
        If bOK = False Then
            oConverterResult.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            oConverterResult.Response = ConverterResponse.unknownerror
            Return oConverterResult

        End If
        ' Success leaves Action and Data empty, and ConvertedFile holds the final target.
        oConverterResult.Action = String.Empty
        oConverterResult.Data = String.Empty
        oConverterResult.ConvertedFile = sToFileName

        Return oConverterResult


    End Function

    ''' <summary>
    ''' Converts to HTML under AsposeTemp with target name "wip" and returns the HTML text in Data
    ''' rather than a file path. The temporary file is deleted afterwards. The output is always
    ''' HTML, and overwrite is passed to PrepareConverter as True.
    ''' </summary>
    Public Shared Function ConvertToHTMLText(ByVal sFile As String) As ConverterResult
        Dim oOldFileAttributes As FileAttributes
        Dim sContext As String = String.Empty

        Dim sToFolder As String = AsposeTemp
        Dim sToFileName As String = "wip"

        Dim sExt As String = Path.GetExtension(sFile)
        If String.IsNullOrEmpty(sExt) = False Then
            sExt = sExt.Substring(1).ToLower
        End If

        ' MHTML is never produced here, so the context is fixed.
        sContext = "html"

        'Make reference to converter result
        Dim oConverterResult As ConverterResult = PrepareConverter(sFile, sToFolder, sToFileName, True, sContext)
        If oConverterResult.Response <> ConverterResponse.ok Then
            Return oConverterResult
        End If

        'Had to reset attributed since acrobat produces readonly XML files
        '  And this leads to error when trying to delete them.
        Dim bFileAttributesOK As Boolean = False
        ' URL detection matches ConvertToHTML.
        If sFile.ToLower().StartsWith("http") Then
            Select Case sExt
                Case "html", "htm", "xhtml", "mhtml", String.Empty
                    If sFile.ToLower.IndexOf("http://") = 0 Then
                        sExt = "webpage"
                    ElseIf sFile.ToLower.IndexOf("https://") = 0 Then
                        sExt = "webpage"
                    End If
            End Select
        Else
            Try
                oOldFileAttributes = File.GetAttributes(sFile)
                File.SetAttributes(sFile, FileAttributes.Normal)
                bFileAttributesOK = True
            Catch oException As Exception
                'do nothing if this fails
            End Try
        End If

        ' The temporary target is always cleared first, so a leftover file from an earlier call is
        ' not read as new output. A failure to delete is ignored.
        If sExt <> "webpage" Then
            Try
                If IO.File.Exists(sToFileName) Then
                    File.SetAttributes(sToFileName, FileAttributes.Normal)
                    File.Delete(sToFileName)
                End If
            Catch oException As Exception
                'do nothing if this fails
            End Try
        End If

        Select Case sExt
            Case "webpage"
                sToFileName = sFile

            ' Unlike ConvertToHTML, this branch uses no load options or layout callback.
            Case "docx", "doc", "docm", "rtf", "ini", "txt"
                GetWordsLicence()
                Try
                    Dim oDoc As New Aspose.Words.Document(sFile)
                    oDoc.Save(sToFileName, Aspose.Words.SaveFormat.Html)
                Catch
                End Try
            ' Spreadsheets are converted whole, with no preview trimming and no .xls round trip.
            Case "xls", "xlsx", "xlsm"
                GetCellsLicence()
                Dim oExcel As Aspose.Cells.Workbook = Nothing
                Try
                    oExcel = New Aspose.Cells.Workbook(sFile)
                    oExcel.Save(sToFileName, Aspose.Cells.SaveFormat.Html)

                Catch
                Finally
                    If oExcel IsNot Nothing Then
                        Try
                            oExcel.Dispose()
                        Catch oEx As Exception
                        End Try
                    End If
                End Try
                oExcel = Nothing

            Case "ppt", "pptx", "pptm"
                GetSlidesLicence()
                Dim oPresentation As Aspose.Slides.Presentation = Nothing
                Try
                    oPresentation = New Aspose.Slides.Presentation(sFile)
                    oPresentation.Save(sToFileName, Aspose.Slides.Export.SaveFormat.Html)
                Catch
                Finally
                    If oPresentation IsNot Nothing Then
                        Try
                            oPresentation.Dispose()
                        Catch
                        End Try
                    End If
                End Try
                oPresentation = Nothing

            Case "html", "htm", "mhtml" 'these are already html format
                ' The source itself is read below and is not deleted, because sToFileName equals
                ' sFile.
                sToFileName = sFile
            Case "eml"
                GetEmailLicence()
                Dim oMSG As Aspose.Email.MailMessage = Nothing
                Dim oHTMLOptions As Aspose.Email.HtmlSaveOptions = Nothing
                Try
                    oMSG = Aspose.Email.MailMessage.Load(sFile)
                    oHTMLOptions = New Aspose.Email.HtmlSaveOptions
                    oHTMLOptions.HtmlFormatOptions = Aspose.Email.HtmlFormatOptions.WriteHeader Or Aspose.Email.HtmlFormatOptions.WriteCompleteEmailAddress Or Aspose.Email.HtmlFormatOptions.WriteCompleteToEmailAddress
                    oHTMLOptions.MailMessageSaveType = Aspose.Email.MailMessageSaveType.HtmlFormat
                    oMSG.Save(sToFileName, oHTMLOptions)
                Catch oEx As Exception
                Finally
                    If oHTMLOptions IsNot Nothing Then
                        oHTMLOptions = Nothing
                    End If
                    If oMSG IsNot Nothing Then
                        Try
                            oMSG.Dispose()
                        Catch
                        End Try
                        oMSG = Nothing
                    End If
                End Try

            Case Else
                'cannot handle this extension
        End Select

        ' The source attributes are restored before the output is read.
        If bFileAttributesOK Then
            Try
                File.SetAttributes(sFile, oOldFileAttributes)
            Catch oException As Exception
                'do nothing if this fails
            End Try
        End If

        'read file contents into variable
        'then delete temporary html file

        'check whether new file exists
        oConverterResult.Action = "Check that target file exists after conversion"
        Dim bOK As Boolean = False
        Try
            ' Existence is checked before reading, so a swallowed conversion failure gives the
            ' explanatory message rather than a read error.
            If sExt <> "webpage" Then
                bOK = File.Exists(sToFileName)
            Else
                bOK = True
            End If

        Catch oException As Exception
            oConverterResult.Data = oException.Message
            oConverterResult.Response = ConverterResponse.unknownerror
            Return oConverterResult
        End Try

        If bOK = False Then
            oConverterResult.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            oConverterResult.Response = ConverterResponse.unknownerror
            Return oConverterResult
        End If
        oConverterResult.Action = String.Empty
        Try
            ' Data now holds the HTML text on success and an exception message on failure.
            oConverterResult.Data = File.ReadAllText(sToFileName)
        Catch oException As Exception
            oConverterResult.Data = oException.Message
            oConverterResult.Response = ConverterResponse.unknownerror
            Return oConverterResult
        End Try
        'if the aspose temp folder is not accessible for some reason,
        'we may not  be able to delete the temporary htm file
        'and it may remain there
        oConverterResult.ConvertedFile = String.Empty
        Try
            ' Only a file this method produced is deleted. A source that was already HTML is kept.
            If sToFileName <> sFile Then
                File.SetAttributes(sToFileName, FileAttributes.Normal)
                File.Delete(sToFileName)
            End If
        Catch oException As Exception
            'do nothing if this fails
        End Try
        Return oConverterResult

    End Function


#End Region


#Region "Change stamp on .msg files"

    ''' <summary>
    ''' Changes the msg file so that it has the correct flags for a message that has been SENT,
    ''' correct date/time sent and received.
    ''' </summary>
    ''' <param name="sFrom">Email address from which the message has been sent</param>
    ''' <param name="sFromName">Name of the user sending the message, usually the nice name combo</param>
    ''' <param name="dSent">Date/time sent</param>
    Public Shared Function SaveSendingMsgToSentMsg(ByVal sFile As String, ByVal sFrom As String, ByVal sFromName As String, ByVal dSent As Date) As Boolean
        ' Returns False when the file is missing, is not a .msg file, or cannot be loaded or
        ' saved.
        Try
            ' Any failure to test existence is treated the same as a missing file.
            If File.Exists(sFile) = False Then
                Return False
            End If
        Catch
            Return False
        End Try

        Dim sExt As String = String.Empty
        Try
            ' Path.GetExtension keeps the dot, so the comparison below is against ".msg".
            sExt = Path.GetExtension(sFile).ToLower
        Catch
            Return False
        End Try
        If String.IsNullOrEmpty(sExt) Then
            Return False
        End If

        If sExt <> ".msg" Then
            'this function is only for .msg files, cannot separate .eml out though
            Return False
        End If

        ' The licence is obtained before any Aspose.Email object is created.
        GetEmailLicence()
        Dim oSaveMsg As Aspose.Email.Mapi.MapiMessage = Nothing
        Try
            oSaveMsg = Aspose.Email.Mapi.MapiMessage.Load(sFile)
            ' The unsent bit is subtracted only when it is set, which clears it without disturbing
            ' other flags. For example, Read Or Unsent becomes Read, and Read alone stays Read.
            Dim iFlags As Integer = Convert.ToInt32(oSaveMsg.Flags)
            Dim iRemove As Integer = Convert.ToInt32(Aspose.Email.Mapi.MapiMessageFlags.MSGFLAG_UNSENT)
            If (iFlags And iRemove) = iRemove Then
                iFlags = iFlags - iRemove
            End If
            oSaveMsg.SetMessageFlags(CType(iFlags, Aspose.Email.Mapi.MapiMessageFlags))

            ' Submit and delivery times are both set to dSent, so the message shows identical sent
            ' and received times.
            oSaveMsg.ClientSubmitTime = dSent
            oSaveMsg.DeliveryTime = dSent
            oSaveMsg.SenderName = sFromName

            'Now comes a tricky part: What if the sender address is a delegate, e.g. SEND ON BEHALF OF
            'In that case, the Flags and the Message Class should say that msg has originally come
            'from the represented party, even though the sender address is actually the delegate.
            Dim iOnBehalfOf As Integer = sFrom.IndexOf(" on behalf of", 0, StringComparison.CurrentCultureIgnoreCase)
            If iOnBehalfOf > -1 Then
                'so, if this option exists then only take everything before it
                sFrom = sFrom.Substring(0, iOnBehalfOf).Trim
            End If

            'note this will change the From property of the message.
            'You can't change the sender email address ...
            oSaveMsg.SenderEmailAddress = sFrom
            ' The message is saved over the original file.
            oSaveMsg.Save(sFile)

        Catch oExcp As Exception
            ' Any load, property or save failure returns False. The message object is still
            ' disposed in Finally.
            Return False
        Finally
            If oSaveMsg IsNot Nothing Then
                Try
                    oSaveMsg.Dispose()
                Catch
                End Try
                oSaveMsg = Nothing
            End If
        End Try
        ' True means the file was loaded, changed and saved without an exception.
        Return True

    End Function
#End Region
End Class
