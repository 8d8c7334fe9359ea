' Creates a Redemption RDO session on first use, attached to Outlook's own MAPI session, and uses
' it to turn a mail item's sender into an address. GetSenderAddressFromItem maps the Outlook item
' to an RDO message through GetRDOItem. It then prefers a sender recipient, falls back to
' SenderEmailAddress, and finally uses a KHEmailAddress user property. COM objects taken along the
' way are released with Marshal.ReleaseComObject, and failed COM calls are generally caught and
' skipped.
Imports Microsoft.VisualBasic
Imports System.Linq
Imports System.Reflection
Imports System.ComponentModel
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports OutlApp = Microsoft.Office.Interop.Outlook.Application

Module RedemptionCode

    Private m_rdSession As Object
    Friend g_rdOutlookUserName As String = ""

    Friend g_rdOutlookEmailAddress As String = ""

    Friend g_rdOutlookVersion As String = ""

    Friend g_rdRedemptionVersion As String = ""

    Friend ReadOnly Property g_rdSession As Object
        <DebuggerHidden()>
        Get
            ' The new session shares the Outlook namespace's MAPIOBJECT, so it works on the same
            ' logged-on profile and stores.
            If m_rdSession Is Nothing Then
                Dim WC As New RedemptionInternal.RedemptionLoader
                m_rdSession = RedemptionInternal.RedemptionLoader.new_RDOSession
                m_rdSession.MAPIOBJECT = BL.OutlookCode.MAPINamespace.MAPIOBJECT
                ' These globals are only filled here, so they stay empty strings until g_rdSession
                ' has been read once.
                g_rdOutlookEmailAddress = m_rdSession.CurrentUser.SMTPAddress
                g_rdOutlookUserName = m_rdSession.CurrentUser.Name
                g_rdOutlookVersion = m_rdSession.OutlookVersion
                g_rdRedemptionVersion = m_rdSession.Version
            End If
            Return m_rdSession
        End Get
    End Property

    Sub DeReferenceRedemption()
        Try
            ' Failures are ignored, including when no session was ever created.
            Marshal.ReleaseComObject(m_rdSession)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Returns "" for a Nothing item, "Error" (after logging a warning) when reading the address
    ''' throws, and otherwise the address chosen below.
    ''' </summary>
    Function GetSenderAddressFromItem(ByRef oItem As Object) As String
        Dim oRDOItem As Object
        Dim oRDORecipient As Object
        Dim oSender As Microsoft.Office.Interop.Outlook.AddressEntry = Nothing
        If oItem Is Nothing Then Return ""

        oRDOItem = GetRDOItem(oItem)
        oRDORecipient = Nothing

        ' Without an RDO message, the Outlook Sender's entry ID is looked up as an RDO address
        ' entry, and the Outlook AddressEntry is released right away.
        If oRDOItem Is Nothing Then
            Try
                oSender = oItem.Sender
            Catch
            End Try
            Try
                If oSender IsNot Nothing AndAlso oSender.ID IsNot Nothing AndAlso Not String.IsNullOrEmpty(oSender.ID) Then oRDORecipient = g_rdSession.GetAddressEntryFromID(oSender.ID)
            Catch
            End Try
            Try
                If oSender IsNot Nothing Then Marshal.ReleaseComObject(oSender)
            Catch
            End Try
            oSender = Nothing
        Else
            Try
                If oRDOItem.Sender IsNot Nothing Then
                    oRDORecipient = oRDOItem.Sender
                End If
            Catch
            End Try
        End If

        Try
            Dim sAddress As String
            sAddress = ""
            Try
                If oRDORecipient Is Nothing Then
                    If oRDOItem Is Nothing Then
                        sAddress = CStr(oItem.SenderEmailAddress)

                        ' An address without "@" is replaced by the KHEmailAddress user property.
                        ' CheckString turns a missing or DBNull value into "".
                        If sAddress.IndexOf("@") < 0 Then
                            Dim oUserProperties As Outlook.UserProperties = Nothing
                            Try
                                oUserProperties = oItem.UserProperties

                            Catch
                            End Try
                            If oUserProperties IsNot Nothing Then
                                Try
                                    sAddress = CheckString(BL.OutlookCode.GetOProp(oUserProperties, "KHEmailAddress"))
                                Catch
                                End Try
                                Try
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserProperties)
                                Catch
                                End Try
                                oUserProperties = Nothing
                            End If


                        End If
                    Else
                        sAddress = CStr(oRDOItem.SenderEmailAddress)
                    End If

                Else
                    ' Type is compared case-insensitively. SMTP entries give Address, and all
                    ' other types give SMTPAddress.
                    If LCase(oRDORecipient.Type) = LCase("SMTP") Then
                        sAddress = CStr(oRDORecipient.Address)
                    Else
                        sAddress = CStr(oRDORecipient.SMTPAddress)
                    End If
                End If

                GetSenderAddressFromItem = sAddress
                Exit Function
            Catch ex As Exception
                BL.Debug.DebugMessage(BL.infType.warning, "Error in GetSenderAddressFromItem :- " & ex.Message)
                Return "Error"

            Finally
                ' This Finally also runs on the Exit Function above, so both RDO objects are
                ' released on every path.
                Try
                    If oRDOItem IsNot Nothing Then
                        Marshal.ReleaseComObject(oRDOItem)
                    End If
                    oRDOItem = Nothing
                Catch ex As Exception
                End Try

                Try
                    If oRDORecipient IsNot Nothing Then
                        Marshal.ReleaseComObject(oRDORecipient)
                    End If
                    oRDORecipient = Nothing
                Catch ex As Exception
                End Try
            End Try

        Catch ex As Exception

            BL.Debug.DebugMessage(BL.infType.warning, "Error in GetSenderAddressFromItem (2) :- " & ex.Message)
            Return "Error"

        End Try

    End Function

    ''' <summary>
    ''' Finds the RDO message by EntryID. It tries the session first, then each store, then the
    ''' session again with the parent folder's StoreID. It returns Nothing when there is no EntryID
    ''' or no lookup succeeds.
    ''' </summary>
    Function GetRDOItem(ByRef oItem As Object) As Object
        Dim oRDOItem As Object = Nothing
        Dim StoreEntryID As String = String.Empty
        Dim sEntryID As String = String.Empty

        If oItem Is Nothing Then Return Nothing

        Try
            ' Reading g_rdSession can create the session. If that throws, sEntryID stays empty and
            ' the result is Nothing.
            If g_rdSession IsNot Nothing Then
                sEntryID = String.Empty
                If oItem.EntryID IsNot Nothing Then
                    sEntryID = oItem.EntryID.ToString
                End If

                If Not String.IsNullOrEmpty(sEntryID) Then
                    Try
                        oRDOItem = g_rdSession.GetMessageFromID(sEntryID)
                    Catch
                        Try
                            ' Stores are 1-based and tried from last to first; with 3 stores the
                            ' order is 3, 2, 1. Each store is released after its attempt, and the
                            ' loop stops at the first hit.
                            For c As Integer = g_rdSession.Stores.Count To 1 Step -1
                                Dim oTestStore As Object = Nothing

                                Try
                                    oTestStore = g_rdSession.Stores.Item(c)
                                Catch
                                End Try

                                If oTestStore IsNot Nothing Then
                                    Try
                                        oRDOItem = oTestStore.GetMessageFromID(sEntryID)
                                    Catch
                                        oRDOItem = Nothing
                                    End Try
                                    Try
                                        Marshal.ReleaseComObject(oTestStore)
                                    Catch
                                    End Try
                                    oTestStore = Nothing
                                    If oRDOItem IsNot Nothing Then Exit For
                                End If
                            Next
                        Catch ex2 As Exception
                        End Try
                    End Try
                End If
            End If

        Catch
        End Try

        ' The last attempt qualifies the EntryID with the parent folder's StoreID. A missing
        ' parent or StoreID returns Nothing.
        If Not String.IsNullOrEmpty(sEntryID) AndAlso oRDOItem Is Nothing Then
            Try
                StoreEntryID = oItem.Parent.StoreID

                If StoreEntryID Is Nothing Then
                    StoreEntryID = ""
                End If

                If String.IsNullOrEmpty(StoreEntryID) Then StoreEntryID = ""
            Catch
            End Try

            If String.IsNullOrEmpty(StoreEntryID) Then
                Return Nothing
            Else
                Try
                    oRDOItem = g_rdSession.GetMessageFromID(sEntryID, StoreEntryID)

                Catch
                End Try
            End If

        End If
        Return oRDOItem

    End Function

    ''' <summary>
    ''' Nothing and DBNull become "", and other values are converted to String. A failed conversion
    ''' is logged as an error and also gives "".
    ''' </summary>
    Function CheckString(ByVal oObject As Object) As String
        Try
            If IsDBNull(oObject) Then
                Return ""
            ElseIf oObject Is Nothing Then
                Return ""
            Else
                Return oObject
            End If
        Catch ex As Exception
            BL.Debug.DebugMessage(BL.infType.error, "CheckString Failed")
            Return ""
        End Try
    End Function

    Public Const PR_ID_EXCH As Integer = &H66700102
    Public Const PR_ID_PST As Integer = &HFFF0102

    ''' <summary>The account kinds EventHandler tells apart, as OutlookCode.AccountType (OlAccountType) values.</summary>
    Friend Enum rdoStoreType
        olExchange = Microsoft.Office.Interop.Outlook.OlAccountType.olExchange
        ''' <summary>
        ''' olSmtp takes the POP3 account value, so a POP3 account compares equal to it.
        ''' </summary>
        olSmtp = Microsoft.Office.Interop.Outlook.OlAccountType.olPop3
        olUnknown = Microsoft.Office.Interop.Outlook.OlAccountType.olOtherAccount
    End Enum

End Module
