' Collects the EntryIDs of mail items from an Outlook Items collection and passes them to
' ProcessMailFolderEntries, either directly or through a new STA thread. Items are read from the
' highest index downward. In periodic mode the scan stops at the first message older than the
' look-back window, or at the first one that already has a CaseReference. Each COM object fetched
' during the scan is released in a Finally block, so no Outlook reference is kept from one
' iteration to the next.
Imports System.Runtime.InteropServices.Marshal
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Threading

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' The three save flags are passed unchanged to ProcessMailFolderEntries. bPeriodically and
    ''' nGoBackMinutes only decide which items are collected, and oItems is never reassigned.
    ''' </summary>
    Public Sub ProcessMailFolderItems(ByRef oItems As Outlook.Items, bSaveCaseCode As Boolean, bSaveClientName As Boolean, bSaveCaseDescription As Boolean, bPeriodically As Boolean, nGoBackMinutes As Integer)

        Dim sEntryIDs As List(Of String) = Nothing
        Dim oItem As Object = Nothing
        Dim bAddThisItem As Boolean

        ' Start processing from the last index.
        If oItems Is Nothing OrElse oItems.Count = 0 Then
            Exit Sub
        End If
        ' Outlook collections are 1-based, so the loop runs from Count down to 1.
        Dim i As Integer = oItems.Count

        ' first ones are older
        sEntryIDs = New List(Of String)
        Try
            While i > 0
                oItem = Nothing
                Try
                    oItem = oItems.Item(i)

                    bAddThisItem = False
                    If Not bPeriodically Then
                        bAddThisItem = True
                    Else ' periodically selected

                        ' Nothing for a Date is its default value. Items that are not MailItem, or
                        ' whose SentOn cannot be read, keep that value and are skipped below.
                        Dim sentOnDate As Date = Nothing

                        Try
                            If TypeOf oItem Is Outlook.MailItem Then
                                sentOnDate = TryCast(oItem, Outlook.MailItem).SentOn
                            End If
                        Catch ex As Exception
                            sentOnDate = Nothing
                        End Try
                        If sentOnDate = Nothing Then
                            bAddThisItem = False
                        Else

                            ' With nGoBackMinutes = 60, a message sent 90 minutes ago gives a time
                            ' 30 minutes in the past, which is earlier than now, so the message is
                            ' out of range.
                            If sentOnDate.AddMinutes(nGoBackMinutes) < DateTime.Now Then
                                ' outside the appropriate date range
                                bAddThisItem = False
                                ' Setting i to 1 lets the decrement at the bottom of the loop
                                ' leave i at 0, which ends the scan after this item.
                                i = 1
                            Else
                                bAddThisItem = True
                                ' Messages younger than 10 minutes are added without a
                                ' CaseReference check. For example, one sent 5 minutes ago gives a
                                ' time 5 minutes in the future, which is not earlier than now.
                                If sentOnDate.AddMinutes(10) < DateTime.Now Then
                                    Dim oTempProps As Outlook.UserProperties = Nothing
                                    Dim oTempProp As Outlook.UserProperty = Nothing
                                    Try
                                        oTempProps = oItem.UserProperties
                                        Try
                                            oTempProp = oTempProps.Find("CaseReference")
                                            If oTempProp IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(oTempProp.Value)) Then
                                                'do not reprocess if a case is already assigned
                                                bAddThisItem = False
                                                ' This is the same early stop as above, so older
                                                ' items are not examined.
                                                i = 1 'abort the entire process
                                            End If
                                        Catch ex As Exception
                                            'do nothing
                                        Finally
                                            If oTempProp IsNot Nothing Then
                                                Try
                                                    ReleaseComObject(oTempProp)
                                                Catch ex As Exception
                                                End Try
                                                oTempProp = Nothing
                                            End If
                                        End Try

                                    Catch ex As Exception
                                    Finally
                                        If oTempProps IsNot Nothing Then
                                            ReleaseComObject(oTempProps)
                                        End If
                                        oTempProps = Nothing
                                    End Try

                                End If
                            End If
                        End If
                    End If
                    If bAddThisItem Then
                        ' If reading the item or its EntryID fails, the error goes to the empty
                        ' Catch below. That item is dropped and the loop moves on.
                        sEntryIDs.Add(oItem.EntryID)
                    End If

                Catch ex As Exception
                Finally
                    If oItem IsNot Nothing Then
                        Try
                            ReleaseComObject(oItem)
                        Catch ex As Exception
                        End Try
                        oItem = Nothing
                    End If
                End Try
                i -= 1
            End While
        Catch ex As Exception
        End Try

        ' An empty list dispatches nothing. The setting is compared with the exact string "True".
        If sEntryIDs.Count <= 0 Then
            'do nothing
        ElseIf BL.DavSettings.GetDavValue("TurnOffReprocessing") = "True" Then
            'call the main routine without threading, so that we can attempt to use the same Outlook instance for everything
            ProcessMailFolderEntries(TryCast(Me.HostApplication, Outlook.Application),
                                     sEntryIDs, bSaveCaseCode, bSaveClientName, bSaveCaseDescription)

        Else
            Dim oReprocessThread As Thread = Nothing
            Try

                ' The lambda captures sEntryIDs and the save flags. The thread is created here but
                ' is not started in this method.
                oReprocessThread = New Thread(Sub() ProcessMailFolderEntries(TryCast(Me.HostApplication, Outlook.Application), sEntryIDs, bSaveCaseCode, bSaveClientName, bSaveCaseDescription))

                ' Set thread state to ApartmentState.STA which is required for the clipboard-related
                ' methods to work.
                oReprocessThread.SetApartmentState(ApartmentState.STA)
                ' The thread is kept in moReprocessThreads only when g_rdSession is set. Otherwise
                ' the Finally block drops the only reference to it.
                If RedemptionCode.g_rdSession IsNot Nothing Then
                    moReprocessThreads.Add(oReprocessThread)
                End If
            Catch ex As Exception
            Finally
                oReprocessThread = Nothing

            End Try

        End If

    End Sub

End Class
