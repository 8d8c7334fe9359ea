' Resolves an Outlook item to an SMTP address string, and stops a Windows Forms retry timer once
' its attempts run out. For a MailItem, GetSMTPAddress returns the sender's address. For a
' Recipient, it returns the recipient's address. For a ReportItem, it works out the failed
' recipient from the report's properties, then from matching mail in SentItemsFolder, then from
' the report body text. Nearly every COM access sits in its own Try block that swallows errors, so
' a failure falls through to the next strategy and the function ends with an empty string instead
' of throwing. dtRetrySaveFile_Tick reads a RetryCopy from the timer's Tag and shuts the timer
' down when the Tag holds none or the attempt count passes ten.
Option Explicit On

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports DalvaNia.Classes
Imports DalvaNia.BL.OutlookEventHandlers

Namespace BL
    Partial Friend Class OutlookCode

        ''' <summary>
        ''' Returns a bare SMTP address, or String.Empty when none can be found; callers can test
        ''' the result for emptiness and need no exception handling. The function calls itself on
        ''' each Recipient of a sent mail while it resolves a report, so that search reuses the
        ''' Recipient branch.
        ''' </summary>
        Public Shared Function GetSMTPAddress(olITEM As Object) As String
            Dim PR_SMTP_ADDRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"
            Dim smtpAddress As String = String.Empty

            ' A Nothing item short-circuits to an empty result before any COM call is made.
            If olITEM Is Nothing Then
                Return String.Empty
            Else
                Dim mail As Outlook.MailItem = Nothing
                Dim addrEntry As Outlook.AddressEntry = Nothing

                Try
                    mail = TryCast(olITEM, Outlook.MailItem)
                Catch ex As System.Exception
                End Try

                If mail IsNot Nothing Then
                    Dim senderType As String = String.Empty
                    Try
                        ' The sender type is compared as text. If reading it fails, the type stays
                        ' empty and the mail is handled like a non-Exchange sender.
                        senderType = mail.SenderEmailType.ToString()
                    Catch
                    End Try

                    ' For an "EX" sender the address entry is resolved further down. For any other
                    ' type, SenderEmailAddress is taken as is and must contain "@" to be returned.
                    If senderType = "EX" Then
                        Try
                            addrEntry = mail.Sender
                        Catch
                        End Try
                    ElseIf mail IsNot Nothing Then
                        Try
                            smtpAddress = mail.SenderEmailAddress.ToString()
                        Catch
                        End Try
                    End If

                    If addrEntry Is Nothing Then
                        If smtpAddress.IndexOf("@") > -1 Then
                            Return smtpAddress
                        Else
                            Return String.Empty
                        End If
                    ElseIf addrEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Or addrEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then
                        Dim exUser As Outlook.ExchangeUser = Nothing
                        Try
                            exUser = addrEntry.GetExchangeUser()
                        Catch
                        End Try
                        If exUser IsNot Nothing Then
                            Try
                                ' The Finally block runs even after this Return, so the
                                ' ExchangeUser COM object is released whether PrimarySmtpAddress
                                ' succeeds or throws.
                                Return exUser.PrimarySmtpAddress
                            Catch
                                smtpAddress = String.Empty
                            Finally
                                If exUser IsNot Nothing Then
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(exUser)
                                    Catch
                                    End Try
                                    exUser = Nothing
                                End If
                            End Try
                            ' This is reached only when reading PrimarySmtpAddress threw, so the
                            ' result is empty.
                            Return smtpAddress
                        Else
                            Return String.Empty
                        End If
                    Else
                        Try
                            smtpAddress = mail.SenderEmailAddress.ToString()
                        Catch
                        End Try
                        If smtpAddress.IndexOf("@") > -1 Then
                            Return smtpAddress
                        Else
                            Return String.Empty
                        End If
                    End If
                ElseIf TypeOf olITEM Is Outlook.Recipient Then
                    ' A Recipient item is resolved here. Any other kind of item goes on to the
                    ' report handling below.
                    Dim recip As Outlook.Recipient = Nothing
                    Try
                        recip = TryCast(olITEM, Outlook.Recipient)
                    Catch
                    End Try
                    If recip IsNot Nothing Then
                        ' Resolution of the Recipient is handed to GetRecipientSMTPAddress. If the
                        ' cast gave Nothing, the empty initial value is returned.
                        smtpAddress = GetRecipientSMTPAddress(recip)
                    End If
                    Return smtpAddress
                Else
                    If addrEntry Is Nothing Then
                        Dim report As Outlook.ReportItem = Nothing
                        ' Items that are neither mail, recipient nor report skip this block and
                        ' end with an empty result.
                        report = TryCast(olITEM, Outlook.ReportItem)
                        If report IsNot Nothing Then
                            Dim recipientAddress As String = String.Empty
                            Dim sentFolder As Outlook.MAPIFolder
                            Dim reportBody As String = String.Empty
                            ' The Sent Items folder is a shared member of this partial class. It
                            ' is read here before any of the report's own properties.
                            sentFolder = SentItemsFolder
                            Dim sentMail As Outlook.MailItem
                            Dim itemIndex As Integer
                            Dim reportCreated As DateTime
                            Dim conversationID As String = String.Empty
                            Dim conversationTopic As String = String.Empty

                            Try
                                reportCreated = report.CreationTime
                            Catch
                                ' If the creation time cannot be read, today's date is used as the
                                ' anchor for the three-day window in both Sent Items passes.
                                reportCreated = DateTime.Today
                            End Try

                            Dim found As Boolean
                            Dim propAccessor As Outlook.PropertyAccessor

                            Try
                                ' An empty conversation ID or topic switches off the matching Sent
                                ' Items pass, because each pass first checks for a non-empty
                                ' value.
                                conversationID = report.ConversationID
                            Catch ex As System.Exception
                                conversationID = String.Empty
                            End Try
                            Try
                                conversationTopic = report.ConversationTopic
                            Catch ex As System.Exception
                                conversationTopic = String.Empty
                            End Try
                            Try
                                ' The body text is the reference that every candidate address is
                                ' checked against, and it is also the last place an address is
                                ' parsed from.
                                reportBody = CheckString(report.Body)
                            Catch ex As System.Exception
                            End Try
                            Try
                                report.Save()
                            Catch ex As System.Exception
                            End Try

                            propAccessor = Nothing
                            Try
                                propAccessor = report.PropertyAccessor
                            Catch
                            End Try
                            If propAccessor IsNot Nothing Then
                                Try
                                    If String.IsNullOrEmpty(recipientAddress) Then
                                        ' Two properties are tried in turn. The second is read
                                        ' only when the first gives text without "@".
                                        recipientAddress = GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/proptag/0x0C1F001F")
                                        If recipientAddress.IndexOf("@") < 0 Then
                                            recipientAddress = GetStringProperty(propAccessor, "http://schemas.microsoft.com/mapi/proptag/0x5D01001F")
                                        End If
                                        If reportBody.IndexOf("@") > -1 AndAlso reportBody.IndexOf(recipientAddress, 0, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                                            recipientAddress = String.Empty
                                        End If
                                    End If
                                Catch
                                Finally
                                    ' The PropertyAccessor is released in Finally so the COM
                                    ' reference is freed even when a property read throws.
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(propAccessor)
                                    Catch
                                    End Try
                                End Try
                                propAccessor = Nothing
                            End If

                            ' The Sent Items search runs only when the report's own properties
                            ' gave no usable address.
                            If String.IsNullOrEmpty(recipientAddress) Then
                                found = False
                                ' Outlook Items collections are 1-based, so the scan walks indexes
                                ' from Count down to 1.
                                itemIndex = sentFolder.Items.Count
                                If Not String.IsNullOrEmpty(conversationID) Then
                                    Do While itemIndex > 0
                                        sentMail = Nothing
                                        Try
                                            sentMail = TryCast(sentFolder.Items(itemIndex), Outlook.MailItem)
                                        Catch
                                        End Try
                                        If sentMail IsNot Nothing Then
                                            Dim sentDate As DateTime
                                            Dim isValid As Boolean
                                            Dim sentConversationID As String = String.Empty
                                            isValid = True
                                            Try
                                                sentDate = sentMail.SentOn
                                            Catch
                                                isValid = False
                                            End Try
                                            Try
                                                sentConversationID = sentMail.ConversationID
                                                If String.IsNullOrEmpty(sentConversationID) Then
                                                    isValid = False
                                                End If
                                            Catch ex As System.Exception
                                                isValid = False
                                            End Try
                                            If isValid Then
                                                ' The first readable sent mail dated more than three
                                                ' days before the report ends the scan. For example,
                                                ' DateDiff of 5 days sets the index to 0, the
                                                ' decrement makes it -1, and the loop exits.
                                                If DateDiff(DateInterval.Day, sentDate, reportCreated) > 3 Then
                                                    itemIndex = 0
                                                ElseIf conversationID.IndexOf(sentConversationID) > -1 Then
                                                    For recipIndex As Integer = 1 To sentMail.Recipients.Count
                                                        Try
                                                            ' This recursive call passes a Recipient, so it goes
                                                            ' through the Recipient branch above, not the report
                                                            ' logic.
                                                            recipientAddress = GetSMTPAddress(sentMail.Recipients(recipIndex))
                                                            If reportBody.IndexOf(recipientAddress) > -1 Then
                                                                found = True
                                                                Exit For
                                                            End If
                                                        Catch
                                                        End Try
                                                    Next
                                                    If found Then
                                                        Exit Do
                                                    End If
                                                End If
                                            End If
                                        End If
                                        itemIndex -= 1
                                    Loop
                                End If

                                ' The second pass repeats the same backward scan and three-day
                                ' cut-off, but matches on an exactly equal conversation topic.
                                If Not found Then
                                    itemIndex = sentFolder.Items.Count
                                    If Not String.IsNullOrEmpty(conversationTopic) Then
                                        Do While itemIndex > 0
                                            sentMail = Nothing
                                            Try
                                                sentMail = TryCast(sentFolder.Items(itemIndex), Outlook.MailItem)
                                            Catch
                                            End Try
                                            If sentMail IsNot Nothing Then
                                                Dim sentDate As DateTime
                                                Dim isValid As Boolean
                                                Dim sentTopic As String = String.Empty
                                                isValid = True
                                                Try
                                                    sentDate = sentMail.SentOn
                                                Catch
                                                    isValid = False
                                                End Try
                                                Try
                                                    sentTopic = sentMail.ConversationTopic
                                                    If String.IsNullOrEmpty(sentTopic) Then
                                                        isValid = False
                                                    End If
                                                Catch ex As System.Exception
                                                    isValid = False
                                                End Try
                                                If isValid Then
                                                    If DateDiff(DateInterval.Day, sentDate, reportCreated) > 3 Then
                                                        itemIndex = 0
                                                    ElseIf conversationTopic = sentTopic Then
                                                        For recipIndex As Integer = 1 To sentMail.Recipients.Count
                                                            Try
                                                                recipientAddress = GetSMTPAddress(sentMail.Recipients(recipIndex))
                                                                If reportBody.IndexOf(recipientAddress) > -1 Then
                                                                    found = True
                                                                    Exit For
                                                                End If
                                                            Catch
                                                            End Try
                                                        Next
                                                        If found Then
                                                            Exit Do
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            itemIndex -= 1
                                        Loop
                                    End If
                                End If
                                ' Without a match, recipientAddress still holds whatever the last
                                ' recipient checked resolved to. Clearing it here makes the body
                                ' parsing below run.
                                If Not found Then
                                    recipientAddress = String.Empty
                                End If
                            End If

                            If String.IsNullOrEmpty(recipientAddress) Then
                                ' The body is parsed as a last resort. A case-insensitive
                                ' "mailto:" is searched first, and the address is the text between
                                ' its seven characters and the next ">".
                                Dim startPos As Integer = reportBody.IndexOf("mailto:", 0, StringComparison.CurrentCultureIgnoreCase)
                                Dim endPos As Integer
                                If startPos > -1 Then
                                    endPos = reportBody.IndexOf(">", startPos + 7)
                                    ' For example, with "mailto:" at index 10 and ">" at index 22,
                                    ' the substring starts at 17 and is 5 characters long. A ">"
                                    ' right after the prefix gives length 0 and is rejected.
                                    If endPos > -1 AndAlso endPos - startPos - 7 > 0 Then
                                        Try
                                            recipientAddress = reportBody.Substring(startPos + 7, endPos - startPos - 7)
                                        Catch
                                        End Try
                                    End If
                                Else
                                    ' The "to:" form is tried only when no "mailto:" exists. The
                                    ' text taken starts four characters after the match, skipping
                                    ' "to:" and one more character, and runs up to the next space
                                    ' found from three characters after the match.
                                    startPos = reportBody.IndexOf("to:", 0, StringComparison.CurrentCultureIgnoreCase)
                                    If startPos > -1 Then
                                        endPos = reportBody.IndexOf(" ", startPos + 3)
                                        If endPos > -1 AndAlso endPos - startPos - 4 > 0 Then
                                            Try
                                                recipientAddress = reportBody.Substring(startPos + 4, endPos - startPos - 4)
                                            Catch
                                            End Try
                                        End If
                                    End If
                                End If
                            End If

                            ' An empty result here falls through to the code below instead of
                            ' returning.
                            If Not String.IsNullOrEmpty(recipientAddress) Then
                                Return recipientAddress
                            End If
                        End If
                    End If

                    If addrEntry IsNot Nothing Then
                        Dim entryAccessor As Outlook.PropertyAccessor = Nothing
                        Dim entrySmtp As String = String.Empty
                        If addrEntry.PropertyAccessor IsNot Nothing Then
                            Try
                                entryAccessor = addrEntry.PropertyAccessor
                            Catch
                            End Try
                            If entryAccessor IsNot Nothing Then
                                Try
                                    entrySmtp = GetStringProperty(entryAccessor, PR_SMTP_ADDRESS)
                                Catch
                                    entrySmtp = String.Empty
                                End Try
                                Try
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(entryAccessor)
                                Catch
                                End Try
                                entryAccessor = Nothing
                            End If
                        End If

                        If entrySmtp.IndexOf("@") < 0 Then
                            If addrEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Or addrEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then
                                Dim entryUser As Outlook.ExchangeUser = Nothing
                                Try
                                    entryUser = addrEntry.GetExchangeUser()
                                Catch
                                End Try
                                If entryUser IsNot Nothing Then
                                    Try
                                        Return entryUser.PrimarySmtpAddress
                                    Catch
                                        smtpAddress = String.Empty
                                    Finally
                                        If entryUser IsNot Nothing Then
                                            Try
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(entryUser)
                                            Catch
                                            End Try
                                            entryUser = Nothing
                                        End If
                                    End Try
                                    Return smtpAddress
                                End If
                                Return String.Empty
                            End If
                        Else
                            Return entrySmtp
                        End If
                    End If

                    ' Every path that found no address ends here with an empty string.
                    Return String.Empty
                End If
            End If
        End Function

        ''' <summary>
        ''' Tick handler for a retry timer. On each tick it checks whether the timer should keep
        ''' running, and when it should not, it detaches and stops the timer.
        ''' </summary>
        Private Sub dtRetrySaveFile_Tick(sender As System.Object, e As System.EventArgs)
            Dim timr As System.Windows.Forms.Timer = Nothing
            Dim rc As RetryCopy = Nothing

            Try
                timr = TryCast(sender, System.Windows.Forms.Timer)
            Catch
            End Try
            If timr IsNot Nothing Then
                Dim stopTimr As Boolean = False

                Try
                    ' The RetryCopy travels on the timer's Tag. A missing or different Tag object
                    ' counts as nothing left to retry.
                    rc = TryCast(timr.Tag, RetryCopy)
                Catch

                End Try
                If rc Is Nothing Then
                    stopTimr = True
                Else
                    ' The limit is strict. For example, an nAttempt of 10 keeps the timer running,
                    ' while 11 stops it.
                    If rc.nAttempt > 10 Then
                        stopTimr = True
                    End If
                End If

                If stopTimr Then
                    Try
                        ' In Visual Basic, a new delegate to the same method compares equal to the
                        ' one that was added, so this detaches the existing handler.
                        RemoveHandler timr.Tick, New System.EventHandler(AddressOf dtRetrySaveFile_Tick)
                    Catch
                    End Try

                    Try
                        timr.Interval = 1000000
                    Catch
                    End Try

                    Try
                        ' The timer is shut down in several separate steps: the interval is
                        ' raised, then the timer is stopped and disabled. Each step has its own
                        ' Try, so a failure in one step does not skip the rest.
                        timr.Stop()
                    Catch
                    End Try
                    Try
                        timr.Enabled = False
                    Catch
                    End Try

                    Try
                        timr = Nothing
                    Catch
                    End Try
                End If
            End If

        End Sub

    End Class


End Namespace
