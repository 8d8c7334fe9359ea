Imports System.Runtime.InteropServices
Imports IxdeNia.Common
Imports System.IO
Imports Microsoft.Office
Imports Microsoft.Office.Interop.Word
Imports System.Security
Imports Microsoft.Office.Interop
Imports System.Data.OleDb

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "AutoSave Manager"
    ' background autosave for Word Desktop
    ' launch autosave to Azure
    Private Shared Sub AutoSaveWordDocument(ByRef oWDoc As Microsoft.Office.Interop.Word.Document)
        ' Stays 0 when the track reference property is missing or not numeric, and the lookup
        ' below then runs with 0.
        Dim lTrackRef As Integer
        Dim RecordSFName As String = String.Empty
        Dim DocumentIsLocal As Boolean = False

        Try
            ' If FullName cannot be read, the document has no usable location and is skipped.
            RecordSFName = oWDoc.FullName
            DocumentIsLocal = IsLocal(RecordSFName, "WINWORD")
        Catch
            'check if document has a location
            Return
        End Try

        ' Only non-local documents are autosaved. Local ones are left untouched.
        If Not DocumentIsLocal Then
            ' if the document has been saved then don't do anything - 
            ' no data is out of date unless it has been saved
            Try
                ' if document is saved then dont do anything
                If oWDoc.Saved Then
                    ' If reading Saved throws, execution goes on to Save, which returns if the
                    ' document is gone.
                    Exit Sub
                End If
            Catch ex As Exception
                'document already closed? just exit out
            End Try
            Try
                ' The document is written to disk before hashing so that GetHash reads the current
                ' content.
                oWDoc.Save()
            Catch
                'document already closed? just exit out
                Return
            End Try

            Dim DocHash() As Byte = New Byte() {}
            Try
                ' get document hash 
                DocHash = GetHash(RecordSFName)
                ' A match ends autosave. Under PromptOnAllDocuments the document is still flagged
                ' unsaved so Word prompts on close. An exception here falls through to the backup
                ' step.
                If CheckPathHash(RecordSFName, DocHash) Then
                    ' check if document corresponds to a track reference
                    ' if it corresponds to a track reference, ensure close is prompted on exit
                    If KHCaseDocs.CaseDoc.AutoSave = KHCaseDocs.CaseDoc.AutoSaveSettings.PromptOnAllDocuments Then
                        oWDoc.Saved = False
                    End If
                    Exit Sub
                End If

            Catch
                ' document does not relate to a track reference - exit saving procedure
            End Try

            ' backup the file to temp and perform save
            Dim backupfilename As String = String.Empty
            Try
                backupfilename = CreateAutoSaveBackup(RecordSFName)
            Catch
                backupfilename = String.Empty
            End Try

            ' if a backup couldn't be created (read only location / deselecting auto save etc.)
            ' still ensure that close prompt occurs and exit saving function
            If String.IsNullOrEmpty(backupfilename) Then
                ' Marking the document unsaved keeps the close prompt as the user's fallback
                ' whenever autosave cannot finish.
                Try
                    oWDoc.Saved = False
                Catch
                    ' document is open though cannot be written to - fail gracefully
                End Try
                Exit Sub
            End If

            ' stop automatic save reset setting - track ref & version number have already been stored
            If KHCaseDocs.CaseDoc.AutoSave = KHCaseDocs.CaseDoc.AutoSaveSettings.PromptOnAllDocuments Then
                Try
                    oWDoc.Saved = False
                Catch
                    ' document is open though cannot be written to - fail gracefully
                End Try
                Exit Sub
            End If

            ' acquire custom document property details - track reference and version number
            Dim OfficeCustomDocProps As Object = Nothing
            Dim OfficeCustomDocProp As Object = Nothing
            Try
                OfficeCustomDocProps = oWDoc.CustomDocumentProperties
                OfficeCustomDocProp = OfficeCustomDocProps.Item("EvlavelTrackReference")
                ' The value is assigned to an Integer, so a non-numeric stored value throws here
                ' and leaves lTrackRef at 0.
                lTrackRef = OfficeCustomDocProp.Value
            Catch
                ' no track reference custom document property is stored - document is not alerted to a certain track ref in Evlavel and does not need saving
            Finally
                ' The property is released before the collection it came from.
                If Not OfficeCustomDocProp Is Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(OfficeCustomDocProp)
                    Catch hex As Exception
                    End Try
                    OfficeCustomDocProp = Nothing
                End If
                If Not OfficeCustomDocProps Is Nothing Then
                    Try
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(OfficeCustomDocProps)
                    Catch hex As Exception
                    End Try
                    OfficeCustomDocProps = Nothing
                End If
            End Try

            ' ensure user is logged on 
            If String.IsNullOrEmpty(ComponentLogon.LogonHandler.sHandler) Then
                Try
                    oWDoc.Saved = False
                Catch
                    ' document is open though cannot be written to - fail gracefully
                End Try
                Exit Sub
            End If

            ' locate unique reference to dat / case using track reference - these links are static even if the file name of the document is renamed
            Dim khdat As GalvoNix.KHData = Nothing
            Dim dat_ds As DataSet = Nothing
            Dim ServerUpdateFileName As String = Nothing
            Dim lDATIndex As Integer
            Dim lDatVersion As Integer

            Try
                khdat = New GalvoNix.KHData
                If khdat Is Nothing Then
                    Try
                        oWDoc.Saved = False
                    Catch
                        ' document is open though cannot be written to - fail gracefully
                    End Try
                    Exit Sub
                End If

                ' A non-zero KHErrorCode means the data object cannot be used, so no lookup is
                ' tried.
                If khdat.KHErrorCode <> 0 Then
                    Try
                        oWDoc.Saved = False
                    Catch
                        ' document is open though cannot be written to - fail gracefully
                    End Try
                    Exit Sub
                End If

                Dim TrackReferenceParameter As New OleDbParameter("TrackReference", OleDbType.Integer)
                TrackReferenceParameter.Value = lTrackRef
                Dim VersionParameter As New OleDbParameter("Version", OleDbType.Integer)
                VersionParameter.Value = 0
                Dim parameters() As OleDbParameter = {TrackReferenceParameter, VersionParameter}
                ' Version is always passed as 0. With no row in the first table, Rows(0) throws
                ' and the Catch marks the document unsaved.
                dat_ds = khdat.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", parameters, False)
                With dat_ds.Tables(0).Rows(0)
                    ServerUpdateFileName = .Item("FilePath").ToString.Trim
                    ' The DAT index is the track reference itself.
                    lDATIndex = lTrackRef
                    ' The document is stamped with the next version, so a RetrievedVersion of 4 is
                    ' written as "5".
                    lDatVersion = .Item("RetrievedVersion")
                End With

            Catch
                Try
                    oWDoc.Saved = False
                Catch
                    ' document is open though cannot be written to - fail gracefully
                End Try
                Exit Sub
            Finally
                ' This Finally also runs on the Exit Sub paths above, so the dataset and data
                ' object are disposed on every exit.
                If Not dat_ds Is Nothing Then
                    Try
                        dat_ds.Dispose()
                    Catch
                        'already disposed or does not need disposing
                    End Try
                    dat_ds = Nothing
                End If
                If Not khdat Is Nothing Then
                    Try
                        khdat.Dispose()
                    Catch
                        'already disposed or does not need disposing
                    End Try
                    khdat = Nothing
                End If
            End Try

            ' if there is no server update filename then do not update document - original document already saved via backup file
            If String.IsNullOrEmpty(ServerUpdateFileName) Then
                Try
                    oWDoc.Saved = False
                Catch
                    ' document is open though cannot be written to - fail gracefully
                End Try

            Else
                'update file in location - save doc and copy over to the filepath
                Try
                    'update file in location - save doc and copy over to the filepath
                    Dim blnSaved As Boolean = False

                    'if document version number changes so does space version number
                    OfficeCustomDocProps = Nothing
                    ' OfficeCustomDocProp was cleared in the earlier Finally, so the Nothing
                    ' checks below can tell a missing property from a found one.
                    Try
                        OfficeCustomDocProps = oWDoc.CustomDocumentProperties
                        Try
                            OfficeCustomDocProp = OfficeCustomDocProps.Item("EvlavelTrackReference")
                        Catch
                        End Try
                        If OfficeCustomDocProp Is Nothing Then
                            Try
                                OfficeCustomDocProp = OfficeCustomDocProps.Add(Name:="EvlavelTrackReference", LinkToContent:=False,
                                                                              Type:=Core.MsoDocProperties.msoPropertyTypeString, Value:=lDATIndex.ToString)
                            Catch
                            End Try
                        Else
                            OfficeCustomDocProp.Value = lDATIndex.ToString
                        End If
                        Try
                            ' Released and cleared before the version lookup so that the next
                            ' Nothing check does not see the track reference property.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(OfficeCustomDocProp)
                            OfficeCustomDocProp = Nothing
                        Catch
                        End Try
                        Try
                            OfficeCustomDocProp = OfficeCustomDocProps.Item("EvlavelVersionNumber")
                        Catch
                        End Try
                        If OfficeCustomDocProp Is Nothing Then
                            Try
                                OfficeCustomDocProp = OfficeCustomDocProps.Add(Name:="EvlavelVersionNumber", LinkToContent:=False,
                                                                              Type:=Core.MsoDocProperties.msoPropertyTypeString, Value:=(lDatVersion + 1).ToString)
                            Catch
                            End Try
                        Else
                            OfficeCustomDocProp.Value = (lDatVersion + 1).ToString
                        End If
                        Try
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(OfficeCustomDocProp)
                            OfficeCustomDocProp = Nothing
                        Catch
                        End Try
                    Catch
                    Finally
                        If Not OfficeCustomDocProp Is Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(OfficeCustomDocProp)
                            Catch hex As Exception
                            End Try
                            OfficeCustomDocProp = Nothing
                        End If
                        If Not OfficeCustomDocProps Is Nothing Then
                            Try
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(OfficeCustomDocProps)
                            Catch hex As Exception
                            End Try
                            OfficeCustomDocProps = Nothing
                        End If
                    End Try

                    ' WA-262 proof reading fields (spelling and grammar)
                    Try
                        ' Fields in headers, footers and other non-main stories are chained
                        ' through NextStoryRange. Each linked range is updated in turn.
                        For Each storyRange As Object In oWDoc.StoryRanges
                            storyRange.Fields.Update()
                            If storyRange.StoryType <> WdStoryType.wdMainTextStory Then
                                ' Update/Change the field in all story ranges
                                Do While storyRange.NextStoryRange IsNot Nothing
                                    storyRange = storyRange.NextStoryRange
                                    storyRange.Fields.Update()
                                    oWDoc.Saved = False
                                Loop
                            End If
                        Next
                    Catch
                    End Try

                    ' Saved after the property stamping and field updates so the file copied below
                    ' holds them.
                    oWDoc.Save()
                    Try
                        ' If this copy fails, nothing is uploaded and the outer Catch leaves the
                        ' document unsaved.
                        File.Copy(RecordSFName, backupfilename, True)
                    Catch
                        'file copy error
                        Throw
                    End Try

                    ' The backup copy is uploaded, not RecordSFName itself. blnSaved starts False
                    ' and alone decides whether the document is marked unsaved or the backup is
                    ' removed.
                    GarlaZo.NetworkSecurity.FileSaveNewVersion(lTrackRef, ServerUpdateFileName, backupfilename, ComponentLogon.LogonHandler.sHandler, "Auto Saved for " &
                                        ComponentLogon.LogonHandler.sHandler, blnSaved)
                    If Not blnSaved Then
                        Try
                            oWDoc.Saved = False
                        Catch
                            ' document is open though cannot be written to - fail gracefully
                        End Try
                    Else

                        Try
                            ' Attributes are reset first so that a read-only backup can still be
                            ' deleted. The backup is removed only after a successful upload and is
                            ' kept on every failure path.
                            File.SetAttributes(backupfilename, FileAttributes.Normal)
                        Catch
                        End Try
                        Try
                            File.Delete(backupfilename)
                        Catch
                        End Try

                    End If

                Catch
                    ' Any failure in stamping, saving or uploading that is not caught inside ends
                    ' here and leaves the document unsaved.
                    Try
                        oWDoc.Saved = False
                    Catch
                        ' document is open though cannot be written to - fail gracefully
                    End Try
                End Try
            End If

        Else
            'not saved to the network or locally - do not need to update document
        End If

    End Sub

#End Region

End Class
