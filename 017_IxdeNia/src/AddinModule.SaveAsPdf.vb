' Handles a ribbon button that files the active Word document, Excel workbook or PowerPoint
' presentation to the case store after removing its custom document properties. When MustReset
' returns True, it first clears cached logon and settings state and reruns the storage,
' authentication, handler and connection checks, stopping at the first that fails. It then records
' and deletes each custom property, saves the item, checks the connection again and calls
' SaveToCase. oSavedProperties and the flags bItemHandled, bWasSaved and bSaveFailed carry state
' from the stripping step to the restore or close step. Success closes the item unsaved and may
' end the host, while a failure adds the properties back and leaves the item open. Option Strict
' Off lets the handler call members such as ActiveDocument directly on HostApplication through
' late binding.
Option Strict Off
Option Explicit On

Imports System
Imports AddinExpress.MSO
Imports AddinExpress.WD
Imports AddinExpress.XL
Imports GalvoNix
Imports GalvoNix.Constants
Imports Microsoft.Office.Core
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports KHCaseDocs
Imports TelleVia
Imports KHCommonControls
Imports GarlaZo


Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' This handler strips the custom document properties from the active Word document, Excel
    ''' workbook or PowerPoint presentation, saves it and files it to the case. If the save, upload
    ''' or connection check fails, the properties are put back. If it succeeds, the item is closed
    ''' without saving and the host may be shut down.
    ''' </summary>
    Private Sub btnWordSaveAsPDF_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean)

        ' Without a host there is no active item to inspect, so the handler stops before any state
        ' is touched.
        If Me.HostApplication Is Nothing Then Exit Sub

        ' IsActiveItemReadOnly is checked before any reset or logon work, so a read-only item
        ' stops here with a warning and nothing else in the handler runs.
        If Me.IsActiveItemReadOnly Then
            MsgBox("Your file is Read Only. In order to save it to Evlavel you must first save it locally to your PC.", MsgBoxStyle.Exclamation, "Cannot Proceed")
            Exit Sub
        End If

        If MustReset() Then
            ' Need to clear any doc info from the object cache, as a new Logon may result in a different DB Alias
            ' being used to get the info from, so we don't want to return alias-specific cache from a different one
            AzureEmailAddress = String.Empty
            ' These four resets all run before the storage, authentication and connection checks
            ' below, so those checks start from cleared state. Each check that fails ends the
            ' handler while no property has been removed yet, so no restore is needed on this
            ' path.
            KHData.FullReset(True)
            ComponentLogon.LogonHandler.Reset()
            SharedProc.ResetSettings()
            NetworkSecurity.ResetSettings()

            ' A failed storage check ends the handler at once; nothing has been stripped, so the
            ' item is left exactly as the user had it.
            If Not CheckAzureBlobStorage() Then
                Exit Sub
            End If

            Dim bAuthenticated As Boolean = False
            ' bAuthenticated starts False and is read only after the call, so the handler goes on
            ' only when the call leaves it True.
            CheckAzureAuthentication(moCaseDoc, Me.HostApplication, bAuthenticated)
            If Not bAuthenticated Then
                Exit Sub
            End If

            ' An empty handler code is filled in one of two ways: first from the
            ' CurrentHandlerCode of the GalvoNix object, and failing that by a logon attempt.
            ' bProcede records whether either way produced a usable code.
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Dim oKHData As KHData = Nothing
                Dim bProcede As Boolean = False
                Try
                    oKHData = GetGalvoNixObject()
                    If Not String.IsNullOrEmpty(oKHData.CurrentHandlerCode) Then
                        ComponentLogon.LogonHandler.sHandler = oKHData.CurrentHandlerCode
                        bProcede = True
                    Else
                        Try
                            ' Any exception from the logon is ignored; success is judged only by
                            ' whether sHandler is non-empty afterwards.
                            ComponentLogon.LogonHandler.LogonToEvlavel("KHFramework", "KHDesktop_OfficeAddin")
                        Catch
                        End Try
                        If Not String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                            bProcede = True
                        End If
                    End If
                Catch
                Finally
                    ' The Finally disposes the KHData object whenever one was obtained, whether or
                    ' not a later step threw, and an error from Dispose is ignored.
                    If oKHData IsNot Nothing Then
                        Try
                            oKHData.Dispose()
                        Catch
                        End Try
                        oKHData = Nothing
                    End If
                End Try
                ' bProcede stays False when GetGalvoNixObject throws or when neither route yields
                ' a handler code, which shows the logon message and stops.
                If Not bProcede Then
                    MsgBox("You need to be logged in to Evlavel to use this functionality", MsgBoxStyle.Information, "Cannot Proceed")
                    Exit Sub
                End If
            End If
            ' This connection check runs only on the reset path; the second check before
            ' SaveToCase runs on every path.
            If Not CheckConnectionValid(moCaseDoc, Me.HostApplication) Then
                Exit Sub
            End If
        End If

        ' create dic to temporary store doc props values
        Dim oSavedProperties As New Dictionary(Of String, String)
        ' bItemHandled marks that one host branch below captured an item and may have stripped it,
        ' which is the condition for any restore later on.
        Dim bItemHandled As Boolean = False
        Dim bWasSaved As Boolean = False
        ' bSaveFailed is set only when the Save after stripping throws, and it chooses between the
        ' two rules for restoring the Saved flag further down.
        Dim bSaveFailed As Boolean = False

        ' Only the branch matching the host runs. For any other host the dictionary stays empty
        ' and bItemHandled stays False.
        If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
            ' With no active workbook the handler exits before bItemHandled is set, so nothing is
            ' stripped or restored.
            If CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook Is Nothing Then
                Exit Sub
            End If
            bItemHandled = True
            ' This keeps the item's original Saved flag so the restore path can put the dirty
            ' state back the way the user left it when the stripped item was not saved.
            bWasSaved = CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.Saved

            ' must open the file in write mode to remove DocProps (out of Temp)
            If CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.ReadOnly Then

                ' saving file as a temp
                Try
                    ' The copy goes to the temp folder under the item's current file name, for
                    ' example Report.xlsx becomes Report.xlsx inside GetTempPath, and the open
                    ' workbook then refers to that copy, so the later Save writes there. A failing
                    ' SaveAs is ignored; if Save then throws, bSaveFailed is set.
                    CType(Me.HostApplication.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).SaveAs(System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetFileName(CType(Me.HostApplication.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).FullName)))
                Catch
                End Try
            End If

            ' enumerates and stores doc props values
            Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
            Try
                ' Any exception while getting the collection skips the whole loop, leaving the
                ' workbook with its properties and the dictionary empty.
                oDocProps = DirectCast(CType(Me.HostApplication.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)

                ' Item(1) is read on each pass because Delete shrinks the collection; with three
                ' properties Count goes 3, 2, 1, 0 and the loop ends after three deletions.
                While oDocProps.Count > 0
                    Dim oDocProp As Microsoft.Office.Core.DocumentProperty = Nothing
                    Try
                        oDocProp = oDocProps.Item(1)
                        Dim value As String = String.Empty
                        Try
                            ' Value is read into a String; a read that throws leaves it empty.
                            value = oDocProp.Value
                        Catch
                        End Try

                        ' Properties whose value is empty or unreadable are deleted but never
                        ' recorded, so the restore path cannot add them back. Recorded ones come
                        ' back as string properties whatever their original type was.
                        If Not String.IsNullOrEmpty(value) Then
                            oSavedProperties.Add(oDocProp.Name, value)
                        End If
                        oDocProp.Delete()
                    Catch
                        ' If reading, recording or deleting the property throws, the loop stops
                        ' and the remaining properties stay on the item, still counted by nothing
                        ' in the dictionary.
                        Exit While
                    Finally
                        If oDocProp IsNot Nothing Then
                            Try
                                ' Each property object is released right after its pass, so no COM
                                ' reference to it is held past one iteration.
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
                            Catch ex As Exception
                            End Try
                            oDocProp = Nothing
                        End If
                    End Try
                End While
            Catch
            Finally
                If oDocProps IsNot Nothing Then
                    Try
                        ' The collection is released in the Finally whether the loop finished,
                        ' stopped early or was never entered.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
                    Catch
                    End Try
                    oDocProps = Nothing
                End If
            End Try

            ' remove doc props
            Try
                CType(Me.HostApplication.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).Saved = False
                ' Saved is forced to False first so Save always writes the stripped workbook. If
                ' Save throws, the upload is skipped and the properties are put back.
                CType(Me.HostApplication.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).Save()
            Catch
                bSaveFailed = True
            End Try
        End If

        ' Word follows the same capture, strip and save sequence as the Excel branch, working on
        ' ActiveDocument.
        If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
            ' As for Excel, a missing document exits before bItemHandled is set, so no restore can
            ' run.
            If Me.HostApplication.ActiveDocument Is Nothing Then
                Exit Sub
            End If
            bItemHandled = True
            bWasSaved = CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.Saved

            ' must open the file in write mode to remove DocProps (out of Temp)
            If Me.HostApplication.ActiveDocument.ReadOnly Then

                ' saving file as a temp
                Try
                    ' A read-only document is copied to the temp folder under its own file name so
                    ' the stripping below can be saved; if SaveAs throws, the later Save decides
                    ' bSaveFailed.
                    CType(Me.HostApplication.ActiveDocument, Microsoft.Office.Interop.Word.Document).SaveAs(System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetFileName(CType(Me.HostApplication.ActiveDocument, Microsoft.Office.Interop.Word.Document).FullName)))
                Catch ex As Exception
                End Try
            End If

            ' enumerates and stores doc props values
            Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
            Try
                oDocProps = DirectCast(CType(Me.HostApplication.ActiveDocument, Microsoft.Office.Interop.Word.Document).CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)

                ' Same first-item loop: each pass deletes Item(1), so Count drops by one until it
                ' reaches zero or a step throws.
                While oDocProps.Count > 0
                    Dim oDocProp As Microsoft.Office.Core.DocumentProperty = Nothing
                    Try
                        oDocProp = oDocProps.Item(1)
                        Dim value As String = String.Empty
                        Try
                            value = oDocProp.Value
                        Catch
                        End Try

                        ' Only non-empty values are kept, so a property holding an empty string is
                        ' removed for good.
                        If Not String.IsNullOrEmpty(value) Then
                            oSavedProperties.Add(oDocProp.Name, value)
                        End If
                        oDocProp.Delete()
                    Catch
                        Exit While
                    Finally
                        If oDocProp IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
                            Catch ex As Exception
                            End Try
                            oDocProp = Nothing
                        End If
                    End Try
                End While
            Catch
            Finally
                If oDocProps IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
                    Catch
                    End Try
                    oDocProps = Nothing
                End If
            End Try

            ' remove doc props
            Try
                CType(Me.HostApplication.ActiveDocument, Microsoft.Office.Interop.Word.Document).Saved = False
                ' Saved is forced to False so Save writes even when nothing else changed. If Save
                ' throws, the upload is skipped and the properties are put back.
                CType(Me.HostApplication.ActiveDocument, Microsoft.Office.Interop.Word.Document).Save()
            Catch
                bSaveFailed = True
            End Try
        End If

        ' PowerPoint follows the same sequence, but its Saved and ReadOnly values are MsoTriState
        ' rather than Boolean.
        If TypeOf Me.HostApplication Is Microsoft.Office.Interop.PowerPoint.Application Then
            If Me.HostApplication.ActivePresentation Is Nothing Then
                Exit Sub
            End If
            bItemHandled = True

            ' CBool turns the MsoTriState Saved value into the Boolean that bWasSaved holds for
            ' all three hosts.
            bWasSaved = CBool(CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation.Saved)

            ' must open the file in write mode to remove DocProps (out of Temp)
            If Me.HostApplication.ActivePresentation.ReadOnly Then

                ' saving file as a temp
                Try
                    ' PowerPoint's SaveAs is given ppSaveAsDefault, so the temp copy is written in
                    ' the default format under the presentation's own file name.
                    CType(Me.HostApplication.ActivePresentation, Microsoft.Office.Interop.PowerPoint.Presentation).SaveAs(System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetFileName(CType(Me.HostApplication.ActivePresentation, Microsoft.Office.Interop.PowerPoint.Presentation).FullName)), Microsoft.Office.Interop.PowerPoint.PpSaveAsFileType.ppSaveAsDefault)
                Catch ex As Exception
                End Try
            End If

            ' enumerates and stores doc props values
            Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
            Try
                oDocProps = DirectCast(CType(Me.HostApplication.ActivePresentation, Microsoft.Office.Interop.PowerPoint.Presentation).CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)

                ' Same first-item loop as the other hosts; an exception stops it and leaves the
                ' rest of the properties in place.
                While oDocProps.Count > 0
                    Dim oDocProp As Microsoft.Office.Core.DocumentProperty = Nothing
                    Try
                        oDocProp = oDocProps.Item(1)
                        Dim value As String = String.Empty
                        Try
                            value = oDocProp.Value
                        Catch
                        End Try

                        If Not String.IsNullOrEmpty(value) Then
                            oSavedProperties.Add(oDocProp.Name, value)
                        End If
                        oDocProp.Delete()
                    Catch
                        Exit While
                    Finally
                        If oDocProp IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
                            Catch ex As Exception
                            End Try
                            oDocProp = Nothing
                        End If
                    End Try
                End While
            Catch
            Finally
                If oDocProps IsNot Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
                    Catch
                    End Try
                    oDocProps = Nothing
                End If
            End Try

            ' remove doc props
            Try
                CType(Me.HostApplication.ActivePresentation, Microsoft.Office.Interop.PowerPoint.Presentation).Saved = Microsoft.Office.Core.MsoTriState.msoFalse
                ' Saved is forced to False so Save writes the stripped presentation. If Save
                ' throws, the upload is skipped and the properties are put back.
                CType(Me.HostApplication.ActivePresentation, Microsoft.Office.Interop.PowerPoint.Presentation).Save()
            Catch
                bSaveFailed = True
            End Try
        End If

        Dim iNewDocID As Integer = 0
        ' The connection is checked again here even when MustReset was False. If the save failed
        ' or the check fails, the flow goes to the restore path in the Else branch, and the
        ' document stays open.
        If Not bSaveFailed AndAlso CheckConnectionValid(moCaseDoc, Me.HostApplication) Then
            ' A SaveToCase result of 0 leads to SetNewDocAzureProps with iNewDocID and then to the
            ' close steps. Any other result runs the inner restore below and exits, leaving the
            ' item open.
            If SaveToCase(True, iNewDocID) = 0 Then
                SetNewDocAzureProps(iNewDocID, 1)
            Else

                ' An unhandled host had nothing stripped, so there is nothing to restore.
                If bItemHandled = False Then
                    Exit Sub
                End If

                If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
                    If CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook IsNot Nothing Then
                        ' The file on disk is now stripped, so the item is marked unsaved before
                        ' the removed properties are added back.
                        CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.Saved = False

                        ' replace doc props values
                        Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
                        Try
                            oDocProps = CType(CType(Me.HostApplication.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)

                            Dim oDocProp As Microsoft.Office.Core.DocumentProperty = Nothing
                            ' Each recorded pair is added back as a string property; an Add that
                            ' throws skips just that key and the loop goes on with the next one.
                            For Each key As String In oSavedProperties.Keys
                                Try
                                    oDocProp = oDocProps.Add(key, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, Value:=oSavedProperties.Item(key))
                                Catch
                                Finally
                                    If oDocProp IsNot Nothing Then
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
                                        Catch ex As Exception
                                        End Try
                                        oDocProp = Nothing
                                    End If
                                End Try
                            Next
                        Catch
                        Finally
                            If oDocProps IsNot Nothing Then
                                Try
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
                                Catch
                                End Try
                                oDocProps = Nothing
                            End If
                        End Try
                    End If
                End If

                ' The Word restore mirrors the Excel one after a SaveToCase failure: Saved is
                ' cleared, then each recorded pair is added again.
                If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
                    If CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument IsNot Nothing Then
                        ' The file on disk is now stripped, so the item is marked unsaved before
                        ' the removed properties are added back.
                        CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.Saved = False

                        ' replace doc props values
                        Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
                        Try
                            oDocProps = CType(CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)

                            Dim oDocProp As Microsoft.Office.Core.DocumentProperty = Nothing
                            For Each key As String In oSavedProperties.Keys
                                Try
                                    oDocProp = oDocProps.Add(key, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, Value:=oSavedProperties.Item(key))
                                Catch
                                Finally
                                    If oDocProp IsNot Nothing Then
                                        Try
                                            System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
                                        Catch ex As Exception
                                        End Try
                                        oDocProp = Nothing
                                    End If
                                End Try
                            Next
                        Catch
                        Finally
                            If oDocProps IsNot Nothing Then
                                Try
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
                                Catch
                                End Try
                                oDocProps = Nothing
                            End If
                        End Try
                    End If
                End If

                If TypeOf Me.HostApplication Is Microsoft.Office.Interop.PowerPoint.Application Then
                    ' Unlike the Excel and Word restores, a missing presentation exits here rather
                    ' than only skipping the block.
                    If CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation Is Nothing Then
                        Exit Sub
                    End If
                    ' The file on disk is now stripped, so the item is marked unsaved before the
                    ' removed properties are added back.
                    CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation.Saved = Microsoft.Office.Core.MsoTriState.msoFalse

                    ' replace doc props values
                    Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
                    Try
                        oDocProps = CType(CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation.CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)

                        Dim oDocProp As Microsoft.Office.Core.DocumentProperty = Nothing
                        For Each key As String In oSavedProperties.Keys
                            Try
                                oDocProp = oDocProps.Add(key, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, Value:=oSavedProperties.Item(key))
                            Catch
                            Finally
                                If oDocProp IsNot Nothing Then
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
                                    Catch ex As Exception
                                    End Try
                                    oDocProp = Nothing
                                End If
                            End Try
                        Next
                    Catch
                    Finally
                        If oDocProps IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
                            Catch
                            End Try
                            oDocProps = Nothing
                        End If
                    End Try
                End If
                ' After a restore on a SaveToCase failure the handler leaves, so the close and
                ' quit steps run only on success.
                Exit Sub
            End If
        Else

            ' Reached when the stripped Save threw or the second connection check failed; without
            ' a handled item nothing was removed.
            If bItemHandled = False Then
                Exit Sub
            End If

            ' Example: an item the user had saved (bWasSaved True) whose Save threw (bSaveFailed
            ' True) gets Saved True back. The same item whose Save worked but whose connection
            ' check failed gets False, since bSaveFailed is False.
            If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
                If CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook IsNot Nothing Then

                    ' When the stripped item was saved, the file on disk has lost its properties,
                    ' so the item is marked unsaved; otherwise the user's own flag is put back.
                    CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.Saved = bWasSaved AndAlso bSaveFailed

                    ' replace doc props values
                    Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
                    Try
                        ' If the collection cannot be fetched, no property is restored and the
                        ' item keeps only the Saved flag set above.
                        oDocProps = CType(CType(Me.HostApplication.ActiveWorkbook, Microsoft.Office.Interop.Excel.Workbook).CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)

                        Dim oDocProp As Microsoft.Office.Core.DocumentProperty = Nothing
                        For Each key As String In oSavedProperties.Keys
                            Try
                                oDocProp = oDocProps.Add(key, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, Value:=oSavedProperties.Item(key))
                            Catch
                            Finally
                                If oDocProp IsNot Nothing Then
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
                                    Catch ex As Exception
                                    End Try
                                    oDocProp = Nothing
                                End If
                            End Try
                        Next
                    Catch
                    Finally
                        If oDocProps IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
                            Catch
                            End Try
                            oDocProps = Nothing
                        End If
                    End Try
                End If
            End If

            ' Same restore for Word: the Saved flag is set from bWasSaved and bSaveFailed, then
            ' each recorded property is added back as a string.
            If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
                If CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument IsNot Nothing Then

                    ' When the stripped item was saved, the file on disk has lost its properties,
                    ' so the item is marked unsaved; otherwise the user's own flag is put back.
                    CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.Saved = bWasSaved AndAlso bSaveFailed

                    ' replace doc props values
                    Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
                    Try
                        ' The collection is read from the Word application's ActiveDocument, and
                        ' any exception skips the remaining adds.
                        oDocProps = CType(CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument.CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)

                        Dim oDocProp As Microsoft.Office.Core.DocumentProperty = Nothing
                        For Each key As String In oSavedProperties.Keys
                            Try
                                oDocProp = oDocProps.Add(key, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, Value:=oSavedProperties.Item(key))
                            Catch
                            Finally
                                If oDocProp IsNot Nothing Then
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
                                    Catch ex As Exception
                                    End Try
                                    oDocProp = Nothing
                                End If
                            End Try
                        Next
                    Catch
                    Finally
                        If oDocProps IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
                            Catch
                            End Try
                            oDocProps = Nothing
                        End If
                    End Try
                End If
            End If

            ' Same restore for PowerPoint, differing only in how the Saved flag is written.
            If TypeOf Me.HostApplication Is Microsoft.Office.Interop.PowerPoint.Application Then
                If CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation IsNot Nothing Then
                    ' The Boolean is mapped back to the MsoTriState that PowerPoint expects. When
                    ' the stripped item was saved, the file on disk has lost its properties, so the
                    ' item is marked unsaved; otherwise the user's own flag is put back.
                    CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation.Saved = If(bWasSaved AndAlso bSaveFailed, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse)

                    ' replace doc props values
                    Dim oDocProps As Microsoft.Office.Core.DocumentProperties = Nothing
                    Try
                        oDocProps = CType(CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation.CustomDocumentProperties, Microsoft.Office.Core.DocumentProperties)

                        Dim oDocProp As Microsoft.Office.Core.DocumentProperty = Nothing
                        ' Keys come from oSavedProperties, so only values recorded during
                        ' stripping are restored; empty ones deleted earlier do not return.
                        For Each key As String In oSavedProperties.Keys
                            Try
                                oDocProp = oDocProps.Add(key, False, Microsoft.Office.Core.MsoDocProperties.msoPropertyTypeString, Value:=oSavedProperties.Item(key))
                            Catch
                            Finally
                                If oDocProp IsNot Nothing Then
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProp)
                                    Catch ex As Exception
                                    End Try
                                    oDocProp = Nothing
                                End If
                            End Try
                        Next
                    Catch
                    Finally
                        If oDocProps IsNot Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDocProps)
                            Catch
                            End Try
                            oDocProps = Nothing
                        End If
                    End Try
                End If
            End If
            ' Leaving here keeps a failed save or connection check from reaching the close or quit
            ' steps below.
            Exit Sub
        End If

        ' Only reached after SaveToCase returned 0. The document is closed without saving, since
        ' the stripped state was already written by the earlier Save.
        If TypeOf Me.HostApplication Is Microsoft.Office.Interop.Word.Application Then
            Try
                CType(CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).ActiveDocument, Microsoft.Office.Interop.Word._Document).Close(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
            Catch
            End Try
            Try
                ' Word quits when this was its last document. If others stay open and Word is
                ' hidden, it is made visible so they are not left in an invisible window.
                If CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Documents.Count = 0 Then
                    CType(Me.HostApplication, Microsoft.Office.Interop.Word._Application).Quit(SaveChanges:=Microsoft.Office.Interop.Word.WdSaveOptions.wdDoNotSaveChanges)
                ElseIf Not CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Visible Then
                    CType(Me.HostApplication, Microsoft.Office.Interop.Word.Application).Visible = True
                End If
            Catch
            End Try
        ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.Excel.Application Then
            ' Unlike the Word and PowerPoint close steps, this call has no Try around it, so an
            ' exception from it leaves the handler.
            CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).ActiveWorkbook.Close(SaveChanges:=Microsoft.Office.Interop.Excel.XlSaveAction.xlDoNotSaveChanges)

            ' With no workbook left, a new Windows Forms timer with a 500 ms interval is stored in
            ' tpExcelQuit and started, so no quit call runs inside this handler; otherwise a
            ' hidden Excel is made visible.
            If CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).Workbooks.Count = 0 Then
                tpExcelQuit = New System.Windows.Forms.Timer()
                tpExcelQuit.Interval = 500
                tpExcelQuit.Start()
            ElseIf Not CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).Visible Then
                CType(Me.HostApplication, Microsoft.Office.Interop.Excel.Application).Visible = True
            End If
        ElseIf TypeOf Me.HostApplication Is Microsoft.Office.Interop.PowerPoint.Application Then
            ' Each step on the presentation has its own Try, so a failure in getting, marking,
            ' closing or releasing it does not stop the later steps.
            Dim Presentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

            Try
                Presentation = CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).ActivePresentation
            Catch ex As Exception
            End Try

            Try
                ' Saved is set to True before Close so PowerPoint discards the already saved,
                ' stripped state without asking to save it again.
                Presentation.Saved = Microsoft.Office.Core.MsoTriState.msoTrue
            Catch
            End Try
            Try
                Presentation.Close()
            Catch
            End Try
            Try
                ' FinalReleaseComObject drops all runtime references to the presentation object
                ' before GC.Collect runs.
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(Presentation)
            Catch
            End Try
            Presentation = Nothing

            GC.Collect()

            ' As with Excel, an empty Presentations collection starts a new 500 ms timer, held in
            ' tpPPQuit. PowerPoint has no step that makes a hidden window visible.
            If CType(Me.HostApplication, Microsoft.Office.Interop.PowerPoint.Application).Presentations.Count = 0 Then
                tpPPQuit = New System.Windows.Forms.Timer()
                tpPPQuit.Interval = 500
                tpPPQuit.Start()
            End If
        End If

    End Sub

End Class
