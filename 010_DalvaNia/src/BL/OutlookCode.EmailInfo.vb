' Builds display strings for a mail item's sender and its To, CC and BCC recipients, each
' formatted as "Name <address>", and returns them through ByRef parameters. A Redemption RDO
' message is used when the caller supplies one, or when reading SentOn from the Outlook MailItem
' throws, in which case the message is fetched by EntryID and decrypted if its type is an
' encrypted one. Otherwise the Outlook object model is read directly. Each address source is
' accepted only when it contains "@", and FindEmailByName, GetSMTPAddress, MyOwnOutlookName and
' MyOwnEmailAddress act as fallbacks. COM objects this method obtains itself are released before
' it returns.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Namespace BL
    Partial Friend Class OutlookCode

        'parameters for GetEmailInfo are Outlook MailItem if exists, otherwise we had to get an RDO session and get it from there
        Public Shared Sub GetEmailInfo(ByRef oMailItem As Outlook.MailItem, ByRef oRDOItem As Object, ByRef sEmailAddress As String, ByRef sAddressTo As String, ByRef sCCTo As String, ByRef sBCCTo As String)
            ' Late-bound because RDO recipients come from an untyped Object collection, so Name,
            ' AddressEntry, Address and Type are resolved at run time.
            Dim Recipitem As Object
            ' All four outputs are cleared first, so every early Exit Sub returns empty strings
            ' rather than values left over from a previous call.
            sEmailAddress = String.Empty
            sAddressTo = String.Empty
            sCCTo = String.Empty
            sBCCTo = String.Empty
            ' True only when this method fetched the RDO message itself. It decides whether the
            ' RDO object is released here or left for the caller to release.
            Dim bOverriddenFromEncrypted As Boolean = False
            ' Three entry cases follow: no RDO item but a MailItem, where RDO is used only if
            ' Outlook cannot read the item; no RDO item and no MailItem, where nothing is filled
            ' in; or a caller-supplied RDO item, which is checked for readability.
            If oRDOItem Is Nothing Then
                'If we have no rdo item, try to sent up one from the email. We may need this to look up encrypted and certificate signed items.
                If Not oMailItem Is Nothing Then
                    ' A local alias of the caller's MailItem. Clearing it later drops only this
                    ' reference and does not release the Outlook object, which stays owned by the
                    ' caller.
                    Dim oMailItem_2 As Outlook.MailItem = oMailItem
                    ' Reading SentOn is a readability probe whose value is discarded. Only when it
                    ' throws does the code switch to an RDO message, so readable items take the
                    ' Outlook branch further down.
                    Try
                        ' ReSharper disable once UnusedVariable
                        Dim dSent = oMailItem_2.SentOn
                    Catch
                        If Not oRDOItem Is Nothing Then
                            Try
                                Marshal.FinalReleaseComObject(oRDOItem)
                            Catch
                            End Try
                            oRDOItem = Nothing
                        End If
                        Try
                            ' Uses the shared Redemption session to open the same message by its
                            ' Outlook EntryID. If this fails, oRDOItem stays Nothing and the
                            ' Outlook branch is used instead.
                            oRDOItem = RedemptionCode.g_rdSession.GetMessageFromID(oMailItem_2.EntryID)
                        Catch ex As Exception
                            'if we do not get a redemption item we'll just try and proceed without it.
                            'this is OK in many cases, although will not work for some encrypted items.
                            Debug.DebugMessage(2, "Handled Error in GetEmailInfo - get RDO Message from Outlook Entry ID - not fatal, processing will continue: " & ex.Message)
                        End Try
                        If Not oRDOItem Is Nothing Then
                            ' Marks the RDO object as created here, so it is released at the end
                            ' of the method and on the no-Sender exit.
                            bOverriddenFromEncrypted = True
                            ' TypeName gives the COM class name of the late-bound object, and the
                            ' check is case-insensitive. Any type whose name includes "encrypted"
                            ' is treated as needing decryption.
                            If TypeName(oRDOItem).ToString.ToLower.Contains("encrypted") Then
                                'this encrypted call may require user intervention.
                                Dim oNewRDOItem As Object = Nothing
                                Try
                                    ' Any failure to decrypt is swallowed and leaves oNewRDOItem
                                    ' as Nothing, so the encrypted object is kept and the SentOn
                                    ' probe below decides whether processing can go on.
                                    oNewRDOItem = oRDOItem.GetDecryptedMessage
                                Catch
                                End Try
                                ' The decrypted message replaces the encrypted one. The encrypted
                                ' object is released first so its COM reference is not leaked once
                                ' the variable is overwritten.
                                If Not oNewRDOItem Is Nothing Then
                                    Try
                                        Marshal.FinalReleaseComObject(oRDOItem)
                                    Catch
                                    End Try
                                    oRDOItem = oNewRDOItem
                                    oNewRDOItem = Nothing
                                End If
                                If oRDOItem Is Nothing Then
                                    Debug.DebugMessage(2, "Unable to process this message. See preceding errors. Handled by system (no error shown to user).")
                                    Exit Sub
                                End If
                            End If
                            ' A second readability probe, this time on the RDO object. On failure
                            ' the object is released and the method exits with empty outputs
                            ' rather than falling back to the Outlook branch.
                            Try
                                Dim dRDOSent As Date = oRDOItem.SentOn
                            Catch ex As Exception
                                Try
                                    Marshal.FinalReleaseComObject(oRDOItem)
                                Catch
                                End Try
                                oRDOItem = Nothing
                                Debug.DebugMessage(2, "Unable to process message. Error trying to get SentOn from retrieved RDO message: " & ex.Message)
                                Exit Sub
                            End Try
                        End If
                    End Try
                    ' Drops only the local alias; the caller's MailItem reference is unchanged.
                    oMailItem_2 = Nothing
                End If
            Else
                ' A caller-supplied RDO item that cannot report SentOn is released and cleared
                ' through the ByRef parameter, so the caller's variable becomes Nothing and all
                ' outputs stay empty.
                Try
                    Dim dRDOSent As Date = oRDOItem.SentOn
                Catch ex As Exception
                    Try
                        Marshal.FinalReleaseComObject(oRDOItem)
                    Catch
                    End Try
                    oRDOItem = Nothing
                    Debug.DebugMessage(2, "Unable to process message. Error trying to get SentOn from passed in RDO message: " & ex.Message)
                    Exit Sub
                End Try
            End If
            ' The sender parts are filled by whichever branch runs, RDO or Outlook, and combined
            ' into sEmailAddress only at the end.
            Dim sSenderEntryID As String = String.Empty
            Dim sSenderName As String = String.Empty
            Dim sSenderAddress As String = String.Empty
            ' RDO branch. It runs whenever an RDO object survived the checks above, and it then
            ' stops the Outlook branch from running, because that branch requires oRDOItem to be
            ' Nothing.
            If Not oRDOItem Is Nothing Then
                Try
                    ' A missing Sender object ends processing. The RDO object is released only if
                    ' this method created it, but the ByRef variable is cleared in both cases, so
                    ' a caller-supplied reference becomes Nothing without being released.
                    If oRDOItem.Sender Is Nothing Then
                        Try
                            If bOverriddenFromEncrypted Then
                                Marshal.FinalReleaseComObject(oRDOItem)
                            End If
                        Catch
                        End Try
                        oRDOItem = Nothing
                        Debug.DebugMessage(2, "Unable to process message. RDO Item does not have valid Sender object.")
                        Exit Sub
                    End If
                    ' Sender name comes from SenderName, with Sender.Name used only when
                    ' SenderName is empty or fails. Each read is wrapped separately so that one
                    ' failing property does not stop the rest.
                    Try
                        sSenderName = oRDOItem.SenderName
                    Catch ex As Exception
                        Debug.DebugMessage(2, "Unable to retrieve .SenderName from RDO Item - non fatal, handled error. Processing will continue: " & ex.Message)
                    End Try
                    ' Sender.Name is read only when SenderName produced nothing usable.
                    If String.IsNullOrEmpty(sSenderName) AndAlso Not oRDOItem.Sender Is Nothing Then
                        Try
                            sSenderName = oRDOItem.Sender.Name
                        Catch ex As Exception
                            Debug.DebugMessage(2, "Unable to retrieve .Sender.Name from RDO Item - non fatal, handled error. Processing will continue: " & ex.Message)
                        End Try
                    End If
                    If Not oRDOItem.Sender Is Nothing Then
                        Try
                            sSenderEntryID = oRDOItem.Sender.EntryID
                        Catch ex As Exception
                            Debug.DebugMessage(2, "Unable to retrieve .Sender.EntryID from RDO Item - non fatal, handled error. Processing will continue: " & ex.Message)
                        End Try
                    End If
                    ' Address sources are tried in order: SenderEmailAddress, then
                    ' Sender.SMTPAddress, then a lookup by sender name. A value without "@" (for
                    ' example an internal directory-style address) is discarded so the next source
                    ' is tried.
                    Try
                        sSenderAddress = oRDOItem.SenderEmailAddress
                    Catch ex As Exception
                        Debug.DebugMessage(2, "Unable to retrieve .SenderEmailAddress from RDO Item - non fatal, handled error. Processing will continue: " & ex.Message)
                    End Try
                    ' Clears a non-SMTP value so that the SMTPAddress fallback below is attempted.
                    If Not String.IsNullOrEmpty(sSenderAddress) Then
                        If sSenderAddress.IndexOf("@") < 0 Then
                            sSenderAddress = String.Empty
                        End If
                    End If
                    ' This read is not individually guarded, so a failure here is caught by the
                    ' enclosing handler and skips the remaining sender steps. The recipients loop
                    ' below still runs.
                    If String.IsNullOrEmpty(sSenderAddress) Then
                        sSenderAddress = oRDOItem.Sender.SMTPAddress
                        If Not String.IsNullOrEmpty(sSenderAddress) Then
                            If sSenderAddress.IndexOf("@") < 0 Then
                                sSenderAddress = String.Empty
                            End If
                        End If
                    End If
                    ' Last resort for the sender: resolve the display name to an address. If the
                    ' name is empty, the lookup result decides the outcome.
                    If String.IsNullOrEmpty(sSenderAddress) Then
                        Try
                            sSenderAddress = FindEmailByName(sSenderName)
                        Catch ex As Exception
                            Debug.DebugMessage(2, "Unable to use FindEmailByName for Sendername """ & sSenderName.ToString & """ - non fatal, handled error. Processing will continue: " & ex.Message)
                        End Try
                    End If
                Catch ex As Exception
                    Debug.DebugMessage(2, "Unable to process message. Error trying to get Sender from RDO message: " & ex.Message)
                End Try
                ' The recipients loop sits outside the sender handler, so recipients are still
                ' collected even when sender extraction failed partway.
                If Not oRDOItem.Recipients Is Nothing Then
                    ' Each recipient becomes one display entry, and the entry is appended to the
                    ' To, CC or BCC string according to its Type.
                    For Each Recipitem In oRDOItem.Recipients
                        Dim sRecipientName As String = String.Empty
                        Dim sRecipientAddress As String = String.Empty
                        Dim sRecipientEntryString As String = String.Empty
                        ' The name is read on its own, so a recipient whose address cannot be
                        ' resolved can still appear by name.
                        Try
                            sRecipientName = Recipitem.Name
                        Catch ex As Exception
                            Debug.DebugMessage(2, "Error trying to get name from RDO recipient - non fatal, processing will continue: " & ex.Message)
                        End Try
                        ' Address resolution order is AddressEntry.SMTPAddress, then
                        ' AddressEntry.Address, then the recipient's own Address, then its Name.
                        ' Each candidate except the Name must contain "@". Any exception inside
                        ' the AddressEntry stage is logged, and the later fallbacks still run.
                        Try
                            If Not Recipitem.AddressEntry Is Nothing Then
                                Try
                                    sRecipientAddress = Recipitem.AddressEntry.SMTPAddress
                                Catch ex As Exception
                                    Debug.DebugMessage(2, "Error trying to get AddressEntry.SMTPAddress from RDO recipient - non fatal, processing will continue: " & ex.Message)
                                End Try
                                ' Rejects values without "@" so that AddressEntry.Address gets a
                                ' chance.
                                If sRecipientAddress.IndexOf("@") < 0 Then
                                    sRecipientAddress = String.Empty
                                End If
                                ' Tried only when SMTPAddress gave no usable address; it is
                                ' checked again for "@" below.
                                If String.IsNullOrEmpty(sRecipientAddress) Then
                                    Try
                                        sRecipientAddress = Recipitem.AddressEntry.Address
                                    Catch ex As Exception
                                        Debug.DebugMessage(2, "Error trying to get AddressEntry.Address from RDO recipient - non fatal, processing will continue: " & ex.Message)
                                    End Try
                                End If
                                ' Turns Nothing into an empty string so the "@" check that follows
                                ' can run, then clears any value without "@".
                                If String.IsNullOrEmpty(sRecipientAddress) Then
                                    sRecipientAddress = String.Empty
                                Else
                                    If sRecipientAddress.IndexOf("@") < 0 Then
                                        sRecipientAddress = String.Empty
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            Debug.DebugMessage(2, "Error trying to get AddressEntry from RDO recipient - non fatal, processing will continue: " & ex.Message)
                        End Try
                        ' Tried only when the AddressEntry stage produced nothing, including when
                        ' AddressEntry was Nothing or threw.
                        If String.IsNullOrEmpty(sRecipientAddress) Then
                            Try
                                sRecipientAddress = Recipitem.Address
                            Catch ex As Exception
                                Debug.DebugMessage(2, "Error trying to get .Address from RDO recipient - non fatal, processing will continue: " & ex.Message)
                            End Try
                            If String.IsNullOrEmpty(sRecipientAddress) Then
                                sRecipientAddress = String.Empty
                            Else
                                If sRecipientAddress.IndexOf("@") < 0 Then
                                    sRecipientAddress = String.Empty
                                End If
                            End If
                        End If
                        ' The final fallback puts the display name in the address slot without an
                        ' "@" check, so the entry can read like "Sales <Sales>".
                        If String.IsNullOrEmpty(sRecipientAddress) Then
                            Try
                                sRecipientAddress = Recipitem.Name
                            Catch ex As Exception
                                Debug.DebugMessage(2, "Error trying to get .Name from RDO recipient - non fatal, processing will continue: " & ex.Message)
                            End Try
                        End If
                        If Not String.IsNullOrEmpty(sRecipientName) Then
                            sRecipientEntryString = sRecipientName
                        End If
                        ' Adds the space separator only when a name is already present, so an
                        ' address-only entry has no leading space.
                        If Not String.IsNullOrEmpty(sRecipientAddress) Then
                            If Not String.IsNullOrEmpty(sRecipientEntryString) Then
                                sRecipientEntryString &= " "
                            End If
                            sRecipientEntryString &= "<" & sRecipientAddress & ">"
                        End If
                        ' A failing Type read drops this recipient from all three lists, but the
                        ' loop still moves on to the next recipient.
                        Try
                            Select Case Recipitem.Type
                                Case 1 'to
                                    If String.IsNullOrEmpty(sAddressTo) Then
                                        sAddressTo = String.Empty
                                    Else
                                        sAddressTo &= "; "
                                    End If
                                    sAddressTo &= sRecipientEntryString
                                Case 2 'cc
                                    If String.IsNullOrEmpty(sCCTo) Then
                                        sCCTo = String.Empty
                                    Else
                                        sCCTo &= "; "
                                    End If
                                    sCCTo &= sRecipientEntryString
                                Case 3 'bcc
                                    If String.IsNullOrEmpty(sBCCTo) Then
                                        sBCCTo = String.Empty
                                    Else
                                        sBCCTo &= "; "
                                    End If
                                    sBCCTo &= sRecipientEntryString
                            End Select
                        Catch ex As Exception
                            Debug.DebugMessage(2, "Error trying to get .Type from RDO recipient - non fatal, processing will continue: " & ex.Message)
                        End Try

                    Next
                End If

            End If
            ' Outlook branch. It runs only when no RDO object is in use, which means the MailItem
            ' was readable or the RDO lookup failed, and a MailItem was actually supplied.
            If oRDOItem Is Nothing AndAlso Not oMailItem Is Nothing Then

                ' A local alias of the caller's MailItem. Some reads below go through oMailItem
                ' directly, and both refer to the same object.
                Dim oMailItem_1 As Outlook.MailItem = oMailItem
                Dim oTempRecipients As Outlook.Recipients = Nothing
                Try
                    ' Sender name priority: SentOnBehalfOfName, then SenderName, then the sending
                    ' account's current user when Sender is Nothing, then Sender.Name. Any
                    ' exception clears the name, and the later fallbacks may fill it in.
                    If Not String.IsNullOrEmpty(oMailItem_1.SentOnBehalfOfName) Then
                        sSenderName = oMailItem_1.SentOnBehalfOfName
                        If sSenderName.IndexOf("@") > -1 Then sSenderName = sSenderName.Substring(0, sSenderName.IndexOf("@"))
                        If sSenderName.IndexOf("<") > -1 Then sSenderName = sSenderName.Substring(0, sSenderName.IndexOf("<"))
                        sSenderName = sSenderName.Trim
                    ElseIf Not String.IsNullOrEmpty(oMailItem_1.SenderName) Then
                        sSenderName = oMailItem_1.SenderName
                    ElseIf oMailItem_1.Sender Is Nothing Then
                        Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Cannot process .Sender object. - non fatal, processing will continue.")
                        sSenderName = String.Empty
                        If Not oMailItem.SendUsingAccount Is Nothing Then
                            If Not oMailItem.SendUsingAccount.CurrentUser Is Nothing Then
                                If Not oMailItem.SendUsingAccount.CurrentUser.AddressEntry Is Nothing Then
                                    sSenderName = oMailItem.SendUsingAccount.CurrentUser.AddressEntry.Name
                                    If Not String.IsNullOrEmpty(sSenderName) Then
                                        Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Retrieved Sender Name from SendUsingAccount: " & sSenderName)
                                    Else
                                        Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Was unable to Retrieve Sender Name from SendUsingAccount")
                                    End If
                                End If
                            End If
                        Else
                            ' With no sending account available, the current Outlook user's name
                            ' is used.
                            sSenderName = MyOwnOutlookName()
                        End If
                    Else
                        ' The normal case: a populated Sender address entry supplies the name.
                        sSenderName = oMailItem_1.Sender.Name
                    End If
                Catch ex As Exception
                    Debug.DebugMessage(2, "Outlook MailItem, Cannot process .Sender object for Name. - non fatal, processing will continue: " & ex.Message)
                    sSenderName = String.Empty
                End Try
                ' A second attempt at SenderName when the name is still empty and Sender is
                ' Nothing. Exceptions here are swallowed silently.
                If String.IsNullOrEmpty(sSenderName) Then
                    Try
                        If oMailItem_1.Sender Is Nothing Then
                            sSenderName = oMailItem_1.SenderName
                            If Not String.IsNullOrEmpty(sSenderName) Then
                                Debug.DebugMessage(2, "Outlook MailItem, Unable to retrieve Sendername from .Sender. Got it from .Sendername: " & sSenderName)
                            Else
                                Debug.DebugMessage(2, "Outlook MailItem, Unable to retrieve Sendername from .Sender. Also unable to get it from .Sendername")
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
                ' Normalises Nothing to an empty string so later concatenation and ToString calls
                ' work on a real string.
                If String.IsNullOrEmpty(sSenderName) Then
                    sSenderName = String.Empty
                End If
                Try
                    If oMailItem_1.Sender Is Nothing Then
                        sSenderEntryID = String.Empty
                        If Not oMailItem.SendUsingAccount Is Nothing Then
                            If Not oMailItem.SendUsingAccount.CurrentUser Is Nothing Then
                                If Not oMailItem.SendUsingAccount.CurrentUser.AddressEntry Is Nothing Then
                                    sSenderEntryID = oMailItem.SendUsingAccount.CurrentUser.AddressEntry.ID
                                    If Not String.IsNullOrEmpty(sSenderEntryID) Then
                                        Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Retrieved AddressEntryID Name from SendUsingAccount: " & sSenderEntryID)
                                    Else
                                        Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Was unable to Retrieve AddressEntryID Name from SendUsingAccount")
                                    End If
                                End If
                            End If
                        Else
                            sSenderEntryID = String.Empty
                        End If
                    Else
                        sSenderEntryID = oMailItem_1.Sender.ID
                    End If
                Catch ex As Exception
                    Debug.DebugMessage(2, "Outlook MailItem, Cannot process .Sender object for AddressEntryID. - non fatal, processing will continue: " & ex.Message)
                    sSenderEntryID = String.Empty
                End Try

                Try
                    ' Sender address when Sender is Nothing. It starts from SenderEmailAddress and
                    ' then, if a sending account exists, replaces that value using the account's
                    ' current user.
                    If oMailItem_1.Sender Is Nothing Then
                        Try
                            sSenderAddress = oMailItem_1.SenderEmailAddress
                            ' If SendUsingAccount exists but CurrentUser or its AddressEntry is
                            ' Nothing, the SenderEmailAddress value is kept as it is.
                            If Not oMailItem.SendUsingAccount Is Nothing Then
                                If Not oMailItem.SendUsingAccount.CurrentUser Is Nothing Then
                                    If Not oMailItem.SendUsingAccount.CurrentUser.AddressEntry Is Nothing Then
                                        ' Exchange accounts give their primary SMTP address
                                        ' through GetExchangeUser. When that is empty, the address
                                        ' is looked up by the address entry's name and then by the
                                        ' Exchange user's name.
                                        If oMailItem.SendUsingAccount.CurrentUser.AddressEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Then
                                            If Not String.IsNullOrEmpty(oMailItem.SendUsingAccount.CurrentUser.AddressEntry.GetExchangeUser.PrimarySmtpAddress) Then
                                                sSenderAddress = oMailItem.SendUsingAccount.CurrentUser.AddressEntry.GetExchangeUser.PrimarySmtpAddress
                                                If Not String.IsNullOrEmpty(sSenderAddress) Then
                                                    Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Retrieved Email Address from SendUsingAccount.CurrentUser.AddressEntry.GetExchangeUser().PrimarySmtpAddress: " & sSenderAddress)
                                                Else
                                                    Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Was unable to Retrieve Email Address from SendUsingAccount.CurrentUser.AddressEntry.GetExchangeUser().PrimarySmtpAddress")
                                                End If
                                            Else
                                                'attempt to find an email address if we can't get it from the exchange user.
                                                sSenderAddress = FindEmailByName(oMailItem.SendUsingAccount.CurrentUser.AddressEntry.Name)
                                                If String.IsNullOrEmpty(sSenderAddress) Then
                                                    sSenderAddress = FindEmailByName(oMailItem.SendUsingAccount.CurrentUser.AddressEntry.GetExchangeUser.Name)
                                                    If Not String.IsNullOrEmpty(sSenderAddress) Then
                                                        Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Retrieved Email Address from SendUsingAccount.CurrentUser.AddressEntry.GetExchangeUser().Name using FindEmailByName: " & sSenderAddress)
                                                    Else
                                                        Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Was unable to Retrieve Email Address from SendUsingAccount.CurrentUser.AddressEntry.GetExchangeUser().Name or AddressEntry.Name")
                                                    End If
                                                Else
                                                    Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Retrieved Email Address from SendUsingAccount.CurrentUser.AddressEntry.Name using FindEmailByName: " & sSenderAddress)
                                                End If
                                            End If
                                        Else
                                            'SMTPAccount does not have AddressEntry.GetExchangeUser(). Get Email address from SendUsingAccount.CurrentUser.AddressEntry
                                            sSenderAddress = oMailItem.SendUsingAccount.CurrentUser.AddressEntry.Address
                                            If String.IsNullOrEmpty(sSenderAddress) Then
                                                sSenderAddress = String.Empty
                                            End If
                                            If sSenderAddress.IndexOf("@") < 0 Then
                                                ' The AddressEntry had no SMTP-style value, so the
                                                ' current user's Address is tried next.
                                                sSenderAddress = oMailItem.SendUsingAccount.CurrentUser.Address
                                            Else
                                                Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Retrieved Email Address from SendUsingAccount.CurrentUser.AddressEntry.Address: " & sSenderAddress)
                                            End If
                                            'Didn't find address in the CurrentUser property if the AddressEntry. Try the SendUsingAccount.Address
                                            If String.IsNullOrEmpty(sSenderAddress) Then
                                                sSenderAddress = String.Empty
                                            End If
                                            If sSenderAddress.IndexOf("@") < 0 Then
                                                ' Next source in the chain: the account's own SMTP
                                                ' address.
                                                sSenderAddress = oMailItem.SendUsingAccount.SmtpAddress
                                            Else
                                                Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Retrieved Email Address from SendUsingAccount.Address: " & sSenderAddress)
                                            End If
                                            If String.IsNullOrEmpty(sSenderAddress) Then
                                                sSenderAddress = String.Empty
                                            End If
                                            'Didn't find address in the Account's address property property. Try the Account.DisplayName property
                                            If sSenderAddress.IndexOf("@") < 0 Then
                                                ' An account's display name often is the mail
                                                ' address itself, so it is accepted here if it
                                                ' contains "@".
                                                sSenderAddress = oMailItem.SendUsingAccount.DisplayName
                                            Else
                                                Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Retrieved Email Address from SendUsingAccount.SmtpAddress: " & sSenderAddress)
                                            End If
                                            If String.IsNullOrEmpty(sSenderAddress) Then
                                                sSenderAddress = String.Empty
                                            End If
                                            'Didn't find address in the Account's DisplayName property. Try the SendUsingAccount.CurrentUser's Name
                                            If sSenderAddress.IndexOf("@") < 0 Then
                                                ' Final step of the chain. Whatever this returns is
                                                ' only logged here, and the common "@" check after
                                                ' the branch decides whether it is kept.
                                                sSenderAddress = FindEmailByName(oMailItem.SendUsingAccount.CurrentUser.Name)
                                            Else
                                                Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Retrieved Email Address from SendUsingAccount.DisplayName: " & sSenderAddress)
                                            End If
                                            If String.IsNullOrEmpty(sSenderAddress) Then
                                                sSenderAddress = String.Empty
                                            End If
                                            If sSenderAddress.IndexOf("@") < 0 Then
                                                Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Was unable to extract SMTP Address from SendUsingAccount")
                                            Else
                                                Debug.DebugMessage(2, "Outlook MailItem, .Sender is Nothing. Retrieved Email Address from SendUsingAccount.CurrentUser.Name using FindEmailByName: " & sSenderAddress)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                'Need to use MyOwnEmailAddress -as sender lookup will return sender based on name from account. sSenderName has already been set based on this.
                                If sSenderAddress.IndexOf("@") < 0 Then
                                    ' With no sending account, SenderEmailAddress is kept only if
                                    ' it contains "@"; otherwise the current user's own address is
                                    ' used, which matches the name taken from MyOwnOutlookName
                                    ' earlier. A Nothing SenderEmailAddress makes IndexOf throw,
                                    ' and that is caught and logged below.
                                    sSenderAddress = MyOwnEmailAddress()
                                End If
                            End If
                        Catch ex As Exception
                            Debug.DebugMessage(2, "Outlook MailItem, Cannot process .SenderEmailAddress from Mailitem after finding .sender is nothing. - non fatal, processing will continue: " & ex.Message)
                        End Try
                    Else
                        ' When Sender exists, Exchange entries use the primary SMTP address of the
                        ' Exchange user, with lookups by Sender.Name and then by the Exchange
                        ' user's name when it is empty. Other entries use SenderEmailAddress.
                        If oMailItem_1.Sender.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Then
                            '.GetExchangeUser is used for Outlook 2013 ExchangeServerBased Account
                            '(Work only with entities in the Exchange address book or a local Outlook address book.
                            'GetExchangeUser does not work with contacts that are not in the Exchange Global Address List)
                            Try
                                ' PrimarySmtpAddress is read twice, once for the emptiness test
                                ' and once for the value. Each read goes back through
                                ' GetExchangeUser.
                                If Not String.IsNullOrEmpty(oMailItem_1.Sender.GetExchangeUser().PrimarySmtpAddress) Then
                                    sSenderAddress = oMailItem_1.Sender.GetExchangeUser().PrimarySmtpAddress
                                Else
                                    'for oMailItem.Sender can use to FindEmailByName(oMailItem.Sender.Name) search through the names and find a match 
                                    sSenderAddress = FindEmailByName(oMailItem_1.Sender.Name)
                                    If String.IsNullOrEmpty(sSenderAddress) Then
                                        sSenderAddress = FindEmailByName(oMailItem_1.Sender.GetExchangeUser.Name)
                                    End If

                                End If
                            Catch ex As Exception
                                Debug.DebugMessage(2, "Outlook MailItem, Cannot process .Sender.GetExchangeUser() object. - non fatal, processing will continue: " & ex.Message)
                            End Try
                        Else
                            ' Non-Exchange senders keep whatever SenderEmailAddress holds. The
                            ' shared "@" check below discards non-SMTP forms.
                            Try
                                'SMTPAccount does not have AddressEntry.GetExchangeUser(). Get Email address from (local) Outlook MailItem
                                sSenderAddress = oMailItem_1.SenderEmailAddress
                            Catch ex As Exception
                                Debug.DebugMessage(2, "Outlook MailItem, Cannot process .SenderEmailAddress from Mailitem. - non fatal, processing will continue: " & ex.Message)
                            End Try
                        End If
                    End If
                Catch ex As Exception
                    Debug.DebugMessage(2, "Outlook MailItem, Error checking whether .Sender object is set. - non fatal, processing will continue: " & ex.Message)
                    sSenderAddress = String.Empty
                End Try
                ' Common validation for every path above: Nothing becomes empty, and a value
                ' without "@" is discarded.
                If String.IsNullOrEmpty(sSenderAddress) Then
                    sSenderAddress = String.Empty
                Else
                    If sSenderAddress.IndexOf("@") < 0 Then
                        sSenderAddress = String.Empty
                    End If
                End If
                ' Same last-resort name lookup as in the RDO branch, using whatever sender name
                ' was settled on above.
                If String.IsNullOrEmpty(sSenderAddress) Then
                    Try
                        sSenderAddress = FindEmailByName(sSenderName)
                    Catch ex As Exception
                        Debug.DebugMessage(2, "Unable to use FindEmailByName for Sendername """ & sSenderName.ToString & """ - non fatal, handled error. Processing will continue: " & ex.Message)
                    End Try
                End If

                oTempRecipients = Nothing
                Try
                    ' The Recipients collection is held in its own variable so the Finally block
                    ' can release it even if the loop throws.
                    oTempRecipients = oMailItem_1.Recipients
                    If Not oTempRecipients Is Nothing Then
                        Dim iRecipCount As Integer = 0
                        ' Count is read once before the loop. Outlook recipient collections are
                        ' 1-based, so the counter is incremented before each Item call and runs
                        ' from 1 to Count.
                        Dim iTotalRecips As Integer = oTempRecipients.Count
                        Do While iRecipCount < iTotalRecips
                            iRecipCount += 1
                            Dim oOutlookRecipient As Outlook.Recipient = Nothing
                            Try
                                Try
                                    ' Each recipient is a separate COM object and is released in
                                    ' the Finally block of every iteration, including failed ones.
                                    ' The silent inner Catch lets the loop continue with the next
                                    ' recipient.
                                    oOutlookRecipient = oTempRecipients.Item(iRecipCount)
                                    Dim sRecipientName As String = String.Empty
                                    Dim sRecipientAddress As String = String.Empty
                                    Dim sRecipientEntryDisplayString As String = String.Empty
                                    Try
                                        ' The GetSMTPAddress result is tried first. If it throws,
                                        ' the address stays empty and the AddressEntry fallbacks
                                        ' take over.
                                        sRecipientAddress = GetSMTPAddress(oOutlookRecipient)
                                    Catch
                                    End Try
                                    Try
                                        sRecipientName = oOutlookRecipient.Name
                                    Catch ex As Exception
                                        Debug.DebugMessage(2, "Outlook MailItem, Error getting .Name from Recipient. - non fatal, processing will continue: " & ex.Message)
                                    End Try
                                    Try
                                        If Not oOutlookRecipient.AddressEntry Is Nothing Then
                                            Try
                                                ' The Exchange user's primary SMTP address is
                                                ' consulted only when GetSMTPAddress gave nothing
                                                ' with "@". When it is empty, name lookups are tried
                                                ' on the recipient Name, then on AddressEntry.Name,
                                                ' then on the Exchange user's Name. Any failure here
                                                ' clears the address.
                                                If sRecipientAddress.IndexOf("@") < 0 AndAlso Not oOutlookRecipient.AddressEntry.GetExchangeUser Is Nothing Then
                                                    Try
                                                        If Not String.IsNullOrEmpty(oOutlookRecipient.AddressEntry.GetExchangeUser.PrimarySmtpAddress) Then
                                                            sRecipientAddress = oOutlookRecipient.AddressEntry.GetExchangeUser.PrimarySmtpAddress

                                                        Else
                                                            sRecipientAddress = FindEmailByName(oOutlookRecipient.Name)
                                                            If String.IsNullOrEmpty(sRecipientAddress) Then
                                                                sRecipientAddress = FindEmailByName(oOutlookRecipient.AddressEntry.Name)
                                                            End If
                                                            If String.IsNullOrEmpty(sRecipientAddress) Then
                                                                sRecipientAddress = FindEmailByName(oOutlookRecipient.AddressEntry.GetExchangeUser.Name)
                                                            End If
                                                        End If

                                                    Catch ex As Exception
                                                        Debug.DebugMessage(2, "Outlook MailItem, Error processing .AddressEntry.GetExchangeUser() from Recipient. - non fatal, processing will continue: " & ex.Message)
                                                    End Try
                                                End If
                                            Catch ex As Exception
                                                Debug.DebugMessage(2, "Outlook MailItem, Error getting .AddressEntry.GetExchangeUser() from Recipient. - non fatal, processing will continue: " & ex.Message)
                                                sRecipientAddress = String.Empty
                                            End Try
                                            If String.IsNullOrEmpty(sRecipientAddress) Then
                                                sRecipientAddress = String.Empty
                                            End If
                                            ' Normalises and rejects non-SMTP values, so
                                            ' AddressEntry.Address gets a chance to supply one.
                                            If sRecipientAddress.IndexOf("@") < 0 Then
                                                sRecipientAddress = String.Empty
                                            End If
                                            ' AddressEntry.Address is tried next; it too is kept
                                            ' only if it contains "@".
                                            If String.IsNullOrEmpty(sRecipientAddress) Then
                                                Try
                                                    sRecipientAddress = oOutlookRecipient.AddressEntry.Address
                                                Catch ex As Exception
                                                    Debug.DebugMessage(2, "Outlook MailItem, Error getting .AddressEntry.Address from Recipient. - non fatal, processing will continue: " & ex.Message)
                                                End Try
                                            End If
                                            If sRecipientAddress.IndexOf("@") < 0 Then
                                                sRecipientAddress = String.Empty
                                            End If
                                        End If
                                    Catch ex As Exception
                                        Debug.DebugMessage(2, "Outlook MailItem, Error checking .AddressEntry object from Recipient. - non fatal, processing will continue: " & ex.Message)
                                    End Try
                                    ' The recipient's own Address is used if every AddressEntry
                                    ' source failed or AddressEntry was Nothing.
                                    If String.IsNullOrEmpty(sRecipientAddress) Then
                                        Try
                                            sRecipientAddress = oOutlookRecipient.Address
                                        Catch ex As Exception
                                            Debug.DebugMessage(2, "Outlook MailItem, Error getting .Address from Recipient. - non fatal, processing will continue: " & ex.Message)
                                        End Try
                                        If String.IsNullOrEmpty(sRecipientAddress) Then
                                            sRecipientAddress = String.Empty
                                        End If
                                        If sRecipientAddress.IndexOf("@") < 0 Then
                                            sRecipientAddress = String.Empty
                                        End If
                                    End If
                                    ' As in the RDO branch, the display name is used as the
                                    ' address when nothing else worked, without an "@" check.
                                    If String.IsNullOrEmpty(sRecipientAddress) Then
                                        Try
                                            sRecipientAddress = oOutlookRecipient.Name
                                        Catch ex As Exception
                                            Debug.DebugMessage(2, "Outlook MailItem, Error falling back to .Name from Recipient. - non fatal, processing will continue: " & ex.Message)
                                        End Try
                                    End If
                                    ' Builds the same "Name <address>" entry format as the RDO
                                    ' branch, so both branches produce matching output.
                                    If Not String.IsNullOrEmpty(sRecipientName) Then
                                        sRecipientEntryDisplayString = sRecipientName
                                    End If
                                    If Not String.IsNullOrEmpty(sRecipientAddress) Then
                                        If Not String.IsNullOrEmpty(sRecipientEntryDisplayString) Then
                                            sRecipientEntryDisplayString &= " "
                                        End If
                                        sRecipientEntryDisplayString &= "<" & sRecipientAddress & ">"
                                    End If
                                    Try
                                        ' The Outlook enum members for To, CC and BCC select the
                                        ' list, and entries are joined with "; ". Other recipient
                                        ' types are not added to any list.
                                        Select Case oOutlookRecipient.Type
                                            Case Outlook.OlMailRecipientType.olTo
                                                If String.IsNullOrEmpty(sAddressTo) Then
                                                    sAddressTo = String.Empty
                                                Else
                                                    sAddressTo &= "; "
                                                End If
                                                sAddressTo &= sRecipientEntryDisplayString
                                            Case Outlook.OlMailRecipientType.olCC
                                                If String.IsNullOrEmpty(sCCTo) Then
                                                    sCCTo = String.Empty
                                                Else
                                                    sCCTo &= "; "
                                                End If
                                                sCCTo &= sRecipientEntryDisplayString
                                            Case Outlook.OlMailRecipientType.olBCC
                                                If String.IsNullOrEmpty(sBCCTo) Then
                                                    sBCCTo = String.Empty
                                                Else
                                                    sBCCTo &= "; "
                                                End If
                                                sBCCTo &= sRecipientEntryDisplayString
                                        End Select
                                    Catch ex As Exception
                                        Debug.DebugMessage(2, "Outlook MailItem, Error Processing Recipient.Type. - non fatal, processing will continue: " & ex.Message)
                                    End Try
                                Catch ex As Exception
                                End Try
                            Finally
                                ' ReleaseComObject decrements the runtime callable wrapper's
                                ' reference count for this recipient, so Outlook objects are not
                                ' held until garbage collection.
                                If Not oOutlookRecipient Is Nothing Then
                                    Try
                                        Marshal.ReleaseComObject(oOutlookRecipient)
                                    Catch
                                    End Try
                                    oOutlookRecipient = Nothing
                                End If
                            End Try
                        Loop
                    End If
                Catch ex As Exception
                Finally
                    ' The collection is released whether or not the loop completed. Exceptions
                    ' from the loop itself are swallowed, so partial results in the outputs are
                    ' kept.
                    If Not oTempRecipients Is Nothing Then
                        Try
                            Marshal.ReleaseComObject(oTempRecipients)
                        Catch
                        End Try
                    End If
                    oTempRecipients = Nothing
                End Try
                oMailItem_1 = Nothing
            End If
            If Not String.IsNullOrEmpty(sSenderName) Then
                sEmailAddress = sSenderName
            End If
            ' Adds the space only when a name is already present, so an address-only result has no
            ' leading space.
            If Not String.IsNullOrEmpty(sSenderAddress) Then
                If Not String.IsNullOrEmpty(sEmailAddress) Then
                    sEmailAddress &= " "
                End If
                sEmailAddress &= "<" & sSenderAddress & ">"
            End If
            If Not oRDOItem Is Nothing Then
                ' Only an RDO object created by this method is released and cleared. A
                ' caller-supplied RDO item is left intact for the caller to release.
                If bOverriddenFromEncrypted Then
                    Try
                        Marshal.FinalReleaseComObject(oRDOItem)
                    Catch
                    End Try
                    oRDOItem = Nothing
                End If
            End If
        End Sub
    End Class
End Namespace
