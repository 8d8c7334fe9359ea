' Resolves Outlook recipients and directory names to SMTP addresses, and adds a few
' PropertyAccessor and parsing helpers, all as shared members of the partial OutlookCode class.
' FindEmailByName looks up a display name in the Global Address List through the shared
' objOutlookApp. GetRecipientSMTPAddress runs a chain of fallbacks on a Recipient and moves to the
' next one only while the result still lacks an @. GetStringProperty supports that chain by
' reading a single MAPI property as text and releasing any COM object it got back. Most failures
' are swallowed, so callers usually see an empty string rather than an exception.
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Reflection
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Outlook
Imports AddinExpress.OL
Imports MSXML2
Imports DalvaNia.Functions
Imports GalvoNix

Namespace BL

    Partial Friend Class OutlookCode


#Region "Delegates and events"

#End Region

#Region "Initialize Add-in"

#End Region

#Region "Imports"
        
#End Region

#Region "Global Variables"
        
#End Region

#Region "Initialize Add-in"
#End Region

#Region "Imports..."

#End Region

#Region "Item Event Handlers"
        
#End Region

#Region "Ribbon Events"

#End Region

#Region "Form Events"

#End Region

#Region "Menu Item Event"

#End Region


#Region "Personal Details"
        
#End Region


#Region "Matter"

#End Region

#Region "New Matter"

#End Region

#Region "Opportunities"

#End Region

#Region "Outlook"

#End Region

#Region "Command bar"

#End Region

#Region "CRM"

#End Region

#Region "Methods"

#Region "New Enhancement - Doc Class"

#Region "Recipient Form"

#End Region

#End Region

        ''' <summary>
        ''' Returns the primary SMTP address of the GAL entry whose name matches sName, or an empty
        ''' string. A direct lookup is tried first and is accepted only when the Exchange user's
        ''' name equals sName ignoring case; otherwise the entries are scanned in order.
        ''' </summary>
        Friend Shared Function FindEmailByName(ByVal sName As String) As String
            Dim sEmailAddress As String = String.Empty

            ' Get a Namespace Object
            Dim oNamespace As Outlook.NameSpace = objOutlookApp.GetNamespace("MAPI")

            ' Any failure here ends this step with an empty result and falls through to the scan.
            ' One such failure is an entry that is not an Exchange user, so that GetExchangeUser
            ' yields Nothing.
            Try
                ' Try to resolve name automatically
                If (Not String.IsNullOrEmpty(oNamespace.GetGlobalAddressList.AddressEntries(sName).GetExchangeUser.PrimarySmtpAddress)) Then
                    If oNamespace.GetGlobalAddressList.AddressEntries(sName).GetExchangeUser.Name.ToLower = sName.ToLower Then
                        sEmailAddress = oNamespace.GetGlobalAddressList.AddressEntries(sName).GetExchangeUser.PrimarySmtpAddress
                    End If
                Else
                    sEmailAddress = String.Empty
                End If
            Catch
            End Try
            If String.IsNullOrEmpty(sEmailAddress) Then

                ' Outlook collections are 1-based, hence 1 To Count. The comparison below is
                ' case-sensitive, unlike the direct lookup above. This loop is not inside a Try,
                ' so a COM error here reaches the caller.
                For I As Integer = 1 To oNamespace.GetGlobalAddressList.AddressEntries.Count

                    ' The first entry whose name matches ends the search either way. If it has no
                    ' Exchange user or an empty address, the result stays empty even when a later
                    ' entry with the same name has one.
                    If oNamespace.GetGlobalAddressList.AddressEntries.Item(I).Name = sName Then
                        If oNamespace.GetGlobalAddressList.AddressEntries.Item(I).GetExchangeUser IsNot Nothing AndAlso Not String.IsNullOrEmpty(oNamespace.GetGlobalAddressList.AddressEntries.Item(I).GetExchangeUser.PrimarySmtpAddress) Then
                            sEmailAddress = oNamespace.GetGlobalAddressList.AddressEntries.Item(I).GetExchangeUser.PrimarySmtpAddress
                            Exit For
                        Else
                            sEmailAddress = String.Empty
                            Exit For
                        End If
                    End If
                Next
            End If

            Return sEmailAddress

        End Function


#End Region


#Region "Globals and Delegates"


#End Region

        ''' <summary>
        ''' Reads one MAPI property by its tag string through the accessor and returns it as text. A
        ''' missing property or a failed read gives String.Empty. A value that exists but is not a
        ''' String gives Nothing, because TryCast yields Nothing. DebuggerHidden keeps the debugger
        ''' from stepping in here.
        ''' </summary>
        <System.Diagnostics.DebuggerHidden()> _
        Friend Shared Function GetStringProperty(ByRef oPA As Outlook.PropertyAccessor, ByVal sValue As String) As String
            Dim sReturn As String = String.Empty
            Try
                Dim oTmp As Object = Nothing
                Try
                    oTmp = oPA.GetProperty(sValue)
                Catch
                    'whoops.
                End Try
                If Not oTmp Is Nothing Then
                    Try
                        sReturn = TryCast(oTmp, String)
                    Catch
                    End Try
                    ' ensure that we're not going to be left dangling with a reference
                    ' to a cached object which will then not be garbage collected
                    ' due to the limited numbers of references allowed (and not being
                    'unreferenced)
                    If Not oTmp Is Nothing Then
                        Try
                            ' Only a non-string result can be a COM object; strings are managed
                            ' values and need no release.
                            If Not TypeOf oTmp Is String Then
                                Marshal.ReleaseComObject(oTmp)
                            End If
                        Catch
                        End Try
                        oTmp = Nothing
                    End If

                End If
            Catch
                ' whoops
            End Try
            Return sReturn
        End Function

        ''' <summary>
        ''' Deletes the named property through the accessor and ignores any error, such as the
        ''' property not existing, so nothing reports whether the delete took effect.
        ''' </summary>
        <System.Diagnostics.DebuggerHidden()> _
        Friend Shared Sub DropStringProperty(ByRef oPA As Outlook.PropertyAccessor, ByVal sValue As String)
            Try
                oPA.DeleteProperty(sValue)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Normalises a tracking reference to its integer text, falling back to "0". For example
        ''' "42" gives "42" and "007" gives "7". Inputs such as "abc", "" or Nothing give "0"
        ''' because Integer.TryParse fails on them, and so does a value beyond the Integer range.
        ''' </summary>
        <System.Diagnostics.DebuggerHidden()> _
        Friend Shared Function GetTrackReferenceString(ByVal sTrackReference As String) As String
            Dim strTrackType As String
            Dim intTrackRef As Integer
            strTrackType = String.Empty
            Try
                If Not Integer.TryParse(sTrackReference, intTrackRef) Then
                    strTrackType = "0"
                Else
                    strTrackType = intTrackRef.ToString
                End If
            Catch
                strTrackType = "0"
            End Try
            Return strTrackType
        End Function

#Region "Email Address"


        Public Shared Function GetRecipientSMTPAddress(ByRef oRep As Microsoft.Office.Interop.Outlook.Recipient) As String

            Dim strAddress As String = "http://schemas.microsoft.com/mapi/proptag/0x39FE001E"

            Dim strReturnAddress As String = String.Empty
            Try
                If Not oRep Is Nothing Then
                    If Not oRep.Address Is Nothing Then
                        strReturnAddress = oRep.Address.ToString.ToLower
                    End If
                End If
            Catch
            End Try

            ' The @ test is the only signal that an earlier step succeeded, so an Address value
            ' that is not SMTP counts as no result.
            If strReturnAddress.IndexOf("@") < 0 Then
                Try


                    '10.0.11 - Second attempt to obtain SMTP address via property values
                    Dim PA As Outlook.PropertyAccessor = Nothing
                    Try
                        PA = oRep.PropertyAccessor
                    Catch
                    End Try
                    If Not PA Is Nothing Then
                        Try
                            ' If GetStringProperty returns Nothing, ToString throws here and the
                            ' Catch keeps the previous value, so the next step still runs.
                            strReturnAddress = GetStringProperty(PA, strAddress).ToString.ToLower
                        Catch

                        Finally
                            'drops a DOUBLE reference on the Outlook Reference, which are also REFUSED to be unreferenced
                            Try
                                ' The accessor is released whether or not the read worked, because
                                ' Finally runs on both paths.
                                Marshal.ReleaseComObject(PA)
                            Catch
                            End Try
                            PA = Nothing
                        End Try
                    End If

                Catch
                End Try
            End If

            If strReturnAddress.IndexOf("@") < 0 Then
                Try
                    ' 10.0.11 - Third attempt to obtain SMTP address
                    If Not oRep Is Nothing Then
                        Dim objAble As AddressEntry = Nothing
                        Dim objExchUser As ExchangeUser = Nothing
                        Try
                            objAble = oRep.AddressEntry
                            objExchUser = objAble.GetExchangeUser
                            ' For a recipient that is not an Exchange user, GetExchangeUser yields
                            ' Nothing, so this line throws and the Catch leaves the value for the
                            ' fourth step.
                            strReturnAddress = objExchUser.PrimarySmtpAddress.ToLower

                        Catch
                        Finally
                            ' Both COM objects are released in reverse order of acquisition and
                            ' set to Nothing. Each release is guarded so that one failure does not
                            ' skip the other.
                            If Not objExchUser Is Nothing Then
                                Try
                                    Marshal.ReleaseComObject(objExchUser)
                                Catch
                                End Try
                                objExchUser = Nothing
                            End If
                            If Not objAble Is Nothing Then
                                Try
                                    Marshal.ReleaseComObject(objAble)

                                Catch

                                End Try
                                objAble = Nothing
                            End If
                        End Try
                    End If
                Catch ex As Exception

                End Try
            End If

            ' 10.0.11 - Fourth attempt to get SMTP Address
            If strReturnAddress.IndexOf("@") < 0 Then
                Try
                    If Not oRep Is Nothing Then
                        Dim objAble As AddressEntry = Nothing
                        Dim objExchUser As Object = Nothing
                        Try
                            objAble = oRep.AddressEntry

                            ' objExchUser is declared As Object, so SMTPAddress is resolved at run
                            ' time. The entry ID links Outlook's AddressEntry to the same entry in
                            ' g_rdSession.
                            objExchUser = RedemptionCode.g_rdSession.GetAddressEntryFromID(objAble.ID)
                            strReturnAddress = objExchUser.SMTPAddress.ToLower

                        Catch
                        Finally
                            If Not objExchUser Is Nothing Then
                                Try
                                    Marshal.ReleaseComObject(objExchUser)
                                Catch
                                End Try
                                objExchUser = Nothing
                            End If
                            If Not objAble Is Nothing Then
                                Try
                                    Marshal.ReleaseComObject(objAble)

                                Catch

                                End Try
                                objAble = Nothing
                            End If
                        End Try
                    End If
                Catch

                End Try
            End If

            ' Guarantees callers get String.Empty, never Nothing.
            If String.IsNullOrEmpty(strReturnAddress) Then
                strReturnAddress = String.Empty
            End If

            Return strReturnAddress

        End Function


        ''' <summary>
        ''' Returns only the recipient's raw Address lowercased, with none of the fallbacks above,
        ''' so for some recipients the result may have no @. Nothing or a failed read gives
        ''' String.Empty.
        ''' </summary>
        Public Shared Function GetRecipientAddress(ByVal oRep As Microsoft.Office.Interop.Outlook.Recipient) As String

            Dim strReturnAddress As String = String.Empty
            Try
                If Not oRep Is Nothing Then
                    If Not oRep.Address Is Nothing Then
                        strReturnAddress = oRep.Address.ToString.ToLower
                    End If
                End If

            Catch

            End Try
            Return strReturnAddress

        End Function

#End Region

#Region "Get item"

#End Region

#Region "get recipients smtp"

#End Region

#Region "Get Email item"

#End Region

        
#Region "Get Inbox Items"

#End Region

        

        

#Region "Match text items"

#End Region

#Region "XML Populate"

#End Region

        
#Region " Get Ribbon Info "
#End Region


    End Class

End Namespace
