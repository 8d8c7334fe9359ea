' Stand-in for Redemption's RedemptionLoader and RDO session/mail/address entries: an RDO view of the Outlook stand-in session handed over through MAPIOBJECT.
Imports System.Dynamic
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.CompilerServices
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace DalvaNia.RedemptionInternal

    ''' <summary>Creates Redemption objects without COM registration.</summary>
    Public Class RedemptionLoader
        Public Shared Function new_RDOSession() As RDOSession
            Return New RDOSession()
        End Function
    End Class

    ''' <summary>An RDO session; it works on the Outlook session set through MAPIOBJECT.</summary>
    Public Class RDOSession
        Private moNS As Outlook.NameSpace

        Public Property MAPIOBJECT As Object
            Get
                Return moNS
            End Get
            Set(value As Object)
                moNS = CType(value, Outlook.NameSpace)
            End Set
        End Property

        Private ReadOnly Property NS As Outlook.NameSpace
            Get
                If moNS Is Nothing Then Throw New InvalidOperationException("The RDO session is not logged on (MAPIOBJECT is not set).")
                Return moNS
            End Get
        End Property

        Public ReadOnly Property Version As String
            Get
                Return GetType(RDOSession).Assembly.GetName().Version.ToString()
            End Get
        End Property

        Public ReadOnly Property OutlookVersion As String
            Get
                Return NS.Application.Version
            End Get
        End Property

        Public ReadOnly Property CurrentUser As RDOAddressEntry
            Get
                Dim oUser As Outlook.Recipient = NS.CurrentUser
                Return If(oUser Is Nothing, Nothing, New RDOAddressEntry(oUser.Name, oUser.Address, Nothing))
            End Get
        End Property

        Public ReadOnly Property Stores As Outlook.Stores
            Get
                Return NS.Stores
            End Get
        End Property

        ''' <summary>
        ''' EntryIDStore is ignored in this stub and the lookup goes only through the Outlook
        ''' session, while Redemption uses that argument to open the message in the given store.
        ''' </summary>
        Public Function GetMessageFromID(EntryIDMessage As String, Optional EntryIDStore As Object = Nothing) As Object
            Dim oItem As Object = NS.GetItemFromID(EntryIDMessage)
            If oItem Is Nothing Then Throw New ArgumentException("No message has the entry ID " & EntryIDMessage)
            Return New RDOMail(oItem)
        End Function

        Public Function GetAddressEntryFromID(ID As String) As RDOAddressEntry
            Dim oEntry As Outlook.AddressEntry = NS.GetAddressEntryFromID(ID)
            If oEntry Is Nothing Then Throw New ArgumentException("No address entry has the ID " & ID)
            Return New RDOAddressEntry(oEntry.Name, oEntry.Address, oEntry.ID, oEntry.Type)
        End Function

        Public Function GetDefaultFolder(FolderType As Integer) As Outlook.MAPIFolder
            Return NS.GetDefaultFolder(CType(FolderType, Outlook.OlDefaultFolders))
        End Function
    End Class

    ''' <summary>An RDO address entry: RDO gives the SMTP address of any entry.</summary>
    Public Class RDOAddressEntry
        Public ReadOnly Property Name As String
        Public ReadOnly Property Address As String
        Public ReadOnly Property SMTPAddress As String
        Public ReadOnly Property ID As String
        ''' <summary>The address type: "SMTP", or "EX" for an Exchange entry.</summary>
        Public ReadOnly Property Type As String

        Public Sub New(sName As String, sAddress As String, sID As String, Optional sType As String = "SMTP")
            Name = sName
            Address = sAddress
            ' SMTPAddress is only a copy of Address in this stub, so an "EX" entry gives back its
            ' Exchange address, while Redemption resolves such an entry to its SMTP address.
            SMTPAddress = sAddress
            ID = sID
            Type = sType
        End Sub
    End Class

    ''' <summary>
    ''' An RDO message over an Outlook item: its members are the item's, but Sender is an
    ''' RDOAddressEntry and GetDecryptedMessage gives the message itself (it is not encrypted).
    ''' </summary>
    Public Class RDOMail
        Inherits DynamicObject

        Private ReadOnly moItem As Object

        Public Sub New(oItem As Object)
            moItem = oItem
        End Sub

        Public ReadOnly Property Sender As RDOAddressEntry
            Get
                Dim oSender As Outlook.AddressEntry = Nothing
                Try
                    oSender = CType(NewLateBinding.LateGet(moItem, Nothing, "Sender", Array.Empty(Of Object)(), Nothing, Nothing, Nothing), Outlook.AddressEntry)
                Catch
                End Try
                If oSender Is Nothing Then Return Nothing
                Return New RDOAddressEntry(oSender.Name, oSender.Address, oSender.ID, oSender.Type)
            End Get
        End Property

        Public Function GetDecryptedMessage() As Object
            Return Me
        End Function

        Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
            result = NewLateBinding.LateGet(moItem, Nothing, binder.Name, Array.Empty(Of Object)(), Nothing, Nothing, Nothing)
            Return True
        End Function

        Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
            NewLateBinding.LateSet(moItem, Nothing, binder.Name, New Object() {value}, Nothing, Nothing)
            Return True
        End Function

        Public Overrides Function TryInvokeMember(binder As InvokeMemberBinder, args() As Object, ByRef result As Object) As Boolean
            result = NewLateBinding.LateGet(moItem, Nothing, binder.Name, args, Nothing, Nothing, Nothing)
            Return True
        End Function
    End Class
End Namespace
