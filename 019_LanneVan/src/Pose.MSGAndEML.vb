Imports System.IO

Imports LanneVan.Pose.ConverterResponse
Imports LanneVan.Pose.WebFileType
Imports LanneVan.Pose.ContentType


#Enable Warning BC42353 ' Function 'IsValidFileName' can crash at run time because it does not assign a value to the function name on all execution paths.

Partial Public Class Pose

#Region "Convert to MSG"

    ''' <summary>
    ''' This function converts a oft file into a sent message so that it looks like a message you have sent
    ''' </summary>
    ''' <param name="sFile">Full path and name of .oft file</param>
    ''' <param name="sFrom">Name you send it from</param>
    ''' <param name="sFromName">Name and email of you</param>
    ''' <param name="dSent">Date and time you sent it</param>
    ''' <returns>Full path and name of sent oft output</returns>
    Public Shared Function SaveOFTToSentMsg(sFile As String, sFrom As String, sFromName As String, dSent As DateTime) As String

        ' A missing file, or a path that cannot be checked, returns an empty string rather than
        ' throwing.
        Try
            If File.Exists(sFile) = False Then Return String.Empty
        Catch
            Return String.Empty
        End Try

        Dim sType As String = String.Empty

        Try
            sType = Path.GetExtension(sFile).ToLower
        Catch
            Return String.Empty
        End Try

        ' Only files with the .oft extension, in any letter case, are converted.
        If String.IsNullOrEmpty(sType) Then Return String.Empty
        If sType <> ".oft" Then Return String.Empty

        GetEmailLicence()

        Dim oMsg As Aspose.Email.Mapi.MapiMessage = Nothing

        Try
            oMsg = Aspose.Email.Mapi.MapiMessage.Load(sFile)

            Dim iFlags As Integer = Convert.ToInt32(oMsg.Flags)

            ' Bit 8 is cleared only when it is set, so every other flag bit is kept; for example
            ' flags 9 become 1. Subtracting without the test would corrupt flags that lack the
            ' draft bit.
            If (iFlags And 8) = 8 Then
                'the flag of the message is set to a draft
                'remove the draft flag
                'and mark it as a sent message
                iFlags = iFlags - 8
            End If

            oMsg.SetMessageFlags(CType(iFlags, Aspose.Email.Mapi.MapiMessageFlags))

            Dim iPos As Integer
            Dim sSignOn As String
            Dim sEmail As String
            Dim sName As String

            ' Submit time and delivery time are both set to dSent, so the message shows as sent
            ' and received at the same moment.
            oMsg.ClientSubmitTime = dSent
            oMsg.DeliveryTime = dSent
            oMsg.SenderName = sFromName
            iPos = sFrom.IndexOf(" on behalf of", 0, StringComparison.CurrentCultureIgnoreCase)
            If iPos > -1 Then
                sFrom = sFrom.Substring(0, iPos).Trim
            End If
            oMsg.SenderEmailAddress = sFrom


            ' The output is written beside the source file with the same base name and a .msg
            ' extension.
            sFile = Path.Combine(Path.GetDirectoryName(sFile), Path.GetFileNameWithoutExtension(sFile) & ".msg")

            Dim oSaveOptions As New Aspose.Email.MsgSaveOptions(Aspose.Email.MailMessageSaveType.OutlookMessageFormat)
            oMsg.Save(sFile, oSaveOptions)

            Return sFile

        Catch ex As Exception

            ' Every failure, including a Nothing sFrom, gives an empty string, which the caller
            ' must treat as failure.
            Return String.Empty

        Finally

            ' Dispose runs on both the success and the failure path. Errors from it are swallowed
            ' so they cannot replace the return value.
            If oMsg IsNot Nothing Then
                Try
                    oMsg.Dispose()
                Catch
                End Try
                oMsg = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Convert a file to msg
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <param name="sToFolder"></param>
    ''' <returns></returns>
    Public Shared Function ConvertToMSG(sFile As String, sToFolder As String) As ConverterResult
        'automatic if http then type = webpage
        Return ConvertToMSG(sFile, sToFolder, String.Empty, True)
    End Function

    ''' <summary>
    ''' Convert a file to msg
    ''' If file is MHTML it may take up to 30 seconds depending on how many pictures you have in the document
    ''' It is recommended that you call this in a backgroundworker 
    ''' </summary>
    ''' <returns>OK or error information</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertToMSG(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean) As ConverterResult

        'check if target file exists
        Dim sTypeLower As String = sFile.ToLower
        Dim sToFullFileName As String = sToFolder
        Dim oSameFileResult As ConverterResult = Nothing

        Try
            If String.IsNullOrEmpty(sToFileName) Then
                sToFullFileName = Path.Combine(sToFolder, Path.GetFileNameWithoutExtension(sFile) & ".msg")
            Else
                sToFullFileName = Path.Combine(sToFolder, sToFileName & ".msg")
            End If
            ' When the computed target path equals the source path, ignoring case, the source is
            ' returned as the converted file and nothing is written. Exceptions from building the
            ' path are swallowed and the normal conversion continues.
            If sTypeLower = sToFullFileName.ToLower Then
                oSameFileResult = New ConverterResult
                oSameFileResult.ConvertedFile = sTypeLower
                Return oSameFileResult 'no converting required
            End If
        Catch
        End Try

        '1. check if target file exists
        Dim oPrepareResult As ConverterResult = PrepareConverter(sFile, sToFolder, sToFileName, bOverWriteIfExists, "msg")
        Dim sTest As String = Path.Combine(Path.GetDirectoryName(sToFileName), Path.GetFileNameWithoutExtension(sToFileName) & "2.msg")

        ' A non-ok result from PrepareConverter stops here, before the source file's attributes
        ' are touched.
        If oPrepareResult.Response <> ConverterResponse.ok Then
            Return oPrepareResult
        End If

        Dim sType As String

        ' The extension is taken without its dot and lowercased; for example ".MSG" becomes "msg".
        ' A file without an extension gives an empty string.
        sType = Path.GetExtension(sFile)
        If String.IsNullOrEmpty(sType) = False Then
            sType = sType.Substring(1).ToLower
        End If
        Dim bReadOnly As Boolean = False
        Dim oAttributes As FileAttributes

        'if online then determine webtype
        If sFile.ToLower.StartsWith("http") Then
            Select Case sType
                Case "html", "htm", "xhtml", "mhtml", String.Empty
                    'check whether normal web page or other web download

                    If sFile.ToLower.IndexOf("http://") = 0 Then
                        ' HTML-like or extension-less URLs are marked "webpage". No Case below
                        ' handles that value.
                        sType = "webpage"
                    ElseIf sFile.ToLower.IndexOf("https://") = 0 Then
                        sType = "webpage"
                    End If

            End Select
        Else
            'if file is reaonly then remove that setting for this function
            'reset after having worked with it if read only
            'also reset if an error occurs too
            Try
                ' Attributes are cleared to Normal so a read-only source can be opened. bReadOnly
                ' becomes True whenever this succeeds, not only for read-only files, so the saved
                ' attributes are always put back afterwards.
                oAttributes = IO.File.GetAttributes(sFile)
                IO.File.SetAttributes(sFile, FileAttributes.Normal)
                bReadOnly = True

            Catch ex As Exception

            End Try
        End If


        Select Case sType

            Case "msg", "eml"

                oPrepareResult.Action = "Instantiate Mail Reader"

                GetEmailLicence()

                Dim oM1 As Aspose.Email.MailMessage = Nothing
                Dim oM2 As Aspose.Email.MailMessage = Nothing

                Try

                    ' Saves as Unicode MSG and keeps the original message dates.
                    Dim oOptions As Aspose.Email.MsgSaveOptions = Aspose.Email.SaveOptions.DefaultMsgUnicode
                    oOptions.PreserveOriginalDates = True
                    oM1 = Aspose.Email.MailMessage.Load(sFile)

                    oM1.Save(sToFileName, oOptions)

                Catch ex As Exception

                Finally

                    If oM1 IsNot Nothing Then
                        Try
                            oM1.Dispose()
                        Catch
                        End Try
                        oM1 = Nothing
                    End If

                    If oM2 IsNot Nothing Then
                        Try
                            oM2.Dispose()
                        Catch
                        End Try
                        oM2 = Nothing
                    End If

                    ' Puts back the attributes saved before the source was made Normal, even when
                    ' loading or saving failed.
                    If bReadOnly Then
                        Try
                            IO.File.SetAttributes(sFile, oAttributes)
                        Catch
                        End Try
                    End If

                End Try

        End Select

        ' Restores the attributes for file types that skip the Select branch above. For msg and
        ' eml files they were already restored in that Finally, and restoring them a second time
        ' changes nothing.
        If bReadOnly Then
            Try
                IO.File.SetAttributes(sFile, oAttributes)
            Catch ex As Exception

            End Try
        End If


        oPrepareResult.Action = "Check that target file exists after conversion"
        Dim bTargetFileExists As Boolean = False

        Try
            ' Whether the target file exists is the only success test, because conversion errors
            ' above are swallowed. Any type other than msg or eml, including "webpage", reaches
            ' this point without converting and reports unknownerror unless a target file is
            ' already there.
            bTargetFileExists = IO.File.Exists(sToFileName)
        Catch ex As Exception
            oPrepareResult.Data = ex.Message
            oPrepareResult.Response = ConverterResponse.unknownerror
            Return oPrepareResult
        End Try

        If bTargetFileExists = False Then
            oPrepareResult.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            oPrepareResult.Response = ConverterResponse.unknownerror
            Return oPrepareResult
        End If

        ' On success Action and Data are cleared, so callers only see ConvertedFile and the ok
        ' response.
        oPrepareResult.Action = String.Empty
        oPrepareResult.Data = String.Empty
        oPrepareResult.ConvertedFile = sToFileName

        Return oPrepareResult

    End Function

    ''' <summary>
    ''' Class to proeprly encode and write MSG
    ''' </summary>
    ''' <param name="sFrom"></param>
    ''' <param name="sTo"></param>
    ''' <param name="sCC"></param>
    ''' <param name="sBCC"></param>
    ''' <param name="sSubject"></param>
    ''' <param name="sBody"></param>
    ''' <param name="dSent"></param>
    ''' <param name="sToFolder"></param>
    ''' <param name="sFileName"></param>
#Disable Warning BC42353 ' Function 'CreateMSGFile' can crash at run time because it does not assign a value to the function name on all execution paths.
    Public Shared Function CreateMSGFile(sFrom As String,
                                         sTo As String,
                                         sCC As String,
                                         sBCC As String,
                                         sSubject As String,
                                         sBody As String,
                                         dSent As DateTime,
                                         sToFolder As String,
                                         sFileName As String) As ConverterResult

        GetEmailLicence()

        Dim msg As Aspose.Email.Mapi.MapiMessage = Nothing
        Dim oRes As New ConverterResult()
        oRes.Response = ConverterResponse.ok

        Try
            ' The new message is created in Unicode MSG format.
            msg = New Aspose.Email.Mapi.MapiMessage(Aspose.Email.Mapi.OutlookMessageFormat.Unicode)

            ' No flag bits are set, so the draft bit is clear and the message is not saved as a
            ' draft.
            Dim iFlags As Integer = 0
            msg.SetMessageFlags(CType(iFlags, Aspose.Email.Mapi.MapiMessageFlags))


            msg.ClientSubmitTime = dSent
            msg.DeliveryTime = dSent

            Dim iPos As Integer

            Dim sName As String = String.Empty
            If sFrom.IndexOf("<") > -1 Then
                sName = sFrom.Substring(0, sFrom.IndexOf("<")).Trim
                sFrom = sFrom.Substring(sFrom.IndexOf("<"))
                If sFrom.Length > 0 Then
                    If sFrom.Substring(0, 1) = "<" Then
                        If sFrom.Length > 1 Then
                            sFrom = sFrom.Substring(1)
                        Else
                            sFrom = String.Empty
                        End If
                    End If
                End If
                If sFrom.Length > 0 Then
                    If sFrom.Substring(sFrom.Length - 1, 1) = ">" Then
                        If sFrom.Length > 1 Then
                            sFrom = sFrom.Substring(0, sFrom.Length - 1)
                        Else
                            sFrom = String.Empty
                        End If
                    End If
                End If
                sFrom = sFrom.Trim
            End If
            msg.SenderName = sName
            msg.SenderEmailAddress = sFrom
            msg.Subject = sSubject
            msg.Body = sBody

            Dim sPart As String
            Dim sEmail As String

            Dim ToRecipients() As String = sTo.Split(";"c)
            For Each sPart In ToRecipients
                sPart = sPart.Trim
                If String.IsNullOrEmpty(sPart.Trim) = False Then
                    sName = String.Empty
                    'Display Name <address>
                    If sPart.IndexOf("<") > -1 Then
                        sName = sPart.Substring(0, sPart.IndexOf("<")).Trim
                        sPart = sPart.Substring(sPart.IndexOf("<"))
                        If sPart.Length > 0 Then
                            If sPart.Substring(0, 1) = "<" Then
                                If sPart.Length > 1 Then
                                    sPart = sPart.Substring(1)
                                Else
                                    sPart = String.Empty
                                End If
                            End If
                        End If
                        If sPart.Length > 0 Then
                            If sPart.Substring(sPart.Length - 1, 1) = ">" Then
                                If sPart.Length > 1 Then
                                    sPart = sPart.Substring(0, sPart.Length - 1)
                                Else
                                    sPart = String.Empty
                                End If
                            End If
                        End If
                        sPart = sPart.Trim
                    End If
                    If String.IsNullOrEmpty(sPart) = False Then
                        msg.Recipients.Add(sPart, sName, Aspose.Email.Mapi.MapiRecipientType.MAPI_TO)
                    End If
                End If
            Next

            Dim CcRecipients() As String = sCC.Split(";"c)
            For Each sPart In CcRecipients
                sPart = sPart.Trim
                If String.IsNullOrEmpty(sPart) = False Then
                    sName = String.Empty
                    If sPart.IndexOf("<") > -1 Then
                        sName = sPart.Substring(0, sPart.IndexOf("<")).Trim
                        sPart = sPart.Substring(sPart.IndexOf("<"))
                        If sPart.Length > 0 Then
                            If sPart.Substring(0, 1) = "<" Then
                                If sPart.Length > 1 Then
                                    sPart = sPart.Substring(1)
                                Else
                                    sPart = String.Empty
                                End If
                            End If
                        End If
                        If sPart.Length > 0 Then
                            If sPart.Substring(sPart.Length - 1, 1) = ">" Then
                                If sPart.Length > 1 Then
                                    sPart = sPart.Substring(0, sPart.Length - 1)
                                Else
                                    sPart = String.Empty
                                End If
                            End If
                        End If
                        sPart = sPart.Trim
                    End If
                    If String.IsNullOrEmpty(sPart) = False Then
                        msg.Recipients.Add(sPart, sName, Aspose.Email.Mapi.MapiRecipientType.MAPI_CC)
                    End If
                End If
            Next

            Dim BccRecipients() As String = sBCC.Split(";"c)
            For Each sPart In BccRecipients
                sPart = sPart.Trim
                If String.IsNullOrEmpty(sPart) = False Then
                    sName = String.Empty
                    If sPart.IndexOf("<") > -1 Then
                        sName = sPart.Substring(0, sPart.IndexOf("<")).Trim
                        sPart = sPart.Substring(sPart.IndexOf("<"))
                        If sPart.Length > 0 Then
                            If sPart.Substring(0, 1) = "<" Then
                                If sPart.Length > 1 Then
                                    sPart = sPart.Substring(1)
                                Else
                                    sPart = String.Empty
                                End If
                            End If
                        End If
                        If sPart.Length > 0 Then
                            If sPart.Substring(sPart.Length - 1, 1) = ">" Then
                                If sPart.Length > 1 Then
                                    sPart = sPart.Substring(0, sPart.Length - 1)
                                Else
                                    sPart = String.Empty
                                End If
                            End If
                        End If
                        sPart = sPart.Trim
                    End If
                    If String.IsNullOrEmpty(sPart) = False Then
                        msg.Recipients.Add(sPart, sName, Aspose.Email.Mapi.MapiRecipientType.MAPI_BCC)
                    End If
                End If
            Next

            ' sFileName is used exactly as given; no .msg extension is added.
            msg.Save(Path.Combine(sToFolder, sFileName))
            oRes.ConvertedFile = Path.Combine(sToFolder, sFileName)

        Catch ex As Exception
            ' Any failure, including a Nothing recipient string that cannot be split, gives
            ' unknownerror and leaves ConvertedFile unset.
            oRes.Response = ConverterResponse.unknownerror
        Finally

            If msg IsNot Nothing Then
                Try
                    msg.Dispose()
                Catch
                End Try
                msg = Nothing
            End If
        End Try


        Return oRes

    End Function

#End Region

#Region "Convert to EML"

    ''' <summary>
    ''' Convert a file to EML
    ''' If file is MHTML it may take up to 30 seconds depending on how many pictures you have in the document
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <param name="sToFolder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertToEML(sFile As String, sToFolder As String) As ConverterResult
        ''automatic if http then type = webpage
        Return ConvertToEML(sFile, sToFolder, String.Empty, True)
    End Function

    ''' <summary>
    ''' Files can be converted into EML, webtype is automatically determined by whether file is local or online
    ''' If file is MHTML it may take up to 30 seconds depending on how many pictures you have in the document
    ''' It is recommended that you call this in a backgroundworker 
    ''' </summary>
    ''' <returns>OK or error information</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertToEML(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean) As ConverterResult

        'check if target file exists
        Dim sTypeLower As String = sFile.ToLower
        Dim sToFullFileName As String = sToFolder
        Dim oSameFileResult As ConverterResult = Nothing

        Try
            If String.IsNullOrEmpty(sToFileName) Then
                sToFullFileName = Path.Combine(sToFolder, Path.GetFileNameWithoutExtension(sFile) & ".eml")
            Else
                sToFullFileName = Path.Combine(sToFolder, sToFileName & ".eml")
            End If
            If sTypeLower = sToFullFileName.ToLower Then
                oSameFileResult = New ConverterResult
                oSameFileResult.ConvertedFile = sTypeLower
                Return oSameFileResult 'no converting required
            End If
        Catch
        End Try

        '1. check if target file exists
        Dim oPrepareResult As ConverterResult = PrepareConverter(sFile, sToFolder, sToFileName, bOverWriteIfExists, "eml")

        If oPrepareResult.Response <> ConverterResponse.ok Then
            Return oPrepareResult
        End If

        Dim sType As String

        sType = Path.GetExtension(sFile)
        If String.IsNullOrEmpty(sType) = False Then
            sType = sType.Substring(1).ToLower
        End If
        Dim bReadOnly As Boolean = False
        Dim oAttributes As FileAttributes

        'if online then determine webtype
        If sFile.ToLower.StartsWith("http") Then
            Select Case sType
                Case "html", "htm", "xhtml", "mhtml", String.Empty
                    'check whether normal web page or other web download

                    If sFile.ToLower.IndexOf("http://") = 0 Then
                        sType = "webpage"
                    ElseIf sFile.ToLower.IndexOf("https://") = 0 Then
                        sType = "webpage"
                    End If

            End Select
        Else
            'if file is reaonly then remove that setting for this function
            'reset after having worked with it if read only
            'also reset if an error occurs too
            Try
                oAttributes = IO.File.GetAttributes(sFile)
                IO.File.SetAttributes(sFile, FileAttributes.Normal)
                bReadOnly = True

            Catch ex As Exception

            End Try
        End If


        Select Case sType

            Case "msg", "eml"

                oPrepareResult.Action = "Instantiate Mail Reader"

                GetEmailLicence()

                Dim oM1 As Aspose.Email.MailMessage = Nothing

                Try
                    oM1 = Aspose.Email.MailMessage.Load(sFile)

                    Try
                        ' When From holds an address containing "/o=" (matched
                        ' case-insensitively), the Sender's display name and address are copied
                        ' into From before saving. Any error here is swallowed so the message is
                        ' still saved with its loaded From.
                        If oM1.From.OriginalAddressString.IndexOf("/o=", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                            oM1.From.DisplayName = oM1.Sender.DisplayName
                            oM1.From.Address = oM1.Sender.Address
                        End If
                    Catch
                    End Try

                    oM1.Save(sToFileName, Aspose.Email.SaveOptions.DefaultEml)

                Catch ex As Exception

                Finally

                    If oM1 IsNot Nothing Then
                        Try
                            oM1.Dispose()
                        Catch
                        End Try
                        oM1 = Nothing
                    End If

                    If bReadOnly Then
                        Try
                            IO.File.SetAttributes(sFile, oAttributes)
                        Catch
                        End Try
                    End If

                End Try

        End Select

        If bReadOnly Then
            Try
                IO.File.SetAttributes(sFile, oAttributes)
            Catch ex As Exception

            End Try
        End If

        oPrepareResult.Action = "Check that target file exists after conversion"
        Dim bTargetFileExists As Boolean = False

        Try
            bTargetFileExists = IO.File.Exists(sToFileName)
        Catch ex As Exception
            oPrepareResult.Data = ex.Message
            oPrepareResult.Response = ConverterResponse.unknownerror
            Return oPrepareResult
        End Try

        If bTargetFileExists = False Then
            oPrepareResult.Data = "Conversion seemed to work correctly, no error was raised, but target file cannot be found afterwards"
            oPrepareResult.Response = ConverterResponse.unknownerror
            Return oPrepareResult
        End If

        oPrepareResult.Action = String.Empty
        oPrepareResult.Data = String.Empty
        oPrepareResult.ConvertedFile = sToFileName

        Return oPrepareResult

    End Function

    ''' <summary>
    ''' Extract the body of a file as plain text, html and rtf
    ''' </summary>
    ''' <param name="sFile">Full path and filename to the file</param>
    ''' <param name="bSaveBack">Whether to save back the cleaned up file ore leave it as it was received</param>
    ''' <param name="sPlainTextBody">Returns the plain text body (character only). It is an output variable, so whatever content it has when passed into the function gets overwritten</param>
    ''' <param name="sHTMLBody">Returns the html body (character only). It is an output variable, so whatever content it has when passed into the function gets overwritten</param>
    ''' <param name="sRTFBody">Returns the rtf body (character only). It is an output variable, so whatever content it has when passed into the function gets overwritten</param>
    ''' <returns>ConverterResult as the function result is OK (ConverterResult.Response = pose.ConverterResponse.ok)</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMessageBody(sFile As String, bSaveBack As Boolean, ByRef sPlainTextBody As String, ByRef sHTMLBody As String, ByRef sRTFBody As String) As ConverterResult


        Dim oReturn As ConverterResult = Nothing

        oReturn = New ConverterResult
        oReturn.Action = "Instantiate Mail Reader"

        GetEmailLicence()

        Dim oM1 As Aspose.Email.MailMessage = Nothing
        Dim oMsg2 As Aspose.Email.Mapi.MapiMessage = Nothing

        Try

            If File.Exists(sFile) = False Then
                oReturn.Response = filenotfound
                Return oReturn
            End If

            oM1 = Aspose.Email.MailMessage.Load(sFile)

            ' The ByRef outputs are assigned only as far as execution gets; if loading fails, all
            ' three keep their incoming values.
            sPlainTextBody = oM1.Body
            sHTMLBody = oM1.HtmlBody

            Dim iPos1 As Integer
            Dim iPos2 As Integer
            Dim iPos3 As Integer
            Dim sPart As String

            Try
                ' The RTF body comes from converting to a MapiMessage. If that fails the error is
                ' swallowed, and sRTFBody keeps whatever value was passed in.
                oMsg2 = Aspose.Email.Mapi.MapiMessage.FromMailMessage(oM1)
                sRTFBody = oMsg2.BodyRtf
            Catch
            Finally

                If oMsg2 IsNot Nothing Then
                    Try
                        oMsg2.Dispose()
                    Catch
                    End Try
                    oMsg2 = Nothing
                End If
            End Try

            ' With bSaveBack the loaded message is written back over the source file.
            If bSaveBack Then
                oM1.Save(sFile)
            End If

        Catch ex As Exception
            ' Returning from inside Try still runs the Finally below, so oM1 is disposed.
            oReturn.Data = ex.Message
            oReturn.Response = unknownerror
            Return oReturn
        Finally

            If oM1 IsNot Nothing Then
                Try
                    oM1.Dispose()
                Catch
                End Try
                oM1 = Nothing
            End If

        End Try

        oReturn.Response = ok
        Return oReturn

    End Function

#End Region


#Region "Image Generator"

    ''' <summary>
    ''' Create a jpg for each page of a PDF and place it in the ToFolder
    ''' Each page is saved as "Page", plus a 1-based page number, plus the .jpg extension
    ''' E.g. Page1.jpg, Page2.jpg, Page3.jpg etc.
    ''' A WebP image is saved as a single JPEG with the given file name.
    ''' </summary>
    ''' <param name="sFile">Full path and filename of file to convert</param>
    ''' <param name="sToFolder">Full path of .jpg output folder</param>
    ''' <remarks></remarks>
    Public Shared Function ConvertToImage(sFile As String, sToFolder As String, sToFileName As String, bOverWriteIfExists As Boolean, bIncludeTrackChanges As Boolean, oBriefInfo As BriefInformation) As ConverterResult

        Dim sType As String = sFile.ToLower

        Dim oReturn As New ConverterResult

        sType = Path.GetExtension(sFile)
        If String.IsNullOrEmpty(sType) = False Then
            sType = sType.Substring(1).ToLower
        End If
        Dim bReadOnly As Boolean = False
        Dim oAttributes As FileAttributes

        ' The given name keeps only its base part and is placed in sToFolder with a .jpg
        ' extension; for example "out.png" becomes sToFolder\out.jpg.
        If String.IsNullOrEmpty(sToFileName) = False Then
            sToFileName = Path.GetFileNameWithoutExtension(sToFileName)
            sToFileName = Path.Combine(sToFolder, sToFileName & ".jpg")
        End If

        'if online then determine webtype
        If sFile.ToLower.StartsWith("http") Then
            Select Case sType
                Case "html", "htm", "xhtml", "mhtml", String.Empty
                    'check whether normal web page or other web download

                    If sFile.ToLower.IndexOf("http://") = 0 Then
                        sType = "webpage"
                    ElseIf sFile.ToLower.IndexOf("https://") = 0 Then
                        sType = "webpage"
                    End If

            End Select
        Else
            'if file is reaonly then remove that setting for this function
            'reset after having worked with it if read only
            'also reset if an error occurs too
            Try
                oAttributes = IO.File.GetAttributes(sFile)
                IO.File.SetAttributes(sFile, FileAttributes.Normal)
                bReadOnly = True

            Catch ex As Exception

            End Try
        End If

        Select Case sType
            Case "pdf"
                'load pdf pages
                'convert to jpg
                'the first page is page 1

                oReturn.Action = "Simply copy the PDF"

                GetPDFLicence()

                Dim oPdfDoc As Aspose.Pdf.Document = Nothing
                Dim doc As Aspose.Words.Document = Nothing

                oReturn.Action = "Load PDF to count pages"
                Try
                    Try

                        oPdfDoc = New Aspose.Pdf.Document(sFile)

                    Catch ex As Exception
                        oReturn.Data = ex.Message
                        oReturn.Response = unknownerror
                        Return oReturn
                    End Try

                    Try

                        ' A failure while rendering or writing a page stops the remaining pages and
                        ' is returned as an error.
                        Dim iPageCount As Integer = oPdfDoc.Pages.Count
                        'Write file Page 1 onwards
                        For p As Integer = 1 To iPageCount
                            ' Page files are always named PageN.jpg inside sToFolder, whatever
                            ' sToFileName holds, and FileMode.Create replaces any existing file of
                            ' that name.
                            Using imageStream As New FileStream(sToFolder & "\Page" & p & ".jpg", FileMode.Create)
                                ' At 72 dpi one PDF point becomes one pixel, so an A4 page of 595
                                ' x 842 points renders at about 595 x 842 pixels.
                                Dim resolution As New Aspose.Pdf.Devices.Resolution(72)
                                ' Create Jpeg device
                                Dim renderer As New Aspose.Pdf.Devices.JpegDevice(resolution)
                                renderer.Process(oPdfDoc.Pages(p), imageStream)
                                imageStream.Close()
                            End Using
                        Next
                    Catch ex As Exception
                        oReturn.Data = ex.Message
                        oReturn.Response = unknownerror
                        Return oReturn
                    End Try

                Catch
                Finally

                    If doc IsNot Nothing Then
                        doc = Nothing
                    End If

                    If oPdfDoc IsNot Nothing Then
                        Try
                            oPdfDoc.Dispose()
                        Catch
                        End Try
                        Try
                            oPdfDoc = Nothing
                        Catch
                        End Try
                    End If

                    If bReadOnly Then
                        Try
                            IO.File.SetAttributes(sFile, oAttributes)
                        Catch ex As Exception

                        End Try
                    End If

                End Try

            Case "webp"

                oReturn.Action = "Load WebP"

                GetImageLicence()

                Dim oWebP As Aspose.Imaging.FileFormats.Webp.WebPImage = Nothing

                Try
                    oWebP = New Aspose.Imaging.FileFormats.Webp.WebPImage(sFile)
                    oWebP.Save(sToFileName, New Aspose.Imaging.ImageOptions.JpegOptions())
                Catch ex As Exception
                    oReturn.Data = ex.Message
                    oReturn.Response = unknownerror
                    Return oReturn
                Finally
                    If oWebP IsNot Nothing Then
                        Try
                            oWebP.Dispose()
                        Catch
                        End Try
                        oWebP = Nothing
                    End If
                    If bReadOnly Then
                        Try
                            IO.File.SetAttributes(sFile, oAttributes)
                        Catch
                        End Try
                    End If
                End Try

            ' Other file types produce no output. The result is still returned, with ConvertedFile
            ' set as below.
            Case Else

        End Select

        If bReadOnly Then
            Try
                IO.File.SetAttributes(sFile, oAttributes)
            Catch ex As Exception

            End Try
        End If

        oReturn.Action = String.Empty
        oReturn.Data = String.Empty
        ' ConvertedFile is the target jpg only when a name was given. For a PDF with no name it is
        ' the source path, and the pages are the PageN.jpg files in sToFolder.
        If String.IsNullOrEmpty(sToFileName) = False Then
            oReturn.ConvertedFile = sToFileName
        Else
            oReturn.ConvertedFile = sFile
        End If
        Return oReturn

    End Function

#End Region


End Class
