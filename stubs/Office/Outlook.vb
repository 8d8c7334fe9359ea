' Stand-in for Microsoft.Office.Interop.Outlook: an Outlook session held in memory (folders, mail, appointments, recipients, attachments, user properties, property accessors, explorers and inspectors) that raises the host's events.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Microsoft.Office.Interop.Outlook

#Region "Enums"
    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderCalendar = 9
        olFolderContacts = 10
        olFolderDrafts = 16
        olPublicFoldersAllPublicFolders = 18
    End Enum

    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
    End Enum

    Public Enum OlBodyFormat
        olFormatUnspecified = 0
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

    Public Enum OlUserPropertyType
        olText = 1
        olNumber = 3
        olDateTime = 5
        olYesNo = 6
        olInteger = 20
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Enum OlSaveAsType
        olTXT = 0
        olRTF = 1
        olTemplate = 2
        olMSG = 3
        olDoc = 4
        olHTML = 5
        olMSGUnicode = 9
        olMHTML = 10
    End Enum

    Public Enum OlAddressEntryUserType
        olExchangeUserAddressEntry = 0
        olExchangeDistributionListAddressEntry = 1
        olExchangeRemoteUserAddressEntry = 5
        olSmtpAddressEntry = 30
    End Enum

    Public Enum OlExchangeConnectionMode
        olNoExchange = 0
        olOffline = 100
        olCachedOffline = 200
        olDisconnected = 300
        olCachedConnectedFull = 700
        olOnline = 800
    End Enum

    Public Enum OlMailRecipientType
        olOriginator = 0
        olTo = 1
        olCC = 2
        olBCC = 3
    End Enum

    Public Enum OlAccountType
        olExchange = 0
        olImap = 1
        olPop3 = 2
        olHttp = 3
        olEas = 4
        olOtherAccount = 5
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olByReference = 4
        olEmbeddeditem = 5
        olOLE = 6
    End Enum

    Public Enum OlViewType
        olTableView = 0
        olCardView = 1
        olCalendarView = 2
        olIconView = 3
        olTimelineView = 4
    End Enum

    Public Enum OlViewSaveOption
        olViewSaveOptionThisFolderEveryone = 0
        olViewSaveOptionThisFolderOnlyMe = 1
        olViewSaveOptionAllFoldersOfType = 2
    End Enum
#End Region

#Region "Event interfaces"
    Public Delegate Sub ApplicationEvents_11_ItemSendEventHandler(Item As Object, ByRef Cancel As Boolean)
    Public Delegate Sub ApplicationEvents_11_NewMailEventHandler()
    Public Delegate Sub ApplicationEvents_11_NewMailExEventHandler(EntryIDCollection As String)
    Public Delegate Sub ApplicationEvents_11_QuitEventHandler()
    Public Delegate Sub ApplicationEvents_11_ReminderEventHandler(Item As Object)

    ''' <summary>The application's events (apart from its Quit method, as in Outlook's own model).</summary>
    Public Interface ApplicationEvents_11_Event
        Event ItemSend As ApplicationEvents_11_ItemSendEventHandler
        Event NewMail As ApplicationEvents_11_NewMailEventHandler
        Event NewMailEx As ApplicationEvents_11_NewMailExEventHandler
        Event Quit As ApplicationEvents_11_QuitEventHandler
        Event Reminder As ApplicationEvents_11_ReminderEventHandler
    End Interface

    Public Delegate Sub ExplorerEvents_10_ActivateEventHandler()
    Public Delegate Sub ExplorerEvents_10_SelectionChangeEventHandler()
    Public Delegate Sub ExplorerEvents_10_BeforeItemPasteEventHandler(ByRef ClipboardContent As Object, Target As MAPIFolder, ByRef Cancel As Boolean)
    Public Delegate Sub ExplorerEvents_10_InlineResponseEventHandler(Item As Object)

    Public Interface ExplorerEvents_10_Event
        Event Activate As ExplorerEvents_10_ActivateEventHandler
        Event SelectionChange As ExplorerEvents_10_SelectionChangeEventHandler
        Event BeforeItemPaste As ExplorerEvents_10_BeforeItemPasteEventHandler
        Event InlineResponse As ExplorerEvents_10_InlineResponseEventHandler
    End Interface

    Public Delegate Sub InspectorEvents_10_CloseEventHandler()
    Public Delegate Sub InspectorEvents_10_ActivateEventHandler()

    Public Interface InspectorEvents_10_Event
        Event Close As InspectorEvents_10_CloseEventHandler
        Event Activate As InspectorEvents_10_ActivateEventHandler
    End Interface

    Public Delegate Sub InspectorsEvents_NewInspectorEventHandler(Inspector As Inspector)
    Public Delegate Sub ItemsEvents_ItemAddEventHandler(Item As Object)
    Public Delegate Sub ReminderCollectionEvents_ReminderRemoveEventHandler()
    Public Delegate Sub ItemEvents_10_ForwardEventHandler(Forward As Object, ByRef Cancel As Boolean)
    Public Delegate Sub ItemEvents_10_BeforeDeleteEventHandler(Item As Object, ByRef Cancel As Boolean)
    Public Delegate Sub ItemEvents_10_PropertyChangeEventHandler(Name As String)

    Public Interface ItemEvents_10_Event
        Event Forward As ItemEvents_10_ForwardEventHandler
    End Interface
#End Region

    ''' <summary>Outlook itself. CreateObject("Outlook.Application") gives a new session with the default folders.</summary>
    <ComVisible(True), ProgId("Outlook.Application")>
    Public Class Application
        Implements ApplicationEvents_11_Event

        Public Event ItemSend As ApplicationEvents_11_ItemSendEventHandler Implements ApplicationEvents_11_Event.ItemSend
        Public Event NewMail As ApplicationEvents_11_NewMailEventHandler Implements ApplicationEvents_11_Event.NewMail
        Public Event NewMailEx As ApplicationEvents_11_NewMailExEventHandler Implements ApplicationEvents_11_Event.NewMailEx
        Public Event ApplicationQuit As ApplicationEvents_11_QuitEventHandler Implements ApplicationEvents_11_Event.Quit
        ''' <summary>
        ''' Nothing in this class raises Reminder, so its handlers never run. Outlook raises it when
        ''' a reminder comes due.
        ''' </summary>
        Public Event Reminder As ApplicationEvents_11_ReminderEventHandler Implements ApplicationEvents_11_Event.Reminder

        Public ReadOnly Property Session As [NameSpace]
        Public ReadOnly Property Inspectors As Inspectors
        Public ReadOnly Property Explorers As Explorers
        Public ReadOnly Property Reminders As Reminders
        ''' <summary>
        ''' This is a fixed value. Outlook reports the build that is installed.
        ''' </summary>
        Public Property Version As String = "16.0.0.0"
        Public Property Name As String = "Outlook"
        Friend mbQuit As Boolean

        ''' <summary>
        ''' Each New builds a separate session with its own folders, stores and EntryIDs. Outlook
        ''' runs as a single instance and hands every caller the one running application.
        ''' </summary>
        Public Sub New()
            Session = New [NameSpace](Me)
            Inspectors = New Inspectors(Me)
            Explorers = New Explorers(Me)
            Reminders = New Reminders()
            Explorers.Add(Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox))
        End Sub

        ''' <summary>The application itself (Outlook's Application.Application).</summary>
        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public Function GetNamespace(Type As String) As [NameSpace]
            If Not String.Equals(Type, "MAPI", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Unknown namespace " & Type)
            Return Session
        End Function

        Public Function ActiveExplorer() As Explorer
            Return Explorers.Active
        End Function

        Public Function ActiveInspector() As Inspector
            Return Inspectors.Active
        End Function

        ''' <summary>The inspector in front if there is one, else the explorer.</summary>
        Public Function ActiveWindow() As Object
            If Inspectors.Active IsNot Nothing Then Return Inspectors.Active
            Return Explorers.Active
        End Function

        ''' <summary>Closes every inspector and raises Quit.</summary>
        Public Sub Quit()
            If mbQuit Then Return
            For Each insp As _Inspector In Inspectors.ToArray()
                insp.Close(OlInspectorClose.olDiscard)
            Next
            mbQuit = True
            RaiseEvent ApplicationQuit()
        End Sub

        ''' <summary>Sends: ItemSend may cancel; otherwise the item is stamped as sent and filed in Sent Items (or dropped when DeleteAfterSubmit).</summary>
        Friend Function DoSend(item As MailItem) As Boolean
            ' Outlook queues a sent mail in the Outbox and sends it later. Here the item is
            ' stamped sent and filed in Sent Items at once, and the same object stays usable
            ' afterwards.
            Dim bCancel As Boolean = False
            RaiseEvent ItemSend(item, bCancel)
            If bCancel Then Return False
            item.MarkSent()
            Dim insp As _Inspector = Inspectors.Find(item)
            If insp IsNot Nothing Then insp.Close(OlInspectorClose.olDiscard)
            If item.Parent IsNot Nothing Then item.Parent.Items.RemoveItem(item)
            If Not item.DeleteAfterSubmit Then Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail).Items.AddItem(item)
            Return True
        End Function

        ''' <summary>Host side: a mail arrives in the Inbox (ItemAdd, NewMail, NewMailEx).</summary>
        Public Sub Deliver(item As MailItem)
            item.MarkReceived()
            Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Items.AddItem(item)
            RaiseEvent NewMail()
            RaiseEvent NewMailEx(item.EntryID)
        End Sub
    End Class

    ''' <summary>The MAPI session: stores, default folders, items by EntryID, the current user and accounts.</summary>
    Public Class [NameSpace]
        Private ReadOnly moApp As Application
        Private ReadOnly moDefault As New Dictionary(Of OlDefaultFolders, MAPIFolder)
        Friend ReadOnly moById As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Folders As Folders
        Public ReadOnly Property Accounts As Accounts
        Public ReadOnly Property Stores As Stores
        Public Property CurrentUser As Recipient
        Public Property ExchangeConnectionMode As OlExchangeConnectionMode = OlExchangeConnectionMode.olNoExchange
        Public ReadOnly Property Application As Application
            Get
                Return moApp
            End Get
        End Property

        Friend Sub New(app As Application)
            moApp = app
            Dim sUser As String = Environment.UserName
            CurrentUser = New Recipient(Me, sUser, sUser & "@localhost", OlMailRecipientType.olOriginator)
            Dim store As New Store(Me, "Outlook Data File")
            Stores = New Stores()
            Stores.AddStore(store)
            Folders = New Folders(Me, Nothing)
            Dim root As MAPIFolder = Folders.Add(store.DisplayName)
            store.Root = root
            For Each kv In New Dictionary(Of OlDefaultFolders, String) From {
                {OlDefaultFolders.olFolderInbox, "Inbox"}, {OlDefaultFolders.olFolderSentMail, "Sent Items"},
                {OlDefaultFolders.olFolderOutbox, "Outbox"}, {OlDefaultFolders.olFolderDeletedItems, "Deleted Items"},
                {OlDefaultFolders.olFolderDrafts, "Drafts"}, {OlDefaultFolders.olFolderCalendar, "Calendar"},
                {OlDefaultFolders.olFolderContacts, "Contacts"}}
                moDefault(kv.Key) = root.Folders.Add(kv.Value)
            Next
            Accounts = New Accounts()
            Accounts.AddAccount(New Account With {.DisplayName = CurrentUser.Address, .SmtpAddress = CurrentUser.Address, .UserName = sUser, .AccountType = OlAccountType.olOtherAccount, .DeliveryStore = store, .CurrentUser = CurrentUser})
        End Sub

        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Me
            End Get
        End Property

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Dim f As MAPIFolder = Nothing
            If moDefault.TryGetValue(FolderType, f) Then Return f
            Throw New COMException("The folder is not available in this session")
        End Function

        Public Function GetItemFromID(EntryIDItem As String, Optional EntryIDStore As Object = Nothing) As Object
            Dim o As Object = Nothing
            ' EntryIDStore is ignored here, and the lookup covers only this session's registry.
            ' Outlook uses that argument to choose the store to search.
            If EntryIDItem IsNot Nothing AndAlso moById.TryGetValue(EntryIDItem, o) Then Return o
            Throw New COMException("The item could not be found")
        End Function

        Public Function GetAddressEntryFromID(ID As String) As AddressEntry
            Return CType(GetItemFromID(ID), AddressEntry)
        End Function

        ''' <summary>The session's address book: every address entry the session holds.</summary>
        Public Function GetGlobalAddressList() As AddressList
            ' Outlook returns the Exchange Global Address List here. This stub returns every
            ' AddressEntry the session registered, including the one made for each recipient added
            ' to any mail, so the same address can appear many times.
            Return New AddressList(moById.Values.OfType(Of AddressEntry)().ToList())
        End Function

        ''' <summary>Opens a saved message file as a mail item outside any folder: an Outlook .msg (read with MsgReader), or RFC 822 text as SaveAs writes it.</summary>
        Public Function OpenSharedItem(Path As String) As Object
            Dim ab As Byte() = File.ReadAllBytes(Path)
            ' Any file without these four leading bytes is parsed as the header text that SaveAs
            ' writes. Outlook's OpenSharedItem does not accept such text files.
            If ab.Length < 4 OrElse ab(0) <> &HD0 OrElse ab(1) <> &HCF OrElse ab(2) <> &H11 OrElse ab(3) <> &HE0 Then Return MailItem.FromMimeFile(moApp, Path)
            Dim m As New MailItem(moApp, Nothing)
            Using msg As New Global.MsgReader.Outlook.Storage.Message(New MemoryStream(ab))
                m.Subject = If(msg.Subject, "")
                If Not String.IsNullOrEmpty(msg.BodyHtml) Then m.HTMLBody = msg.BodyHtml
                If Not String.IsNullOrEmpty(msg.BodyText) Then m.Body = msg.BodyText
                m.BodyFormat = If(String.IsNullOrEmpty(msg.BodyHtml), OlBodyFormat.olFormatPlain, OlBodyFormat.olFormatHTML)
                If msg.Sender IsNot Nothing Then
                    m.SenderName = If(msg.Sender.DisplayName, "")
                    m.SenderEmailAddress = If(msg.Sender.Email, "")
                End If
                m.Sent = msg.SentOn.HasValue
                If msg.SentOn.HasValue Then m.SentOn = msg.SentOn.Value.LocalDateTime
                If msg.ReceivedOn.HasValue Then m.ReceivedTime = msg.ReceivedOn.Value.LocalDateTime
                For Each r In msg.Recipients
                    Dim oType As OlMailRecipientType = OlMailRecipientType.olTo
                    If r.Type.HasValue AndAlso r.Type.Value = Global.MsgReader.Outlook.RecipientType.Cc Then oType = OlMailRecipientType.olCC
                    If r.Type.HasValue AndAlso r.Type.Value = Global.MsgReader.Outlook.RecipientType.Bcc Then oType = OlMailRecipientType.olBCC
                    m.Recipients.Add(If(r.DisplayName, "") & " <" & If(r.Email, "") & ">").Type = oType
                Next
                For Each a In msg.Attachments.OfType(Of Global.MsgReader.Outlook.Storage.Attachment)()
                    Dim sTemp As String = System.IO.Path.GetTempFileName()
                    File.WriteAllBytes(sTemp, a.Data)
                    m.Attachments.Add(sTemp, DisplayName:=a.FileName).FileName = a.FileName
                    File.Delete(sTemp)
                Next
            End Using
            m.Saved = True
            Return m
        End Function

        Friend Function NewEntryID() As String
            Return Guid.NewGuid().ToString("N").ToUpperInvariant()
        End Function

        Friend Sub Register(id As String, o As Object)
            moById(id) = o
        End Sub
    End Class

    Public Class Store
        Private ReadOnly moNs As [NameSpace]
        Public Property DisplayName As String
        Public ReadOnly Property StoreID As String
        Friend Property Root As MAPIFolder

        Friend Sub New(ns As [NameSpace], sName As String)
            moNs = ns
            DisplayName = sName
            StoreID = ns.NewEntryID()
        End Sub

        Public Function GetRootFolder() As MAPIFolder
            Return Root
        End Function

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Return moNs.GetDefaultFolder(FolderType)
        End Function
    End Class

    Public Class Stores
        Implements IEnumerable
        Private ReadOnly moList As New List(Of Store)
        Friend Sub AddStore(s As Store)
            moList.Add(s)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Store
            Get
                ' This takes a position only, so a store's display name fails in CInt. Outlook's
                ' Stores.Item also accepts the display name.
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function
    End Class

    Public Class Account
        Public Property DisplayName As String
        Public Property CurrentUser As Recipient
        Public Property SmtpAddress As String
        Public Property UserName As String
        Public Property AccountType As OlAccountType
        Public Property DeliveryStore As Store
    End Class

    Public Class Accounts
        Implements IEnumerable
        Private ReadOnly moList As New List(Of Account)
        Public Sub AddAccount(a As Account)
            moList.Add(a)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Account
            Get
                If TypeOf Index Is String Then Return moList.Find(Function(a) String.Equals(a.DisplayName, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function
    End Class

#Region "Folders"
    Public Class MAPIFolder
        Friend ReadOnly moNs As [NameSpace]
        Public Property Name As String
        Public ReadOnly Property EntryID As String
        Public ReadOnly Property Items As Items
        Public ReadOnly Property Folders As Folders
        Public ReadOnly Property Views As New Views()
        Public ReadOnly Property Parent As Object
        Public Property Description As String

        Friend Sub New(ns As [NameSpace], sName As String, oParent As Object)
            moNs = ns
            Name = sName
            Parent = oParent
            EntryID = ns.NewEntryID()
            Items = New Items(Me)
            Folders = New Folders(ns, Me)
            ns.Register(EntryID, Me)
        End Sub

        Public ReadOnly Property StoreID As String
            Get
                Return moNs.Stores(1).StoreID
            End Get
        End Property

        Public ReadOnly Property Store As Store
            Get
                Return moNs.Stores(1)
            End Get
        End Property

        Public ReadOnly Property FolderPath As String
            Get
                Dim p As MAPIFolder = TryCast(Parent, MAPIFolder)
                Return If(p Is Nothing, "\\" & Name, p.FolderPath & "\" & Name)
            End Get
        End Property

        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return moNs
            End Get
        End Property
    End Class

    Public Class Folder
        Inherits MAPIFolder
        Friend Sub New(ns As [NameSpace], sName As String, oParent As Object)
            MyBase.New(ns, sName, oParent)
        End Sub
    End Class

    Public Class Folders
        Inherits Core.OfficeCollection(Of MAPIFolder)
        Private ReadOnly moNs As [NameSpace]
        Private ReadOnly moParent As MAPIFolder

        Friend Sub New(ns As [NameSpace], parent As MAPIFolder)
            moNs = ns
            moParent = parent
        End Sub

        Public Function Add(Name As String, Optional Type As Object = Nothing) As MAPIFolder
            ' Type is ignored, and a duplicate name simply adds a second folder. Outlook uses Type
            ' to set the folder's default item type and rejects a duplicate name.
            Dim f As New Folder(moNs, Name, If(CType(moParent, Object), moNs))
            moList.Add(f)
            Return f
        End Function

        Default Public ReadOnly Property Item(Index As Object) As MAPIFolder
            Get
                If TypeOf Index Is String Then
                    Dim f = moList.Find(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If f Is Nothing Then Throw New COMException("No folder named " & CStr(Index))
                    Return f
                End If
                Return moList(CInt(Index) - 1)
            End Get
        End Property

    End Class

    ''' <summary>The items of a folder, 1-based; ItemAdd fires when one is filed here.</summary>
    Public Class Items
        Implements IEnumerable
        Private ReadOnly moFolder As MAPIFolder
        Private ReadOnly moList As New List(Of Object)
        Private msSortProperty As String
        Private mbSortDescending As Boolean
        Private moFound As List(Of Object)
        Private mnFound As Integer

        Public Event ItemAdd As ItemsEvents_ItemAddEventHandler

        Friend Sub New(folder As MAPIFolder)
            moFolder = folder
        End Sub

        Public ReadOnly Property Parent As MAPIFolder
            Get
                Return moFolder
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then Return moList.Find(Function(o) String.Equals(CStr(Prop(o, "Subject")), CStr(Index)))
                Return Ordered()(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Orders the items by the named property ("[ReceivedTime]" or "ReceivedTime").</summary>
        Public Sub Sort([Property] As String, Optional Descending As Object = False)
            ' Any property name is accepted. For an unknown name, Prop gives Nothing for every
            ' item, so the order stays as filed. Outlook raises an error for a property it does
            ' not know.
            msSortProperty = [Property].Trim("["c, "]"c)
            mbSortDescending = CBool(Descending)
        End Sub

        Private Function Ordered() As List(Of Object)
            If String.IsNullOrEmpty(msSortProperty) Then Return moList
            Dim l = New List(Of Object)(moList)
            l.Sort(Function(a, b) Comparer.Default.Compare(Prop(a, msSortProperty), Prop(b, msSortProperty)))
            If mbSortDescending Then l.Reverse()
            Return l
        End Function

        ''' <summary>Find with a filter of the form "[Property] = 'value'" (also &lt;&gt;, and AND between terms).</summary>
        Public Function Find(Filter As String) As Object
            ' Only = and <> joined by AND are understood, and both sides are compared as
            ' case-insensitive text. For example, "[UnRead] = 'true'" matches an unread mail
            ' because True prints as "True". Outlook also takes <, >, OR, NOT and typed date or
            ' number comparisons.
            moFound = Ordered().FindAll(Function(o) Matches(o, Filter))
            mnFound = 0
            Return FindNext()
        End Function

        Public Function FindNext() As Object
            If moFound Is Nothing OrElse mnFound >= moFound.Count Then Return Nothing
            mnFound += 1
            Return moFound(mnFound - 1)
        End Function

        Public Function Restrict(Filter As String) As List(Of Object)
            ' This returns a plain List, so the result has no Sort, Find or ItemAdd. Outlook
            ' returns an Items collection.
            Return Ordered().FindAll(Function(o) Matches(o, Filter))
        End Function

        ''' <summary>An item's property by name; Nothing when this kind of item has none.</summary>
        Private Shared Function Prop(o As Object, sName As String) As Object
            Dim p = o.GetType().GetProperty(sName)
            Return If(p Is Nothing, Nothing, p.GetValue(o, Nothing))
        End Function

        Private Shared Function Matches(o As Object, sFilter As String) As Boolean
            For Each sTerm In System.Text.RegularExpressions.Regex.Split(sFilter, "\s+AND\s+", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                Dim m = System.Text.RegularExpressions.Regex.Match(sTerm.Trim(), "^\[(?<p>[^\]]+)\]\s*(?<op>=|<>)\s*'?(?<v>.*?)'?$")
                If Not m.Success Then Throw New COMException("Cannot parse the condition " & sTerm)
                Dim sName As String = m.Groups("p").Value
                Dim oVal As Object
                Dim oItem As OutlookItem = TryCast(o, OutlookItem)
                If oItem IsNot Nothing AndAlso oItem.UserProperties.Find(sName) IsNot Nothing Then
                    oVal = oItem.UserProperties.Find(sName).Value
                Else
                    oVal = Prop(o, sName)
                End If
                Dim bEq As Boolean = String.Equals(Convert.ToString(oVal), m.Groups("v").Value, StringComparison.OrdinalIgnoreCase)
                If bEq <> (m.Groups("op").Value = "=") Then Return False
            Next
            Return True
        End Function

        Public Function Add(Optional Type As Object = Nothing) As Object
            Dim app = moFolder.moNs.Application
            Dim o As OutlookItem
            If Type IsNot Nothing AndAlso CInt(Type) = OlItemType.olAppointmentItem Then
                o = New AppointmentItem(app, moFolder)
            Else
                o = New MailItem(app, moFolder)
            End If
            Return o
        End Function

        ''' <summary>Files the item here; every item a folder holds is found by its EntryID (GetItemFromID).</summary>
        Friend Sub AddItem(o As OutlookItem)
            If moList.Contains(o) Then Return
            moList.Add(o)
            o.SetParent(moFolder)
            o.GiveEntryID()
            moFolder.moNs.Register(o.EntryID, o)
            RaiseEvent ItemAdd(o)
        End Sub

        Friend Sub RemoveItem(o As Object)
            moList.Remove(o)
        End Sub

        Public Sub Remove(Index As Integer)
            moList.Remove(Item(Index))
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Ordered().ToArray().GetEnumerator()
        End Function
    End Class

    Public Class View
        Public Property Name As String
        Public Property XML As String = "<?xml version=""1.0""?><view type=""table""/>"
        Public Property ViewType As OlViewType
        Public Property SaveOption As OlViewSaveOption
        Public Property Saved As Boolean
        Public Sub Save()
            Saved = True
        End Sub
        ''' <summary>
        ''' The body is empty, so nothing changes. Outlook applies the view to the folder's
        ''' explorer.
        ''' </summary>
        Public Sub Apply()
        End Sub
    End Class

    Public Class Views
        Implements IEnumerable
        Private ReadOnly moList As New List(Of View)
        Public Function Add(Name As String, ViewType As OlViewType, Optional SaveOption As OlViewSaveOption = OlViewSaveOption.olViewSaveOptionThisFolderEveryone) As View
            If moList.Exists(Function(v) v.Name = Name) Then Throw New COMException("A view named " & Name & " already exists")
            Dim oView As New View With {.Name = Name, .ViewType = ViewType, .SaveOption = SaveOption}
            moList.Add(oView)
            Return oView
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As View
            Get
                If TypeOf Index Is String Then Return moList.Find(Function(v) v.Name = CStr(Index))
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function
    End Class
#End Region

#Region "Properties"
    ''' <summary>Named MAPI properties of an item, kept by their schema name.</summary>
    Public Class PropertyAccessor
        Private ReadOnly moValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Function GetProperty(SchemaName As String) As Object
            Dim o As Object = Nothing
            ' Names match only as they were stored. A proptag name never reads a built-in property
            ' such as Subject, and two schema names that Outlook treats as the same property are
            ' kept apart here.
            If moValues.TryGetValue(SchemaName, o) Then Return o
            Throw New COMException("The property """ & SchemaName & """ is unknown or cannot be found.")
        End Function

        Public Sub SetProperty(SchemaName As String, Value As Object)
            moValues(SchemaName) = Value
        End Sub

        Public Sub DeleteProperty(SchemaName As String)
            If Not moValues.Remove(SchemaName) Then Throw New COMException("The property """ & SchemaName & """ cannot be found.")
        End Sub

        Friend Function Names() As IEnumerable(Of String)
            Return moValues.Keys
        End Function
    End Class

    Public Class UserProperty
        Private ReadOnly moOwner As UserProperties
        Public Property Name As String
        Public Property Type As OlUserPropertyType
        Private moValue As Object

        Friend Sub New(owner As UserProperties, sName As String, oType As OlUserPropertyType)
            moOwner = owner
            Name = sName
            Type = oType
        End Sub

        Public Property Value As Object
            Get
                Return moValue
            End Get
            Set(v As Object)
                moValue = v
                moOwner.OnChanged(Name)
            End Set
        End Property

        Public Sub Delete()
            moOwner.RemoveProperty(Me)
        End Sub
    End Class

    Public Class UserProperties
        Inherits Core.OfficeCollection(Of UserProperty)
        Friend Event Changed(sName As String)

        Default Public ReadOnly Property Item(Index As Object) As UserProperty
            Get
                If TypeOf Index Is String Then Return Find(CStr(Index))
                Return moList(CInt(Index) - 1)
            End Get
        End Property

        Public Function Find(Name As String, Optional Custom As Object = Nothing) As UserProperty
            ' Custom is ignored here.
            Return moList.Find(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Add(Name As String, Type As OlUserPropertyType, Optional AddToFolderFields As Object = Nothing, Optional DisplayFormat As Object = Nothing) As UserProperty
            Dim p = Find(Name)
            If p IsNot Nothing Then Return p
            p = New UserProperty(Me, Name, Type)
            moList.Add(p)
            OnChanged(Name)
            Return p
        End Function

        Public Sub Remove(Index As Integer)
            RemoveProperty(moList(Index - 1))
        End Sub

        Friend Sub RemoveProperty(p As UserProperty)
            If moList.Remove(p) Then OnChanged(p.Name)
        End Sub

        Friend Sub OnChanged(sName As String)
            RaiseEvent Changed(sName)
        End Sub

    End Class
#End Region

#Region "Addresses"
    Public Class ExchangeUser
        Public Property Name As String
        Public Property PrimarySmtpAddress As String
    End Class

    Public Class AddressEntry
        Public Property Name As String
        Public Property Address As String
        Public ReadOnly Property ID As String
        Public Property Type As String = "SMTP"
        Public Property AddressEntryUserType As OlAddressEntryUserType = OlAddressEntryUserType.olSmtpAddressEntry
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor()

        Friend Sub New(ns As [NameSpace], sName As String, sAddress As String)
            Name = sName
            Address = sAddress
            If ns IsNot Nothing Then
                ID = ns.NewEntryID()
                ns.Register(ID, Me)
            Else
                ID = Guid.NewGuid().ToString("N")
            End If
        End Sub

        ''' <summary>Exchange entries give their user; SMTP entries give Nothing.</summary>
        Public Function GetExchangeUser() As ExchangeUser
            If AddressEntryUserType <> OlAddressEntryUserType.olExchangeUserAddressEntry AndAlso AddressEntryUserType <> OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then Return Nothing
            Return New ExchangeUser With {.Name = Name, .PrimarySmtpAddress = Address}
        End Function
    End Class

    Public Class AddressList
        Public ReadOnly Property AddressEntries As AddressEntries

        Friend Sub New(entries As List(Of AddressEntry))
            AddressEntries = New AddressEntries(entries)
        End Sub
    End Class

    ''' <summary>Address entries by 1-based position or by name.</summary>
    Public Class AddressEntries
        Implements IEnumerable
        Private ReadOnly moList As List(Of AddressEntry)

        Friend Sub New(entries As List(Of AddressEntry))
            moList = entries
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As AddressEntry
            Get
                If TypeOf Index Is String Then
                    Dim e As AddressEntry = moList.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If e Is Nothing Then Throw New COMException("The address entry could not be found")
                    Return e
                End If
                Return moList(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function
    End Class

    Public Class Recipient
        Public Property Name As String
        Public Property Type As Integer
        Public ReadOnly Property AddressEntry As AddressEntry
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor()
        Public Property Resolved As Boolean

        Friend Sub New(ns As [NameSpace], sName As String, sAddress As String, oType As OlMailRecipientType)
            Name = sName
            Type = oType
            AddressEntry = New AddressEntry(ns, sName, sAddress)
        End Sub

        Public ReadOnly Property Address As String
            Get
                Return AddressEntry.Address
            End Get
        End Property

        ''' <summary>Resolves when the name is (or holds) an SMTP address.</summary>
        Public Function Resolve() As Boolean
            ' No address book is consulted. A plain name without "@" never resolves, and Name and
            ' Address are left as they were.
            Resolved = Address IsNot Nothing AndAlso Address.Contains("@")
            Return Resolved
        End Function
    End Class

    Public Class Recipients
        Inherits Core.OfficeCollection(Of Recipient)
        Private ReadOnly moNs As [NameSpace]

        Friend Sub New(ns As [NameSpace])
            moNs = ns
        End Sub

        ''' <summary>Adds "Name &lt;address&gt;" or a plain address as a To recipient.</summary>
        Public Function Add(Name As String) As Recipient
            Dim m = System.Text.RegularExpressions.Regex.Match(Name, "^\s*""?(?<n>[^""<]*)""?\s*<(?<a>[^>]+)>\s*$")
            Dim r As Recipient
            If m.Success Then
                r = New Recipient(moNs, m.Groups("n").Value.Trim(), m.Groups("a").Value, OlMailRecipientType.olTo)
            Else
                r = New Recipient(moNs, Name.Trim(), Name.Trim(), OlMailRecipientType.olTo)
            End If
            moList.Add(r)
            Return r
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Recipient
            Get
                ' This takes a position only. Outlook's Recipients.Item also matches a recipient
                ' by name.
                Return moList(CInt(Index) - 1)
            End Get
        End Property

        Public Sub Remove(Index As Integer)
            moList.RemoveAt(Index - 1)
        End Sub

        Public Function ResolveAll() As Boolean
            Dim b As Boolean = True
            For Each r In moList
                b = r.Resolve() And b
            Next
            Return b
        End Function

        Friend Function Joined(oType As OlMailRecipientType) As String
            Return String.Join("; ", moList.FindAll(Function(r) r.Type = oType).ConvertAll(Function(r) r.Name))
        End Function

    End Class
#End Region

#Region "Attachments"
    Public Class Attachment
        Private ReadOnly moOwner As Attachments
        Public Property FileName As String
        Public Property DisplayName As String
        Public Property Type As OlAttachmentType = OlAttachmentType.olByValue
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor()
        Friend Property Data As Byte()

        Friend Sub New(owner As Attachments)
            moOwner = owner
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return If(Data Is Nothing, 0, Data.Length)
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return moOwner.IndexOf(Me)
            End Get
        End Property

        Public Sub SaveAsFile(Path As String)
            File.WriteAllBytes(Path, If(Data, New Byte() {}))
        End Sub

        Public Sub Delete()
            moOwner.RemoveAttachment(Me)
        End Sub
    End Class

    Public Class Attachments
        Inherits Core.OfficeCollection(Of Attachment)
        Friend Event Changed()

        ''' <summary>Attaches a file (by path) or an item (its saved message text).</summary>
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            ' Position is ignored, and Type only changes the stamp, so olByReference still copies
            ' the bytes. A MailItem source is embedded as its RFC 822 text under a ".msg" name,
            ' not as an Outlook message file.
            Dim a As New Attachment(Me)
            If TypeOf Source Is String Then
                a.Data = File.ReadAllBytes(CStr(Source))
                a.FileName = System.IO.Path.GetFileName(CStr(Source))
            ElseIf TypeOf Source Is MailItem Then
                a.Data = Encoding.UTF8.GetBytes(CType(Source, MailItem).ToMime())
                a.FileName = CType(Source, MailItem).Subject & ".msg"
                a.Type = OlAttachmentType.olEmbeddeditem
            Else
                Throw New ArgumentException("Unsupported attachment source")
            End If
            If Type IsNot Nothing AndAlso Not TypeOf Type Is System.Reflection.Missing Then a.Type = CType(CInt(Type), OlAttachmentType)
            a.DisplayName = If(DisplayName Is Nothing OrElse TypeOf DisplayName Is System.Reflection.Missing, a.FileName, CStr(DisplayName))
            moList.Add(a)
            RaiseEvent Changed()
            Return a
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Attachment
            Get
                Return moList(CInt(Index) - 1)
            End Get
        End Property

        Public Sub Remove(Index As Integer)
            RemoveAttachment(moList(Index - 1))
        End Sub

        Friend Sub RemoveAttachment(a As Attachment)
            If moList.Remove(a) Then RaiseEvent Changed()
        End Sub

        Friend Function IndexOf(a As Attachment) As Integer
            Return moList.IndexOf(a) + 1
        End Function

    End Class
#End Region

#Region "Items"
    ''' <summary>What every Outlook item has: identity, folder, subject and body, properties, attachments, save, move and delete.</summary>
    Public MustInherit Class OutlookItem
        Friend ReadOnly moApp As Application
        Private moParent As MAPIFolder
        Private msSubject As String = ""
        Private msBody As String = ""
        Private msEntryID As String
        ''' <summary>Nothing until the item is first saved, sent or stored in a folder.</summary>
        Public ReadOnly Property EntryID As String
            Get
                Return msEntryID
            End Get
        End Property
        Public ReadOnly Property UserProperties As New UserProperties()
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor()
        Public ReadOnly Property Attachments As New Attachments()
        Public Property Saved As Boolean = True
        ''' <summary>
        ''' CreationTime is writable here but read-only in Outlook.
        ''' </summary>
        Public Property CreationTime As Date = Date.Now
        Public Property LastModificationTime As Date = Date.Now
        Public Property MessageClass As String

        Public Event PropertyChange As ItemEvents_10_PropertyChangeEventHandler
        Public Event BeforeDelete As ItemEvents_10_BeforeDeleteEventHandler

        Protected Sub New(app As Application, folder As MAPIFolder)
            moApp = app
            moParent = folder
            AddHandler UserProperties.Changed, AddressOf OnChanged
            AddHandler Attachments.Changed, Sub() OnChanged("Attachments")
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return moApp
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return moApp.Session
            End Get
        End Property

        Public ReadOnly Property Parent As MAPIFolder
            Get
                Return moParent
            End Get
        End Property

        Friend Sub SetParent(f As MAPIFolder)
            moParent = f
        End Sub

        ''' <summary>Outlook gives an item its EntryID when it is first saved, sent or stored in a folder; a new item has none.</summary>
        Friend Sub GiveEntryID()
            If msEntryID Is Nothing Then msEntryID = moApp.Session.NewEntryID()
        End Sub

        Public Property Subject As String
            Get
                Return msSubject
            End Get
            Set(v As String)
                msSubject = v
                OnChanged("Subject")
            End Set
        End Property

        ''' <summary>
        ''' Setting Body leaves HTMLBody and RTFBody unchanged, so after Body = "x" the old HTML is
        ''' still returned. In Outlook, setting Body replaces the HTML body.
        ''' </summary>
        Public Overridable Property Body As String
            Get
                Return msBody
            End Get
            Set(v As String)
                msBody = v
                OnChanged("Body")
            End Set
        End Property

        Protected Sub OnChanged(sName As String)
            Saved = False
            LastModificationTime = Date.Now
            RaiseEvent PropertyChange(sName)
        End Sub

        ''' <summary>Saving files the item in its folder (Drafts for a new mail) and makes it findable by EntryID.</summary>
        Public Sub Save()
            GiveEntryID()
            moApp.Session.Register(EntryID, Me)
            If moParent IsNot Nothing Then moParent.Items.AddItem(Me)
            Saved = True
        End Sub

        Public Function Move(DestFldr As MAPIFolder) As Object
            If moParent IsNot Nothing Then moParent.Items.RemoveItem(Me)
            DestFldr.Items.AddItem(Me)
            Return Me
        End Function

        ''' <summary>BeforeDelete may cancel; otherwise the item goes to Deleted Items, or is removed when it is already there.</summary>
        Public Sub Delete()
            Dim bCancel As Boolean = False
            RaiseEvent BeforeDelete(Me, bCancel)
            If bCancel Then Return
            Dim deleted = moApp.Session.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems)
            If moParent IsNot Nothing Then moParent.Items.RemoveItem(Me)
            If moParent Is deleted Then
                moApp.Session.moById.Remove(EntryID)
                moParent = Nothing
            Else
                deleted.Items.AddItem(Me)
            End If
        End Sub

        Public Function GetInspector() As Inspector
            Return moApp.Inspectors.GetOrCreate(Me)
        End Function

        ''' <summary>Opens the item in an inspector (NewInspector fires once per item).</summary>
        Public Sub Display(Optional Modal As Object = Nothing)
            ' Modal is ignored, so Display never blocks.
            moApp.Inspectors.Show(Me)
        End Sub

        Public Sub Close(SaveMode As OlInspectorClose)
            ' olPromptForSave acts like olDiscard because no prompt is shown.
            If SaveMode = OlInspectorClose.olSave Then Save()
            Dim insp As _Inspector = moApp.Inspectors.Find(Me)
            If insp IsNot Nothing Then insp.Close(SaveMode)
        End Sub

        Public Overridable Sub SaveAs(Path As String, Optional Type As Object = Nothing)
            ' Every type except olTXT and olRTF is written as RFC 822 text, including olMSG,
            ' olHTML, olDoc and olTemplate. Outlook writes each of those in its own file format.
            Dim oType As OlSaveAsType = If(Type Is Nothing OrElse TypeOf Type Is System.Reflection.Missing, OlSaveAsType.olMSG, CType(CInt(Type), OlSaveAsType))
            If oType = OlSaveAsType.olTXT Then
                File.WriteAllText(Path, Subject & vbCrLf & vbCrLf & Body)
            ElseIf oType = OlSaveAsType.olRTF Then
                ' The header lines Outlook prints above the body, then the body, as RTF.
                Dim sb As New StringBuilder()
                Dim m As _MailItem = TryCast(Me, _MailItem)
                If m IsNot Nothing Then
                    If m.SenderEmailAddress <> "" Then sb.Append("From:" & vbTab & m.SenderName & " <" & m.SenderEmailAddress & ">" & vbLf)
                    If m.Sent Then sb.Append("Sent:" & vbTab & m.SentOn.ToString("f") & vbLf)
                    If m.To <> "" Then sb.Append("To:" & vbTab & m.To & vbLf)
                    If m.CC <> "" Then sb.Append("Cc:" & vbTab & m.CC & vbLf)
                End If
                sb.Append("Subject:" & vbTab & Subject & vbLf & vbLf & Body)
                File.WriteAllText(Path, Global.Aspose.Email.Mapi.MapiMessage.RtfFromText(sb.ToString()))
            Else
                File.WriteAllText(Path, ToMime())
            End If
        End Sub

        Public Sub PrintOut()
            ' This writes one line to the console instead of printing.
            Console.WriteLine("[Outlook] print: " & Subject)
        End Sub

        ''' <summary>The item as RFC 822 text, the form SaveAs writes and OpenSharedItem reads.</summary>
        Friend Overridable Function ToMime() As String
            Dim sb As New StringBuilder()
            sb.Append("Subject: ").Append(Subject).Append(vbCrLf)
            sb.Append("Date: ").Append(CreationTime.ToString("r")).Append(vbCrLf)
            For Each p As UserProperty In UserProperties
                sb.Append("X-UserProperty-").Append(p.Name).Append(": ").Append(Convert.ToString(p.Value)).Append(vbCrLf)
            Next
            For Each n In PropertyAccessor.Names()
                Dim i As Integer = n.LastIndexOf("/"c)
                If i >= 0 AndAlso n.Substring(i + 1).StartsWith("X-", StringComparison.OrdinalIgnoreCase) Then sb.Append(n.Substring(i + 1).TrimEnd("}"c)).Append(": ").Append(Convert.ToString(PropertyAccessor.GetProperty(n))).Append(vbCrLf)
            Next
            sb.Append(vbCrLf).Append(Body)
            Return sb.ToString()
        End Function
    End Class

    Public Class _MailItem
        Inherits OutlookItem
        Implements ItemEvents_10_Event

        Public Event ItemForward As ItemEvents_10_ForwardEventHandler Implements ItemEvents_10_Event.Forward

        Private msHtml As String = ""
        Private mbRtf As Byte() = New Byte() {}
        Public ReadOnly Property Recipients As Recipients
        Public Property BodyFormat As OlBodyFormat = OlBodyFormat.olFormatHTML
        Public Property DeleteAfterSubmit As Boolean
        Public Property Sent As Boolean
        Public Property SentOn As Date = New Date(4501, 1, 1)
        Public Property ReceivedTime As Date = New Date(4501, 1, 1)
        Public Property Sender As AddressEntry
        Public Property SenderName As String = ""
        Public Property SenderEmailAddress As String = ""
        Public Property SenderEmailType As String = "SMTP"
        Public Property SentOnBehalfOfName As String = ""
        Public Property SendUsingAccount As Account
        Public Property ConversationTopic As String = ""
        Public Property ConversationIndex As String = ""
        Public Property ConversationID As String = Guid.NewGuid().ToString("N").ToUpperInvariant()
        Public Property UnRead As Boolean

        Friend Sub New(app As Application, folder As MAPIFolder)
            MyBase.New(app, folder)
            Recipients = New Recipients(app.Session)
            MessageClass = "IPM.Note"
            SendUsingAccount = app.Session.Accounts(1)
        End Sub

        Public Property HTMLBody As String
            Get
                Return msHtml
            End Get
            Set(v As String)
                msHtml = v
                MyBase.Body = Global.Aspose.Email.MailMessage.HtmlText(v)
                OnChanged("HTMLBody")
            End Set
        End Property

        Public Property RTFBody As Object
            Get
                Return mbRtf
            End Get
            Set(v As Object)
                mbRtf = CType(v, Byte())
                OnChanged("RTFBody")
            End Set
        End Property

        Public Property [To] As String
            Get
                Return Recipients.Joined(OlMailRecipientType.olTo)
            End Get
            Set(v As String)
                ' Each assignment appends To recipients to those already present. Outlook replaces
                ' the To list. CC and BCC are read-only here, while Outlook lets callers set them.
                For Each s In v.Split(";"c)
                    If s.Trim() <> "" Then Recipients.Add(s)
                Next
            End Set
        End Property

        Public ReadOnly Property CC As String
            Get
                Return Recipients.Joined(OlMailRecipientType.olCC)
            End Get
        End Property

        Public ReadOnly Property BCC As String
            Get
                Return Recipients.Joined(OlMailRecipientType.olBCC)
            End Get
        End Property

        ''' <summary>Sends through the application (ItemSend can cancel).</summary>
        Public Sub Send()
            If Recipients.Count = 0 Then Throw New COMException("Outlook does not recognize one or more names.")
            moApp.DoSend(CType(Me, MailItem))
        End Sub

        Friend Sub MarkSent()
            Sent = True
            SentOn = Date.Now
            ' The sender is always the session's CurrentUser, whatever SendUsingAccount or
            ' SentOnBehalfOfName hold.
            Sender = moApp.Session.CurrentUser.AddressEntry
            SenderName = Sender.Name
            SenderEmailAddress = Sender.Address
            If ConversationTopic = "" Then ConversationTopic = Subject
            GiveEntryID()
            Saved = True
        End Sub

        Friend Sub MarkReceived()
            Sent = True
            ReceivedTime = Date.Now
            If SentOn.Year = 4501 Then SentOn = ReceivedTime
            UnRead = True
            If ConversationTopic = "" Then ConversationTopic = Subject
            Saved = True
        End Sub

        Private Function Respond(sPrefix As String, bAll As Boolean, bForward As Boolean) As MailItem
            Dim m As New MailItem(moApp, moApp.Session.GetDefaultFolder(OlDefaultFolders.olFolderDrafts))
            m.Subject = sPrefix & Subject
            m.HTMLBody = "<br/><hr/>" & HTMLBody
            m.ConversationTopic = ConversationTopic
            m.ConversationID = ConversationID
            If Not bForward Then
                m.Recipients.Add(If(SenderEmailAddress <> "", SenderEmailAddress, moApp.Session.CurrentUser.Address))
                If bAll Then
                    For Each r As Recipient In Recipients
                        If Not String.Equals(r.Address, moApp.Session.CurrentUser.Address, StringComparison.OrdinalIgnoreCase) Then m.Recipients.Add(r.Address)
                    Next
                End If
            Else
                For Each a As Attachment In Attachments
                    Dim c = m.Attachments.Add(Path.GetTempFileName())
                    c.Data = a.Data
                    c.FileName = a.FileName
                    c.DisplayName = a.DisplayName
                Next
            End If
            Return m
        End Function

        Public Function Reply() As MailItem
            Return Respond("RE: ", False, False)
        End Function

        Public Function ReplyAll() As MailItem
            ' Every other recipient, including CC and BCC, is added as a To recipient. Outlook
            ' keeps CC recipients on CC and leaves BCC recipients out.
            Return Respond("RE: ", True, False)
        End Function

        ''' <summary>Makes the forward; the Forward event may cancel it (then Nothing is returned).</summary>
        Public Function Forward() As MailItem
            Dim m = Respond("FW: ", False, True)
            Dim bCancel As Boolean = False
            RaiseEvent ItemForward(m, bCancel)
            Return If(bCancel, Nothing, m)
        End Function

        Public Function Copy() As Object
            ' Only the subject, HTML body, recipients and user properties are carried over.
            ' Attachments, sender and sent state are not copied, although Outlook's copy keeps the
            ' attachments.
            Dim m As New MailItem(moApp, Parent)
            m.Subject = Subject
            m.HTMLBody = HTMLBody
            For Each r As Recipient In Recipients
                m.Recipients.Add(r.Name & " <" & r.Address & ">").Type = r.Type
            Next
            For Each p As UserProperty In UserProperties
                m.UserProperties.Add(p.Name, p.Type).Value = p.Value
            Next
            Return m
        End Function

        Friend Overrides Function ToMime() As String
            Dim sb As New StringBuilder()
            If SenderEmailAddress <> "" Then sb.Append("From: ").Append(SenderName).Append(" <").Append(SenderEmailAddress).Append(">").Append(vbCrLf)
            For Each r As Recipient In Recipients
                sb.Append(If(r.Type = OlMailRecipientType.olCC, "Cc: ", If(r.Type = OlMailRecipientType.olBCC, "Bcc: ", "To: "))).Append(r.Name).Append(" <").Append(r.Address).Append(">").Append(vbCrLf)
            Next
            Return sb.ToString() & MyBase.ToMime()
        End Function

        ''' <summary>Reads a message written by SaveAs (headers, a blank line, then the body).</summary>
        Friend Shared Function FromMimeFile(app As Application, sPath As String) As MailItem
            Dim m As New MailItem(app, Nothing)
            Dim lines = File.ReadAllLines(sPath)
            Dim i As Integer = 0
            While i < lines.Length AndAlso lines(i) <> ""
                Dim k As Integer = lines(i).IndexOf(":"c)
                If k > 0 Then
                    Dim sName = lines(i).Substring(0, k)
                    Dim sVal = lines(i).Substring(k + 1).Trim()
                    Select Case sName.ToLowerInvariant()
                        Case "subject" : m.Subject = sVal
                        Case "from"
                            Dim r = m.Recipients.Add(sVal)
                            m.SenderName = r.Name
                            m.SenderEmailAddress = r.Address
                            m.Recipients.Remove(m.Recipients.Count)
                        Case "to" : m.Recipients.Add(sVal).Type = OlMailRecipientType.olTo
                        Case "cc" : m.Recipients.Add(sVal).Type = OlMailRecipientType.olCC
                        Case "bcc" : m.Recipients.Add(sVal).Type = OlMailRecipientType.olBCC
                        Case Else
                            If sName.StartsWith("X-UserProperty-", StringComparison.OrdinalIgnoreCase) Then
                                m.UserProperties.Add(sName.Substring(15), OlUserPropertyType.olText).Value = sVal
                            ElseIf sName.StartsWith("X-", StringComparison.OrdinalIgnoreCase) Then
                                m.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/" & sName, sVal)
                            End If
                    End Select
                End If
                i += 1
            End While
            m.Body = String.Join(vbCrLf, lines, Math.Min(i + 1, lines.Length), Math.Max(0, lines.Length - i - 1))
            m.Sent = m.SenderEmailAddress <> ""
            m.Saved = True
            Return m
        End Function
    End Class

    Public Class MailItem
        Inherits _MailItem
        Friend Sub New(app As Application, folder As MAPIFolder)
            MyBase.New(app, folder)
        End Sub
    End Class

    Public Class ReportItem
        Inherits OutlookItem
        Public Property ConversationTopic As String = ""
        Public Property ConversationID As String = ""
        Friend Sub New(app As Application, folder As MAPIFolder)
            MyBase.New(app, folder)
            MessageClass = "REPORT.IPM.Note.NDR"
        End Sub
    End Class

    Public Class _AppointmentItem
        Inherits OutlookItem
        ''' <summary>
        ''' Setting Start does not move End, so moving Start one hour later shrinks Duration by 60
        ''' minutes. Outlook moves End as well and keeps the duration.
        ''' </summary>
        Public Property Start As Date = Date.Now
        Public Property [End] As Date = Date.Now.AddMinutes(30)
        Public Property Location As String = ""
        ''' <summary>
        ''' Organizer is writable here but read-only in Outlook.
        ''' </summary>
        Public Property Organizer As String = ""
        Public Property RequiredAttendees As String = ""
        Public Property OptionalAttendees As String = ""
        Public Property ReminderSet As Boolean

        Friend Sub New(app As Application, folder As MAPIFolder)
            MyBase.New(app, folder)
            MessageClass = "IPM.Appointment"
            Organizer = app.Session.CurrentUser.Name
        End Sub

        Public Property Duration As Integer
            Get
                Return CInt(([End] - Start).TotalMinutes)
            End Get
            Set(v As Integer)
                [End] = Start.AddMinutes(v)
            End Set
        End Property
    End Class

    Public Class AppointmentItem
        Inherits _AppointmentItem
        Friend Sub New(app As Application, folder As MAPIFolder)
            MyBase.New(app, folder)
        End Sub
    End Class
#End Region

#Region "Windows"
    Public Class Selection
        Implements IEnumerable
        Private ReadOnly moList As New List(Of Object)
        Friend Sub New(items As IEnumerable(Of Object))
            moList.AddRange(items)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return moList(CInt(Index) - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function
    End Class

    ''' <summary>Base of Outlook's windows.</summary>
    Public Class Window
        Public Property Caption As String = ""
        Public Property WindowState As Integer
    End Class

    ''' <summary>A folder view: the current folder and the items selected in it.</summary>
    Public Class Explorer
        Inherits Window
        Implements ExplorerEvents_10_Event

        Private ReadOnly moApp As Application
        Private ReadOnly moSelected As New List(Of Object)
        Private moFolder As MAPIFolder

        Public Event ExplorerActivate As ExplorerEvents_10_ActivateEventHandler Implements ExplorerEvents_10_Event.Activate
        Public Event SelectionChange As ExplorerEvents_10_SelectionChangeEventHandler Implements ExplorerEvents_10_Event.SelectionChange
        Public Event BeforeItemPaste As ExplorerEvents_10_BeforeItemPasteEventHandler Implements ExplorerEvents_10_Event.BeforeItemPaste
        Public Event InlineResponse As ExplorerEvents_10_InlineResponseEventHandler Implements ExplorerEvents_10_Event.InlineResponse

        Friend Sub New(app As Application, folder As MAPIFolder)
            moApp = app
            moFolder = folder
            Caption = folder.Name
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return moApp
            End Get
        End Property

        Public Property CurrentFolder As MAPIFolder
            Get
                Return moFolder
            End Get
            Set(v As MAPIFolder)
                moFolder = v
                Caption = v.Name
                ClearSelection()
            End Set
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                ' Nothing ever adds to moSelected, so Count is always 0 and ClearSelection never
                ' raises SelectionChange.
                Return New Selection(moSelected)
            End Get
        End Property

        Public Sub Activate()
            moApp.Explorers.Active = Me
            RaiseEvent ExplorerActivate()
        End Sub

        Public Sub ClearSelection()
            If moSelected.Count = 0 Then Return
            moSelected.Clear()
            RaiseEvent SelectionChange()
        End Sub

        ''' <summary>Host side: pastes the clipboard content into a folder (BeforeItemPaste may cancel). Returns whether the paste went ahead.</summary>
        Public Function Paste(ClipboardContent As Object, Target As MAPIFolder) As Boolean
            Dim bCancel As Boolean = False
            RaiseEvent BeforeItemPaste(ClipboardContent, Target, bCancel)
            If bCancel Then Return False
            Dim it As OutlookItem = TryCast(ClipboardContent, OutlookItem)
            If it IsNot Nothing Then it.Move(Target)
            Return True
        End Function
    End Class

    Public Class Explorers
        Inherits Core.OfficeCollection(Of Explorer)
        Private ReadOnly moApp As Application
        Friend Property Active As Explorer

        Friend Sub New(app As Application)
            moApp = app
        End Sub

        Public Function Add(Folder As Object, Optional DisplayMode As Object = Nothing) As Explorer
            Dim e As New Explorer(moApp, CType(Folder, MAPIFolder))
            moList.Add(e)
            If Active Is Nothing Then Active = e
            Return e
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Explorer
            Get
                Return moList(CInt(Index) - 1)
            End Get
        End Property

    End Class

    ''' <summary>An inspector's methods and properties; its events are InspectorEvents_10_Event's.</summary>
    Public Interface _Inspector
        ReadOnly Property Application As Application
        ReadOnly Property Caption As String
        ReadOnly Property CurrentItem As Object
        ReadOnly Property WordEditor As Object
        Function IsWordMail() As Boolean
        Sub Activate()
        Sub Close(SaveMode As OlInspectorClose)
        Sub Display(Optional Modal As Object = Nothing)
    End Interface

    ''' <summary>A window showing one item: as in the interop, an interface with _Inspector's members and InspectorEvents_10_Event's events (Close, Activate).</summary>
    Public Interface Inspector
        Inherits _Inspector, InspectorEvents_10_Event
    End Interface

    ''' <summary>The inspector window. Close(SaveMode) raises the Close event.</summary>
    Public Class InspectorClass
        Inherits Window
        Implements Inspector

        Private ReadOnly moApp As Application
        Private ReadOnly moItem As Object
        Private mbClosed As Boolean

        Public Event InspectorEvents_10_Event_Close As InspectorEvents_10_CloseEventHandler Implements InspectorEvents_10_Event.Close
        Public Event InspectorEvents_10_Event_Activate As InspectorEvents_10_ActivateEventHandler Implements InspectorEvents_10_Event.Activate

        Friend Sub New(app As Application, item As Object)
            moApp = app
            moItem = item
            Caption = Convert.ToString(CallByName(item, "Subject", CallType.Get))
        End Sub

        Public ReadOnly Property Application As Application Implements _Inspector.Application
            Get
                Return moApp
            End Get
        End Property

        Private ReadOnly Property InspectorCaption As String Implements _Inspector.Caption
            Get
                Return Caption
            End Get
        End Property

        Public ReadOnly Property CurrentItem As Object Implements _Inspector.CurrentItem
            Get
                Return moItem
            End Get
        End Property

        ''' <summary>The editor of the item's body: a Word document holding the body text.</summary>
        Public ReadOnly Property WordEditor As Object Implements _Inspector.WordEditor
            Get
                ' Each read builds a new document filled from Body, so edits made in it never
                ' reach the item. Outlook returns the inspector's live editor document.
                Dim d As New Microsoft.Office.Interop.Word.Document(Nothing, Nothing, False, "WordMail")
                d.Content.Text = Convert.ToString(CallByName(CurrentItem, "Body", CallType.Get))
                Return d
            End Get
        End Property

        Public Function IsWordMail() As Boolean Implements _Inspector.IsWordMail
            Return True
        End Function

        Public Sub Activate() Implements _Inspector.Activate
            moApp.Inspectors.Active = Me
            RaiseEvent InspectorEvents_10_Event_Activate()
        End Sub

        Public Sub Display(Optional Modal As Object = Nothing) Implements _Inspector.Display
            Activate()
        End Sub

        ''' <summary>Closes the window (saving the item when asked) and raises the inspector's Close event.</summary>
        Public Sub Close(SaveMode As OlInspectorClose) Implements _Inspector.Close
            If mbClosed Then Return
            mbClosed = True
            Dim it As OutlookItem = TryCast(CurrentItem, OutlookItem)
            If it IsNot Nothing AndAlso SaveMode = OlInspectorClose.olSave Then it.Save()
            RaiseEvent InspectorEvents_10_Event_Close()
            moApp.Inspectors.RemoveInspector(Me)
        End Sub
    End Class

    Public Class Inspectors
        Inherits Core.OfficeCollection(Of Inspector)
        Private ReadOnly moApp As Application
        Friend Property Active As Inspector

        Public Event NewInspector As InspectorsEvents_NewInspectorEventHandler

        Friend Sub New(app As Application)
            moApp = app
        End Sub

        Friend Function Find(item As Object) As Inspector
            Return moList.Find(Function(i) i.CurrentItem Is item)
        End Function

        Friend Function GetOrCreate(item As Object) As Inspector
            Dim insp = Find(item)
            If insp Is Nothing Then
                insp = New InspectorClass(moApp, item)
                moList.Add(insp)
                RaiseEvent NewInspector(insp)
            End If
            Return insp
        End Function

        Friend Function Show(item As Object) As Inspector
            Dim insp = GetOrCreate(item)
            CType(insp, _Inspector).Activate()
            Return insp
        End Function

        Public Function Add(Item As Object) As Inspector
            Return GetOrCreate(Item)
        End Function

        Friend Sub RemoveInspector(insp As Inspector)
            moList.Remove(insp)
            If Active Is insp Then Active = If(moList.Count > 0, moList(moList.Count - 1), Nothing)
        End Sub

        Friend Function ToArray() As Inspector()
            Return moList.ToArray()
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Inspector
            Get
                Return moList(CInt(Index) - 1)
            End Get
        End Property

    End Class

    Public Class Reminders
        Inherits Core.OfficeCollection(Of Object)
        Public Event ReminderRemove As ReminderCollectionEvents_ReminderRemoveEventHandler

        ''' <summary>Dismisses a reminder (1-based) and raises ReminderRemove.</summary>
        Public Sub Remove(Index As Integer)
            moList.RemoveAt(Index - 1)
            RaiseEvent ReminderRemove()
        End Sub

    End Class
#End Region

End Namespace
