' Files sent Outlook mail against a case: a saved message file or a late-bound sent item is
' wrapped in an AttachmentObject and handed to DoAssignAttachments with a case reference and
' action code. Every path shares the Outlook application object objOutlookApp and the
' Globals.gbOffline flag, and it runs LoadDavSettings and then a database connection attempt
' before filing. The file-based path round-trips the file through .eml to .msg, opens it, restores
' the caller's body text, and afterwards moves the item into a Sent Items folder found by
' GetSentItemsFromRoot or into Deleted Items. The item-based path first pairs the item with a
' recent entry in EventHandler.moSentMessages by subject. ClearIllegalChars and CheckString clean
' text, and EmailNoLongerInProgress clears a row from a database tracking table.
#Region "Imports"

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows
Imports GalvoNix.KHData
Imports DalvaNia.My.Resources
Imports DalvaNia.wshForms
Imports KHConnectionChecker
Imports KHData.KHData
Imports KHFileShare.EvlavelCOMObjects.KHNative
Imports CalvoTo
Imports GarlaZo
Imports LorroRix
Imports KHSkins
Imports KHWPFMatSearch.ManualSearch
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports MsgReaderKH
Imports Newtonsoft.Json
Imports Outlook = Microsoft.Office.Interop.Outlook
#End Region 'Imports

Namespace BL
Partial Friend Class OutlookCode

#Region "Public Methods"

    ''' <summary>
    ''' Cleans the text through CheckString and then maps each character to either itself or an
    ''' underscore. It never drops a character, so the result has as many characters as the cleaned
    ''' input. For example "Re: a/b?" becomes "Re_ a_b_". A Nothing or empty input gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function ClearIllegalChars(subjectStr As String) As String

        subjectStr = CheckString(subjectStr)

        Dim retStr As String = ""
        For intChar As Integer = 0 To subjectStr.Length - 1
            Dim tempStr As String = subjectStr.Substring(intChar, 1)
            Select Case True
                Case tempStr >= "a" And tempStr <= "z"
                    retStr &= tempStr
                Case tempStr >= "A" And tempStr <= "Z"
                    retStr &= tempStr
                Case tempStr >= "0" And tempStr <= "9"
                    retStr &= tempStr
                Case tempStr = "."
                    retStr &= tempStr
                Case tempStr = "#"
                    retStr &= tempStr
                Case tempStr = "@"
                    retStr &= tempStr
                Case tempStr = "("
                    retStr &= tempStr
                Case tempStr = ")"
                    retStr &= tempStr
                Case tempStr = "["
                    retStr &= tempStr
                Case tempStr = "]"
                    retStr &= tempStr
                Case tempStr = " "
                    retStr &= tempStr
                ' Any single character found in this fixed list of apostrophe, hyphen, ampersand,
                ' equals sign, currency signs and accented letters is kept as well. Everything not
                ' matched by an earlier case falls through to the underscore.
                Case "'-&éáíóúâäàåçêëèïîìÄÅÉæÆôöòûùÿÖÜ€¢$£ð¥₧ŠšŽœŒžŸ¢£ÀÁÂÃÇÈÉÊËÌÍÎÏÐñÑÒÓÔÕÖØÙÚÛÜÝß=".IndexOf(tempStr) > -1
                    retStr &= tempStr
                Case Else
                    retStr &= "_"
            End Select
        Next

        Return retStr

    End Function

    ''' <summary>
    ''' Turns any object into a string that can be used further. Nothing and empty values become
    ''' String.Empty. If ToString or the conversion fails, the exception is swallowed and the value
    ''' is left empty. The text is then normalized, with String.Normalize defaulting to form C. If
    ''' normalization throws, the text is re-encoded instead, and if that throws too it becomes
    ''' empty. Any other failure is logged and gives "".
    ''' </summary>
    Private Shared Function CheckString(ByVal obj As Object) As String

        Dim sTempStr As String

        Try

            If obj Is Nothing Then
                Return String.Empty
            End If

            sTempStr = String.Empty
            Try
                ' obj is an Object here, so it is converted to String for the check. If the
                ' conversion throws, the inner Catch leaves sTempStr empty rather than aborting.
                If String.IsNullOrEmpty(obj) Then
                    Return String.Empty
                End If

                sTempStr = obj.ToString()
            Catch
            End Try

            Try
                If Not sTempStr.IsNormalized Then
                    sTempStr = sTempStr.Normalize
                End If
            Catch
                Try
                    ' Normalize throws on text it cannot process. Re-encoding through UTF-16 bytes
                    ' lets the encoder's fallback substitute what it cannot represent, which gives
                    ' a string that later string operations accept.
                    Dim SomeBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(sTempStr)
                    sTempStr = System.Text.Encoding.Unicode.GetString(SomeBytes)
                Catch
                    sTempStr = String.Empty
                End Try
            End Try

            Return sTempStr

        Catch ex As Exception
            Debug.DebugMessage(DebugLevels.DebugImportant, "Error in CheckString () :- " & ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Both the sender address and the sent timestamp are needed to identify the tracking row, so a
    ''' missing value means no work and no error. Every database failure is ignored, and the
    ''' connection object is always released in Finally.
    ''' </summary>
    Public Shared Sub EmailNoLongerInProgress(sSentBy As String, sSentStamp As String)

        If String.IsNullOrEmpty(sSentBy) = True Then
            ' Leave silently
            Return
        End If

        If String.IsNullOrEmpty(sSentStamp) = True Then
            ' Leave silently
            Return
        End If

        ' The XML literal holds a multi-line T-SQL batch with %01 and %02 placeholders. The DELETE
        ' runs through sp_executesql only when a user table named SentItemsInProgress exists, so
        ' databases without that table are left alone. The row must match the address exactly and
        ' match the timestamp after CONVERT to DATETIME, so sSentStamp has to be in a format SQL
        ' Server can parse.
        Dim sSQL As String = <String>
DECLARE @EmailAddress VARCHAR(255)
DECLARE @SentOn       DATETIME
DECLARE @NCOMMAND     NVARCHAR(2000)

SET @EmailAddress = '%01'
SET @SentOn = CONVERT(DATETIME, '%02')

IF EXISTS
  (SELECT TOP 1 1
     FROM sys.objects [SO]
    WHERE [SO].[name] = 'SentItemsInProgress'
      AND [SO].[type] = 'U')
  BEGIN
    SET @NCOMMAND = N'
    DELETE [SIP]
      FROM [dbo].[SentItemsInProgress] [SIP]
     WHERE [SIP].[SentOn] = @SentOn
       AND [SIP].[EmailAddress] = @EmailAddress'

    EXEC sp_executesql @NCOMMAND,
                       N'@EmailAddress VARCHAR(255),
                         @SentOn DATETIME',
                       @EmailAddress,
                       @SentOn
  END</String>

        sSQL = sSQL.Replace("%01", sSentBy.Replace("'", "''"))
        sSQL = sSQL.Replace("%02", sSentStamp.Replace("'", "''"))

        Dim oKHData As GalvoNix.KHData = Nothing

        Try

            oKHData = DBManager.GetGalvoNixObject()

            oKHData.ExecuteStatement(sSQL, True)

        Catch
            ' Ignore silently
        Finally

            ' The object is first handed back to DBManager and then disposed. Each step has its
            ' own Try, so a failure in one does not skip the other.
            If oKHData IsNot Nothing Then

                Try

                    BL.DBManager.KillKHDataObject(oKHData)

                Catch
                    ' Silent E&OE
                End Try

                Try

                    oKHData.Dispose()

                Catch
                    ' Silent E&OE
                End Try

                oKHData = Nothing

            End If

        End Try

    End Sub

    ''' <summary>
    ''' Takes the path of a saved message file plus the intended body in HTML, RTF (as text and
    ''' bytes) and plain text. The item is filed only when a case number is given and the database
    ''' is reachable. bSuccess is set True only after DoAssignAttachments returns True, and it is
    ''' left unchanged on every early return. bDeleteAfterSubmit may be cleared on the way out.
    ''' </summary>
    Public Shared Sub HandleSentItem(sSentItem As String,
                                     sSentBy As String,
                                     sSentStamp As String,
                                     caseNumber As String,
                                     sActionCode As String,
                                     sHTMLBody As String,
                                     bRTFBody() As Byte,
                                     sRTFBody As String,
                                     sPlainTextBody As String,
                                     ByRef bSuccess As Boolean,
                                     ByRef bDeleteAfterSubmit As Boolean)

        Dim oMail As Outlook.MailItem = Nothing

        Try
            ' Added 2023-03-24, with .eml files the body and attachments
            ' are removed and not saved back into the file...
            ' ...so lets do some file conversion!
            Try
                ' File.Move throws when the destination already exists, so a leftover backup from
                ' an earlier run is removed first.
                If IO.File.Exists(sSentItem & ".old") Then
                    IO.File.Delete(sSentItem & ".old")
                End If

                ' The file is converted to .eml in its own folder, and the original is kept as
                ' path & ".old", so C:\t\a.msg gives C:\t\a.eml and C:\t\a.msg.old. The .eml is
                ' then converted back to a message file in the same folder. If that reverse
                ' conversion fails, the backup is renamed to the original name; otherwise the
                ' backup is deleted. Any exception here is ignored, and the file is opened as it
                ' stands.
                If LanneVan.Pose.ConvertToEML(sSentItem, Path.GetDirectoryName(sSentItem)).Response = LanneVan.Pose.ConverterResponse.ok Then
                    IO.File.Move(sSentItem, sSentItem & ".old")
                    If IO.File.Exists(sSentItem) = False Then
                        Dim convertResponse = LanneVan.Pose.ConvertToMSG(Path.Combine(Path.GetDirectoryName(sSentItem), Path.GetFileNameWithoutExtension(sSentItem) & ".eml"), Path.GetDirectoryName(sSentItem))

                        If convertResponse.Response <> LanneVan.Pose.ConverterResponse.ok Then
                            ' so we do not have the msg and the backup is still there
                            IO.File.Move(sSentItem & ".old", sSentItem)
                        Else
                            ' remove backup if succesfully converted
                            IO.File.Delete(sSentItem & ".old")
                        End If
                    End If
                End If
            Catch
            End Try

            ' OpenSharedItem opens the file as a MailItem. If it fails, oMail stays Nothing and
            ' the method returns without filing.
            oMail = objOutlookApp.Session.OpenSharedItem(sSentItem)
        Catch
        End Try

        If oMail Is Nothing Then
            Return
        End If

        Try

            Try
                ' The caller's body copies are written back, each only in the format the item
                ' actually uses and only when the text differs. Each format has its own Try, so
                ' one failure does not stop the others.
                If oMail.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                    If String.IsNullOrEmpty(sHTMLBody) = False Then
                        If oMail.HTMLBody <> sHTMLBody Then
                            oMail.HTMLBody = sHTMLBody
                        End If
                    End If
                End If
            Catch
            End Try

            Try
                If oMail.BodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
                    If String.IsNullOrEmpty(sRTFBody) = False Then
                        ' RTF is compared as text by decoding the item's RTF bytes as UTF-8, but
                        ' the replacement is written from the byte array bRTFBody.
                        If sRTFBody <> Encoding.UTF8.GetString(oMail.RTFBody) Then
                            oMail.RTFBody = bRTFBody
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            Try
                If oMail.BodyFormat = Outlook.OlBodyFormat.olFormatPlain Then
                    If String.IsNullOrEmpty(sPlainTextBody) = False Then
                        If sPlainTextBody <> oMail.Body Then
                            oMail.Body = sPlainTextBody
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            ' The Catch treats a failure to read SentOn as an encrypted mail. The user is told to
            ' file it manually, and the method returns with bSuccess unchanged; Finally still
            ' closes and releases oMail.
            Try
                ' Must do this otherwise error when calling InsertItem
                Dim dtTest As DateTime = oMail.SentOn
            Catch ' it is an encrypted email
                MsgBox("Please note that you are sending an encrypted e-mail" & vbCrLf & vbCrLf & "The system cannot automatically assign encrypted e-mails to Case" & vbCrLf & "Please go to your Sent Items and assign the item manually AFTER sending", MsgBoxStyle.Information, "Cannot automatically assign to Case")
                Return
            End Try

            Dim sCurrentAction As String = ""

            Try

                Dim attachmentObjects As List(Of AttachmentObject) = Nothing

                DavSettings.LoadDavSettings()

                ' With no action code given, "EMI" is used.
                If String.IsNullOrEmpty(sActionCode) = True Then
                    sActionCode = "EMI"
                End If

                If String.IsNullOrEmpty(caseNumber) = False Then

                    ' If the app is offline, the user may choose to reconnect, which clears the
                    ' flag. The connection attempt below can only set the flag, never clear it. So
                    ' a user who declines still ends at the Return, and a failed connection also
                    ' forces the Return.
                    If Globals.gbOffline = True Then
                        If MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & vbCrLf & vbCrLf & "Do you wish to connect to Evlavel now?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, "You are working Offline") = MsgBoxResult.Yes Then
                            Globals.gbOffline = False
                        End If
                    End If

                    If DBManager.OpenDBConnection = False Then
                        Globals.gbOffline = True
                    End If

                    If Globals.gbOffline = True Then
                        Return
                    Else
                        ' The mail is wrapped as the only entry of the fourth-argument list, with
                        ' empty lists for the next two. The parent window is Nothing, so the
                        ' Outlook active window handle is the owner passed along.
                        attachmentObjects = New List(Of AttachmentObject)
                        Dim attachObj As New AttachmentObject
                        attachObj.oMailItem = oMail
                        attachmentObjects.Add(attachObj)
                        Dim wpfParentWindow As System.Windows.Window = Nothing

                        Try
                            sCurrentAction = "DoAssignAttachments"
                            ' Everything after filing, including folder moves and bSuccess,
                            ' happens only when DoAssignAttachments returns True. sCurrentAction
                            ' is passed along and later shown in the log messages.
                            If DoAssignAttachments(wpfParentWindow, OLEWindow.GetHwnd(objOutlookApp.ActiveWindow), sSentItem, attachmentObjects, New List(Of AttachmentObject), New List(Of AttachmentObject), caseNumber, sActionCode, True, True, 1, sCurrentAction, bDeleteAfterSubmit) = True Then
                                Dim willGoErrorWithBodyChange As Boolean = False
                                ' The item goes to the default Sent Items folder unless a send-as
                                ' account with its own store is found below.
                                Dim moAssignFolder As Outlook.MAPIFolder = SentItemsFolder

                                Try
                                    ' When several accounts exist and the sender is not the user's
                                    ' own address, each account whose SMTP address matches the
                                    ' sender (ignoring case) is searched for a sent folder. The
                                    ' loop does not stop at the first match, so the last matching
                                    ' account with a sent folder wins.
                                    If objOutlookApp.Session.Accounts.Count > 1 Then
                                        If oMail.SenderEmailAddress.ToLower <> MyOwnEmailAddress().ToLower Then
                                            ' Then we're working with SendAs or something similar...
                                            For Each acct In objOutlookApp.Session.Accounts
                                                Dim actAcct As Outlook.Account = acct
                                                If actAcct.SmtpAddress.ToLower = oMail.SenderEmailAddress.ToLower Then
                                                    Dim storeRoot As Outlook.MAPIFolder = actAcct.DeliveryStore.GetRootFolder
                                                    ' Now we have the 'SendAs' account's root folder...
                                                    ' ...so we can find the Sent Folder Object!
                                                    Dim SentItemsFolderInAcct As Outlook.MAPIFolder = Nothing
                                                    ' Search for folder in above Store's Root Folder
                                                    SentItemsFolderInAcct = GetSentItemsFromRoot(storeRoot)
                                                    If SentItemsFolderInAcct IsNot Nothing Then
                                                        ' Success
                                                        moAssignFolder = SentItemsFolderInAcct
                                                    End If
                                                End If
                                            Next
                                        End If
                                    ElseIf objOutlookApp.Session.Accounts.Count = 1 Then ' We could have testing edge-case!
                                        ' If the sender button is visible then we have the case when
                                        ' Accounts.Count=1, but we know the object will throw an error
                                        ' the second time it changes the contents of the e-mail...
                                        ' ...which happens both when going from plain to rich, then
                                        ' generates a new short-lived .msg file to hand to Outlook to
                                        ' display, then this generates a new item, (duplicate internetArticleNumber)
                                        ' and we get an error when moving or saving the item!
                                        If objOutlookApp.Session.Accounts.Item(1).DisplayName.ToLower = "google workspace" Then
                                            ' Then we need to ignore this error and do not attempt to change the body.
                                            willGoErrorWithBodyChange = True
                                        End If
                                    End If
                                Catch
                                End Try

                                ' On the single-account case flagged above, delete-after-send is
                                ' turned off with a message. Because the parameter is ByRef, the
                                ' caller also sees False.
                                If willGoErrorWithBodyChange = True Then
                                    ' Give the user a warning if needed here!
                                    If bDeleteAfterSubmit = True Then
                                        MsgBox("Please note:" & vbCrLf & vbCrLf & "Google Workspace will not allow us to automatically delete emails after sending" & vbCrLf & vbCrLf & "This option will be ignored", MsgBoxStyle.Information, "Cannot delete after sending")
                                        bDeleteAfterSubmit = False
                                    End If
                                End If

                                ' The body is restored again after filing, before the item is
                                ' moved, using the same format-specific rules as above.
                                If oMail.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                                    If String.IsNullOrEmpty(sHTMLBody) = False Then
                                        If oMail.HTMLBody <> sHTMLBody Then
                                            oMail.HTMLBody = sHTMLBody
                                        End If
                                    End If
                                ElseIf oMail.BodyFormat = Outlook.OlBodyFormat.olFormatPlain Then
                                    If String.IsNullOrEmpty(sPlainTextBody) = False Then
                                        If oMail.Body <> sPlainTextBody Then
                                            oMail.Body = sPlainTextBody
                                        End If
                                    End If
                                ElseIf oMail.BodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
                                    If String.IsNullOrEmpty(sRTFBody) = False Then
                                        If sRTFBody <> Encoding.UTF8.GetString(oMail.RTFBody) Then
                                            oMail.RTFBody = bRTFBody
                                        End If
                                    End If
                                End If

                                ' With delete-after-send, the item goes to Deleted Items.
                                ' Otherwise it goes to moAssignFolder, except in the flagged case,
                                ' where it is not moved at all. Move failures are ignored.
                                If bDeleteAfterSubmit = True And willGoErrorWithBodyChange = False Then
                                    Try
                                        oMail.Move(DeletedItemsFolder)
                                    Catch ex As Exception

                                    End Try
                                Else
                                    Try
                                        ' Can happen if we get an error during body change for G-mail user!
                                        If willGoErrorWithBodyChange = False Then
                                            oMail.Move(moAssignFolder)
                                        End If
                                    Catch mvEx As Exception
                                    End Try
                                End If

                                ' After the move the body is checked once more and saved only when
                                ' it had to be changed. A failed Save is ignored.
                                If oMail.BodyFormat = Outlook.OlBodyFormat.olFormatHTML Then
                                    If String.IsNullOrEmpty(sHTMLBody) = False Then
                                        If oMail.HTMLBody <> sHTMLBody Then
                                            oMail.HTMLBody = sHTMLBody
                                            Try
                                                oMail.Save()
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    End If
                                ElseIf oMail.BodyFormat = Outlook.OlBodyFormat.olFormatPlain Then
                                    If String.IsNullOrEmpty(sPlainTextBody) = False Then
                                        If oMail.Body <> sPlainTextBody Then
                                            oMail.Body = sPlainTextBody
                                            Try
                                                oMail.Save()
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    End If
                                ElseIf oMail.BodyFormat = Outlook.OlBodyFormat.olFormatRichText Then
                                    If String.IsNullOrEmpty(sRTFBody) = False Then
                                        If sRTFBody <> Encoding.UTF8.GetString(oMail.RTFBody) Then
                                            oMail.RTFBody = bRTFBody
                                            Try
                                                oMail.Save()
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    End If
                                End If

                                ' Set even when the move or save above failed silently, since
                                ' those errors are swallowed.
                                bSuccess = True
                            End If
                        Catch ex As Exception
                            Debug.DebugMessage(DebugLevels.DebugImportant, "Info: HandleSentItem Error calling DoAssignAttachments" & vbCrLf & vbCrLf & sCurrentAction & vbCrLf & vbCrLf & ex.Message)
                        End Try

                    End If

                End If

                If attachmentObjects IsNot Nothing Then
                    attachmentObjects.Clear()
                    attachmentObjects = Nothing
                End If

            Catch ex As Exception
                Debug.DebugMessage(DebugLevels.DebugImportant, "Error in HandleSentItem" & vbCrLf & vbCrLf & "DoAssignAttachments Current Action: " & sCurrentAction & vbCrLf & vbCrLf & ex.Message)
            End Try

        Catch
        Finally
            ' Discards unsaved changes and fully releases the COM object whatever path was taken,
            ' including the early returns inside the outer Try.
            If oMail IsNot Nothing Then
                Try
                    oMail.Close(Outlook.OlInspectorClose.olDiscard)
                Catch
                End Try
                Try
                    Marshal.FinalReleaseComObject(oMail)
                Catch
                End Try
                oMail = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Depth-first search for the first folder whose name contains "sent" in any case, so "Sent
    ''' Items" and also "Unsent" match. The root is checked first, then each child by its 1-based
    ''' index, and each child's whole subtree is searched before its next sibling. For example, with
    ''' root "Mailbox" and children "Inbox" and "Sent Items", the subtree under Inbox is searched
    ''' first; Inbox is released, and then "Sent Items" is returned. It returns Nothing when nothing
    ''' matches or Folders.Count cannot be read.
    ''' </summary>
    Private Shared Function GetSentItemsFromRoot(ByVal oRoot As Outlook.MAPIFolder) As Outlook.MAPIFolder

        ' Fix Sent Items problem in outlook

        Dim oSentFolder As Outlook.MAPIFolder = Nothing

        Try

            If oRoot.Name.IndexOf("sent", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                Return oRoot
            End If

            Dim ll As Integer = 0
            Dim FOLDERCOUNT As Integer = 0

            Try
                FOLDERCOUNT = oRoot.Folders.Count
            Catch
            End Try

            ' ll is incremented before use, so the indices run from 1 to FOLDERCOUNT, matching
            ' Outlook's 1-based Folders collection.
            While ll < FOLDERCOUNT
                ll = ll + 1

                Dim oFolder As Outlook.MAPIFolder = Nothing

                Try

                    oFolder = oRoot.Folders(ll)

                    If oFolder.Name.IndexOf("sent", 0, StringComparison.InvariantCultureIgnoreCase) > -1 Then
                        Return oFolder
                    End If

                    oSentFolder = GetSentItemsFromRoot(oFolder)

                    ' A descendant matched, so the intermediate folder is released unless it is
                    ' itself the result. Folders whose subtree had no match are released in the
                    ' Else.
                    If oSentFolder IsNot Nothing Then
                        Try
                            If oSentFolder IsNot oFolder Then
                                Try
                                    Marshal.ReleaseComObject(oFolder)
                                Catch
                                End Try
                                oFolder = Nothing
                            End If
                            If oSentFolder IsNot Nothing Then
                                Return oSentFolder
                            End If
                        Catch
                        End Try
                    Else
                        Try
                            Marshal.ReleaseComObject(oFolder)
                        Catch
                        End Try
                        oFolder = Nothing
                    End If

                Catch
                    ' A folder that threw while being read or searched is released and the search
                    ' continues with the next sibling.
                    If oFolder IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(oFolder)
                        Catch
                        End Try
                        oFolder = Nothing
                    End If
                End Try

            End While

        Catch
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Files a late-bound sent item, which must expose Subject and DeleteAfterSubmit. The item is
    ''' filed only when a matching recent entry in EventHandler.moSentMessages supplies a case
    ''' reference. The action code is always "EMI", and the item is placed in the fifth-argument
    ''' list with no file path.
    ''' </summary>
    Public Shared Sub HandleSentRDOItem(ByVal orItem As Object)

        Dim sCurrentAction As String = ""

        Dim bDeleteAfterSubmit As Boolean = False

        Try

            Dim attachmentObjects As List(Of AttachmentObject) = Nothing

            DavSettings.LoadDavSettings()

            Dim noOfSentMessages As Integer = EventHandler.moSentMessages.Count
            Dim sent As SentMessage = Nothing

            ' Scans the pending list from its end, so the most recently added entry is checked
            ' first. The first entry whose subject equals the cleaned item subject is taken and
            ' removed. Matching entries more than 5 minutes from now, in either direction, are
            ' removed and skipped. After a match, later entries are no longer compared or removed.
            ' For example, with three entries scanned at indices 2, 1 and 0, where index 2 matches
            ' but is 7 minutes old and index 1 matches at 2 minutes, index 2 is removed and index
            ' 1 is used.
            While noOfSentMessages > 0
                Dim s As SentMessage = Nothing
                Try
                    s = EventHandler.moSentMessages.Item(noOfSentMessages - 1)
                Catch ex As Exception

                End Try
                If sent Is Nothing AndAlso s.sSubject = CheckString(orItem.Subject) Then
                    If Math.Abs(DateDiff(DateInterval.Minute, s.dSentOn, Date.Now)) > 5 Then
                        ' Remove it - though at this point we should bail out of this method ASAP anyway!
                        Try
                            EventHandler.moSentMessages.RemoveAt(noOfSentMessages - 1)
                        Catch

                        End Try
                        ' Continue While skips the decrement at the bottom of the loop, so the
                        ' counter is lowered here instead, exactly once per pass.
                        noOfSentMessages -= 1
                        Continue While
                    End If
                    sent = s
                    Try
                        EventHandler.moSentMessages.RemoveAt(noOfSentMessages - 1)
                    Catch

                    End Try
                End If
                noOfSentMessages -= 1

            End While

            If 1 Then

                ' Without a matching pending entry, caseRef stays empty and nothing is filed.
                Dim caseRef As String = String.Empty
                If Not sent Is Nothing Then
                    caseRef = sent.sCaseReference
                End If

                If String.IsNullOrEmpty(caseRef) = False Then

                    ' Same rule as in HandleSentItem: only a user who agrees to reconnect,
                    ' followed by a successful connection, gets past the Return.
                    If Globals.gbOffline = True Then
                        If MsgBox("You are not connected to Case. Please ensure that you are connected to your Network and that you have access to the Evlavel Case system." & vbCrLf & vbCrLf & "Do you wish to connect to Evlavel now?", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, "You are working Offline") = MsgBoxResult.Yes Then
                            Globals.gbOffline = False
                        End If
                    End If

                    If DBManager.OpenDBConnection = False Then
                        Globals.gbOffline = True
                    End If

                    If Globals.gbOffline = True Then
                        Return
                    Else
                        attachmentObjects = New List(Of AttachmentObject)
                        Dim attachObj As New AttachmentObject
                        attachObj.oRDOItem = orItem
                        attachmentObjects.Add(attachObj)
                        Dim wpfParentWindow As System.Windows.Window = Nothing

                        Try
                            sCurrentAction = "DoAssignAttachments"
                            If DoAssignAttachments(wpfParentWindow, OLEWindow.GetHwnd(objOutlookApp.ActiveWindow), String.Empty, Nothing, attachmentObjects, New List(Of AttachmentObject), caseRef, "EMI", True, True, 1, sCurrentAction, bDeleteAfterSubmit) = True Then

                                Try
                                    ' After a successful filing, the sent copy is deleted after
                                    ' sending only when bDeleteAfterSubmit is True.
                                    orItem.DeleteAfterSubmit = bDeleteAfterSubmit
                                Catch ex As Exception

                                End Try

                            End If
                        Catch ex As Exception
                            Debug.DebugMessage(DebugLevels.DebugImportant, "Info: HandleSentItem Error calling DoAssignAttachments" & vbCrLf & vbCrLf & sCurrentAction & vbCrLf & vbCrLf & ex.Message)
                        End Try

                    End If

                End If
            Else
                Debug.DebugMessage(DebugLevels.DebugImportant, "Info: HandleSentItem AutoSaveSent = False")
            End If

            ' The list only wraps the item; clearing it drops that reference once filing has
            ' finished.
            If attachmentObjects IsNot Nothing Then
                attachmentObjects.Clear()
                attachmentObjects = Nothing
            End If

        Catch ex As Exception
            Debug.DebugMessage(DebugLevels.DebugImportant, "Error in HandleSentItem" & vbCrLf & vbCrLf & "DoAssignAttachments Current Action: " & sCurrentAction & vbCrLf & vbCrLf & ex.Message)
        End Try

    End Sub

#End Region 'Public Methods

End Class
End Namespace
