' Holds Outlook attachment and recovery-folder helpers plus shared entry points that show the
' matter search dialog and return the chosen matter. Both matter lookups set the current handler
' on the search form and blank the subject unless it contains the site prefix. They pause
' EventHandler reprocessing around the modal search and, when the user accepts, record the matter
' as recent through a named SQL statement. The appointment lookup keeps its search in the shared
' moKHMS so that the search's RequestAction event reaches DoRequestAction. DoRequestAction fills
' shared action type and handler fields, which are read back after the dialog closes, so that
' state is shared between calls.
Imports System.Windows
Imports System.IO
Imports System.Runtime.InteropServices

Namespace BL
Partial Friend Class OutlookCode
#Region "Variables"

#End Region

    Public Delegate Sub ProcessingCompleteEventHandler()

    ''' <summary>
    ''' Returns True only when at least one of the four string properties is non-empty and the
    ''' integer property reads 4. Or does not short-circuit, so all four reads run. An exception
    ''' from any read, or from the final read, is swallowed, and the result is then False.
    ''' </summary>
    Public Shared Function IsAttachmentEmbedded(ByVal oAtt As Microsoft.Office.Interop.Outlook.Attachment) As Boolean
        Dim lProperty As Microsoft.Office.Interop.Outlook.PropertyAccessor = Nothing

        Try
            lProperty = oAtt.PropertyAccessor
            If (String.IsNullOrEmpty(lProperty.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001E")) = False) Or
                (String.IsNullOrEmpty(lProperty.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001F")) = False) Or
                (String.IsNullOrEmpty(lProperty.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3713001E")) = False) Or
                (String.IsNullOrEmpty(lProperty.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3713001F")) = False) Then
                If CInt(lProperty.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x37140003")) = 4 Then 'ole object
                    Return True
                End If
            End If
        Catch
        Finally
            ' Releases the PropertyAccessor COM reference on every path, including after an
            ' exception.
            If lProperty IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(lProperty)
                Catch
                End Try
            End If
            lProperty = Nothing
        End Try

        Return False

    End Function
    ''' <summary>
    ''' Returns LocalApplicationData\Evlavel\OutlookRecovery, creating each level as needed, and
    ''' caches the result.
    ''' </summary>
    Public Shared Function OutlookRecoveryFolder() As String
        ' Nothing means the folder has not been resolved yet. A cached empty string is also
        ' returned as it is, so a failed lookup is not retried.
        If Not msOutlookRecoveryFolder Is Nothing Then
            Return msOutlookRecoveryFolder
        End If
        Dim sTempFolder As String = String.Empty
        ' Set to empty before the lookup so that an early return or an exception leaves empty
        ' cached instead of Nothing.
        msOutlookRecoveryFolder = String.Empty
        Try
            sTempFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            If Directory.Exists(sTempFolder) = False Then
                Return String.Empty
            End If
            sTempFolder = Path.Combine(sTempFolder, "Evlavel")
            If Directory.Exists(sTempFolder) = False Then
                Directory.CreateDirectory(sTempFolder)
            End If
            sTempFolder = Path.Combine(sTempFolder, "OutlookRecovery")
            If Directory.Exists(sTempFolder) = False Then
                Directory.CreateDirectory(sTempFolder)
            End If
            msOutlookRecoveryFolder = sTempFolder
            Return sTempFolder
        Catch
        End Try
        Return msOutlookRecoveryFolder
    End Function
End Class
''' <summary>
''' Shared entry points that ask the user for a matter. The two fields below carry the appointment
''' action choice from the search's RequestAction event back to GetMatterNumberForAppointment.
''' </summary>
Public Class WDManager
    ''' <summary>
    ''' Seeded from the caller's values before the appointment search, overwritten by
    ''' DoRequestAction, and copied back to the caller only when the search is not cancelled.
    ''' </summary>
    Private Shared msApptActionType As String = String.Empty
    Private Shared msApptHandler As String = String.Empty

    ''' <summary>
    ''' WithEvents lets DoRequestAction handle RequestAction. It is set only for the duration of the
    ''' appointment search, so the event is handled only then.
    ''' </summary>
    Private Shared WithEvents moKHMS As KHWPFMatSearch.MatSearch

    ''' <summary>
    ''' Shows the action type and handler picker. A confirmed choice replaces the shared values; a
    ''' cancelled picker resets them to "P" and the current handler code.
    ''' </summary>
    Public Shared Sub DoRequestAction(sActionRequest As String) Handles moKHMS.RequestAction
        Dim oActType As New LorroRix.SelectApptActionTypeAndHandler(IOManager.GetHandlerCode())
        ' Reprocessing is paused while the modal dialog is open, then set back to what it was,
        ' so the appointment search that raised this keeps it paused until that search closes.
        Dim bWasPaused As Boolean = EventHandler.PauseReprocessing
        EventHandler.PauseReprocessing = True
        oActType.ShowDialog()
        EventHandler.PauseReprocessing = bWasPaused
        If oActType.Cancelled = False Then
            msApptActionType = oActType.SelectedActionType
            msApptHandler = oActType.SelectedHandler
        Else
            msApptActionType = "P"
            msApptHandler = IOManager.GetHandlerCode()
        End If
        oActType = Nothing
    End Sub

    ''' <summary>
    ''' Returns the chosen matter, or an empty string on cancel or on any error. nWithOptions
    ''' becomes 3 when the processed choice is "Save with Options" and 2 otherwise or on cancel; on
    ''' an error path it may be left unchanged. oMSDocumentFolders is passed by reference straight
    ''' to the search.
    ''' </summary>
    Public Shared Function GetMatterNumber(ByVal oOwnerWindow As Window, ByVal hOwner As IntPtr, ByVal sSubject As String, ByVal bShowMatterChoices As Boolean, ByVal nControlTag As Integer, ByRef nWithOptions As Integer, ByRef oMSDocumentFolders As System.Xml.XmlDocument) As String
        ' Names the stage for the debug message. It is cleared after each stage, so an empty stage
        ' in the message points to a later part.
        Dim sStep As String = String.Empty
        Dim oKHAMS As KHWPFMatSearch.MatSearch
        Dim oKHData As GalvoNix.KHData
        Dim bUserCancelled As Boolean

        Try
            Dim oMatter As KHWPFMatSearch.MatterListEntry = Nothing
            ' This KHData is closed and disposed after the dialog whether or not the user
            ' cancelled. On the error path it is released through KillKHDataObject.
            oKHData = New GalvoNix.KHData
            oKHData.ApplicationName("KHFramework")
            sStep = "Get Handler Code"
            oKHData.CurrentHandlerCode = IOManager.GetHandlerCode()

            sStep = "Set Handler Code on AdvancedMatterSearchFmw"
            KHWPFMatSearch.AdvancedMatterSearchFmw.msCurrentHandler = IOManager.GetHandlerCode()

            sStep = "Create New MatSearch"
            oKHAMS = New KHWPFMatSearch.MatSearch()
            sStep = String.Empty

            Dim ocolButtonOptions As List(Of KHWPFMatSearch.MatterSearchChoice) = DavSettings.GetMatterSearchOptions(nControlTag)

            ' With prefix "ABC", the subject "Re: abc12" is kept because the search ignores case,
            ' while "Lunch" is replaced by an empty string. An empty prefix keeps any subject. A
            ' Nothing subject throws here and ends in the error return.
            Dim sPrefix As String = Globals.GetSitePrefix().Trim
            If sPrefix <> "" Then
                If sSubject.IndexOf(sPrefix, 0, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                    sSubject = ""
                End If
            End If
            ' Reprocessing is paused only while the search dialog is open. The Finally sets it to
            ' False rather than restoring the earlier value.
            EventHandler.PauseReprocessing = True
            sStep = "Show Advanced Matter Search Dialog"
            Try
                oKHAMS.AdvancedMatterSearchForFramework(oOwnerWindow, hOwner, IOManager.GetHandlerCode(), sSubject, String.Empty, bUserCancelled, ocolButtonOptions, oMatter, bShowMatterChoices, False, DBManager.UseDocFolders, False, DBManager.DocFolderDefaultRootName, oMSDocumentFolders)
            Finally
                EventHandler.PauseReprocessing = False
            End Try
            sStep = String.Empty
            If bUserCancelled = False Then
                'Store default setting
                Try
                    Dim sSelOpt As String = String.Empty
                    ' Any failure while processing the choice leaves nWithOptions as it was,
                    ' because the exception is swallowed.
                    If DavSettings.ProcessSelectedMatterSearchChoice(ocolButtonOptions, nControlTag) = "Save with Options" Then
                        nWithOptions = 3
                    Else
                        nWithOptions = 2
                    End If
                Catch ex As System.Exception

                End Try
            Else
                nWithOptions = 2
            End If
            ' Close and dispose errors are ignored so that they cannot discard a matter the user
            ' already picked.
            Try
                oKHData.CloseConnection
            Catch
            End Try
            Try
                oKHData.Dispose
            Catch
            End Try
            oKHData = Nothing
            If bUserCancelled = False Then
                Dim sHandler As String = IOManager.GetHandlerCode()
                ' An accepted search is expected to fill oMatter; if it is Nothing, the exception
                ' is caught and the result is empty.
                Dim sMatter As String = oMatter.Matter

                ' Both the handler and the matter must be non-empty before the recent-matter
                ' record is written.
                If String.IsNullOrEmpty(sHandler) = False And String.IsNullOrEmpty(sMatter) = False Then
                    Dim sSQL As String = Globals.GetSQLStatement("SetRecentMatter", {sHandler, oMatter.Matter})
                    ' A failed recent-matter write is ignored, and the matter is still returned.
                    Try
                        Dim oKHD As GalvoNix.KHData = DBManager.GetGalvoNixObject()
                        oKHD.ExecuteStatement(sSQL, True)
                        DBManager.KillKHDataObject(oKHD)
                    Catch ex As System.Exception

                    End Try

                End If
                Return oMatter.Matter
            Else
                Return ""
            End If

        Catch ex As System.Exception
            If Debug.Initialised Then _
                                            Debug.DebugMessage(1, "Error in GetMatterNumber " & sStep & " : " & ex.Message)
            DBManager.KillKHDataObject(oKHData)
            oKHData = Nothing
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Unlike GetMatterNumber, this offers two fixed button options and uses no document folders.
    ''' sSelectedActionType and sSelectedHandler are inputs and outputs: they seed the shared fields
    ''' and are updated only when the search is not cancelled. Returns the matter, or an empty
    ''' string on cancel or error.
    ''' </summary>
    Public Shared Function GetMatterNumberForAppointment(ByVal sSubject As String, ByRef sSelectedActionType As String, ByRef sSelectedHandler As String) As String
        Dim sStep As String = String.Empty
        Dim oKHAMS As KHWPFMatSearch.MatSearch
        Dim oKHData As GalvoNix.KHData
        Dim bUserCancelled As Boolean

        Try
            Dim oMatDoc As System.Xml.XmlDocument = Nothing
            Dim oMatter As KHWPFMatSearch.MatterListEntry = Nothing

            KHWPFMatSearch.AdvancedMatterSearchFmw.msCurrentHandler = IOManager.GetHandlerCode()

            oKHAMS = New KHWPFMatSearch.MatSearch()
            Dim ColButtonOptions As New List(Of KHWPFMatSearch.MatterSearchChoice)
            ' Settings are loaded before the stored default is read and saved again after an
            ' accepted search.
            DavSettings.LoadDavSettings()
            Dim sDefaultSetting As String = DavSettings.GetDavValue("DefaultSaveApptSetting")
            If String.IsNullOrEmpty(sDefaultSetting) = True Then
                sDefaultSetting = "Assign"
            End If
            Dim oButtonOption As New KHWPFMatSearch.MatterSearchChoice
            With oButtonOption
                .ButtonOption = "Assign"
                ' With the stored value "Assign for Handler and Type", this option is not default
                ' and the second one is. An unrecognised value leaves neither option as default.
                If .ButtonOption = sDefaultSetting Then
                    .DefaultOption = True
                Else
                    .DefaultOption = False
                End If
                .Selected = False
                ColButtonOptions.Add(oButtonOption)
            End With
            oButtonOption = New KHWPFMatSearch.MatterSearchChoice
            With oButtonOption
                .ButtonOption = "Assign for Handler and Type"
                ' Marks the option tied to RequestAction, which DoRequestAction handles while
                ' moKHMS holds this search.
                .RequestAction = True
                If .ButtonOption = sDefaultSetting Then
                    .DefaultOption = True
                Else
                    .DefaultOption = False
                End If
                .Selected = False
                ColButtonOptions.Add(oButtonOption)
            End With

            Dim sPrefix As String = Globals.GetSitePrefix().Trim
            If sPrefix <> "" Then
                If sSubject.IndexOf(sPrefix, 0, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                    sSubject = ""
                End If
            End If
            Dim oOwnHwnd As IntPtr = IntPtr.Zero
            Try
                ' If the active window cannot be read, the handle stays IntPtr.Zero and the dialog
                ' gets no owner handle.
                oOwnHwnd = OLEWindow.GetHwnd(OutlookCode.objOutlookApp.ActiveWindow)
            Catch
            End Try
            ' moKHMS must be assigned before the dialog opens, or RequestAction would not reach
            ' DoRequestAction. Seeding the fields means that, if no request is raised, the caller
            ' gets its own values back.
            moKHMS = oKHAMS
            msApptActionType = sSelectedActionType
            msApptHandler = sSelectedHandler
            EventHandler.PauseReprocessing = True
            Try
                oKHAMS.AdvancedMatterSearchForFramework(Nothing, oOwnHwnd, IOManager.GetHandlerCode(), sSubject, String.Empty, bUserCancelled, ColButtonOptions, oMatter, False, False, False, False, String.Empty, oMatDoc)
            Finally
                EventHandler.PauseReprocessing = False
            End Try
            If bUserCancelled = False Then
                sSelectedActionType = msApptActionType
                sSelectedHandler = msApptHandler
            End If
            ' Clearing moKHMS detaches the handler, so later searches do not update these fields.
            moKHMS = Nothing
            oKHAMS = Nothing
            If bUserCancelled = False Then
                'Store default setting
                If ColButtonOptions(0).DefaultOption = True Then
                    DavSettings.SetDavValue("DefaultSaveApptSetting", ColButtonOptions(0).ButtonOption)
                ElseIf ColButtonOptions(1).DefaultOption = True Then
                    DavSettings.SetDavValue("DefaultSaveApptSetting", ColButtonOptions(1).ButtonOption)
                End If
                DavSettings.SaveDavSettings()
                Dim sHandler As String = IOManager.GetHandlerCode()
                Dim sMatter As String = oMatter.Matter

                If String.IsNullOrEmpty(sHandler) = False And String.IsNullOrEmpty(sMatter) = False Then
                    Dim sSQL As String = Globals.GetSQLStatement("SetRecentMatter", {sHandler, oMatter.Matter})
                    Try
                        Dim oKHD As GalvoNix.KHData = DBManager.GetGalvoNixObject()
                        oKHD.ExecuteStatement(sSQL, True)
                        DBManager.KillKHDataObject(oKHD)
                    Catch ex As System.Exception

                    End Try

                End If
                Return oMatter.Matter
            Else
                Return ""
            End If

        Catch ex As System.Exception
            If Debug.Initialised Then _
                                            Debug.DebugMessage(1, "Error in GetMatterNumber : " & ex.Message)
            Return ""
        End Try

    End Function


End Class
End Namespace
