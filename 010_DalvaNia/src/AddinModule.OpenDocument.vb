' Implements the add-in module's handlers for Outlook lifecycle events, ribbon clicks and timers,
' plus shared helpers for finding pane forms and asking the user for a matter. Startup first warns
' about an incompatible reading-pane reply setting, then builds the dispatcher host, the reconnect
' handler and the periodic timers. The open-from-case button runs on that dispatcher host, asks
' for a matter through GetMatterNumber, fills the shared EventHandler.m_fOpenCaseAtt window with
' document classes and types, and opens what the user picks. Shutdown drains the received-item
' queue and releases the shared EventHandler state in Globals.goEventHandler. Several steps set
' EventHandler.PauseReprocessing while a modal window is open and clear it afterwards.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Data
Imports System.Diagnostics
Imports System.Linq
Imports System.Threading
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports AddinExpress.OL
Imports AddinExpress.MSO
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Windows
Imports System.Windows.Threading
Imports DalvaNia.BL
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports LorroRix.OLEWindow
Imports AddinExpress.OL.ADXOlFormsCollectionItem
Imports ComponentLogon
Imports GarlaZo
Imports GalvoNix
Imports LorroRix
Imports Newtonsoft

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Assigned at startup to the current AppDomain; because it is declared WithEvents, any Handles
    ''' clause on its events in this class only starts receiving events once the field is set.
    ''' </summary>
    Private WithEvents moAppDomain As System.AppDomain

    ''' <summary>
    ''' Looks up a registered form item by a logical name, matching on the form class name suffix.
    ''' "ReadTop" and "AppointmentTop" return the first match, and any other name returns Nothing.
    ''' "SendTop" gathers every match, because several can be registered at once. It then deletes
    ''' the extra ones from the forms manager so that exactly one is left, and returns that one. If
    ''' none is found, it returns Nothing and starts a retry timer instead.
    ''' </summary>
    Public Shared Function GetADXForm(ByVal sName As String) As ADXOlFormsCollectionItem

        Dim FoundItem As ADXOlFormsCollectionItem = Nothing
        Dim iCount As Integer
        Dim iIndex As Integer
        ' Holds every frmSendTop item in collection order; the pruning below depends on this
        ' order.
        Dim FoundItemsENDTO As New List(Of ADXOlFormsCollectionItem)

        With CurrentInstance
            iCount = .AdxOlFormsManagerKH.Items.Count
            For iIndex = 0 To iCount - 1
                ' Unlike the other two names, SendTop does not stop at the first match, so every
                ' frmSendTop item is gathered for pruning.
                If (sName = "SendTop" AndAlso CurrentInstance.AdxOlFormsManagerKH.Items(iIndex).FormClassName.IndexOf(".frmSendTop") > -1) Then
                    FoundItemsENDTO.Add(CurrentInstance.AdxOlFormsManagerKH.Items(iIndex))
                End If
                If (sName = "ReadTop" AndAlso CurrentInstance.AdxOlFormsManagerKH.Items(iIndex).FormClassName.IndexOf(".frmReadTop") > -1) Then
                    FoundItem = CurrentInstance.AdxOlFormsManagerKH.Items(iIndex)
                    Exit For
                End If
                If (sName = "AppointmentTop" AndAlso CurrentInstance.AdxOlFormsManagerKH.Items(iIndex).FormClassName.IndexOf(".frmAppointmentTop") > -1) Then
                    FoundItem = CurrentInstance.AdxOlFormsManagerKH.Items(iIndex)
                    Exit For
                End If
            Next
        End With

        If sName = "SendTop" Then
            'FoundItem is returned even if its form has been destroyed
            'remove any instances where the form has been destroyed and there is more than one SendTop form in collection
            Try
                ' With exactly one SendTop there is nothing to prune, so it is returned at once
                ' without forcing its form visible.
                If FoundItemsENDTO.Count = 1 Then
                    FoundItem = FoundItemsENDTO(0)
                    Return FoundItem

                ElseIf (FoundItemsENDTO.Count > 1) Then

                    BL.Debug.DebugMessage(BL.LogLevel.DebugLev, "Now there are two or more SendTop objects, we need to remove all except one")


                    ' Walks the list from the end. The first form met that has a non-empty
                    ' CaseReference is kept, and every item with a lower index is deleted. Example
                    ' with [A, B, C] where only B has a case reference: C is checked and skipped,
                    ' B sets the flag, then A is deleted, leaving [B, C] for the next pass.
                    Dim iFoundItemsENDTOCount As Integer = FoundItemsENDTO.Count
                    Dim bCaseRefFound = False

                    While iFoundItemsENDTOCount > 0
                        iFoundItemsENDTOCount -= 1

                        If bCaseRefFound Then
                            BL.Debug.DebugMessage(BL.LogLevel.DebugLev, "Removing superfluous SendTops after finding the correct one")
                            Try
                                ' Deleting the form may throw if it is already gone, so the error
                                ' is ignored and the item is still removed from the manager and
                                ' the list.
                                FoundItemsENDTO(iFoundItemsENDTOCount).DeleteForm(FoundItemsENDTO(iFoundItemsENDTOCount).GetCurrentForm)
                            Catch
                            End Try
                            CurrentInstance.AdxOlFormsManagerKH.Items.Remove(FoundItemsENDTO(iFoundItemsENDTOCount))
                            ' Removing at the current index is safe here because the walk only
                            ' moves toward lower indexes.
                            FoundItemsENDTO.RemoveAt(iFoundItemsENDTOCount)
                        Else
                            'at least one frmSendTop on Web Client does not load a doc until the email is edited
                            'this might be a pre-existing bug that they are now seeing
                            'this amendment for an otherwise empty frmSendTop fix a problem of multiple [KH] instances on send
                            If FoundItemsENDTO(iFoundItemsENDTOCount).GetCurrentForm IsNot Nothing _
                                AndAlso TypeOf FoundItemsENDTO(iFoundItemsENDTOCount).GetCurrentForm Is frmSendTop _
                                    AndAlso Not String.IsNullOrEmpty((CType(FoundItemsENDTO(iFoundItemsENDTOCount).GetCurrentForm, frmSendTop)).CaseReference) Then
                                BL.Debug.DebugMessage(BL.LogLevel.DebugLev, "Found a SendTop with a Case Reference. We will keep this one.")
                                bCaseRefFound = True
                            End If
                        End If
                    End While
                End If

                ' Second pass: trims from the end until one item is left, so index 0 survives.
                ' From [B, C] this removes C and keeps B. If no case reference was found in the
                ' first pass, the first-registered SendTop is kept.
                If FoundItemsENDTO.Count > 0 Then
                    While FoundItemsENDTO.Count > 1
                        BL.Debug.DebugMessage(BL.LogLevel.DebugLev, "Removing remaining superfluous SendTops")
                        Try
                            FoundItemsENDTO(FoundItemsENDTO.Count - 1).DeleteForm(FoundItemsENDTO(FoundItemsENDTO.Count - 1).GetCurrentForm)
                        Catch
                        End Try
                        CurrentInstance.AdxOlFormsManagerKH.Items.Remove(FoundItemsENDTO(FoundItemsENDTO.Count - 1))
                        FoundItemsENDTO.RemoveAt(FoundItemsENDTO.Count - 1)
                    End While
                    ' The survivor is made visible. This throws if its form is Nothing; that is
                    ' caught below, and FoundItem then stays Nothing.
                    FoundItemsENDTO(0).GetCurrentForm.Visible = True
                    FoundItem = FoundItemsENDTO(0)
                ElseIf FoundItemsENDTO.Count = 0 Then
                    'we should not be here.
                    'In these circumstances will delay processing ENDTO until the composer is ready. 
                    BL.Debug.DebugMessage(BL.LogLevel.DebugLev, "GetADXForm found no SendTops, retry mtComposer")
                    ' No SendTop exists yet, so a 100 ms WinForms timer is started that calls
                    ' mtComposer_Tick. The method itself still returns Nothing to this caller.
                    Dim tmReprocessSendTop As New System.Windows.Forms.Timer
                    AddHandler tmReprocessSendTop.Tick, AddressOf mtComposer_Tick
                    tmReprocessSendTop.Interval = 100
                    tmReprocessSendTop.Start()
                End If
            Catch ex As Exception
                BL.Debug.DebugMessage(BL.LogLevel.DebugLev, "GetADXForm trying to process SendTops", ex)
            End Try
        End If

        ' Nothing when nothing matched, or when the SendTop handling above failed before FoundItem
        ' was set.
        Return FoundItem

    End Function

    ''' <summary>
    ''' Runs when Outlook quits and releases add-in state in a fixed order. Each release is wrapped
    ''' so that one failure does not stop the rest.
    ''' </summary>
    Private Sub adxOutlookEvents_Quit(ByVal sender As Object, ByVal e As System.EventArgs) Handles adxOutlookEvents.Quit

        ' The tray icon is hidden before it is disposed, and each step ignores its own errors.
        If nNotifyIcon IsNot Nothing Then
            Try
                nNotifyIcon.Visible = False
            Catch
            End Try
            Try
                nNotifyIcon.Dispose()
            Catch
            End Try
            nNotifyIcon = Nothing
        End If

        If Globals.goEventHandler IsNot Nothing Then

            ' Process any items in the received list
            While ItemToProcessObject.ReceivedItemsToProcess.Count > 0
                ' This loop ends only when ProcessNextReceivedItem shrinks ReceivedItemsToProcess,
                ' so every queued received item is handled before the handler is torn down.
                Globals.goEventHandler.ProcessNextReceivedItem()
            End While

            If Not EventHandler.oSDTA Is Nothing Then
                Try
                    ' The shared windows are stored with a looser type and are cast to WPF Window
                    ' to close them. The fields are then cleared so nothing else reuses a closed
                    ' window.
                    CType(EventHandler.oSDTA, System.Windows.Window).Close()
                Catch
                End Try
                EventHandler.oSDTA = Nothing
            End If

            If Not EventHandler.m_fAddCaseAtt Is Nothing Then
                Try
                    CType(EventHandler.m_fAddCaseAtt, System.Windows.Window).Close()
                Catch
                End Try
                EventHandler.m_fAddCaseAtt = Nothing
                EventHandler.moLinksAdded = Nothing
            End If

            If Globals.goEventHandler.CurrentAppt IsNot Nothing Then
                Try
                    ' The appointment is a COM object, so it is released explicitly rather than
                    ' left for garbage collection while Outlook is shutting down.
                    Marshal.ReleaseComObject(Globals.goEventHandler.CurrentAppt)
                Catch
                End Try
                Globals.goEventHandler.CurrentAppt = Nothing
            End If
            Globals.goEventHandler.moDeletedItems = Nothing
            ' The inbox monitor is stopped before the folder references it may use are cleared and
            ' the global handler is set to Nothing.
            Globals.goEventHandler.StopInboxMonitor()
            Globals.goEventHandler.moSentItems = Nothing
            Globals.goEventHandler.moInbox = Nothing
            Globals.goEventHandler = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shows the advanced matter search modally, owned by the active Outlook window, and returns
    ''' the chosen matter number. The display text goes into the ByRef argument. It returns "" when
    ''' the user cancels and on any exception; in those cases the argument is left as it was.
    ''' </summary>
    Public Function GetMatterNumber(ByRef strSelectedMatterDescription As String) As String
        ' Retrieves a matter number from the user
        Dim bCancel As Boolean
        Dim oSelDataConn As GalvoNix.KHData = Nothing

        Try
            Dim oXMLDoc As System.Xml.XmlDocument = Nothing
            Dim oSelMatter As KHWPFMatSearch.MatterListEntry = Nothing
            Dim sHandlerCode As String = IOManager.GetHandlerCode
            ' This data connection is configured with the current handler code and is closed right
            ' after the search window returns, on both the normal path and the error path.
            oSelDataConn = New GalvoNix.KHData
            oSelDataConn.ApplicationName("KHFramework")
            oSelDataConn.CurrentHandlerCode = sHandlerCode
            KHWPFMatSearch.AdvancedMatterSearchFmw.msCurrentHandler = sHandlerCode
            Dim mtSelect As New KHWPFMatSearch.MatSearch
            Dim listChoice As New List(Of KHWPFMatSearch.MatterSearchChoice)

            ' A single "Ok" choice, marked as the default, is the only button choice offered to
            ' the search window.
            Dim searchChoice As New KHWPFMatSearch.MatterSearchChoice
            searchChoice.ButtonOption = "Ok"
            searchChoice.DefaultOption = True
            listChoice.Add(searchChoice)

            ' If the active Outlook window cannot be resolved, the handle stays IntPtr.Zero and
            ' the search window has no native owner.
            Dim hWnd As IntPtr = IntPtr.Zero
            Try
                hWnd = OLEWindow.GetHwnd(OutlookCode.objOutlookApp.ActiveWindow)
            Catch
            End Try

            'When we open the advanced search window, Outlook should stop reprocessing the inbox
            EventHandler.PauseReprocessing = True

            mtSelect.AdvancedMatterSearchForFramework(Nothing, hWnd, IOManager.GetHandlerCode, String.Empty,
                            String.Empty, bCancel, listChoice, oSelMatter, False, False, False, False, DBManager.DocFolderDefaultRootName,
                            oXMLDoc)

            ' Reprocessing is resumed straight after the modal call. If that call throws, the
            ' Catch block below resumes it instead.
            EventHandler.PauseReprocessing = False

            mtSelect = Nothing
            oSelDataConn.CloseConnection()
            oSelDataConn = Nothing

            If bCancel = False Then
                ' Set the most recent matter for the assocated handler code
                Dim sCode As String = IOManager.GetHandlerCode
                Dim sMatter As String = oSelMatter.Matter
                ' The recent matter is only recorded when both the handler code and the matter are
                ' non-empty. A failure while saving it is ignored, so the selection is still
                ' returned.
                If Not String.IsNullOrEmpty(sCode) AndAlso Not String.IsNullOrEmpty(sMatter) Then
                    Dim sSql As String = Globals.GetSQLStatement("SetRecentMatter", New String() {sCode, oSelMatter.Matter})
                    Dim DS As GalvoNix.KHData = DBManager.GetGalvoNixObject
                    If DS IsNot Nothing Then
                        Try
                            DS.ExecuteStatement(sSql, True)
                        Catch ex As Exception
                        End Try
                        DBManager.KillKHDataObject(DS)
                        DS = Nothing
                    End If
                End If
                ' Example: matter "M1", name "Smith" and description "Lease" give "[M1 ] Smith
                ' Lease". The space before the closing bracket is part of the format.
                strSelectedMatterDescription = "[" + oSelMatter.Matter + " ] " + oSelMatter.Name + " " + oSelMatter.Description
                Return oSelMatter.Matter
            End If

            Return ""
        Catch ex As System.Exception
            EventHandler.PauseReprocessing = False
            If oSelDataConn IsNot Nothing Then
                Try
                    oSelDataConn.CloseConnection()
                Catch
                End Try
                oSelDataConn = Nothing
            End If
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Ribbon handler for opening case documents. The work runs synchronously on the dispatcher
    ''' host's thread through Dispatcher.Invoke, so the WPF windows it shows are created on that
    ''' thread.
    ''' </summary>
    Private Sub btnOpenFileFromCase_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles btnOpenFileFromCase.OnClick

        oDH.Dispatcher.Invoke(Sub()

                                  ' After a forced reset, all logon and settings state is cleared
                                  ' and the logon is tried again. The handler stops silently if
                                  ' settings or blob storage checks fail. It stops with a message
                                  ' if no handler code can be found.
                                  If DBManager.MustReset Then
                                      AzureEmailAddress = String.Empty ' because server logout
                                      GalvoNix.KHData.FullReset(True)
                                      LogonHandler.Reset()
                                      KHCommonControls.SharedProc.ResetSettings()
                                      GarlaZo.NetworkSecurity.ResetSettings()
                                      Try
                                          LogonHandler.LogonToEvlavel("KHFramework")
                                      Catch
                                      End Try
                                      If GetGlobalOutlookSettings() AndAlso Globals.CheckAzureBlobStorage() Then
                                          If String.IsNullOrEmpty(LogonHandler.sHandler) Then
                                              ' Here we don't quite know whether we are logged in, but let's make one final check
                                              Dim oModDS As GalvoNix.KHData = Nothing
                                              Dim bIsLoggedIn As Boolean = False
                                              Try
                                                  ' Checks the data object's handler code first, and
                                                  ' tries an interactive logon with the stored email
                                                  ' address only when that code is empty. Either
                                                  ' source that yields a handler counts as logged in.
                                                  oModDS = DBManager.GetGalvoNixObject
                                                  If Not String.IsNullOrEmpty(oModDS.CurrentHandlerCode) Then
                                                      LogonHandler.sHandler = oModDS.CurrentHandlerCode
                                                      bIsLoggedIn = True
                                                  Else
                                                      Try
                                                          LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OutlookAddin", AzureEmailAddress)
                                                          If Not String.IsNullOrEmpty(LogonHandler.sHandler) Then
                                                              bIsLoggedIn = True
                                                          End If
                                                      Catch
                                                      End Try
                                                  End If

                                              Catch
                                              Finally
                                                  ' The data object is disposed in Finally so that the
                                                  ' logon path cannot leak it, whatever throws.
                                                  If oModDS IsNot Nothing Then
                                                      Try
                                                          oModDS.Dispose()
                                                      Catch
                                                      End Try
                                                      oModDS = Nothing
                                                  End If
                                              End Try
                                              If Not bIsLoggedIn Then
                                                  MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                                                  Exit Sub
                                              End If
                                          End If
                                      Else
                                          Exit Sub
                                      End If
                                  End If

                                  Dim sMtr As String = String.Empty
                                  Dim sMtrDesc As String = String.Empty
                                  Dim strSQL As String

                                  ' Ask the user for a matter id
                                  Try
                                      ' An error in the matter prompt is treated like a cancel:
                                      ' sMtr stays empty and nothing else runs.
                                      sMtr = GetMatterNumber(sMtrDesc)
                                  Catch
                                  End Try
                                  If Not String.IsNullOrEmpty(sMtr) Then
                                      ' First create a temporary folder
                                      ' We used to try and open the files in place, but some files do not handle it at all well.
                                      Dim Temp_Dir As String = Globals.CreateATempFolder("", BL.LogLevel.DebugLevErr)
                                      EventHandler.m_fOpenCaseAtt = New LorroRix.OpenCaseAttachmentsFmw(KHWPFMatSearch.Globals.CaseLabel, FileSharingGlobals.FileSharingEnabled)
                                      Dim hWnd As IntPtr = OLEWindow.GetHwnd(OutlookCode.objOutlookApp.ActiveWindow)
                                      ' Setting the owner to the Outlook window's handle makes the
                                      ' WPF dialog sit in front of Outlook even though Outlook is
                                      ' not a WPF window.
                                      Dim wih As New WindowInteropHelper(CType(EventHandler.m_fOpenCaseAtt, System.Windows.Window)) With {
                                          .Owner = hWnd
                                      }
                                      EventHandler.m_fOpenCaseAtt.UseDocFolders = BL.DBManager.UseDocFolders
                                      With EventHandler.m_fOpenCaseAtt
                                          .msTempFolder = Temp_Dir
                                          .CaseRef = sMtr
                                          .CaseDesc = sMtrDesc
                                      End With

                                      ' Called after the case reference and temp folder are set on
                                      ' the window, and before its class and type lists are
                                      ' filled.
                                      EventHandler.m_fOpenCaseAtt_StartOpeningDocuments()
                                      Dim objKHData As GalvoNix.KHData
                                      ' Get the document classes for the given matter number.
                                      objKHData = DBManager.GetGalvoNixObject
                                      If Not objKHData Is Nothing Then
                                          Dim dsDocClass As System.Data.DataSet = Nothing
                                          Dim drDocClass As System.Data.DataRowCollection
                                          Dim oDocumentClass As DocumentClass
                                          strSQL = Globals.GetSQLStatement("ListDocumentClasses", New String() {sMtr})
                                          Try
                                              dsDocClass = objKHData.FillDataSetFromStatementWithoutTransaction(strSQL)
                                          Catch ex As Exception
                                          End Try
                                          If Not dsDocClass Is Nothing Then
                                              ' Each row with a non-empty CLASSCODE becomes an
                                              ' unselected DocumentClass. If no row set comes
                                              ' back, colDocumentClasses is left unset rather than
                                              ' emptied.
                                              drDocClass = DBManager.GetFirstRowSetFromDS(dsDocClass)
                                              If Not drDocClass Is Nothing Then
                                                  EventHandler.m_fOpenCaseAtt.colDocumentClasses = New List(Of DocumentClass)
                                                  For ctr As Integer = 0 To drDocClass.Count - 1
                                                      Dim drItemClass As DataRow = drDocClass.Item(ctr)
                                                      If drItemClass("CLASSCODE") <> "" Then
                                                          oDocumentClass = New DocumentClass
                                                          oDocumentClass.Selected = False
                                                          oDocumentClass.Code = CStr(drItemClass("CLASSCODE"))
                                                          oDocumentClass.Description = CStr(drItemClass("CLASSDESCRIPTION"))
                                                          EventHandler.m_fOpenCaseAtt.colDocumentClasses.Add(oDocumentClass)
                                                      End If
                                                  Next
                                              End If
                                              Try
                                                  dsDocClass.Dispose()
                                              Catch
                                              End Try
                                              dsDocClass = Nothing
                                          End If
                                          DBManager.KillKHDataObject(objKHData)
                                          objKHData = Nothing
                                      End If

                                      ' Nine fixed document type filters are offered. Multimedia
                                      ' is always off by default, images follow a setting, and the
                                      ' rest are on.
                                      EventHandler.m_fOpenCaseAtt.colDocumentTypes = New List(Of CaseDocumentType)
                                      Dim oDocumentType As CaseDocumentType

                                      oDocumentType = New CaseDocumentType
                                      oDocumentType.Selected = True
                                      oDocumentType.Description = "Adobe PDF"
                                      EventHandler.m_fOpenCaseAtt.colDocumentTypes.Add(oDocumentType)

                                      oDocumentType = New CaseDocumentType
                                      oDocumentType.Selected = True
                                      oDocumentType.Description = "Excel Spreadsheet"
                                      EventHandler.m_fOpenCaseAtt.colDocumentTypes.Add(oDocumentType)

                                      oDocumentType = New CaseDocumentType
                                      ' The comparison is exact and case-sensitive. Only the text
                                      ' "False" selects images; any other value, including "false"
                                      ' or an empty value, leaves them unselected.
                                      If DavSettings.GetDavValue("IGNOREIMAGESATT") = "False" Then
                                          oDocumentType.Selected = True
                                      Else
                                          oDocumentType.Selected = False
                                      End If
                                      oDocumentType.Description = "Image File"
                                      EventHandler.m_fOpenCaseAtt.colDocumentTypes.Add(oDocumentType)

                                      oDocumentType = New CaseDocumentType
                                      oDocumentType.Selected = False
                                      oDocumentType.Description = "Multimedia File"
                                      EventHandler.m_fOpenCaseAtt.colDocumentTypes.Add(oDocumentType)

                                      oDocumentType = New CaseDocumentType
                                      oDocumentType.Selected = True
                                      oDocumentType.Description = "Outlook Message"
                                      EventHandler.m_fOpenCaseAtt.colDocumentTypes.Add(oDocumentType)

                                      oDocumentType = New CaseDocumentType
                                      oDocumentType.Selected = True
                                      oDocumentType.Description = "PowerPoint"
                                      EventHandler.m_fOpenCaseAtt.colDocumentTypes.Add(oDocumentType)

                                      oDocumentType = New CaseDocumentType
                                      oDocumentType.Selected = True
                                      oDocumentType.Description = "WinZip (archive)"
                                      EventHandler.m_fOpenCaseAtt.colDocumentTypes.Add(oDocumentType)

                                      oDocumentType = New CaseDocumentType
                                      oDocumentType.Selected = True
                                      oDocumentType.Description = "Word Document"
                                      EventHandler.m_fOpenCaseAtt.colDocumentTypes.Add(oDocumentType)

                                      oDocumentType = New CaseDocumentType
                                      oDocumentType.Selected = True
                                      oDocumentType.Description = "Other"
                                      EventHandler.m_fOpenCaseAtt.colDocumentTypes.Add(oDocumentType)

                                      ' Show the form
                                      EventHandler.m_fOpenCaseAtt.Sorting = "8"

                                      ' Reprocessing is paused only while the dialog is open.
                                      ' Finally clears the flag even if ShowDialog throws.
                                      EventHandler.PauseReprocessing = True
                                      Try
                                          CType(EventHandler.m_fOpenCaseAtt, System.Windows.Window).ShowDialog()
                                      Finally
                                          EventHandler.PauseReprocessing = False
                                      End Try

                                      ' The shared window reference is cleared before
                                      ' OpenSelectedDocuments runs, so that method cannot reach
                                      ' the closed dialog through m_fOpenCaseAtt.
                                      EventHandler.m_fOpenCaseAtt = Nothing
                                      ' Open the selected documents
                                      EventHandler.OpenSelectedDocuments()

                                      ' Clear the temporary folder
                                      Try
                                          ' Cleanup errors are ignored; the existence check avoids
                                          ' trying to clear a folder that was never created.
                                          If Not String.IsNullOrEmpty(Temp_Dir) AndAlso Directory.Exists(Temp_Dir) Then
                                              Globals.ClearFolder(Temp_Dir, True, BL.LogLevel.DebugLev)
                                          End If
                                      Catch
                                      End Try

                                      Temp_Dir = ""

                                  End If

                              End Sub, System.Windows.Threading.DispatcherPriority.Normal)

    End Sub

    ''' <summary>
    ''' Fires once after a failed logon. The timer is stopped and disposed before the message is
    ''' shown, so the blocking MsgBox cannot let it tick again. After the user closes the message,
    ''' the handler asks Outlook to quit.
    ''' </summary>
    Private Sub dtLoginFailure_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtLoginFailure.Tick
        Try
            dtLoginFailure.Stop()
        Catch
        End Try
        Try
            dtLoginFailure.Dispose()
        Catch
        End Try
        dtLoginFailure = Nothing
        MsgBox("You have not authenticated yourself with Evlavel365." & vbCrLf & vbCrLf & "Please do this first by logging in to Evlavel" & vbCrLf & "then restart Outlook", MsgBoxStyle.Exclamation, "Outlook needs to close")
        ' We have to close outlook.
        Try
            ' TryCast yields Nothing when the host is not an Outlook Application, and the
            ' resulting error from calling Quit is swallowed.
            TryCast(Me.HostApplication, Microsoft.Office.Interop.Outlook.Application).Quit()
        Catch
        End Try
    End Sub

    Private Sub adxOutlookEvents_NewMailEx(ByVal sender As Object, ByVal entryIDCollection As String) Handles adxOutlookEvents.NewMailEx
        ' Both new-mail events only speed up the inbox monitor; neither one handles the new items
        ' directly.
        Globals.goEventHandler.SpeedupInboxMonitor()
    End Sub

    Private Sub adxOutlookEvents_NewMail(ByVal sender As Object, ByVal e As System.EventArgs) Handles adxOutlookEvents.NewMail
        Globals.goEventHandler.SpeedupInboxMonitor()
    End Sub

    ''' <summary>
    ''' Warns once when replies and forwards are set to be composed in the reading pane, then sets
    ''' up the dispatcher host and the timers. The JSON registry value is checked first. The DWORD
    ''' under the Message subkey is read only when the JSON check gave no warning.
    ''' </summary>
    Private Sub AddinModule_AddinStartupComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.AddinStartupComplete
        Dim oKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            Dim bWarned As Boolean = False
            oKey = GetOutlookRegistryKey()
            If oKey IsNot Nothing Then
                ' The value is JSON text that is parsed with Newtonsoft.Json. A setting value of
                ' exactly "false" means compose in the reading pane is enabled, so the warning is
                ' shown.
                Dim sValue As String = CStr(oKey.GetValue("global_Mail_ReplyDisableReadingPaneCompose"))
                If Not String.IsNullOrEmpty(sValue) Then
                    Dim oSetting As cReplyDisableReadingPaneCompose = Nothing
                    Try
                        oSetting = Newtonsoft.Json.JsonConvert.DeserializeObject(Of cReplyDisableReadingPaneCompose)(sValue)
                    Catch
                    End Try
                    Try
                        If oSetting IsNot Nothing AndAlso oSetting.value = "false" Then
                            ' Marks that the warning was shown so the registry fallback below does
                            ' not show it a second time.
                            bWarned = True
                            MsgBox("Warning: your Outlook is configured to compose Replies and Forwards in the Reading Pane." & vbCrLf & vbCrLf & "This setting is not compatible with the Evlavel Add-in." & vbCrLf & vbCrLf & "To avoid problems when Forwarding or Replying to Evlavel emails, please configure your Outlook to ""Open replies and forwards in a new Window""" & vbCrLf & "(File - Options - Mail - Replies and forwards)", MsgBoxStyle.Exclamation, "Please change your Outlook Options")
                        End If
                    Catch
                    End Try
                End If
            End If
            If Not bWarned Then
                If oKey IsNot Nothing Then
                    ' The first key is disposed before oKey is reused for the current Outlook key,
                    ' since Finally only disposes the last key held.
                    oKey.Dispose()
                    oKey = Nothing
                End If
                Try
                    oKey = GetCurrentOutlookRegistryKey()
                Catch
                End Try
                If oKey IsNot Nothing Then
                    Dim oParentKey As Microsoft.Win32.RegistryKey = oKey
                    Try
                        ' If OpenSubKey throws, oKey is still the parent, so the parent is not
                        ' disposed here and Finally disposes it. If OpenSubKey returns Nothing,
                        ' the parent is disposed here and there is nothing left for Finally to
                        ' dispose.
                        oKey = oKey.OpenSubKey("Message", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
                    Catch
                    End Try
                    If oKey IsNot oParentKey Then
                        oParentKey.Dispose()
                    End If
                    If oKey IsNot Nothing Then
                        Dim iDisable As Integer = 0
                        ' A missing value defaults to "0", and text that does not parse also
                        ' leaves 0, so both cases count as composing in the reading pane and
                        ' trigger the warning.
                        Integer.TryParse(oKey.GetValue("DisableReadingPaneCompose", "0").ToString(), iDisable)
                        If iDisable = 0 Then
                            MsgBox("Warning: your Outlook is configured to compose Replies and Forwards in the Reading Pane." & vbCrLf & vbCrLf & "This setting is not compatible with the Evlavel Add-in." & vbCrLf & vbCrLf & "To avoid problems when Forwarding or Replying to Evlavel emails, please configure your Outlook to ""Open replies and forwards in a new Window""" & vbCrLf & "(File - Options - Mail - Replies and forwards)", MsgBoxStyle.Exclamation, "Please change your Outlook Options")
                        End If
                    End If
                End If
            End If
        Catch
            ' Any unexpected error while reading the settings is treated as the incompatible
            ' setting and shows the warning.
            MsgBox("Warning: your Outlook is configured to compose Replies and Forwards in the Reading Pane." & vbCrLf & vbCrLf & "This setting is not compatible with the Evlavel Add-in." & vbCrLf & vbCrLf & "To avoid problems when Forwarding or Replying to Evlavel emails, please configure your Outlook to ""Open replies and forwards in a new Window""" & vbCrLf & "(File - Options - Mail - Replies and forwards)", MsgBoxStyle.Exclamation, "Please change your Outlook Options")
        Finally
            If oKey IsNot Nothing Then
                Try
                    oKey.Dispose()
                Catch
                End Try
                oKey = Nothing
            End If
        End Try

        ' The dispatcher host, reconnect handler and timers are set up only after the warning
        ' checks. Any warning dialog has closed before they run.
        ' Reminder windows are found through Application.Current; an Office host makes none.
        If System.Windows.Application.Current Is Nothing Then
            ' OnExplicitShutdown stops the application from ending when a WPF window it hosts is
            ' closed.
            Dim oWPFApp As New System.Windows.Application With {.ShutdownMode = System.Windows.ShutdownMode.OnExplicitShutdown}
        End If
        oDH = New LorroRix.DispatcherHost
        ' From here on, reconnect notifications are routed to this module's Reconnect handler.
        AddHandler GarlaZo.NetworkSecurity.Reconnect, AddressOf Reconnect
        Try
            moAppDomain = System.AppDomain.CurrentDomain
        Catch
        End Try
        oReprocessItemsTimer = New System.Windows.Forms.Timer
        ' Both timers use a 10000 ms interval, so they tick every 10 seconds once they are started
        ' here.
        oReprocessItemsTimer.Interval = 10000
        oReprocessItemsTimer.Start()
        oDispatcher = Nothing
        moDW = New LorroRix.DispatchWindow(oDispatcher)
        mdtCheckMissingDiaryAttachments = New System.Windows.Forms.Timer
        mdtCheckMissingDiaryAttachments.Interval = 10000
        mdtCheckMissingDiaryAttachments.Start()
    End Sub

End Class
