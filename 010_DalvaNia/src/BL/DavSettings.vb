' Keeps the add-in's settings in one shared XmlDocument whose root element is Settings, with each
' setting stored as a child element whose text is its value. LoadDavSettings finds the per-user
' local file, copying it from the roaming location when only that copy exists, and replaces the
' shared document with it. SetDavValue and GetDavValue then edit and read that document in memory,
' and nothing reaches disk until SaveDavSettings writes the local file and, when its folder
' exists, the roaming copy. InitialiseQuestion and ProcessQuestion map the stored strings to and
' from a LorroRix.AssignToCaseQuestion, while the matter-search functions build and record the
' default save choice.
Imports System.IO
Imports System.Xml

Namespace BL
Class DavSettings

    ''' <summary>
    ''' Shared by every caller in the process and replaced wholesale on each LoadDavSettings, so
    ''' values that are set but not yet saved are lost when a load comes first.
    ''' </summary>
    Private Shared moDavSettingsXML As XmlDocument = Nothing
    ''' <summary>
    ''' Local settings path, set by LoadDavSettings and empty until then, so calling SaveDavSettings
    ''' before any load gives Save no target and it throws into the logged catch.
    ''' </summary>
    Private Shared msDavSettingsFile As String = String.Empty
    ''' <summary>
    ''' Roaming path that serves both as the copy source on first load and as a second save target.
    ''' </summary>
    Private Shared msDavSettingsRoamingFile As String = String.Empty
    ''' <summary>
    ''' Used as the folder name under both the local and roaming Evlavel paths. Changing it points
    ''' at a different settings file.
    ''' </summary>
    Private Shared ProductName As String = "OutlookAddin"
    ''' <summary>
    ''' Last document text written to the log, so repeated loads log the settings only when they
    ''' differ from what was last logged.
    ''' </summary>
    Private Shared sLastLoggedSettings As String = String.Empty


    ''' <summary>
    ''' Writes the question's answers back as "True"/"False" strings and saves at once. The answer
    ''' keys are written only when RetainAnswers is set, but DONTASK is written every time.
    ''' </summary>
    Public Shared Sub ProcessQuestion(oQ As LorroRix.AssignToCaseQuestion, bSentEmail As Boolean)
        '26/10/2016 - Must be compiled to Version 4.5 or higher

        ' update the dav settings, as required
        If oQ.RetainAnswers Then
            If oQ.StripEmailChain Then
                SetDavValue("STRIPEMAILCHAIN", "True")
            Else
                SetDavValue("STRIPEMAILCHAIN", "False")
            End If
            If oQ.ApplyEmailDateToAllAttachments Then
                SetDavValue("USEEMAILDATEFORATT", "True")
            Else
                SetDavValue("USEEMAILDATEFORATT", "False")
            End If
            If Not oQ.SaveAsSingleAction Then
                SetDavValue("SINGLEACTION", "False")
            Else
                SetDavValue("SINGLEACTION", "True")
            End If
            If oQ.AssignAsCompleteAction Then
                SetDavValue("ACTIONCOMP", "True")
            Else
                SetDavValue("ACTIONCOMP", "False")
            End If
            ' Only the delete key for the mail direction in bSentEmail is touched, and the other
            ' direction keeps its stored value. For example, a received mail with
            ' ShouldDeleteEmail set writes DELETERECEIVEDMAIL=True and leaves DELETESENTMAIL as it
            ' was.
            If oQ.ShouldDeleteEmail Then
                If bSentEmail Then
                    SetDavValue("DELETESENTMAIL", "True")
                Else
                    SetDavValue("DELETERECEIVEDMAIL", "True")
                End If
            ElseIf bSentEmail Then
                SetDavValue("DELETESENTMAIL", "False")
            Else
                SetDavValue("DELETERECEIVEDMAIL", "False")
            End If
            If oQ.SetActionsGenerated Then
                SetDavValue("SETACTIONSGEN", "True")
            Else
                SetDavValue("SETACTIONSGEN", "False")
            End If
        End If

        ' whether they wish to be continually asked this question
        If oQ.DoNotAskAgain Then
            SetDavValue("DONTASK", "True")
        Else
            SetDavValue("DONTASK", "False")
        End If

        ' The keys set above live only in memory until this save.
        SaveDavSettings()
    End Sub


    ''' <summary>
    ''' Resolves LocalApplicationData\Evlavel\&lt;ProductName&gt;\Settings.xml, creating folders as
    ''' needed, and loads it into the shared document. Errors are caught and logged, never thrown.
    ''' </summary>
    Public Shared Sub LoadDavSettings()
        ' The outer handler catches anything the inner one or its logging lets through, so the
        ' method does not throw to its caller.
        Try
            Try
                Dim sLocalAppPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                sLocalAppPath = Path.Combine(sLocalAppPath, "Evlavel")
                Dim sOldAppPath As String
                ' if display path does not exist then create it
                If Not Directory.Exists(sLocalAppPath) Then
                    ' A failed folder creation is only logged; the later steps then fail or find
                    ' no file, and the code below handles that.
                    Try
                        Directory.CreateDirectory(sLocalAppPath)
                    Catch ex As Exception
                        If Debug.Initialised Then
                            Try
                                Debug.DebugMessage(1, "Unable to create Local application Path: " & ex.Message)
                            Catch
                            End Try
                        End If
                    End Try
                End If
                sLocalAppPath = Path.Combine(sLocalAppPath, ProductName)
                If Not Directory.Exists(sLocalAppPath) Then
                    Try
                        Directory.CreateDirectory(sLocalAppPath)
                    Catch ex As Exception
                        If Debug.Initialised Then
                            Try
                                Debug.DebugMessage(1, "Unable to create Local application Product Path: " & ex.Message)
                            Catch
                            End Try
                        End If
                    End Try
                End If
                sLocalAppPath = Path.Combine(sLocalAppPath, "Settings.xml")
                ' The roaming path is only a fallback source and a second save target, and its
                ' folders are not created here.
                sOldAppPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Evlavel\" & ProductName & "\Settings.xml"
                ' The copy happens only when no local file exists yet, so an existing local file
                ' is never overwritten from the roaming one.
                If Not File.Exists(sLocalAppPath) Then
                    Try
                        If File.Exists(sOldAppPath) Then
                            File.Copy(sOldAppPath, sLocalAppPath)
                        End If
                    Catch ex As Exception
                        If Debug.Initialised Then
                            Try
                                Debug.DebugMessage(1, "Unable to copy Settings from Roaming to Local Path: " & ex.Message)
                            Catch
                            End Try
                        End If
                    End Try
                End If
                ' The paths are stored even if the copy failed, so SaveDavSettings can still write
                ' to them later.
                msDavSettingsFile = sLocalAppPath
                msDavSettingsRoamingFile = sOldAppPath

                ' if a settings file does not exist then create
                If Not File.Exists(sLocalAppPath) Then
                    moDavSettingsXML = New XmlDocument
                    moDavSettingsXML.AppendChild(moDavSettingsXML.CreateElement("Settings"))
                    moDavSettingsXML.Save(sLocalAppPath)
                End If
                If File.Exists(sLocalAppPath) Then
                    moDavSettingsXML = New XmlDocument
                    ' Malformed XML throws here after the field already holds a new empty
                    ' document, so reads then return empty and SetDavValue starts a fresh Settings
                    ' root.
                    moDavSettingsXML.Load(sLocalAppPath)
                    ' Log settings if they have changed
                    If Debug.Initialised Then
                        ' Compares the whole document text, so the log gets a settings dump on the
                        ' first load and after any change, but not on every load.
                        If sLastLoggedSettings <> moDavSettingsXML.OuterXml Then
                            Try
                                Debug.DebugMessage(2, "Today's Settings" & vbNewLine & moDavSettingsXML.OuterXml)
                            Catch
                            End Try
                            sLastLoggedSettings = moDavSettingsXML.OuterXml
                        End If
                    End If
                Else
                    ' Reached only when the file could neither be found nor created and saved
                    ' above.
                    If Debug.Initialised Then
                        Try
                            Debug.DebugMessage(1, "Settings.xml was not found. Unable to load settings ")
                        Catch
                        End Try
                    End If
                    Exit Sub
                End If
            Catch ex As Exception
                If Debug.Initialised Then
                    Try
                        Debug.DebugMessage(2, "Error Loading PreConfig :- " & ex.Message)
                    Catch
                    End Try
                End If
            End Try
        Catch ex As Exception
            If Debug.Initialised Then
                Try
                    Debug.DebugMessage(1, "Unable to Load Dav Settings. Unexpected error: " & ex.Message)
                Catch
                End Try
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Sets, creates or removes one child of the Settings root in memory only; SaveDavSettings must
    ''' follow to persist it. An empty strValue removes the element, after which GetDavValue returns
    ''' empty and HasDavValue returns False for that name.
    ''' </summary>
    Public Shared Sub SetDavValue(ByVal strPropName As String, ByVal strValue As String)
        Try
            If String.IsNullOrEmpty(strPropName) Then Exit Sub
            Dim oElement As XmlElement = Nothing
            ' With no document yet, because no load has run, a new one with a Settings root is
            ' made; it has no file until LoadDavSettings sets the paths.
            If moDavSettingsXML Is Nothing Then
                moDavSettingsXML = New XmlDocument
                oElement = moDavSettingsXML.CreateElement("Settings")
                moDavSettingsXML.AppendChild(oElement)
            End If
            If oElement Is Nothing Then oElement = moDavSettingsXML.SelectSingleNode("Settings")
            ' A loaded document without a Settings root is replaced by a new one, dropping
            ' whatever else it held.
            If oElement Is Nothing Then
                moDavSettingsXML = New XmlDocument
                oElement = moDavSettingsXML.CreateElement("Settings")
                moDavSettingsXML.AppendChild(oElement)
            End If

            '' create if doesn't exist, always return one record of the type
            If oElement Is Nothing Then Exit Sub


            ' strPropName is evaluated as an XPath relative to Settings, so an expression that is
            ' not valid XPath throws and the value is silently not set.
            Try
                '' get an existing parent
                oElement = oElement.SelectSingleNode(strPropName)
            Catch
                Exit Sub
            End Try


            ' CreateElement throws for a name that is not a valid XML name, such as one containing
            ' a space, and in that case nothing is written.
            If oElement Is Nothing Then
                '' if it doesn't exist now create it
                Try
                    oElement = moDavSettingsXML.CreateElement(strPropName)
                Catch
                    Exit Sub
                End Try
                Try
                    moDavSettingsXML.SelectSingleNode("Settings").AppendChild(oElement)
                Catch
                    Exit Sub
                End Try
            End If


            If oElement Is Nothing Then
                '' unable to create element.  Exit
                Exit Sub
            Else
                If String.IsNullOrEmpty(strValue) Then
                    '' an empty value we will delete the node
                    moDavSettingsXML.SelectSingleNode("Settings").RemoveChild(oElement)
                Else
                    oElement.InnerText = strValue
                End If
            End If
        Catch ex As Exception
            If Debug.Initialised Then
                Try
                    Debug.DebugMessage(1, "Error Setting DAV Value :- " & ex.Message)
                Catch
                End Try
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Writes the shared document to the local file, then to the roaming path when that folder
    ''' already exists, so both copies match. A failure in the roaming write is ignored. A failure
    ''' in the local write skips the roaming write and is logged.
    ''' </summary>
    Public Shared Sub SaveDavSettings()
        Try
            moDavSettingsXML.Save(msDavSettingsFile)

            '' 08/12/2008 Legacy code to attempt to save to the old file location in case somehow
            '' the args come from outlook 2003
            Try
                If Directory.Exists(Path.GetDirectoryName(msDavSettingsRoamingFile)) Then moDavSettingsXML.Save(msDavSettingsRoamingFile)
            Catch
            End Try

        Catch ex As Exception
            If Debug.Initialised Then
                Try
                    Debug.DebugMessage(1, "Error Saving Settings: " & ex.Message)
                Catch
                End Try
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reads the in-memory document without reloading it. Returns the text of the named child of
    ''' Settings, or an empty string when there is no document, no root, no such element or an
    ''' invalid XPath name. An element that exists with empty text also returns empty, and
    ''' HasDavValue can tell these cases apart.
    ''' </summary>
    Public Shared Function GetDavValue(ByVal strPropName As String) As String
        Try
            If moDavSettingsXML Is Nothing Then Return String.Empty
            Dim oElement As XmlElement = Nothing
            oElement = moDavSettingsXML.SelectSingleNode("Settings")
            If oElement Is Nothing Then Return String.Empty
            Try
                '' get an existing parent
                oElement = oElement.SelectSingleNode(strPropName)
            Catch
                Return String.Empty
            End Try
            If oElement Is Nothing Then Return String.Empty
            Return oElement.InnerText
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True whenever the element exists, whatever its text, using the same lookup as GetDavValue.
    ''' </summary>
    Public Shared Function HasDavValue(ByVal strPropName As String) As Boolean
        Try
            If moDavSettingsXML Is Nothing Then Return False
            Dim oElement As XmlElement = Nothing
            oElement = moDavSettingsXML.SelectSingleNode("Settings")
            If oElement Is Nothing Then Return False
            Try
                '' get an existing parent
                oElement = oElement.SelectSingleNode(strPropName)
            Catch
                Return False
            End Try
            If oElement Is Nothing Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps Nothing and DBNull to an empty string and anything else through Convert.ToString; a
    ''' conversion error is logged and also gives an empty string.
    ''' </summary>
    Public Shared Function CheckString(ByVal oObject As Object) As String
        Try
            If Convert.IsDBNull(oObject) Then Return ""
            If oObject Is Nothing Then Return ""
            Return System.Convert.ToString(oObject)
        Catch ex As Exception
            Try
                Debug.DebugMessage(1, "CheckString Failed :- " & ex.Message)
            Catch
            End Try
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reloads the settings and builds a question from the stored answers. STRIPEMAILCHAIN and
    ''' USEEMAILDATEFORATT are False unless stored as "True", while SINGLEACTION, ACTIONCOMP and
    ''' SETACTIONSGEN are True unless stored as "False". For example, a missing SINGLEACTION gives
    ''' SaveAsSingleAction=True.
    ''' </summary>
    Public Shared Function InitialiseQuestion(bSentEmail As Boolean) As LorroRix.AssignToCaseQuestion
        Dim Q As New LorroRix.AssignToCaseQuestion

        ' load all the answers into the correct question properties
        LoadDavSettings()

        If GetDavValue("STRIPEMAILCHAIN") = "True" Then
            Q.StripEmailChain = True
        Else
            Q.StripEmailChain = False
        End If
        If GetDavValue("USEEMAILDATEFORATT") = "True" Then
            Q.ApplyEmailDateToAllAttachments = True
        Else
            Q.ApplyEmailDateToAllAttachments = False
        End If
        ' 10/07/2019 - Default is now single action
        If GetDavValue("SINGLEACTION") = "False" Then
            Q.SaveAsSingleAction = False
        Else
            Q.SaveAsSingleAction = True
        End If
        ' 10/07/2019 - Default is now complete
        If GetDavValue("ACTIONCOMP") = "False" Then
            Q.AssignAsCompleteAction = False
        Else
            Q.AssignAsCompleteAction = True
        End If
        ' 10/07/2019 - Default is now generated
        If GetDavValue("SETACTIONSGEN") = "False" Then
            Q.SetActionsGenerated = False
        Else
            Q.SetActionsGenerated = True
        End If

        ' Each mail direction has its own delete key. When that key is missing or empty, the
        ' shared DELEMAIL key decides, and the result is copied into the direction key so the
        ' fallback is not needed next time. That copy is made in memory only and reaches disk on
        ' the next SaveDavSettings, such as the one in ProcessQuestion, unless a LoadDavSettings
        ' runs first.
        If bSentEmail Then
            Dim sDelete As String = String.Empty
            sDelete = GetDavValue("DELETESENTMAIL")
            If String.IsNullOrEmpty(sDelete) Then
                '' 17/09/2010 - was originally DELEMAIL for both sent and received mail
                sDelete = GetDavValue("DELEMAIL")
                If sDelete = "True" Then
                    SetDavValue("DELETESENTMAIL", "True")
                Else
                    SetDavValue("DELETESENTMAIL", "False")
                End If
            End If
            If sDelete = "True" Then
                Q.ShouldDeleteEmail = True
            Else
                Q.ShouldDeleteEmail = False
            End If
        Else
            Dim sDelete As String = String.Empty
            sDelete = GetDavValue("DELETERECEIVEDMAIL")
            If String.IsNullOrEmpty(sDelete) Then
                '' 17/09/2010 - was originally DELEMAIL for both sent and received mail
                sDelete = GetDavValue("DELEMAIL")
                If sDelete = "True" Then
                    SetDavValue("DELETERECEIVEDMAIL", "True")
                Else
                    SetDavValue("DELETERECEIVEDMAIL", "False")
                End If
            End If
            If sDelete = "True" Then
                Q.ShouldDeleteEmail = True
            Else
                Q.ShouldDeleteEmail = False
            End If
        End If

        If GetDavValue("DONTASK") = "True" Then
            Q.DoNotAskAgain = True
        Else
            Q.DoNotAskAgain = False
        End If

        '' set this to false other wise it will always just use the first set of answers
        Q.RetainAnswers = False

        Return Q
    End Function

    ''' <summary>
    ''' Builds the save-choice buttons and marks which one is the default. For any tag other than 2
    ''' it offers a case button, whose label puts KHWPFMatSearch.Globals.CaseLabel in place of the
    ''' word Case, plus Save with Options. It marks the one that matches DEFAULTMATTEROPTION. Tag 2
    ''' offers only Save with Options.
    ''' </summary>
    Friend Shared Function GetMatterSearchOptions(ByVal nControlTag As Integer) As List(Of KHWPFMatSearch.MatterSearchChoice)
        Dim sDefaultOption As String
        Dim oChoices As List(Of KHWPFMatSearch.MatterSearchChoice)
        If nControlTag <> 2 Then
            Dim bDefaultIsPresent As Boolean = False
            ' Reads the in-memory document as it stands, without reloading it.
            sDefaultOption = CheckString(GetDavValue("DEFAULTMATTEROPTION"))
            If sDefaultOption = "" Then
                sDefaultOption = "Save to Case".Replace("Case", KHWPFMatSearch.Globals.CaseLabel)
            End If

            oChoices = New List(Of KHWPFMatSearch.MatterSearchChoice)
            Dim oMSO As KHWPFMatSearch.MatterSearchChoice = New KHWPFMatSearch.MatterSearchChoice
            oMSO.ButtonOption = "Save to Case".Replace("Case", KHWPFMatSearch.Globals.CaseLabel)
            ' Both the relabelled text and the plain "Save to Case" text match, so a value stored
            ' under either label marks this button. For example, with CaseLabel "Matter", a stored
            ' "Save to Matter" or "Save to Case" both make it the default.
            If sDefaultOption = "Save to Case".Replace("Case", KHWPFMatSearch.Globals.CaseLabel) Or sDefaultOption = "Save to Case" Then
                oMSO.DefaultOption = True
                bDefaultIsPresent = True
            End If
            oChoices.Add(oMSO)

            oMSO = New KHWPFMatSearch.MatterSearchChoice
            oMSO.ButtonOption = "Save with Options"
            If sDefaultOption = "Save with Options" Then
                oMSO.DefaultOption = True
                bDefaultIsPresent = True
            End If
            oChoices.Add(oMSO)

            ' A stored value that matches neither button, such as text saved under another
            ' CaseLabel, falls back to the first button, so exactly one choice is the default.
            If Not bDefaultIsPresent Then
                oChoices.Item(0).DefaultOption = True
            End If
        Else
            sDefaultOption = "Save with Options"

            oChoices = New List(Of KHWPFMatSearch.MatterSearchChoice)

            Dim oMSO As KHWPFMatSearch.MatterSearchChoice = New KHWPFMatSearch.MatterSearchChoice
            oMSO.ButtonOption = "Save with Options"
            oMSO.DefaultOption = True
            oChoices.Add(oMSO)
        End If
        Return oChoices
    End Function

    ''' <summary>
    ''' Reloads the settings, records the default the user left marked, and returns the button text
    ''' to act on: the selected choice, else the default choice, else the stored
    ''' DEFAULTMATTEROPTION. The loaded document is saved at the end whether or not anything
    ''' changed.
    ''' </summary>
    Friend Shared Function ProcessSelectedMatterSearchChoice(ByVal oChoices As List(Of KHWPFMatSearch.MatterSearchChoice), ByVal nControlTag As Integer) As String
        Dim sSelectedButtonOption As String
        Try
            ' Reloading first means the DEFAULTMATTEROPTION write below lands in the current file
            ' contents rather than in an older in-memory copy.
            LoadDavSettings()
        Catch ex As Exception
            Try
                Debug.DebugMessage(1, "Error trying to Load Dav Settings in ProcessSelectedMatterSearchChoice: " & ex.Message)
            Catch
            End Try
        End Try

        sSelectedButtonOption = ""
        Try
            If oChoices Is Nothing Then
                Try
                    Debug.DebugMessage(1, "ProcessSelectedMatterSearchChoice - No Choices to process")
                Catch
                End Try
                Return ""
            End If
            Dim oMSO As KHWPFMatSearch.MatterSearchChoice

            ' When several choices are marked, the last selected one wins, and each default choice
            ' is written in turn, so the last default is the one stored.
            For Each oMSO In oChoices
                '' only save if not from resaveactachments.
                If oMSO.DefaultOption And nControlTag <> 2 Then
                    SetDavValue("DEFAULTMATTEROPTION", oMSO.ButtonOption)

                End If
                If oMSO.Selected Then
                    sSelectedButtonOption = oMSO.ButtonOption
                End If
            Next

            ' With nothing selected, the last choice marked as default is used.
            If sSelectedButtonOption = "" Then
                For Each oMSO In oChoices
                    If oMSO.DefaultOption Then
                        sSelectedButtonOption = oMSO.ButtonOption
                    End If
                Next
            End If
        Catch ex As Exception
            Try
                Debug.DebugMessage(1, "ProcessSelectedMatterSearchChoice - error while processing choices: " & ex.Message)
            Catch
            End Try
        End Try

        ' Covers a list with no selected or default choice, or an error in the loops. The value
        ' comes from the document as just loaded and possibly updated.
        If String.IsNullOrEmpty(sSelectedButtonOption) Then
            Try
                sSelectedButtonOption = GetDavValue("DEFAULTMATTEROPTION")
            Catch
            End Try
        End If

        If Not String.IsNullOrEmpty(sSelectedButtonOption) Then
            ' Normalises the case and surrounding spaces of this one label, so callers can compare
            ' it with the exact text; other labels are returned as stored.
            If sSelectedButtonOption.ToLower.Trim = "save with options" Then
                sSelectedButtonOption = "Save with Options"
            End If
        End If

        Try
            SaveDavSettings()
        Catch ex As Exception
            Try
                Debug.DebugMessage(1, "Error trying to Save Dav Settings in ProcessSelectedMatterSearchChoice: " & ex.Message)
            Catch
            End Try
        End Try

        If String.IsNullOrEmpty(sSelectedButtonOption) Then
            sSelectedButtonOption = String.Empty
        End If

        Return sSelectedButtonOption
    End Function

End Class
End Namespace
