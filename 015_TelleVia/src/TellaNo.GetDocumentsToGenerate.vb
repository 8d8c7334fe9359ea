Imports DocumentClassTools
Imports ComponentLogon
Imports System.Windows
Imports KHCommonControls
Imports EvlavelCOMObjects.Types

Partial Public Class TellaNo

	''' <summary>
	''' Runs generation for a list of template file paths, repeating the whole pass while the shared
	''' Redo flag is set. It returns Nothing if logon fails, if dependent actions block the action,
	''' or on a hard cancel. It returns an empty list if a naming dialog is cancelled. Otherwise it
	''' returns the list that the pipeline overload produced, with renamed copies applied.
	''' </summary>
	Public Shared Function GetDocumentsToGenerate(oOwner As Window,
	 nActionID As Integer, sCaseCode As String,
	 oListOfTemplates As List(Of String),
	 ByRef sLogProgress As String) As List(Of DocumentToGenerate)

		' Kept across loop passes; Nothing marks the first pass, so only that pass builds the
		' template entries.
		Dim oList As List(Of DocumentToGenerate) = Nothing
		' Holds the list size recorded at the end of the previous pass; a later pass reloads from
		' the action only when the size now differs.
		Dim nCurrentListCount As Integer = 0

		Dim oActions As List(Of DependentAction)
		Dim bCancelled As Boolean

        ' The shared cancel flags are reset before the loop because the pipeline overload sets
        ' HardCancelC and the loop tests it after every pass.
        RepeatAfterListChange = False
        HardCancelC = False

        Dim oInsertedList As List(Of DocumentToGenerate)
		
		Do
			' Cleared at the start of each pass so that the loop repeats only if this pass raises
			' a new Redo request.
			Redo = False 
			BusyOrNot.SetBusy

			' Read on every pass; the registry value falls back to "no" when the key has no
			' DockOutPreview entry.
			ShowDockedOutPreview = RegCode.GetAppRegistryKey.GetValue("DockOutPreview", "no")

			' Logon is checked once per process through the shared flag. The flag is set before
			' the attempt, so later calls skip this block whatever the outcome.
			If Not mbLogonChecked Then
				mbLogonChecked = True
				' An empty handler means no session exists yet: log on first, then load CK and the
				' supervisor privileges. When a handler already exists, it is only copied into
				' msCurrentHandler.
				If String.IsNullOrEmpty(LogonHandler.sHandler) Then
					If Not LogonHandler.LogonToEvlavel("KHFramework") Then Return Nothing
					GetCK()
					msCurrentHandler = LogonHandler.sHandler
                    GetSupervisorStatusAndPrivileges()
                Else
					msCurrentHandler = LogonHandler.sHandler
				End If
			End If 

			' bCancelled reports that dependent actions prevent generation; the dialog lists them
			' and the call ends with Nothing.
			oActions = DependentAction.ListDependentActions(nActionID, bCancelled)
			If bCancelled Then
				Dim oDialog As New DependentActionsDialog(oActions) With {
					.Owner = oOwner
				}
				oDialog.ShowDialog()
				Return Nothing
			End If

			Try
				' A non-zero action ID replaces the caller's case code with the action's own; if
				' the lookup throws, the caller's value stays.
				If Not nActionID = 0 Then sCaseCode = GetCaseCode(nActionID)
			Catch
			End Try

			Dim sMatter As String = String.Empty
			Dim sClient As String = String.Empty
			' Client and matter are filled by reference and kept locally for the naming dialog
			' further down.
			GetCaseDetails(sCaseCode, sClient, sMatter)

			' Copied into shared properties so that the later processing steps see the current
			' case.
			CaseCode = sCaseCode
			ClientName = sClient
			MatterDescription = sMatter

			' Only the reload branch can set this, so the first pass over the template list never
			' opens the selection dialog.
			Dim bMustPrompt As Boolean = False

			' On the first pass each template path becomes one entry that is always included, not
			' optional, overwriting and of class GEN, with its file path used as both the local
			' and the UNC path.
			If oList Is Nothing Then

                oList = New List(Of DocumentToGenerate)

                Dim nOrderNumber As Integer = 0

                For Each sTemplate As String In oListOfTemplates
                    Dim oDoc As New DocumentToGenerate
                    oDoc.AlreadyCreated = False
                    oDoc.Document = "EmailTemplate"
                    oDoc.Name = "EmailTemplate"
                    oDoc.IsOptional = False
                    oDoc.IncludeDocument = True
                    oDoc.FilePath = sTemplate
                    oDoc.FilePathUNC = sTemplate
                    oDoc.ActionCode = String.Empty
                    ' nOrderNumber is never incremented, so every template entry gets sequence
                    ' number 0.
                    oDoc.SequenceNumber = nOrderNumber
                    oDoc.DocClass = "GEN"
                    oDoc.Store = String.Empty
                    oDoc.StartToken = String.Empty
                    oDoc.EndToken = String.Empty
                    oDoc.Dictation = False
                    oDoc.OpenDuringDictation = False
                    oDoc.Overwrite = True
                    oDoc.ConvertToPDF = False
                    oDoc.Search = String.Empty
                    oList.Add(oDoc)

                Next

                ' If we have a list already from a previous time through the loop,
                ' see if we really need to repeat the UDF Prompt.
            Else If oList.Count <> nCurrentListCount Then

                ' If a document previously required prompting and proceeded with a
                ' default setting, on redo we need to load the saved UDF settings
                ' and not repeat the prompt.  If the list count has remained the
                ' same, and there are no docs with this attribute, go ahead and
                ' process them without reloading the list (which clobbers any
                ' changes made)
                nCurrentListCount = 0
                ' The template entries are replaced by the documents stored for the action. Any
                ' document that is excluded, whose inclusion may change, or whose precedent is
                ' missing forces the selection dialog. Or evaluates all three properties for every
                ' document until one matches.
                oList = DocumentToGenerate.ListDocuments(nActionID)

                For Each oDoc As DocumentToGenerate In oList
                    If Not oDoc.IncludeDocument _
                       Or oDoc.AllowIncludeChange _
                    Or Not oDoc.PrecedentExists Then
                        bMustPrompt = True
                        Exit For
                    End If
                Next

            End If

            ' Passing Nothing as the log disables all logging; any other string, even an empty
            ' one, is extended in place.
            If Not sLogProgress Is Nothing Then
                sLogProgress = sLogProgress & vbCrLf & vbCrLf & "Must Prompt: " & bMustPrompt.ToString
            End If

			' The dialog builds its own list for the action. On cancel the list becomes empty, so
			' the pipeline returns an empty list rather than Nothing.
			If bMustPrompt Then 'A doc requires UDFs and we have not already shown, so prompt user for UDFs

                Dim oPopup As New SelectDocumentsWindow(nActionID) _
                    With {
                    .Owner = oOwner
                }
				oPopup.ShowDialog

                If Not oPopup.Cancelled Then
                    oList = oPopup.DocumentsToGenerate

                    ' Guards against the dialog returning no list, because the count and index
                    ' loop below would fail on Nothing.
                    If oList Is Nothing Then
                        oList = New List(Of DocumentToGenerate)
                    End If
                Else

                    oList = New List(Of DocumentToGenerate)

                End If

                    'We have now been 'back' as far as we go
                    oPopup = Nothing

			Else

                ' Without a prompt, leftover intermediate files are cleared before
                ' PrepareDocuments runs.
                Dim sIntermediateFolder As String

                sIntermediateFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                sIntermediateFolder = System.IO.Path.Combine(sIntermediateFolder, "Evlavel")
                sIntermediateFolder = System.IO.Path.Combine(sIntermediateFolder, "AzurePrecedents")

                Try
                    ' "?.*" matches files with a one-character base name and any extension. Each
                    ' delete has its own Try, so one locked file does not stop the rest, and a
                    ' missing folder is ignored by the outer Catch.
                    Dim sOneCharacterFiles = System.IO.Directory.GetFiles(sIntermediateFolder, "?.*")
                    For Each sOneCharacterFile As String In sOneCharacterFiles
                        Try
                            System.IO.File.Delete(sOneCharacterFile)
                        Catch
                        End Try
                    Next
                Catch ex As Exception
                End Try

                ' Moves one level down into KHTemplateEmails under AzurePrecedents before clearing
                ' that folder.
                sIntermediateFolder = System.IO.Path.Combine(sIntermediateFolder, "KHTemplateEmails")

                Try
                    ClearFolder(sIntermediateFolder, False)
                Catch ex As Exception
                End Try

                ' The path is rebuilt from LocalApplicationData because this cleanup targets a
                ' separate tree, KHFramework\Precedents.
                sIntermediateFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                sIntermediateFolder = System.IO.Path.Combine(sIntermediateFolder, "Evlavel")
                sIntermediateFolder = System.IO.Path.Combine(sIntermediateFolder, "KHFramework")
                sIntermediateFolder = System.IO.Path.Combine(sIntermediateFolder, "Precedents")
                Try
                    ' Removes the Template*.docx files in that folder, then the one-character
                    ' files, each delete failing silently on its own.
                    Dim sTemplateDocs = System.IO.Directory.GetFiles(sIntermediateFolder, "Template*.docx")
                    For Each sTemplateDoc As String In sTemplateDocs
                        Try
                            System.IO.File.Delete(sTemplateDoc)
                        Catch
                        End Try
                    Next

                    Dim sOneCharacterFiles = System.IO.Directory.GetFiles(sIntermediateFolder, "?.*")
                    For Each sOneCharacterFile As String In sOneCharacterFiles
                        Try
                            System.IO.File.Delete(sOneCharacterFile)
                        Catch
                        End Try
                    Next
                Catch ex As Exception
                End Try

                ' PrepareDocuments may return a different list and appends to the log through the
                ' ByRef argument.
                oList = PrepareDocuments(oOwner, oList, sLogProgress)

            End If

			' Recorded here so that the next pass can tell whether the list size changed.
			nCurrentListCount = oList.Count

            For iIndex As Integer = 0 To oList.Count - 1
                Dim oDoc As DocumentToGenerate = oList(iIndex)
                ' A "?" in the name marks a document whose name must be asked for. Cancelling that
                ' dialog abandons the whole run and returns an empty list.
                If oDoc.Name.IndexOf("?") > -1 Then
                    Dim oEditName = New SetDocumentNameAndClassDialog(oDoc, sCaseCode, sMatter, sClient) _
                        With {
                            .Owner = oOwner
                    }
                    oEditName.ShowDialog()
                    If oEditName.Cancelled Then
                        Dim oNoList As List(Of DocumentToGenerate) =
                            New List(Of DocumentToGenerate)
                        Return oNoList
                    End If
                    ' Only for the first document, its edited name is stored as the action's
                    ' subject by calling SetGeneratedActionSubject with the action ID and that
                    ' name; database errors are ignored.
                    If iIndex = 0 Then
                        Try
                            Dim sSubject(1) As String
                            sSubject(0) = nActionID.ToString
                            sSubject(1) = oList(0).Name
                            DBCode.ExecuteNonQuery("SetGeneratedActionSubject", sSubject)
                        Catch

                        End Try
                    End If
                End If
            Next

            BusyOrNot.SetBusy()

            ' The pipeline may set Redo to repeat this loop, or HardCancelC to stop it.
            oInsertedList = GetDocumentsToGenerate(oList, oOwner, nActionID, sCaseCode, msCurrentHandler)

            ' A hard cancel closes the prepare, parse and generation progress displays before
            ' returning Nothing.
            If HardCancelC Then
                RaiseEvent ClosePrepareProgress()
                RaiseEvent CloseParseProgress()
                RaiseEvent CloseGenProgress()
                Return Nothing
            End If

        Loop While Redo

        ' Each generated file with a DocNaming value is copied beside itself under that name,
        ' keeping the original extension. For example, TempGenFile C:\t\abc.docx with DocNaming
        ' "Letter" becomes C:\t\Letter.docx after MakeFilePathEvenSafer.
        If Not oInsertedList Is Nothing Then

            For Each oDoc As DocumentToGenerate In oInsertedList
                If Not String.IsNullOrEmpty(oDoc.DocNaming) Then
                    Dim sTargetPath As String =
                        System.IO.Path.Combine(oDoc.TempGenLocation,
                        MakeFilePathEvenSafer(oDoc.DocNaming) & System.IO.Path.GetExtension(oDoc.TempGenFile))

                    ' The display name changes even if the copy below fails, but TempGenFile only
                    ' changes when no exception occurs.
                    oDoc.Name = oDoc.DocNaming

                    Try
                        ' An existing file at the target is not overwritten, but it is still
                        ' adopted as the document's file.
                        If Not GarlaZo.NetworkSecurity.FileExists(sTargetPath) Then
                            GarlaZo.NetworkSecurity.FileCopy(oDoc.TempGenFile, sTargetPath)
                        End If
                        oDoc.TempGenFile = sTargetPath
                    Catch

                    End Try
                End If
            Next

        End If

        ' The docked preview window is closed and released; errors from closing are ignored.
        Try
            If moDockedOutPreview IsNot Nothing Then
                moDockedOutPreview.Close()
                moDockedOutPreview = Nothing
            End If
        Catch
        End Try

        Return oInsertedList

    End Function

	''' <summary>
	''' Follows the same loop as the template overload, but it loads the document list stored for
	''' the action on the first pass, may prompt then, and logs each stage when a log string is
	''' supplied.
	''' </summary>
	Public Shared Function GetDocumentsToGenerate(oOwner As Window, ByVal nActionID As Integer, ByRef sLogProgress As String) As List(Of DocumentToGenerate)
    	If sLogProgress IsNot Nothing Then
			sLogProgress = sLogProgress & vbCrLf & "GetDocumentsToGenerate with 3 parms"
        End If

        Dim oList As List(Of DocumentToGenerate) = Nothing
		Dim nCurrentListCount As Integer = 0

        RepeatAfterListChange = False
        HardCancelC = False

        Dim oInsertedList As List(Of DocumentToGenerate)
		
		Do
			Redo = False 
			BusyOrNot.SetBusy

			ShowDockedOutPreview = RegCode.GetAppRegistryKey.GetValue("DockOutPreview", "no")

			If Not mbLogonChecked Then
				mbLogonChecked = True
				If String.IsNullOrEmpty(LogonHandler.sHandler) Then
					' A logon failure is logged before returning Nothing; as above, the once-only
					' flag is already set.
					If Not LogonHandler.LogonToEvlavel("KHFramework") Then 
                        If Not sLogProgress Is Nothing Then
                            sLogProgress = sLogProgress & vbCrLf & vbCrLf & "ComponentLogon Logon failure"
                        End If
                        Return Nothing
                    End If
                    GetCK()
                    msCurrentHandler = LogonHandler.sHandler
                    GetSupervisorStatusAndPrivileges()
                Else
                    msCurrentHandler = LogonHandler.sHandler
                End If
            End If

			' Declared inside the loop, so each pass starts with an empty code that stays empty if
			' the lookup below throws.
			Dim sCaseCode As String = String.Empty
			Dim bCancelled As Boolean
			Dim oActions As List(Of DependentAction) = DependentAction.ListDependentActions(nActionID, bCancelled)
			If bCancelled Then 
				Dim oDialog As New DependentActionsDialog(oActions) With {
					.Owner = oOwner
				}
				oDialog.ShowDialog()
				Return Nothing
			End If
			
			Try
				sCaseCode = GetCaseCode(nActionID) 
			Catch
			End Try

            Dim sMatter As String = String.Empty
            Dim sClient As String = String.Empty
            GetCaseDetails(sCaseCode, sClient, sMatter)

			CaseCode = sCaseCode
            ClientName = sClient
            MatterDescription = sMatter

            If Not sLogProgress Is Nothing Then
                sLogProgress = sLogProgress & vbCrLf & vbCrLf & "About to check oList"
            End If

            Dim bMustPrompt As Boolean = False

            ' Unlike the template overload, the first pass reads the action's documents and
            ' applies the same three-way prompt test.
            If oList Is Nothing Then
				
				oList = DocumentToGenerate.ListDocuments(nActionID) 
                If Not sLogProgress Is Nothing Then
                    sLogProgress = sLogProgress & vbCrLf & vbCrLf & "Original List Count: " & oList.Count.ToString
                End If
				For Each oDoc As DocumentToGenerate In oList
                    If Not oDoc.IncludeDocument _
					   Or oDoc.AllowIncludeChange _
					Or Not oDoc.PrecedentExists Then
                        bMustPrompt = True
                        Exit For
					End If
				Next

                ' If we have a list already from a previous time through the loop,
                ' see if we really need to repeat the UDF Prompt.
			Else If oList.Count <> nCurrentListCount Then
				
				' If a document previously required prompting and proceeded with a
				' default setting, on redo we need to load the saved UDF settings
				' and not repeat the prompt.  If the list count has remained the
				' same, and there are no docs with this attribute, go ahead and
				' process them without reloading the list (which clobbers any
				' changes made)
				nCurrentListCount = 0
				oList = DocumentToGenerate.ListDocuments(nActionID)
				If Not sLogProgress Is Nothing Then
                    sLogProgress = sLogProgress & vbCrLf & vbCrLf & "Secondary List Count: " & oList.Count.ToString
                End If
                For Each oDoc As DocumentToGenerate In oList
                    If Not oDoc.IncludeDocument _
					   Or oDoc.AllowIncludeChange _
					Or Not oDoc.PrecedentExists Then
                        bMustPrompt = True
                        Exit For
					End If
				Next
			Else
                ' When the size is unchanged, the list from the previous pass is reused as is, so
                ' edits made on that pass survive.
                If Not sLogProgress Is Nothing Then
                    sLogProgress = sLogProgress & vbCrLf & "Current List Count: " & oList.Count.ToString
                End If
            End If
				
			If bMustPrompt then 'A doc requires UDFs and we have not already shown, so prompt user for UDFs
                If Not sLogProgress Is Nothing Then
                    sLogProgress = sLogProgress & vbCrLf & "Entered Must Prompt branch"
                End If
                ' The log is handed to the dialog and read back afterwards, so the dialog's own
                ' entries reach the caller.
                Dim oPopup As New SelectDocumentsWindow(nActionID) _
                    With {
                    .LogProgress = sLogProgress,
                    .Owner = oOwner
                }
                oPopup.ShowDialog

                If Not oPopup.Cancelled Then
                    oList = oPopup.DocumentsToGenerate

                    If oList Is Nothing Then
                        oList = New List(Of DocumentToGenerate)
                    End If

                    If Not sLogProgress Is Nothing Then
                        ' The log is taken from the dialog only when logging is on, which keeps a
                        ' Nothing log as Nothing.
                        sLogProgress = oPopup.LogProgress
                        sLogProgress = sLogProgress & vbCrLf & "Prompt returned " &
                            oList.Count.ToString & " documents"
                    End If
                Else
                    oList = New List(Of DocumentToGenerate)
                End If

                'We have now been 'back' as far as we go
                oPopup = Nothing

            Else	
                If Not sLogProgress Is Nothing Then
                    sLogProgress = sLogProgress & vbCrLf & "Must NOT prompt"
                End If

                oList = PrepareDocuments(oOwner, oList, sLogProgress)

			End If

			' Recorded so that the next pass can compare list sizes.
			nCurrentListCount = oList.Count

            If Not sLogProgress Is Nothing Then
                sLogProgress = sLogProgress & vbCrLf & vbCrLf & "Tertiary List Count: " & oList.Count.ToString
            End If

            ' The naming dialog works as in the template overload; cancelling returns an empty
            ' list, and the first document's name becomes the action subject.
            For iIndex As Integer = 0 To oList.Count - 1
                Dim oDoc As DocumentToGenerate = oList(iIndex)
                If oDoc.Name.IndexOf("?") > -1 Then
                    Dim oEditName = New SetDocumentNameAndClassDialog(oDoc, sCaseCode, sMatter, sClient) _
                        With {
                            .Owner = oOwner
                    }
                    oEditName.ShowDialog()
                    If oEditName.Cancelled Then
                        Dim oNoList As List(Of DocumentToGenerate) =
                            New List(Of DocumentToGenerate)
                        Return oNoList
                    End If
                    If iIndex = 0 Then
                        Try
                            Dim sSubject(1) As String
                            sSubject(0) = nActionID.ToString
                            sSubject(1) = oList(0).Name
                            DBCode.ExecuteNonQuery("SetGeneratedActionSubject", sSubject)
                        Catch

                        End Try
                    End If
                End If
            Next

            BusyOrNot.SetBusy()

            oInsertedList = GetDocumentsToGenerate(oList, oOwner, nActionID, sCaseCode, msCurrentHandler)

            If HardCancelC Then
                RaiseEvent ClosePrepareProgress()
                RaiseEvent CloseParseProgress()
                RaiseEvent CloseGenProgress()
                Return Nothing
            End If

        Loop While Redo

        If Not oInsertedList Is Nothing Then

            For Each oDoc As DocumentToGenerate In oInsertedList
                If Not String.IsNullOrEmpty(oDoc.DocNaming) Then
                    Dim sTargetPath As String =
                        System.IO.Path.Combine(oDoc.TempGenLocation,
                        MakeFilePathEvenSafer(oDoc.DocNaming) _
                        & System.IO.Path.GetExtension(oDoc.TempGenFile))

                    oDoc.Name = oDoc.DocNaming

                    Try
                        If Not GarlaZo.NetworkSecurity.FileExists(sTargetPath) Then
                            GarlaZo.NetworkSecurity.FileCopy _
                                (oDoc.TempGenFile, sTargetPath)
                        End If
                        oDoc.TempGenFile = sTargetPath
                    Catch

                    End Try
                End If
            Next

        End If

        Try
            If moDockedOutPreview IsNot Nothing Then
                moDockedOutPreview.Close()
                moDockedOutPreview = Nothing
            End If
        Catch
        End Try

        ' Assigning to the function name sets the return value that the method hands back when it
        ' ends.
        GetDocumentsToGenerate = oInsertedList

    End Function

	''' <summary>
	''' Convenience form that keeps popups enabled.
	''' </summary>
	Friend Shared function GetDocumentsToGenerate (oList As List(Of DocumentToGenerate), oOwner As Window, nActionID As Integer, sCaseCode As string, CurrentHandler As string) As List(Of DocumentToGenerate)
		Return GetDocumentsToGenerate(oList, oOwner, nActionID, sCaseCode, CurrentHandler, False)
    End Function

	''' <summary>
	''' Pipeline with eight progress steps: UDFs, SYS fields, case associates with a second UDF
	''' pass, case contacts, SysRun parsing and launching, the main parse, then insertion. It
	''' returns Nothing on a hard cancel or a Redo request, an empty list when the list is empty or
	''' dropped, and the processed list otherwise.
	''' </summary>
	Friend Shared function GetDocumentsToGenerate (oList As List(Of DocumentToGenerate), ByVal oOwner As Window, ByVal nActionID As Integer, ByVal sCaseCode As String, ByVal CurrentHandler As String, ByVal bSkipPopups As Boolean) As List(Of DocumentToGenerate)
		RaiseEvent ShowParseProgress()
		RaiseEvent ChangeParseProgress(1,8)
		
		If oList IsNot Nothing AndAlso oList.Count > 0 Then 
			' First UDF pass with the final flag False. A hard cancel here drops the list, so the
			' later list steps are skipped.
			ProcessUDFsForDocumentsToGenerate (oOwner, oList, nActionID, sCaseCode, False)
			If HardCancelC then oList = Nothing
		End If

		RaiseEvent ChangeParseProgress(2,8)
				
		Dim oSysPopups As List(Of SysPopupEntry) = Nothing
		Dim oSysRuns As List(Of SysRunEntry) = Nothing
		If oList IsNot Nothing AndAlso oList.count > 0 Then 
            ' Fills oSysPopups and oSysRuns by reference. If no popup list comes back, the
            ' document list is dropped and the result is an empty list.
            ProcessSYSFieldsForDocumentsToGenerate(sCaseCode, nActionID, CurrentHandler, oOwner, oList, bSkipPopups, oSysPopups, oSysRuns)
            If oSysPopups Is Nothing Then oList = Nothing
        End If

		RaiseEvent ChangeParseProgress(3,8)

        If oList IsNot Nothing AndAlso oList.Count > 0 Then 
            ' The associates step may hand back a different list. The UDF step then runs again
            ' with the flag True on that result.
            oList = ProcessCaseAssociatesForDocumentsToGenerate (sCaseCode, oOwner, oList)
            ProcessUDFsForDocumentsToGenerate (oOwner, oList, nActionID, sCaseCode, True)
        End If

		RaiseEvent ChangeParseProgress(4,8)

        If oList IsNot Nothing AndAlso oList.Count > 0 Then oList = ProcessCaseContactsForDocumentsToGenerate (sCaseCode, oOwner, oList)

        RaiseEvent ChangeParseProgress(5,8)

        Dim oParse As New UDFParsing

        ' Run entries get their own parse before any program starts, so a hard cancel or Redo here
        ' stops before anything is launched.
        If oSysRuns IsNot Nothing AndAlso oSysRuns.Count > 0 Then

            oParse.ParseSettings.CurrentHandler = CurrentHandler
            oParse.ParseSettings.sCase = sCaseCode
            oParse.ParseSettings.nActionID = nActionID
            oParse.ParseSettings.SysRuns = oSysRuns

            oParse.BuildSysRunParseItemList()

            oParse.ProcessItems(oOwner)

            If HardCancelC Then
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

            If Redo Then
                RaiseEvent CloseParseProgress()
                Return Nothing
            End If

        End If

        RaiseEvent ChangeParseProgress(6,8)

        ' This checks only oSysRuns, so programs are still launched when the document list was
        ' dropped earlier. Wait mode blocks until the program exits; Using disposes the Process
        ' object without ending the program.
        If not oSysRuns Is Nothing Then
            For each orunEntry As SysRunEntry in oSysRuns
                Using oProcess as New System.Diagnostics.Process() 
                oProcess.StartInfo.FileName = orunEntry.Exe
                If Not String.IsNullOrEmpty(orunEntry.Parameters) Then
                    oProcess.StartInfo.Arguments = orunEntry.Parameters
                End If
                oProcess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
				oProcess.Start
                If orunEntry.RunMode = SysRunEntry.RunModes.Wait Then oProcess.WaitForExit()
                End Using
            Next
        End If

        RaiseEvent ChangeParseProgress(7,8)

        ' A fresh parser keeps the run entries out of the document parse.
        oParse = New UDFParsing

        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            oParse.ParseSettings.CurrentHandler = CurrentHandler
            oParse.ParseSettings.sCase = sCaseCode
            oParse.ParseSettings.nActionID = nActionID
            oParse.ParseSettings.SysPopups = oSysPopups
            oParse.BuildParseItemList(oList)

            ' SYS functions are applied to the parse items before ProcessItems resolves them.
            ProcessSYSFunctions(oOwner, oParse)

			oParse.ProcessItems (oOwner)
			
			If HardCancelC Then 
				RaiseEvent CloseParseProgress()
				Return Nothing
			End If 

			' Any positive HardCancelA is reset to 0 and ends with Redo True, which makes the
			' calling loop start a new pass.
			If HardCancelA > 0 Then
				HardCancelA = 0
				Redo = False
				RaiseEvent CloseParseProgress()
				Redo = True
				Return Nothing
			End If

			' Only the value 2 of HardCancelB requests a repeat; other values fall through to the
			' Redo check below.
			If HardCancelB = 2 Then
				HardCancelB = 0
				Redo = True
				RaiseEvent CloseParseProgress()
				Return Nothing
			End If


			' Covers a Redo set during ProcessItems itself.
			If Redo Then
				RaiseEvent CloseParseProgress()
                Return Nothing
            End If
        End If

        RaiseEvent ChangeParseProgress(8,8)

		' Values gathered by the parse are written into the documents only when the list survived
		' every earlier step.
		If oList IsNot Nothing AndAlso oList.Count > 0 Then InsertUDFsForDocumentsToGenerate (oList, oParse)
			
		If oList Is Nothing Then
            RaiseEvent CloseParseProgress()
            Return New List(Of DocumentToGenerate)
        Else
            RaiseEvent CloseParseProgress()
            Return oList
        End If
		
	End Function

	''' <summary>
	''' Runs the UDF, SYS field, case associate and case contact steps for one document with an
	''' empty case, action 0 and the extra True flag. The SYS and case steps get no owner window,
	''' and popups are skipped.
	''' </summary>
	Public Shared Function GetDocumentFields(oOwnerWindow as Window, oDoc as DocumentToGenerate) as Dictionary(Of String, String)
		
		Dim oDictionary As New Dictionary(Of string, string)

		Dim oList As New List(Of DocumentToGenerate)
		oList.Add(oDoc)

        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            ProcessUDFsForDocumentsToGenerate(oOwnerWindow, oList, 0, "", False, True)
		End If

        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            Dim oSysPopups As List(Of SysPopupEntry) = Nothing
            Dim oSysRuns As List(Of SysRunEntry) = Nothing
            ' With no case, action or owner, the SYS step is asked to skip popups; the popup and
            ' run lists it fills are not used afterwards.
            ProcessSYSFieldsForDocumentsToGenerate("", 0, "",
                Nothing, oList, True, oSysPopups, oSysRuns, True)
        End If

        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            oList = ProcessCaseAssociatesForDocumentsToGenerate("", Nothing, oList, True)
			ProcessUDFsForDocumentsToGenerate(oOwnerWindow, oList, 0, "", True, True)
		End If

        If oList IsNot Nothing AndAlso oList.Count > 0 Then
            oList = ProcessCaseContactsForDocumentsToGenerate("", Nothing, oList, True)
        End If
		
		Return oDictionary
    End Function

End Class
