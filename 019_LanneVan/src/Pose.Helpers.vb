Imports System.IO
Imports System.Drawing.Imaging


Partial Public Class Pose

    ''' <summary>
    ''' Checks the source, prepares the target folder and builds the full target path into
    ''' sToFileName. An empty sFile skips all source checks, and an empty sToFolder leaves
    ''' sToFileName unchanged. Callers treat ConverterResponse.ok as success.
    ''' </summary>
    Private Shared Function PrepareConverter(sFile As String, sToFolder As String, ByRef sToFileName As String, bOverWriteIfExists As Boolean, sTargetExtension As String) As ConverterResult

        Dim rr As New ConverterResult
        Dim IsWebFile As Boolean = False
        Dim Exists As Boolean = False
        sFile.ToLower()

        rr.Action = "Check Source File Existence"
        If Not String.IsNullOrEmpty(sFile) Then
            Try
                ' A web address counts as existing without any request being made. Only a prefix
                ' at the very start matches.
                If sFile.IndexOf("http://") = 0 Or sFile.IndexOf("https://") = 0 Then
                    IsWebFile = True
                    Exists = True

                Else
                    Exists = System.IO.File.Exists(sFile)
                End If
            Catch ex As Exception
                rr.Data = ex.Message
            End Try
            ' A failure while checking leaves Exists False, so it is reported as filenotfound with
            ' the exception message in Data.
            If Not Exists Then
                rr.Response = ConverterResponse.filenotfound
                Return rr
            End If
        End If

        'see if the target folder exists - try to create it if not
        If Not String.IsNullOrEmpty(sToFolder) Then
            ' Exists still holds the source result and must be reset before the folder check.
            Exists = False

            rr.Action = "Check Target Folder Existence"

            Try
                Exists = System.IO.Directory.Exists(sToFolder)
            Catch ex As Exception
                rr.Data = ex.Message
                rr.Response = ConverterResponse.unknownerror
                Return rr
            End Try
            If Not Exists Then

                Try
                    rr.Action = "Try to Create missing Target Folder"
                    System.IO.Directory.CreateDirectory(sToFolder)
                Catch ex As Exception
                    rr.Data = ex.Message
                    rr.Response = ConverterResponse.unknownerror
                    Return rr
                End Try
            End If

            rr.Action = "Check Target Filename"

            ' A name given by the caller must have no extension, because the target extension is
            ' appended later.
            If Not String.IsNullOrEmpty(sToFileName) Then
                'Check if there is an extension - not supported in this mode

                Try
                    If Not String.IsNullOrEmpty(IO.Path.GetExtension(sToFileName)) Then
                        rr.Data = String.Empty
                        rr.Response = ConverterResponse.targetfilenamemustnothaveanextension
                        Return rr
                    End If
                Catch ex As Exception
                    rr.Data = ex.Message
                    rr.Response = ConverterResponse.unknownerror
                    Return rr
                End Try
            Else
                'Get the same file name as the source file, with extension, and remove the extension
                Try
                    If IsWebFile Then
                        'We need the last part of the url
                        sToFileName = sFile.Substring(sFile.LastIndexOf("/") + 1)
                        Try
                            sToFileName = System.IO.Path.GetFileNameWithoutExtension(sToFileName)
                        Catch
                        End Try
                    Else
                        sToFileName = System.IO.Path.GetFileNameWithoutExtension(sFile)
                    End If
                Catch ex As Exception
                    rr.Data = ex.Message
                    rr.Response = ConverterResponse.unknownerror
                    Return rr
                End Try
            End If
        End If

        ' This runs even without a target folder. Local sources need an extension, web sources do
        ' not.
        If Not IsWebFile Then
            If Not String.IsNullOrEmpty(sFile) Then
                If String.IsNullOrEmpty(IO.Path.GetExtension(sFile)) Then
                    'unknown file type (we need an extension to know the damn file type....)
                    rr.Data = "Source file has No extension"
                    rr.Response = ConverterResponse.filetypenotsupported
                    Return rr
                End If
            End If
        End If


        ' Example: source "C:\in\report.docx", folder "C:\out" and extension "pdf" give
        ' "C:\out\report.pdf".
        If Not String.IsNullOrEmpty(sToFolder) Then

            'build a fully qualified target file name if we havent got one yet.
            sToFileName = sToFileName & "." & sTargetExtension

            Exists = False
            rr.Action = "Build Target File Path"
            Try
                sToFileName = System.IO.Path.Combine(sToFolder, sToFileName)
            Catch ex As Exception
                rr.Data = ex.Message
                rr.Response = ConverterResponse.unknownerror
                Return rr
            End Try

            rr.Action = "Check Target File Existence"
            Try
                Exists = System.IO.File.Exists(sToFileName)
            Catch ex As Exception
                rr.Data = ex.Message
                rr.Response = ConverterResponse.unknownerror
                Return rr
            End Try

            If Exists And Not bOverWriteIfExists Then
                rr.Data = String.Empty
                rr.Response = ConverterResponse.targetfilealreadyexists
                Return rr
            Else
                ' File.Delete throws for a read-only file, so the attributes are reset first.
                If Exists Then
                    'we have to delete it first
                    Try
                        rr.Action = "Set Target File Attributes to Normal before Deletion"
                        System.IO.File.SetAttributes(sToFileName, IO.FileAttributes.Normal)
                    Catch ex As Exception
                        rr.Data = ex.Message
                        rr.Response = ConverterResponse.unknownerror
                        Return rr
                    End Try

                    Try
                        rr.Action = "Delete existing Target File"
                        System.IO.File.Delete(sToFileName)
                    Catch ex As Exception
                        rr.Data = ex.Message
                        rr.Response = ConverterResponse.unknownerror
                        Return rr
                    End Try

                    'check it no longer exists
                    Try
                        ' A deletion can return without error while the file is still present, so
                        ' existence is checked again.
                        Exists = False
                        Exists = System.IO.File.Exists(sToFileName)
                    Catch ex As Exception
                        rr.Data = ex.Message
                        rr.Response = ConverterResponse.unknownerror
                        Return rr
                    End Try
                    If Exists Then
                        rr.Data = "Target File still exists after attempted Deletion. No error was raised."
                        rr.Response = ConverterResponse.unknownerror
                        Return rr
                    End If
                End If
            End If
        End If
        ' Every check passed. rr is returned as created, with Action naming the last step run.
        Return rr
    End Function

    ''' <summary>
    ''' Returns True when a winword process runs in the same session as this process. Process names
    ''' are matched without the .exe extension.
    ''' </summary>
    Public Shared Function WordIsRunning()
        'we only want to get a reference to the correct instance of word, and not 
        'the one that might be running in another session. This prevents error 
        'messages in services, which are run in a special session, such as session 0.


        Dim sessionId As Integer = 0

        Try
            ' If the session id cannot be read it stays 0, so only Word processes in session 0 are
            ' counted.
            sessionId = Process.GetCurrentProcess.SessionId
        Catch
            'errors in here would be caused by insufficient privelleges on very old windows versions and should be ignored
        End Try

        Dim wordRunning As Boolean = False
        Try
            Dim processes() As Process = Process.GetProcessesByName("winword")
            Dim p As Process
            ' One failing SessionId read ends the loop and keeps what was found so far.
            For Each p In processes
                If p.SessionId = sessionId Then
                    wordRunning = True
                End If
            Next
        Catch
            'errors in here would be caused by insufficient privelleges on very old windows versions and should be ignored
        End Try

        Return wordRunning
    End Function
    ''' <summary>
    ''' Returns a Word.Application COM object for late binding. It is a new instance when none runs
    ''' in this session, otherwise the running one, and GetObject is the last resort.
    ''' </summary>
    Private Shared Function GetOrCreateWordApplication()
        Dim logFilename As String = String.Empty
        ' With writeLogs False no folder is created, and sLog is built but never written.
        Dim writeLogs As Boolean = False 'set to false in release
        If writeLogs Then
            'We write to the temp folder if possible.
            logFilename = System.IO.Path.GetTempPath
            If Not String.IsNullOrEmpty(logFilename) Then
                If System.IO.Directory.Exists(logFilename) Then
                    'try and create our own subfolder to keep things clean
                    logFilename = System.IO.Path.Combine(logFilename, "KHGOCWALogs")
                    If Not System.IO.Directory.Exists(logFilename) Then
                        System.IO.Directory.CreateDirectory(logFilename)
                    End If

                    ' The name is stamped to the second, so calls in the same second share one
                    ' file and WriteAllText replaces the earlier log.
                    logFilename = System.IO.Path.Combine(logFilename, "KHGOCWA" & System.DateTime.Now.ToString("yyyyMMddHHmmss") & ".log")
                End If
            End If
        End If

        Dim sLog As String = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & "Start"

        'Try and attatch to a running instance of word on this computer but, prevent errors from appearing for the user if this fails.
        Dim oWord As Object = Nothing

        Dim wordRunning As Boolean = WordIsRunning() 'we only want to get a reference to the correct instance of word.
        sLog &= ControlChars.NewLine & System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & "WordIsRunning: " & wordRunning.ToString

        If Not wordRunning Then
            'If there is a general problem with the creation of a new instance of word
            'then we get a runtime error that we cant catch. It just crashes to a dialog box
            'and tells the user their COM-object doesnt work. (Reminiscient of windows 98 - I HATE THAT!)

            'Therefore, we have to put lots of checks in first
            '           This code is compatible with all versions of world from 97 to 2003
            '        VERSION              NET pROG-ID                 CLASS-ID
            '            
            '        97                      "Word.Basic"            {00020906-0000-0000-C000-000000000046}          
            '        97                      "Word.Application"      {000209FF-0000-0000-C000-000000000046}
            '                                "Word.Document.8"       {00020906-0000-0000-C000-000000000046}


            If goWordType Is Nothing Then
                ' GetTypeFromProgID returns Nothing when the ProgID is not registered.
                ' CreateInstance then throws, the error is caught and the running instance lookup
                ' below is tried. The type is cached in a shared field and looked up again only
                ' while it is Nothing.
                goWordType = Type.GetTypeFromProgID("word.application")  'this could have been defeated if the word process is all open but the user is not running as word
            End If

            Try
                oWord = Activator.CreateInstance(goWordType)  'can do late binding against this object 
                sLog &= ControlChars.NewLine & System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & "Created Word.Application Instance"

                If writeLogs Then
                    Try
                        System.IO.File.WriteAllText(logFilename, sLog)
                    Catch

                    End Try
                End If
                Return oWord        'can do early binding against this object by passing back as word instance.
            Catch ex As Exception
                sLog &= ControlChars.NewLine & System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & "Word.Application Not Created: " & ex.Message
            End Try
        End If

        ' Reached when Word already runs in this session or when creating a new instance failed.
        Try
            oWord = System.Runtime.InteropServices.Marshal.GetActiveObject("word.application")
        Catch ex As Exception
            oWord = Nothing
            sLog &= ControlChars.NewLine & System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & "Marshal.GetActiveObject failed: " & ex.Message
            If ex.InnerException IsNot Nothing Then
                sLog &= ControlChars.NewLine & System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & "Marshal.GetActiveObject failed (inner exception): " & ex.InnerException.Message
            End If
        End Try

        If oWord IsNot Nothing Then
            Try
                sLog &= ControlChars.NewLine & System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & "GetActiveObject succeeded"
                If writeLogs Then
                    Try
                        System.IO.File.WriteAllText(logFilename, sLog)
                    Catch

                    End Try
                End If
            Catch

            End Try

            Return oWord
        End If


        ' A zero-length path makes GetObject start a new instance. Unlike the steps above, its
        ' exceptions are not caught and reach the caller.
        oWord = GetObject("", "word.application")   'test shows works on 98, 2000, 2003 and new earlier version with Options to CreateNew, CreateNotificaiton, CreateOnError, NoCreate
        sLog &= ControlChars.NewLine & System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & "GetObject completed"
        If writeLogs Then
            Try
                System.IO.File.WriteAllText(logFilename, sLog)
            Catch

            End Try
        End If
        Return oWord

    End Function

    ''' <summary>
    ''' Saves each attachment of a .msg or .eml file into the source file's folder and appends each
    ''' saved path to sFiles. Other extensions return the check result with nothing extracted.
    ''' </summary>
    Public Shared Function ExtractAttachments(sFile As String, sFiles As List(Of String)) As ConverterResult
        'Extract all the attachments to a message file. The email file can be Email or MSG.
        'This can also be used to extract embedded images from HTML.

        Dim rr As ConverterResult = PrepareConverter(sFile, String.Empty, String.Empty, False, String.Empty)

        Dim TargetFilePath As String = String.Empty
        TargetFilePath = IO.Path.GetDirectoryName(sFile)        'we will save to the source folder

        ' The source checks ran against sFile with no target folder.
        If Not rr.Response = ConverterResponse.ok Then Return rr

        ' PrepareConverter does not reject an empty source name, so it is caught here.
        If String.IsNullOrEmpty(sFile) Then
            rr = New ConverterResult
            rr.Response = ConverterResponse.filenotfound
            Return rr
        End If

        'Get the inputfile Extension so we know what type of input file it is
        Dim InputFileType As String = IO.Path.GetExtension(sFile)
        ' Example: ".MSG" becomes "msg".
        If Not String.IsNullOrEmpty(InputFileType) Then
            'lowercase the extension and remove the dot so 'Word 97-2003' extensions are passed as 'doc
            InputFileType = InputFileType.Substring(1).ToLower()
        End If


        If InputFileType = "msg" OrElse InputFileType = "eml" Then
            rr.Action = "Instantiate Mail Reader"

            GetEmailLicence()

            Dim ol As Aspose.Email.Mapi.MapiMessage = Nothing
            Try
                ' A load failure is swallowed below and rr still carries the check result, so
                ' callers must judge success from sFiles.
                ol = Aspose.Email.Mapi.MapiMessage.Load(sFile)

                Dim attach As Aspose.Email.Mapi.MapiAttachment = Nothing
                Try
                    For i As Integer = 0 To ol.Attachments.Count - 1
                        Try
                            attach = ol.Attachments(i)

                            Dim sAttachmentFilename As String = String.Empty
                            ' LongFileName is preferred, and FileName is used when it is empty.
                            If Not String.IsNullOrEmpty(attach.LongFileName) Then
                                sAttachmentFilename = attach.LongFileName
                            End If
                            If String.IsNullOrEmpty(sAttachmentFilename) Then
                                sAttachmentFilename = attach.FileName
                            End If
                            Try
                                ' GetFileName keeps only the last path segment, so the attachment
                                ' is written into TargetFilePath. If it throws, the raw name
                                ' stays.
                                sAttachmentFilename = System.IO.Path.GetFileName(sAttachmentFilename)
                            Catch
                            End Try
                            sAttachmentFilename = IO.Path.Combine(TargetFilePath, sAttachmentFilename)
                            Try
                                'This does not work for attachments that have the same name as a folder in the zip
                                attach.Save(sAttachmentFilename)
                            Catch
                                ' The retry rebuilds the name, passes it through MakeFileNameSafe
                                ' and saves again. If that save throws too, the attachment is
                                ' skipped.
                                sAttachmentFilename = String.Empty
                                If Not String.IsNullOrEmpty(attach.LongFileName) Then
                                    sAttachmentFilename = attach.LongFileName
                                End If
                                If String.IsNullOrEmpty(sAttachmentFilename) Then
                                    sAttachmentFilename = attach.FileName
                                End If
                                Try
                                    sAttachmentFilename = System.IO.Path.GetFileName(sAttachmentFilename)
                                Catch
                                End Try
                                If Not String.IsNullOrEmpty(attach.LongFileName) Then
                                    sAttachmentFilename = attach.LongFileName
                                End If
                                If String.IsNullOrEmpty(sAttachmentFilename) Then
                                    sAttachmentFilename = attach.FileName
                                End If
                                Try
                                    sAttachmentFilename = System.IO.Path.GetFileName(sAttachmentFilename)
                                Catch
                                End Try

                                sAttachmentFilename = MakeFileNameSafe(True, sAttachmentFilename)
                                sAttachmentFilename = IO.Path.Combine(TargetFilePath, sAttachmentFilename)

                                attach.Save(sAttachmentFilename)
                            End Try
                            ' Reached only after a save succeeded. Attachments with the same name
                            ' map to the same path, which is then added once per attachment.
                            sFiles.Add(sAttachmentFilename)
                        Catch

                        Finally
                            ' Only the reference is dropped; the attachment is not disposed.
                            If Not attach Is Nothing Then
                                attach = Nothing
                            End If
                        End Try


                    Next
                Catch

                End Try


            Catch sE As System.Exception
            Finally
                If Not ol Is Nothing Then
                    Try
                        ol.Dispose()
                    Catch

                    End Try
                    ol = Nothing
                End If

            End Try
        End If

        ' Extraction failures never change rr.
        Return rr

    End Function

    ''' <summary>
    ''' Loads a .msg or .eml, optionally rewrites the sender and trims the reply chain, saving over
    ''' sFile after each change. Returns ok with the plain body in Data, or nothingtodohere when
    ''' nothing changed. Returns unknownerror on any exception or when the extension is neither msg
    ''' nor eml.
    ''' </summary>
    Public Shared Function FixEmailIssues(sFile As String, bCorrectExchangeAddress As Boolean, bRemoveReplyChain As Boolean) As ConverterResult
        'This function fixes a few issues that can arise from pdf conversion of poorly formed e-mail
        'It assumes CorrectExchangeAddress has been run on the e-mail if the company is using exchange server


        Dim rr As ConverterResult = PrepareConverter(sFile, String.Empty, String.Empty, False, String.Empty)

        Dim TargetFilePath As String = String.Empty
        TargetFilePath = IO.Path.GetDirectoryName(sFile)

        If Not rr.Response = ConverterResponse.ok Then Return rr

        If String.IsNullOrEmpty(sFile) Then
            rr = New ConverterResult
            rr.Response = ConverterResponse.filenotfound
            Return rr
        End If

        'Get the inputfile Extension so we know what type of input file it is
        Dim InputFileType As String = IO.Path.GetExtension(sFile)
        If Not String.IsNullOrEmpty(InputFileType) Then
            'lowercase the extension and remove the dot so 'Word 97-2003' extensions are passed as 'doc
            InputFileType = InputFileType.Substring(1).ToLower()
        End If

        Dim ol As Aspose.Email.MailMessage = Nothing
        If InputFileType = "msg" OrElse InputFileType = "eml" Then
            rr.Action = "Instantiate Mail Reader"
            GetEmailLicence()

            Try
                ol = Aspose.Email.MailMessage.Load(sFile)
                Dim bDidSomething As Boolean = False

                If bCorrectExchangeAddress Then
                    'If the from person is from an internal e-mail address, this code converts the senders e-mail address into SMTP
                    'This code should no longer be needed.
                    'The senders address in Aspose checks the whole e-mail for past addresses, which can come much later,
                    'and we must be sure the reply chain is removed before running this function.
                    Dim os As Aspose.Email.MailAddress = Nothing
                    ' If the sender cannot be read, os stays Nothing and this step is skipped.
                    Try
                        os = ol.Sender
                    Catch ex As Exception

                    End Try

                    If Not os Is Nothing Then
                        Try
                            ' The "/o=" test is case-sensitive. The display name becomes User with
                            ' dots turned into spaces, so "first.last" becomes "first last". From
                            ' is then set and the file saved.
                            If Not String.IsNullOrEmpty(os.DisplayName) AndAlso os.DisplayName.IndexOf("/o=") > -1 Then
                                os.DisplayName = os.User.Replace(".", " ")
                                ol.From = os.OriginalAddressString
                                ol.Save(sFile)
                                bDidSomething = True
                            End If
                        Catch

                        End Try
                    End If
                End If


                'Attempt to remove the 'Reply From' nightmare
                'Need to get rid of so much nonsense from Aspose.PDF, I got to starting finding  ways to remove the annoying mail issues here.

                Dim sh As String = "" 'variable for the html body
                Dim ind As Integer = -1
                Dim sth As String = "" 'new html body without the problem
                ' sb stays empty when bRemoveReplyChain is False or Body cannot be read, so Data
                ' is then empty.
                Dim sb As String = String.Empty
                Dim iCutPoint As Integer = -1

                If bRemoveReplyChain Then

                    Try
                        sb = ol.Body
                    Catch
                    End Try


                    Try
                        sh = ol.HtmlBody
                    Catch ex As Exception
                    End Try
                    If Not String.IsNullOrEmpty(sb) Then
                        ' Only the first marker found is acted on, and each later pattern is tried
                        ' only when the earlier ones are absent. If the blank line, tab and "on "
                        ' marker is found but no " wrote:" follows close enough, the single
                        ' newline pattern is not tried. Example: "Thanks\r\n\r\nFrom: ..." becomes
                        ' "Thanks".
                        iCutPoint = sb.IndexOf(ControlChars.NewLine & ControlChars.NewLine & "from:", 0, StringComparison.InvariantCultureIgnoreCase)
                        If iCutPoint > -1 Then
                            sb = sb.Substring(0, iCutPoint)
                            ol.Body = sb
                            ' When an HTML body exists, the trimmed plain body is only held in
                            ' memory. It reaches the file only if a later HTML step saves, and
                            ' otherwise bDidSomething stays False.
                            If String.IsNullOrEmpty(sh) Then
                                ol.Save(sFile)
                                bDidSomething = True
                            End If
                        Else
                            iCutPoint = sb.IndexOf(ControlChars.NewLine & ControlChars.NewLine & "-----Original Message-----", 0, StringComparison.InvariantCultureIgnoreCase)
                            If iCutPoint > -1 Then
                                sb = sb.Substring(0, iCutPoint)
                                ol.Body = sb
                                If String.IsNullOrEmpty(sh) Then
                                    ol.Save(sFile)
                                    bDidSomething = True
                                End If
                            Else
                                'Try a different one 
                                iCutPoint = sb.IndexOf(ControlChars.NewLine & ControlChars.NewLine & vbTab & "on ", 0, StringComparison.InvariantCultureIgnoreCase)
                                If iCutPoint > -1 Then
                                    Dim iTest1 As Integer = sb.IndexOf(" wrote:" & ControlChars.NewLine & vbTab, iCutPoint, StringComparison.InvariantCultureIgnoreCase)
                                    ' " wrote:" followed by a newline and a tab must start within
                                    ' 200 characters of the cut point. A cut point at 1000 needs
                                    ' it before 1200. This keeps ordinary lines that begin with
                                    ' "On " from ending the message.
                                    If iTest1 > -1 AndAlso iTest1 < (iCutPoint + 200) Then
                                        sb = sb.Substring(0, iCutPoint)
                                        ol.Body = sb
                                        If String.IsNullOrEmpty(sh) Then
                                            ol.Save(sFile)
                                            bDidSomething = True
                                        End If
                                    End If
                                Else
                                    'Try one with just 1 line feed in the middle of the reply chain
                                    iCutPoint = sb.IndexOf(ControlChars.NewLine & "on ", 0, StringComparison.InvariantCultureIgnoreCase)
                                    If iCutPoint > -1 Then
                                        Dim iTest1 As Integer = sb.IndexOf(" wrote:" & ControlChars.NewLine, iCutPoint, StringComparison.InvariantCultureIgnoreCase)
                                        If iTest1 < 0 Then
                                            iTest1 = sb.IndexOf(" wrote: " & ControlChars.NewLine, iCutPoint, StringComparison.InvariantCultureIgnoreCase)
                                        End If
                                        ' Same rule with a 300 character window, accepting "
                                        ' wrote:" with or without a trailing space before the
                                        ' newline.
                                        If iTest1 > -1 AndAlso iTest1 < (iCutPoint + 300) Then
                                            sb = sb.Substring(0, iCutPoint)
                                            ol.Body = sb
                                            If String.IsNullOrEmpty(sh) Then
                                                ol.Save(sFile)
                                                bDidSomething = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If


                    ' VB string comparison treats Nothing as equal to "", so a missing HTML body
                    ' skips all the HTML steps.
                    If sh <> "" Then

                        ' Each marker below is searched for in the body left by the previous cut,
                        ' and every cut saves the file at once.
                        ind = sh.IndexOf("<div><div style='border:none;border-top:solid", 0, StringComparison.CurrentCultureIgnoreCase)
                        If ind > -1 Then
                            sth = sh.Substring(0, ind) & "</body></html>"
                            ol.HtmlBody = sth
                            ol.Save(sFile)
                            bDidSomething = True
                            sh = sth
                        End If
                        ind = sh.IndexOf("<div>" & ControlChars.NewLine & "<div style='border:none;border-top:solid", 0, StringComparison.CurrentCultureIgnoreCase)
                        If ind > -1 Then
                            sth = sh.Substring(0, ind) & "</body></html>"
                            ol.HtmlBody = sth
                            ol.Save(sFile)
                            bDidSomething = True
                            sh = sth
                        End If
                        ind = sh.IndexOf("<div><div style=" & Chr(34) & "border:none;border-top:solid", 0, StringComparison.CurrentCultureIgnoreCase)
                        If ind > -1 Then
                            sth = sh.Substring(0, ind) & "</body></html>"
                            ol.HtmlBody = sth
                            ol.Save(sFile)
                            sh = sth
                            bDidSomething = True
                            sh = sth
                        End If
                        ind = sh.IndexOf("<div>" & ControlChars.NewLine & "<div style=" & Chr(34) & "border:none;border-top:solid", 0, StringComparison.CurrentCultureIgnoreCase)
                        If ind > -1 Then
                            sth = sh.Substring(0, ind) & "</body></html>"
                            ol.HtmlBody = sth
                            ol.Save(sFile)
                            bDidSomething = True
                            sh = sth
                        End If

                        'this handles gmail-quote and the same with a space in the attribute for future capability when Google decides to follow standards
                        ind = sh.IndexOf("<div class=" & Chr(34) & "gmail_extra", 0, StringComparison.CurrentCultureIgnoreCase)
                        If ind < 0 Then
                            ind = sh.IndexOf("<div class='gmail_extra", 0, StringComparison.CurrentCultureIgnoreCase)
                            If ind < 0 Then
                                ind = sh.IndexOf("<div class=" & Chr(34) & "gmail_quote", 0, StringComparison.CurrentCultureIgnoreCase)
                                If ind < 0 Then
                                    ind = sh.IndexOf("<div class='gmail_quote", 0, StringComparison.CurrentCultureIgnoreCase)
                                End If
                            End If
                        End If

                        If ind > -1 Then
                            sth = sh.Substring(0, ind)
                            ol.HtmlBody = sth
                            ol.Save(sFile)
                            bDidSomething = True
                            sh = sth
                        End If

                        Dim iFromHeadPos As Integer = sh.IndexOf(">From:</span>", 0, StringComparison.InvariantCultureIgnoreCase)
                        If iFromHeadPos > -1 Then
                            Dim iStartDivPos As Integer = sh.LastIndexOf("<div style", iFromHeadPos, StringComparison.InvariantCultureIgnoreCase)
                            ' The cut is made only when the div starts less than 200 characters
                            ' before the header. With the header at 5000, a div at 4850 is cut
                            ' there, but one at 4700 is left alone.
                            If iStartDivPos > -1 Then
                                'check that this div holds the from, and not something unrelated.
                                If (iStartDivPos + 200) > iFromHeadPos Then
                                    ind = iStartDivPos
                                    sth = sh.Substring(0, ind)
                                    ol.HtmlBody = sth
                                    ol.Save(sFile)
                                    bDidSomething = True
                                    sh = sth
                                End If


                            End If
                        End If

                        If sh.IndexOf("<!-- converted from text", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                            'This e-mail was converted from text, not HTML and we have to kill a few extra things from the code
                            'Get rid of REPLY forward
                            ind = sh.IndexOf("<br>" & ControlChars.NewLine & "-----Original Message-----", 0, StringComparison.CurrentCultureIgnoreCase)
                            If ind < 0 Then
                                ind = sh.IndexOf("<br>" & ControlChars.NewLine & "from:", 0, StringComparison.CurrentCultureIgnoreCase)
                            End If
                            If ind < 0 Then
                                'Now check for some other styling
                                Dim iFromPos As Integer = sh.IndexOf("_____________________________________________", 0, StringComparison.CurrentCultureIgnoreCase)
                                If iFromPos < 0 Then
                                    iFromPos = sh.IndexOf("from:", 0, StringComparison.CurrentCultureIgnoreCase)
                                End If
                                If iFromPos > -1 Then
                                    Dim iNewLinePos As Integer = sh.LastIndexOf(ControlChars.NewLine, iFromPos)
                                    If iNewLinePos > -1 Then
                                        ' The underscore line or "from:" counts only when a "<p "
                                        ' tag opens on the same line before it. The cut then goes
                                        ' at the start of that line.
                                        Dim iTagPos As Integer = sh.LastIndexOf("<p ", iFromPos, StringComparison.CurrentCultureIgnoreCase)
                                        If iTagPos > iNewLinePos Then
                                            ind = iNewLinePos
                                        End If
                                    End If
                                End If
                            End If

                            If ind > -1 Then
                                sth = sh.Substring(0, ind) & "</body></html>"
                                ol.HtmlBody = sth
                                ol.Save(sFile)
                                bDidSomething = True
                                sh = sth
                            End If
                        End If

                        ind = sh.IndexOf("<br><blockquote type=" & Chr(34) & "cite" & Chr(34) & ">On ", 0, StringComparison.InvariantCultureIgnoreCase)
                        If ind > -1 Then
                            sth = sh.Substring(0, ind) & "</body></html>"
                            ol.HtmlBody = sth
                            ol.Save(sFile)
                            bDidSomething = True
                            sh = sth
                        End If

                        ind = sh.IndexOf("<div id=" & Chr(34) & "yahoo_quoted", 0, StringComparison.InvariantCultureIgnoreCase)
                        If ind > -1 Then
                            sth = sh.Substring(0, ind) & "</body></html>"
                            ol.HtmlBody = sth
                            ol.Save(sFile)
                            bDidSomething = True
                            sh = sth
                        End If

                        ind = sh.IndexOf("<div id=" & Chr(34) & "divrplyfwdmsg" & Chr(34), 0, StringComparison.InvariantCultureIgnoreCase)
                        If ind > -1 Then
                            sth = sh.Substring(0, ind) & "</body></html>"
                            ol.HtmlBody = sth
                            ol.Save(sFile)
                            bDidSomething = True
                            sh = sth
                        End If

                    End If

                End If

                ' A new result replaces rr, so the Action set earlier is not returned.
                rr = New ConverterResult
                If bDidSomething Then
                    rr.Response = ConverterResponse.ok
                    rr.Data = sb
                Else
                    rr.Response = ConverterResponse.nothingtodohere
                End If

                Return rr
            Catch ex As Exception
                rr = New ConverterResult
                rr.Response = ConverterResponse.unknownerror
                Return rr
            Finally
                If Not ol Is Nothing Then
                    Try
                        ol.Dispose()
                    Catch
                    End Try
                    ol = Nothing
                End If
            End Try

        End If

        ' Reached only when the extension is neither msg nor eml.
        rr = New ConverterResult
        rr.Response = ConverterResponse.unknownerror
        Return rr

    End Function

End Class
