' Converts a file of one of eight Word-readable types (HTM, HTML, DOCX, DOC, RTF, TXT, WPS, ODT)
' to DOCX by driving Word through late-bound COM calls, working in a temporary folder from
' CreateTempPath. ConvertToDOCX first checks its inputs with shared DocManager helpers. An
' existing DOCX whose evlavel custom XML stamp agrees with its write time can be passed through or
' copied without conversion. Every other file is copied to the temp folder and opened in Word,
' which turns proofing off, retypes bracketed text and saves a DOCX; the package is then handed to
' MergeDocXRuns and SetEvlavelXML before being copied to the target folder. Every outcome is
' reported through the returned DocManagerResult, whose CurrentAction names the step that was
' running; Word instances the method starts are quit, while a borrowed running instance is only
' released.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

Imports GarlaZo.NetworkSecurity

Imports Word = Microsoft.Office.Interop.Word

Partial Public Class DocManager

    ' word doc and docx
    Public Shared Function ConvertToDOCX(ByVal sOriginal As String, ByVal sPath As String, ByVal bSetExpandShiftReturn As Boolean, ByVal bFixEvlavelXML As Boolean, ByVal bUTC As Boolean) As DocManagerResult
        ' The single result object returned from every path once the temp folder exists: error
        ' paths set DocManagerExceptionCode and DocManagerException, success paths set Output and
        ' the additional-output fields.
        Dim DocManagerResult As New DocManagerResult
        ' create a temporary path
        Dim TempPathResult As DocManagerResult

        ' Late-bound Objects, so Word members resolve at run time; bReleaseOwner marks that the
        ' DOCX repair branch created its own Word instance, and the shared cleanup at LabelExit2
        ' also reads it.
        Dim oApp As Object = Nothing
        Dim oDoc As Object = Nothing
        Dim bReleaseOwner As Boolean

        Dim sPathTemp As String = String.Empty ' temporary docx path

        ' A failure here returns the helper's own result object rather than DocManagerResult,
        ' since nothing else has been set up yet.
        TempPathResult = CreateTempPath()
        If TempPathResult.DocManagerException IsNot Nothing Then
            Return TempPathResult
        Else
            sPathTemp = TempPathResult.Output
            TempPathResult = Nothing
        End If

        DocManagerResult.CurrentAction = "Extract File Name"

        Dim sName As String = String.Empty
        Dim sFolder As String = String.Empty
        ' ExtractFilePath, CheckTargetPath, CheckOriginalFile and ExtractFileExtension each signal
        ' failure by returning False after filling DocManagerResult, and each is handed sPathTemp;
        ' sName may carry an extension, which is cut off further down when the DOCX names are
        ' built.
        If Not ExtractFilePath(sOriginal, sPathTemp, DocManagerResult, sName, sFolder) Then
            Return DocManagerResult
        End If

        DocManagerResult.CurrentAction = "Check target path"
        If Not CheckTargetPath(DocManagerResult, sPathTemp, sFolder, sPath) Then Return DocManagerResult

        DocManagerResult.CurrentAction = "Check original file"
        ' Check Original File
        If Not CheckOriginalFile(sOriginal, DocManagerResult, sPathTemp) Then Return DocManagerResult

        DocManagerResult.CurrentAction = "Extract File Extension"
        Dim sExt As String = String.Empty
        If Not ExtractFileExtension(sOriginal, sPathTemp, sName, DocManagerResult, sExt) Then Return DocManagerResult
        ' Upper-casing makes the type check and the DOCX test below case-insensitive, so "Doc" and
        ' "doc" both match DOC.
        Dim sExtension As String = sExt.ToUpper

        ' check conversion type
        DocManagerResult.CurrentAction = "Check file type"
        ' Only the listed types go on; any other extension gets NoConverterForThisType and the
        ' temp folder is deleted before Word is ever started.
        Select Case sExtension
            Case "HTM", "HTML", "DOCX", "DOC", "RTF", "TXT", "WPS", "ODT"
                ' do nothing
            Case Else
                Dim Ex As New Exception("Cannot convert a document of type " & sExtension & " to DOCX")
                DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType
                DocManagerResult.DocManagerException = Ex
                Try
                    ' Cleanup errors are swallowed so the caller sees the unsupported-type error,
                    ' not a folder error.
                    If DirectoryExists(sPathTemp) Then DirectoryDelete(sPathTemp, True)
                Catch

                End Try
                Return DocManagerResult
        End Select

        Dim sDocXName As String = String.Empty

        DocManagerResult.CurrentAction = "Check if already DOCX"
        If sExtension = "DOCX" Then
            ' For a DOCX source the target keeps the original name unchanged, so a source already
            ' in sPath resolves to itself; this name is recomputed later if the file falls through
            ' to the full conversion.
            sDocXName = Path.Combine(sPath, sName)

            ' if original is valid docx, dont use word to do any conversion. just patch it to word docx and fix the evlavel xml
            If Not IsValidZip(sOriginal) Then
                Dim ex As Exception = Nothing
                Try
                    ' Word is sought in three steps: a running instance (borrowed, so
                    ' bReleaseOwner stays False), then GetObject, then New or CreateObject; ex is
                    ' cleared whenever a step yields an instance, so a leftover ex means none did.
                    oApp = TryCast(Marshal.GetActiveObject("Word.Application"), Word.Application)
                    If oApp IsNot Nothing Then
                        ex = Nothing
                    End If
                Catch ex1 As Exception
                    oApp = Nothing
                    ex = ex1
                End Try
                ' i dont think we want to reuse the running word app since documents may be open
                If oApp Is Nothing Then
                    Try
                        oApp = GetObject("", "Word.Application")
                        If oApp IsNot Nothing Then
                            ex = Nothing
                            bReleaseOwner = True
                        End If
                    Catch ex1 As Exception
                        If ex Is Nothing Then
                            ex = ex1
                        End If
                        oApp = Nothing
                    End Try
                End If
                ' nope. create a temp instance of Word
                If oApp Is Nothing Then
                    Try
                        Try
                            ' A failing New is swallowed here so CreateObject still gets a chance;
                            ' only a throw from CreateObject reaches the outer Catch.
                            oApp = New Word.Application
                        Catch

                        End Try
                        If oApp Is Nothing Then
                            oApp = CreateObject("Word.Application", "")
                        End If
                        If oApp IsNot Nothing Then
                            ex = Nothing
                            bReleaseOwner = True
                        End If
                    Catch ex1 As Exception
                        ex = ex1
                    End Try
                End If
                ' On failure any instance still held is quit only if this branch owns it and is
                ' then released, the result gets MicrosoftApplicationError and the temp folder is
                ' removed.
                If ex IsNot Nothing Then
                    ' If that fails we cant convert, so we abort the process by returning an exception
                    If oApp IsNot Nothing Then
                        If bReleaseOwner Then
                            Try
                                oApp.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                            Catch

                            End Try
                        End If
                        Try
                            Marshal.ReleaseComObject(oApp)
                        Catch

                        End Try
                        oApp = Nothing
                    End If
                    DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
                    DocManagerResult.DocManagerException = ex
                    Try
                        If DirectoryExists(sPathTemp) Then DirectoryDelete(sPathTemp, True)
                    Catch

                    End Try
                    Return DocManagerResult
                End If

                ' open temp orig. if corrupted, reopen it using open & repair. also set v14+ keeping options
                DocManagerResult.CurrentAction = "Open temporary copy"
                Try
                    ' The original itself, not a temp copy, is opened writable here, so the
                    ' SaveAs2 below rewrites sOriginal in place.
                    oDoc = oApp.Documents.Open(FileName:=sOriginal, ConfirmConversions:=False, ReadOnly:=False, PasswordDocument:="***nope***")
                Catch ex1 As Exception
                    ' new code to handle corrupted files that Word cant open normally.
                    ' open normally and if it fails due to corruption,
                    ' open in repair mode where word carries on with corrupted records instead of bailing out
                    If ex1.Message.IndexOf("corrupted", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                        Try
                            oDoc = oApp.Documents.Open(FileName:=sOriginal, ConfirmConversions:=False, ReadOnly:=False, PasswordDocument:="***nope***", OpenAndRepair:=True)
                            ' GoTo lets a successful repair skip the error assignments that follow
                            ' inside the Catch.
                            GoTo LabelSkip
                        Catch ex11 As Exception
                            DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
                            DocManagerResult.DocManagerException = ex1
                            GoTo LabelExit2
                        End Try
                    End If
                    DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
                    DocManagerResult.DocManagerException = ex1
                    GoTo LabelExit2
                End Try
LabelSkip:
                ' Set keeping settings
                If bSetExpandShiftReturn Then
                    ' 20201209: set Word 2010 (v14) compatibility keeping settings
                    ' 20220216: add field to the function to optionally disable this, especially for docs coming from word 2003 (not docx)
                    Try
                        ' A failure to change this setting is ignored, so the document is still
                        ' saved below.
                        oDoc.Compatibility(14) = False
                    Catch

                    End Try
                End If

                Try
                    ' wdFormatDocumentDefault writes the DOCX package format over sOriginal; a
                    ' failed save is swallowed and shows up only through the IsValidZip check
                    ' below.
                    oDoc.SaveAs2(FileName:=sOriginal, FileFormat:=Word.WdSaveFormat.wdFormatDocumentDefault)
                Catch ex1 As Exception

                End Try

                Try
                    If oApp IsNot Nothing Then
                        ' Close is tried twice: the document count taken beforehand shows whether
                        ' the first Close took effect, and if the count is unchanged a second
                        ' Close runs outside its own Try, so a second failure falls into the outer
                        ' empty Catch.
                        Dim cnt As Integer = oApp.Documents.Count
                        If oApp.Documents.Count > 0 Then
                            Try
                                oDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                            Catch

                            End Try
                            If oApp.Documents.Count = cnt Then
                                oDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                            End If
                        End If
                    End If
                Catch

                End Try

                Try
                    Marshal.ReleaseComObject(oDoc)
                Catch ex1 As Exception

                End Try
                oDoc = Nothing

                ' close down word
                If bReleaseOwner Then
                    ' Only an instance this branch created is quit and then fully released with
                    ' FinalReleaseComObject; a borrowed running instance takes the Else path and
                    ' gets a single ReleaseComObject, leaving that Word and its other documents
                    ' open.
                    Try
                        oApp.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                    Catch
                        'stealth
                    End Try

                    Try
                        If oApp IsNot Nothing Then Marshal.FinalReleaseComObject(oApp)
                    Catch

                    End Try
                Else
                    Try
                        If oApp IsNot Nothing Then Marshal.ReleaseComObject(oApp)
                    Catch

                    End Try
                End If

                Try
                    oApp = Nothing
                Catch

                End Try
                ' Cleared so the shared cleanup at LabelExit2 does not try to quit the instance
                ' that was just shut down.
                bReleaseOwner = False

            End If

            ' evlavel XML operations
            ' now check for incorrect customXML and fix it if required
            Dim xDoc As XmlDocument = Nothing
            ' Reached for a DOCX that was a valid zip from the start and for one just resaved by
            ' Word; when xDoc comes back Nothing the shortcut below is skipped and the full
            ' conversion runs.
            If IsValidZip(sOriginal) Then
                xDoc = GetEvlavelXML(sOriginal, sPathTemp)
                Dim fixedlxml As Boolean = False
                ' do the date modified comparison first, then extract the xml and fix it.
                Dim fileLastWrite As Date = FileGetLastWriteTime(sOriginal)
                If xDoc IsNot Nothing Then
                    ' Expects a root element named evlavel whose lastevlavelsave attribute
                    ' holds digits in the same yyyyMMddHHmmssfff form, since the value is
                    ' parsed back to a date in that form.
                    Dim attrib As XmlAttribute = CType(CType(xDoc.SelectSingleNode("evlavel"), XmlElement).Attributes.GetNamedItem("lastevlavelsave"), XmlAttribute)
                    If bFixEvlavelXML Then
                        ' The stamp and the file time may differ by five seconds.
                        Dim xtime As Date = Date.ParseExact(attrib.Value, "yyyyMMddHHmmssfff", Globalization.CultureInfo.CurrentCulture)
                        ' The stamp counts as matching when it lies within 5000 ms of the write
                        ' time either way. Example: written at 10:00:04.000 with a stamp of
                        ' 10:00:00.000 gives 4000 ms and is kept; a stamp of 09:59:50.000 gives
                        ' 14000 ms and triggers SetEvlavelXML.
                        If Math.Abs((fileLastWrite - xtime).TotalMilliseconds) > 5000 Then
                            fixedlxml = True
                            ' A returned exception aborts with ArchiveHandlerError; on success
                            ' xDoc stays set and fixedlxml steers the file into the copy branch
                            ' below.
                            Dim exevlavelfix As Exception = SetEvlavelXML(sOriginal, sPathTemp, bUTC)
                            If exevlavelfix IsNot Nothing Then
                                DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ArchiveHandlerError
                                DocManagerResult.DocManagerException = exevlavelfix
                                Try
                                    If DirectoryExists(sPathTemp) Then DirectoryDelete(sPathTemp, True)
                                Catch

                                End Try
                                Return DocManagerResult
                            End If
                        End If
                    Else
                        Dim xtime As Date = Date.ParseExact(attrib.Value, "yyyyMMddHHmmssfff", Globalization.CultureInfo.CurrentCulture)
                        If Math.Abs((fileLastWrite - xtime).TotalMilliseconds) > 5000 Then
                            ' Without the correction flag a stale stamp disqualifies the shortcut,
                            ' so the file goes through the full Word conversion and SetEvlavelXML
                            ' runs on the new file near the end.
                            xDoc = Nothing ' delink this with the document
                        End If
                    End If
                End If

                If xDoc IsNot Nothing Then
                    Try
                        DocManagerResult.CurrentAction = "Check if already DOCX - check whether target = original"
                        ' adjust the removal of customXML so we crash less frequently when changing back
                        If Path.GetDirectoryName(sOriginal) = Path.GetDirectoryName(sDocXName) And Not fixedlxml Then
                            DocManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully
                            DocManagerResult.DocManagerAdditionalOutput = "File has already been converted successfully"
                        Else
                            If Path.GetDirectoryName(sOriginal) = Path.GetDirectoryName(sDocXName) Then
                                DocManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation
                                DocManagerResult.DocManagerAdditionalOutput = "Original file was converted successfully. Copied to new location."
                                DocManagerResult.Output = sDocXName
                            Else
                                GarlaZo.NetworkSecurity.FileCopy(sOriginal, sDocXName, True) ' overwrite, just case
                                DocManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation
                                DocManagerResult.DocManagerAdditionalOutput = "Original file was converted successfully. Copied to new location."
                                DocManagerResult.Output = sDocXName
                            End If
                        End If
                        ' The target gets normal attributes and the write time captured before any
                        ' correction, so a later call compares the stamp against that same time.
                        FileSetAttributes(sDocXName, FileAttributes.Normal)
                        FileSetLastWriteTime(sDocXName, fileLastWrite)
                        Try
                            If DirectoryExists(sPathTemp) Then
                                DirectoryDelete(sPathTemp, True)
                            End If
                        Catch

                        End Try

                        Return DocManagerResult
                    Catch ex As Exception
                        ' an exception occured. halt everything. otherwise the doc will be file
                        DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
                        DocManagerResult.DocManagerException = ex
                        Try
                            If DirectoryExists(sPathTemp) Then
                                DirectoryDelete(sPathTemp, True)
                            End If
                        Catch

                        End Try
                        Return DocManagerResult
                    End Try
                End If
            End If

        End If

        ' From here on every source type, including a DOCX that did not qualify for the shortcut,
        ' takes the full conversion through a temp copy.
        DocManagerResult.CurrentAction = "Copy Original file to Temporary location"
        ' Create a copy of the file in the temporary path
        Dim sTempName As String = String.Empty

        Dim sNewFileName As String = String.Empty
        Dim nIndex As Integer

        Try
            ' The copy keeps the original name inside the temp folder, so Word works on that copy
            ' and not on the source file on this path.
            sTempName = Path.Combine(sPathTemp, sName)
            GarlaZo.NetworkSecurity.FileCopy(sOriginal, sTempName, True)

            ' The extension is cut at the last dot, so "a.b.doc" becomes "a.b.docx" and "notes"
            ' becomes "notes.docx"; for a DOCX source sNewFileName equals sTempName, so Word later
            ' saves over its own open copy.
            nIndex = sName.LastIndexOf(".")
            If nIndex < 0 Then
                sNewFileName = Path.Combine(sPathTemp, sName & ".docx")
                sDocXName = Path.Combine(sPath, sName & ".docx")
            Else
                sNewFileName = Path.Combine(sPathTemp, sName.Substring(0, nIndex) & ".docx")
                sDocXName = Path.Combine(sPath, sName.Substring(0, nIndex) & ".docx")
            End If
        Catch ex As Exception
            DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            DocManagerResult.DocManagerException = ex
            Try
                If DirectoryExists(sPathTemp) Then
                    DirectoryDelete(sPathTemp, True)
                End If
            Catch

            End Try
            Return DocManagerResult
        End Try

        DocManagerResult.CurrentAction = "Make sure temporary copy is not read only"

        Try
            ' Clearing read-only on the copy lets Word open it writable and save within the temp
            ' folder.
            FileSetAttributes(sTempName, FileAttributes.Normal)
        Catch ex As Exception
            DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            DocManagerResult.DocManagerException = ex
            Try
                If DirectoryExists(sPathTemp) Then
                    DirectoryDelete(sPathTemp, True)
                End If
            Catch

            End Try
            Return DocManagerResult
        End Try

        Dim bReleaseObject As Boolean = False
        DocManagerResult.CurrentAction = "Create Word Application Object"

        Dim lastException As Exception = Nothing
        Try
            ' NOTE: in SSOT scenarios, the winword window is not top of Z-order so cant get the document

            Dim bUseRunningWordInstance As Boolean = False
            ' A running Word is only asked for when a winword process exists in the same session
            ' as this process; an instance found that way is borrowed and bReleaseObject stays
            ' False.
            Try
                Dim sessionID As Integer = Process.GetCurrentProcess.SessionId
                For Each pr As Process In Process.GetProcessesByName("winword")
                    If pr.SessionId = sessionID Then
                        bUseRunningWordInstance = True
                    End If
                Next
            Catch

            End Try
            If bUseRunningWordInstance Then
                ' When no instance is registered this call throws, and the outer Catch keeps that
                ' as lastException for the fallbacks below.
                oApp = Marshal.GetActiveObject("Word.Application")
            End If
            If oApp IsNot Nothing Then lastException = Nothing
        Catch ex As Exception
            oApp = Nothing
            lastException = ex
        End Try
        ' i dont think we want to reuse the running word app since documents may be open
        If oApp Is Nothing Then
            Try
                oApp = GetObject("", "Word.Application")
                If oApp IsNot Nothing Then
                    lastException = Nothing
                    bReleaseObject = True
                End If
            Catch ex As Exception
                ' lastException keeps an earlier failure if there is one but is cleared as soon as
                ' any step returns an instance, so below it decides whether Word was obtained.
                If lastException Is Nothing Then lastException = ex
                oApp = Nothing
            End Try
        End If
        ' nope. create a temp instance of Word
        If oApp Is Nothing Then
            Try
                Try
                    oApp = New Word.Application
                Catch
                    ' Unlike the DOCX branch, CreateObject runs only when New throws, and its own
                    ' failure reaches the outer Catch.
                    oApp = CreateObject("Word.Application", "")
                End Try

                If oApp IsNot Nothing Then
                    lastException = Nothing
                    ' Only an instance created here or by GetObject above is marked as owned.
                    ' Cleanup quits an owned instance but only releases a borrowed one, leaving
                    ' its other documents open.
                    bReleaseObject = True
                End If
            Catch ex As Exception
                lastException = ex
            End Try
        End If
        ' Mirrors the DOCX branch: quit only an owned instance, release it, report
        ' MicrosoftApplicationError and delete the temp folder.
        If lastException IsNot Nothing Then
            If oApp IsNot Nothing Then
                If bReleaseObject Then
                    Try
                        oApp.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                    Catch

                    End Try
                End If
                Try
                    Marshal.ReleaseComObject(oApp)
                Catch

                End Try
                oApp = Nothing
            End If
            DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            DocManagerResult.DocManagerException = lastException
            Try
                If DirectoryExists(sPathTemp) Then
                    DirectoryDelete(sPathTemp, True)
                End If
            Catch

            End Try
            Return DocManagerResult
        End If

        DocManagerResult.CurrentAction = "Open temporary copy"

        ' open temp orig. if corrupted, reopen it using open & repair
        Try

            ' The writable temp copy is opened without conversion prompts; any failure is
            ' classified by its message text below.
            oDoc = oApp.Documents.Open(FileName:=sTempName, ConfirmConversions:=False, ReadOnly:=False, PasswordDocument:="***nope***")

        Catch ex1 As Exception
            ' new code to handle corrupted files that Word cant open normally.
            ' open normally and if it fails due to corruption,
            ' open in repair mode where word carries on with corrupted records instead of bailing out
            If ex1.Message.IndexOf("corrupted", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                Try
                    oDoc = oApp.Documents.Open(FileName:=sTempName, ConfirmConversions:=False, ReadOnly:=False, PasswordDocument:="***nope***", OpenAndRepair:=True)
                    GoTo LabelSkip2
                Catch ex4 As Exception
                    DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
                    DocManagerResult.DocManagerException = ex1
                    GoTo LabelExit2
                End Try
            ElseIf ex1.Message.IndexOf("Trust Center", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                Try
                    LanneVan.Pose.ConvertToDocX(sTempName, Path.GetDirectoryName(sTempName), Path.GetFileNameWithoutExtension(sTempName), True)
                    sTempName = Path.Combine(Path.GetDirectoryName(sTempName), Path.GetFileNameWithoutExtension(sTempName) & ".docx")
                    oDoc = oApp.Documents.Open(FileName:=sTempName, ConfirmConversions:=False, ReadOnly:=False, PasswordDocument:="***nope***")
                    GoTo LabelSkip2
                Catch ex5 As Exception
                    DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
                    DocManagerResult.DocManagerException = ex1
                    GoTo LabelExit2
                End Try
            End If
            DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            DocManagerResult.DocManagerException = ex1
            GoTo LabelExit2
        End Try
LabelSkip2:
        ' These hold the document and application proofing settings captured before they are
        ' switched off, so they can be written back once the temporary DOCX has been saved.
        Dim bOn_ShowSpellingErrors As Boolean
        Dim bOn_ShowGrammaticalErrors As Boolean

        Dim bOn_CheckGrammarAsYouType As Boolean = False
        Dim bOn_CheckGrammarWithSpelling As Boolean = False
        Dim bOn_ContextualSpeller As Boolean = False
        Dim bOn_CheckSpellingAsYouType As Boolean = False

        Dim bDocNoProofing As Boolean = False

        Dim bSameInstance As Boolean = False
        DocManagerResult.CurrentAction = "Unset problematic application settings"

        Try
            ' ResetIgnoreAll clears the session's list of ignored spelling words before proofing
            ' is switched off.
            oApp.ResetIgnoreAll()
            ' NoProofing reads as wdUndefined when parts of the range differ; that mixed state is
            ' stored as False so the later restore writes a plain value.
            If oDoc.Range.NoProofing = Word.WdConstants.wdUndefined Then
                bDocNoProofing = False
            Else
                bDocNoProofing = oDoc.Range.NoProofing
            End If
            bOn_ShowGrammaticalErrors = oDoc.ShowGrammaticalErrors
            bOn_ShowSpellingErrors = oDoc.ShowSpellingErrors
            ' Proofing is switched off at document and application level for the editing and
            ' saving steps; the captured values go back only after the save block below has
            ' written the DOCX.
            oDoc.Range.NoProofing = True
            oDoc.ShowGrammaticalErrors = False
            oDoc.ShowSpellingErrors = False

            oDoc.SpellingChecked = True
            oDoc.GrammarChecked = True

            bOn_CheckGrammarAsYouType = oApp.Options.CheckGrammarAsYouType
            oApp.Options.CheckGrammarAsYouType = False
            bOn_CheckGrammarWithSpelling = oApp.Options.CheckGrammarWithSpelling
            oApp.Options.CheckGrammarWithSpelling = False
            bOn_ContextualSpeller = oApp.Options.ContextualSpeller
            oApp.Options.ContextualSpeller = False
            bOn_CheckSpellingAsYouType = oApp.Options.CheckSpellingAsYouType
            oApp.Options.CheckSpellingAsYouType = False
            If oDoc IsNot Nothing Then
                Dim docWindow As Object = Nothing
                Dim docView As Object = Nothing

                Try
                    docWindow = oDoc.ActiveWindow
                    docView = docWindow.View

                    Dim oPane As Object = Nothing
                    Dim oView As Object = Nothing
                    Dim objSel As Object = Nothing
                    Dim objFind As Object = Nothing

                    ' A split window is closed first so the active pane is the document's single
                    ' pane before its view is changed.
                    If docView.SplitSpecial <> Word.WdSpecialPane.wdPaneNone Then
                        docWindow.Panes(2).Close()
                    End If

                    Try
                        oPane = docWindow.ActivePane
                        oView = oPane.View
                        ' Normal and outline views are switched to print layout before seeking;
                        ' the seek targets the current page's header, so the search below runs in
                        ' that header story.
                        If oView.Type = Word.WdViewType.wdNormalView Or oView.Type = Word.WdViewType.wdOutlineView Then
                            oView.Type = Word.WdViewType.wdPrintView
                        End If
                        docWindow.ActivePane.View.SeekView = Word.WdSeekView.wdSeekCurrentPageHeader
                    Catch

                    Finally
                        If oView IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oView)
                            Catch

                            End Try
                            oView = Nothing
                        End If
                        If oPane IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oPane)
                            Catch

                            End Try
                            oPane = Nothing
                        End If
                    End Try

                    Try
                        ' Each pass has its own start time; the loop ends when nothing more is
                        ' found or when DateDiff reports three minutes since the pass began,
                        ' checked once per match.
                        Dim dtStartTime As Date = DateTime.Now
                        objSel = oApp.Selection
                        objSel.WholeStory()
                        objFind = objSel.Find
                        ' The wildcard pattern matches "[" then one or more characters other than
                        ' "]" then "]", so "[Client Name]" is found but "[]" is not; wdFindStop
                        ' ends at the story's end instead of wrapping.
                        objFind.Execute(FindText:="\[[!\]]@\]", MatchWildcards:=True, Format:=False, Wrap:=Word.WdFindWrap.wdFindStop)
                        ' while we find any characters in square brackets (not another square bracket)...
                        Do While objFind.Found And DateDiff(DateInterval.Minute, dtStartTime, DateTime.Now) < 3
                            Dim rngText As Object = Nothing
                            Dim strText As String = ""
                            Try
                                rngText = objSel.Range
                                strText = rngText.Text
                                ' Each match is replaced by typing its own text back over the
                                ' selection, so the bracketed text becomes typed characters; the
                                ' bare Execute then repeats the same search from the new position.
                                objSel.TypeText(Text:=strText)
                            Catch

                            Finally
                                If rngText IsNot Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(rngText)
                                    Catch

                                    End Try
                                    rngText = Nothing
                                End If
                            End Try
                            objFind.Execute()
                        Loop

                    Catch

                    Finally
                        If objFind IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(objFind)
                            Catch

                            End Try
                            objFind = Nothing
                        End If
                        If objSel IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(objSel)
                            Catch

                            End Try
                            objSel = Nothing
                        End If
                    End Try

                    ' now do header footers
                    If docView.SplitSpecial <> Word.WdSpecialPane.wdPaneNone Then
                        docWindow.Panes(2).Close()
                    End If

                    Try
                        oPane = docWindow.ActivePane
                        oView = oPane.View
                        If oView.Type = Word.WdViewType.wdNormalView Or oView.Type = Word.WdViewType.wdOutlineView Then
                            oView.Type = Word.WdViewType.wdPrintView
                        End If
                        ' Same steps as the header pass, now aimed at the current page's footer
                        ' story.
                        docWindow.ActivePane.View.SeekView = Word.WdSeekView.wdSeekCurrentPageFooter
                    Catch

                    Finally
                        If oView IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oView)
                            Catch

                            End Try
                            oView = Nothing
                        End If
                        If oPane IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oPane)
                            Catch

                            End Try
                            oPane = Nothing
                        End If
                    End Try

                    Try
                        Dim dtStartTime As Date = DateTime.Now
                        objSel = oApp.Selection
                        objSel.WholeStory()
                        objFind = objSel.Find
                        objFind.Execute(FindText:="\[[!\]]@\]", MatchWildcards:=True, Format:=False, Wrap:=Word.WdFindWrap.wdFindStop)
                        ' while we find any characters in square brackets (not another square bracket)...
                        Do While objFind.Found And DateDiff(DateInterval.Minute, dtStartTime, DateTime.Now) < 3
                            Dim rngText As Object = Nothing
                            Dim strText As String = ""
                            Try
                                rngText = objSel.Range
                                strText = rngText.Text
                                objSel.TypeText(Text:=strText)
                            Catch

                            Finally
                                If rngText IsNot Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(rngText)
                                    Catch

                                    End Try
                                    rngText = Nothing
                                End If
                            End Try
                            objFind.Execute()
                        Loop

                    Catch

                    Finally
                        If objFind IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(objFind)
                            Catch

                            End Try
                            objFind = Nothing
                        End If
                        If objSel IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(objSel)
                            Catch

                            End Try
                            objSel = Nothing
                        End If
                    End Try

                    ' now do main document story
                    If docView.SplitSpecial <> Word.WdSpecialPane.wdPaneNone Then
                        docWindow.Panes(2).Close()
                    End If

                    Try
                        oPane = docWindow.ActivePane
                        oView = oPane.View
                        If oView.Type = Word.WdViewType.wdNormalView Or oView.Type = Word.WdViewType.wdOutlineView Then
                            oView.Type = Word.WdViewType.wdPrintView
                        End If
                        ' The third pass returns to the main document, so WholeStory selects the
                        ' body text.
                        docWindow.ActivePane.View.SeekView = Word.WdSeekView.wdSeekMainDocument
                    Catch

                    Finally
                        If oView IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oView)
                            Catch

                            End Try
                            oView = Nothing
                        End If
                        If oPane IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(oPane)
                            Catch

                            End Try
                            oPane = Nothing
                        End If
                    End Try

                    Try
                        Dim dtStartTime As Date = DateTime.Now
                        objSel = oApp.Selection
                        objSel.WholeStory()
                        objFind = objSel.Find
                        objFind.Execute(FindText:="\[[!\]]@\]", MatchWildcards:=True, Format:=False, Wrap:=Word.WdFindWrap.wdFindStop)
                        ' while we find any characters in square brackets (not another square bracket)...
                        Do While objFind.Found And DateDiff(DateInterval.Minute, dtStartTime, DateTime.Now) < 3
                            Dim rngText As Object = Nothing
                            Dim strText As String = ""
                            Try
                                rngText = objSel.Range
                                strText = rngText.Text
                                ' Unlike the header and footer passes, a Nothing text is skipped
                                ' rather than typed.
                                If strText IsNot Nothing Then objSel.TypeText(Text:=strText)
                            Catch

                            Finally
                                If rngText IsNot Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(rngText)
                                    Catch

                                    End Try
                                    rngText = Nothing
                                End If
                            End Try
                            objFind.Execute()
                        Loop

                    Catch

                    Finally
                        If objFind IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(objFind)
                            Catch

                            End Try
                            objFind = Nothing
                        End If
                        If objSel IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(objSel)
                            Catch

                            End Try
                            objSel = Nothing
                        End If
                    End Try

                    Try
                        objSel = oApp.Selection
                        objSel.WholeStory()
                        objFind = objSel.Find
                        ' A plain, non-wildcard search for a space leaves the Find object's
                        ' last-used settings with MatchWildcards off; nothing is replaced.
                        objFind.Execute(FindText:=" ", MatchWildcards:=False, Format:=False, Wrap:=Word.WdFindWrap.wdFindStop)
                    Catch

                    Finally
                        If objFind IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(objFind)
                            Catch

                            End Try
                            objFind = Nothing
                        End If
                        If objSel IsNot Nothing Then
                            Try
                                Marshal.ReleaseComObject(objSel)
                            Catch

                            End Try
                            objSel = Nothing
                        End If
                    End Try
                Catch

                Finally
                    ' The window and view objects are released in Finally whether or not the
                    ' passes succeeded; errors inside the window work are swallowed by the empty
                    ' Catch above.
                    If docView IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(docView)
                        Catch

                        End Try
                        docView = Nothing
                    End If
                    If docWindow IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(docWindow)
                        Catch

                        End Try
                        docWindow = Nothing
                    End If
                End Try
            End If
        Catch ex As Exception
            ' Errors while reading or switching the proofing settings, outside the window work,
            ' jump to LabelExit2 with MicrosoftApplicationError.
            DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            DocManagerResult.DocManagerException = ex
            GoTo LabelExit2
        End Try

        bSameInstance = True

        DocManagerResult.CurrentAction = "Save Temporary Docx"
        ' Save temp doc as docx format
        Try
            Dim newDoc As Object = oDoc
            ' Paths over 255 characters are cut to the first 250 characters of folder plus base
            ' name and given ".docx" again, 255 in all; only sNewFileName is shortened, while
            ' sDocXName keeps the full name.
            If sNewFileName.Length > 255 Then
                sNewFileName = Path.Combine(Path.GetDirectoryName(sNewFileName), Path.GetFileNameWithoutExtension(sNewFileName)).Substring(0, 250) & ".docx"
            End If
            ' The first SaveAs2 writes the DOCX, SetCompatibilityMode then moves it to the current
            ' Word format, and Save stores that before the paragraph pass.
            newDoc.SaveAs2(FileName:=sNewFileName, FileFormat:=Word.WdSaveFormat.wdFormatDocumentDefault)
            newDoc.SetCompatibilityMode(Word.WdCompatibilityMode.wdCurrent)
            newDoc.Save()

            Dim objP As Object = Nothing
            Dim objR As Object = Nothing
            ' Paragraphs are 1-based, so i is incremented before Item(i) and runs from 1 to cP;
            ' the count is read once and the pass stops after three minutes.
            Dim cP As Integer = newDoc.Paragraphs.Count
            Dim i As Integer = 0
            Dim dtStartTime As Date = DateTime.Now

            Do While i < cP And DateDiff(DateInterval.Minute, dtStartTime, DateTime.Now) < 3
                i += 1
                ' Errors on one paragraph are swallowed and its COM objects released in Finally,
                ' so a bad paragraph does not end the pass.
                Try
                    objP = newDoc.Paragraphs.Item(i)
                    objR = objP.Range

                    Try
                        ' NoProofing is 0 when proofing is on; any other value, such as the True
                        ' set on the whole range above, is reset to 0 and the paragraph's
                        ' SpellingChecked flag is cleared.
                        If objR.NoProofing <> 0 Then
                            objR.NoProofing = 0
                            If objR.SpellingChecked Then
                                objR.SpellingChecked = False
                            End If
                        End If
                    Catch

                    End Try

                Catch ex As Exception

                Finally
                    If objR IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(objR)
                        Catch

                        End Try
                        objR = Nothing
                    End If
                    If objP IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(objP)
                        Catch

                        End Try
                        objP = Nothing
                    End If
                End Try

            Loop

            ' The whole document is marked unchecked and saved before the captured options are
            ' written back.
            newDoc.SpellingChecked = False
            newDoc.Save()

            newDoc = Nothing

            ' Application and document proofing settings return to the captured values, and
            ' SaveAs2 stores the document once more at the same path.
            oApp.Options.CheckSpellingAsYouType = bOn_CheckSpellingAsYouType
            oApp.Options.ContextualSpeller = bOn_ContextualSpeller
            oApp.Options.CheckGrammarWithSpelling = bOn_CheckGrammarWithSpelling
            oApp.Options.CheckGrammarAsYouType = bOn_CheckGrammarAsYouType
            oDoc.Range.NoProofing = bDocNoProofing
            oDoc.ShowSpellingErrors = bOn_ShowSpellingErrors
            oDoc.ShowGrammaticalErrors = bOn_ShowGrammaticalErrors

            oDoc.SaveAs2(FileName:=sNewFileName, FileFormat:=Word.WdSaveFormat.wdFormatDocumentDefault)

        Catch ex As Exception
            DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            DocManagerResult.DocManagerException = ex
            GoTo LabelExit2
        End Try

        DocManagerResult.CurrentAction = "Close Temporary Docx"

        Try
            If oApp IsNot Nothing Then
                ' Same two-try close as in the DOCX branch, but here a throw from the second Close
                ' is reported as MicrosoftApplicationError.
                Dim cnt As Integer = oApp.Documents.Count
                If oApp.Documents.Count > 0 Then
                    Try
                        oDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                    Catch

                    End Try
                    If oApp.Documents.Count = cnt Then
                        oDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                    End If
                End If
            End If

        Catch ex As Exception
            DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError
            DocManagerResult.DocManagerException = ex
            GoTo LabelExit2
        End Try

        ' Close Doc Object
        Try
            Try
                ' FinalReleaseComObject drops every runtime reference to the document before Word
                ' is quit.
                If oDoc IsNot Nothing Then Marshal.FinalReleaseComObject(oDoc)
            Catch

            End Try
        Catch

        End Try

        Try
            oDoc = Nothing
        Catch

        End Try

        Try
            If bSameInstance Then
                bSameInstance = False
            End If
        Catch

        End Try

        ' The document is closed and Word is quit or released before the saved file is processed
        ' as a package; clearing oApp afterwards makes the quit and release at LabelExit2 skip it.
        If bReleaseObject Then
            Try
                oApp.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            Catch
                'stealth
            End Try

            Try
                If oApp IsNot Nothing Then Marshal.FinalReleaseComObject(oApp)
            Catch
                'stealth
            End Try
        Else
            Try
                If oApp IsNot Nothing Then Marshal.ReleaseComObject(oApp)
            Catch
                'stealth
            End Try
        End If

        Try
            oApp = Nothing
        Catch

        End Try

        ' merge the DOCX that Word saved merging all runs
        Try
            ' MergeDocXRuns works on the saved DOCX with the temp folder; only a returned
            ' exception aborts with ParseError, while an exception it throws is swallowed and the
            ' conversion continues.
            Dim exMergeRuns As Exception = MergeDocXRuns(sNewFileName, sPathTemp)
            If exMergeRuns IsNot Nothing Then
                DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ParseError
                DocManagerResult.DocManagerException = exMergeRuns
                GoTo LabelExit2
            End If
        Catch ex As Exception

        End Try

        Try
            ' SetEvlavelXML runs on the new file with bUTC passed through; as with the merge, a
            ' returned exception aborts with ArchiveHandlerError and a thrown one is ignored.
            Dim exevlavelset As Exception = SetEvlavelXML(sNewFileName, sPathTemp, bUTC)
            If exevlavelset IsNot Nothing Then
                DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ArchiveHandlerError
                DocManagerResult.DocManagerException = exevlavelset
                GoTo LabelExit2
            End If
        Catch ex As Exception

        End Try

        ' Copy Temp file to original location and delete temp files
        Try
            ' The temp DOCX, possibly under a shortened name, is copied over any existing file at
            ' sDocXName; only after that is success recorded with Output set to that path.
            FileCopyWithError(sNewFileName, sDocXName, True)
        Catch ex As Exception
            DocManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError
            DocManagerResult.DocManagerException = ex
            GoTo LabelExit2
        End Try

        DocManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.Info
        DocManagerResult.DocManagerAdditionalOutput = "File saved as: " & sDocXName
        DocManagerResult.Output = sDocXName

' Shared exit for success and every GoTo: the same two-try close, final releases, a quit only when
' this call created Word, and deletion of the temp folder; on the success path oDoc and oApp are
' already Nothing, so only the folder deletion does work.
LabelExit2:

        Try
            If oDoc IsNot Nothing AndAlso oApp IsNot Nothing Then
                Dim cnt As Integer = oApp.Documents.Count
                If oApp.Documents.Count > 0 Then
                    Try
                        oDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                    Catch

                    End Try
                    If oApp.Documents.Count = cnt Then
                        oDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                    End If
                End If
            End If
        Catch
            'stealth
        End Try

        ' Close Doc Object
        Try
            If oDoc IsNot Nothing Then Marshal.FinalReleaseComObject(oDoc)
        Catch

        End Try

        Try
            oDoc = Nothing
        Catch

        End Try

        ' bReleaseOwner covers jumps from the DOCX repair branch, bReleaseObject covers jumps from
        ' the main conversion.
        If bReleaseObject OrElse bReleaseOwner Then
            Try
                If oApp IsNot Nothing Then
                    oApp.Quit(Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                End If
            Catch
                'stealth
            End Try

            Try
                If oApp IsNot Nothing Then Marshal.FinalReleaseComObject(oApp)
            Catch
                'stealth
            End Try
        Else
            Try
                If oApp IsNot Nothing Then Marshal.ReleaseComObject(oApp)
            Catch
                'stealth
            End Try
        End If

        Try
            oApp = Nothing
        Catch

        End Try

        Try
            ' Deleting the temp folder removes the copy, the saved DOCX and any files the helpers
            ' placed there; the result is returned whatever the outcome.
            If DirectoryExists(sPathTemp) Then DirectoryDelete(sPathTemp, True)
        Catch

        End Try

        Return DocManagerResult

    End Function

End Class
