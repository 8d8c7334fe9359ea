' Stand-in for Add-in Express Outlook forms (AddinExpress.OL): the forms manager creates the registered ADXOlForm (a Windows Forms Form) for each Outlook inspector that fits, and hides it when the inspector closes.
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace AddinExpress.OL

    Public Enum ADXOlCachingStrategy
        acsNoCache = 0
        acsUseCacheOneFormForAllItemsExceptNotes = 1
        acsUseCacheOneFormForAllItems = 2
    End Enum

    <Flags>
    Public Enum ADXOlInspectorItemTypes
        olUnknownItem = 0
        olMailItem = 1
        olAppointmentItem = 2
        olMeetingItem = 4
        olReportItem = 8
    End Enum

    Public Enum ADXOlInspectorLayout
        olTopRegion = 0
        olBottomRegion = 1
        olLeftRegion = 2
        olRightRegion = 3
        olInspectorRegion = 4
    End Enum

    Public Enum ADXOlInspectorMode
        olEither = 0
        olRead = 1
        olCompose = 2
    End Enum

    Public Enum ADXRegionBorderStyle
        rbsNone = 0
        rbsFixedSingle = 1
    End Enum

    Public Enum ADXOlSplitterBehavior
        olSplitterNone = 0
        olSplitterNoStaticPanes = 1
        olSplitterStandard = 2
    End Enum

    Public Class BeforeFormInstanceCreateEventArgs
        Inherits EventArgs
        Public ReadOnly Property InspectorObj As Object
        Public ReadOnly Property Item As ADXOlFormsCollectionItem
        Public Property Cancel As Boolean
        Public Sub New(oItem As ADXOlFormsCollectionItem, oInspector As Object)
            Item = oItem
            InspectorObj = oInspector
        End Sub
    End Class

    Public Class ErrorEventArgs
        Inherits EventArgs
        Public ReadOnly Property Exception As Exception
        Public Property Handled As Boolean
        Public Sub New(ex As Exception)
            Exception = ex
        End Sub
    End Class

    Public Delegate Sub ADXOlFormsManagerNewInspector_EventHandler(inspectorObj As Object)
    Public Delegate Sub ADXOlFormsManagerBeforeFormInstanceCreate_EventHandler(sender As Object, args As BeforeFormInstanceCreateEventArgs)
    Public Delegate Sub ADXOlFormsManagerError_EventHandler(sender As Object, args As ErrorEventArgs)

    ''' <summary>The forms of one kind: which form class, for which inspectors, shown where.</summary>
    Public Class ADXOlFormsCollectionItem
        Inherits Component

        Public Property FormClassName As String = ""
        Public Property Cached As ADXOlCachingStrategy = ADXOlCachingStrategy.acsNoCache
        Public Property InspectorItemTypes As ADXOlInspectorItemTypes = ADXOlInspectorItemTypes.olMailItem
        ''' <summary>
        ''' InspectorLayout, IsHiddenStateAllowed, IsMinimizedStateAllowed, RegionBorder and
        ''' Splitter are only stored in this stub and nothing reads them. In Add-in Express these
        ''' settings decide where and how the form sits inside the inspector.
        ''' </summary>
        Public Property InspectorLayout As ADXOlInspectorLayout = ADXOlInspectorLayout.olTopRegion
        Public Property InspectorMode As ADXOlInspectorMode = ADXOlInspectorMode.olEither
        Public Property IsHiddenStateAllowed As Boolean = True
        Public Property IsMinimizedStateAllowed As Boolean = True
        Public Property RegionBorder As ADXRegionBorderStyle = ADXRegionBorderStyle.rbsFixedSingle
        Public Property Splitter As ADXOlSplitterBehavior = ADXOlSplitterBehavior.olSplitterStandard
        Public Property Enabled As Boolean = True
        Friend Property Manager As ADXOlFormsManager
        Private ReadOnly moForms As New List(Of ADXOlForm)
        Private moCurrent As ADXOlForm

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>The form shown in the given inspector, or Nothing.</summary>
        Public Function GetForm(inspectorObj As Object) As ADXOlForm
            Return moForms.Find(Function(f) f.InspectorObj IsNot Nothing AndAlso f.InspectorObj Is inspectorObj)
        End Function

        ''' <summary>The form of the active inspector if it has one, else the last form made.</summary>
        Public Function GetCurrentForm() As ADXOlForm
            For Each f In moForms
                If f.Active Then Return f
            Next
            Return moCurrent
        End Function

        Public Sub DeleteForm(form As ADXOlForm)
            If form Is Nothing Then Return
            moForms.Remove(form)
            If moCurrent Is form Then moCurrent = If(moForms.Count > 0, moForms(moForms.Count - 1), Nothing)
            If Not form.IsDisposed Then form.Dispose()
        End Sub

        Friend ReadOnly Property Forms As List(Of ADXOlForm)
            Get
                Return moForms
            End Get
        End Property

        ''' <summary>Whether this kind of form belongs in the inspector (item type and compose/read mode).</summary>
        Friend Function Fits(insp As Outlook.Inspector) As Boolean
            If Not Enabled Then Return False
            Dim it As Object = insp.CurrentItem
            Dim t As ADXOlInspectorItemTypes
            ' Only mail, appointment and report items get a type here. Any other item, a meeting
            ' item included, leaves t at olUnknownItem (0), so the And test below fails and the
            ' form never fits, even when olMeetingItem is set. Add-in Express can place forms in
            ' meeting item inspectors.
            If TypeOf it Is Outlook.MailItem Then
                t = ADXOlInspectorItemTypes.olMailItem
            ElseIf TypeOf it Is Outlook.AppointmentItem Then
                t = ADXOlInspectorItemTypes.olAppointmentItem
            ElseIf TypeOf it Is Outlook.ReportItem Then
                t = ADXOlInspectorItemTypes.olReportItem
            End If
            If (InspectorItemTypes And t) = 0 Then Return False
            Dim m = TryCast(it, Outlook.MailItem)
            Dim bCompose As Boolean = m IsNot Nothing AndAlso Not m.Sent
            Select Case InspectorMode
                Case ADXOlInspectorMode.olCompose : Return bCompose OrElse m Is Nothing
                Case ADXOlInspectorMode.olRead : Return Not bCompose
            End Select
            Return True
        End Function

        ''' <summary>Makes (or, when cached, reuses a hidden) form of FormClassName for the inspector.</summary>
        Friend Function CreateFor(insp As Outlook.Inspector, owner As Object) As ADXOlForm
            Dim f As ADXOlForm = Nothing
            ' Both caching strategies act the same here: any cached, undisposed form without an
            ' inspector is reused, whatever the item type.
            If Cached <> ADXOlCachingStrategy.acsNoCache Then f = moForms.Find(Function(x) x.InspectorObj Is Nothing AndAlso Not x.IsDisposed)
            If f Is Nothing Then
                Dim t As Type = Nothing
                If owner IsNot Nothing Then t = owner.GetType().Assembly.GetType(FormClassName)
                If t Is Nothing Then t = Type.GetType(FormClassName)
                If t Is Nothing Then
                    For Each a In AppDomain.CurrentDomain.GetAssemblies()
                        t = a.GetType(FormClassName)
                        If t IsNot Nothing Then Exit For
                    Next
                End If
                If t Is Nothing Then Throw New TypeLoadException("Form class " & FormClassName & " was not found")
                f = CType(Activator.CreateInstance(t), ADXOlForm)
                moForms.Add(f)
            End If
            f.Attach(Me, insp, owner)
            moCurrent = f
            Return f
        End Function
    End Class

    ''' <summary>The forms manager's list of form kinds (0-based, in the order added).</summary>
    Public Class ADXOlFormsCollection
        Implements IEnumerable
        Private ReadOnly moOwner As ADXOlFormsManager
        Private ReadOnly moList As New List(Of ADXOlFormsCollectionItem)
        Friend Sub New(owner As ADXOlFormsManager)
            moOwner = owner
        End Sub
        Public Function Add(item As ADXOlFormsCollectionItem) As Integer
            item.Manager = moOwner
            moList.Add(item)
            Return moList.Count - 1
        End Function
        Public Sub Remove(item As ADXOlFormsCollectionItem)
            moList.Remove(item)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As ADXOlFormsCollectionItem
            Get
                Return moList(index)
            End Get
        End Property
        Friend Function ToArray() As ADXOlFormsCollectionItem()
            Return moList.ToArray()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function
    End Class

    ''' <summary>Watches Outlook's inspectors and puts the registered forms into them.</summary>
    Public Class ADXOlFormsManager
        Inherits Component
        Implements AddinExpress.MSO.IADXHostComponent

        Public ReadOnly Property Items As ADXOlFormsCollection
        Private moOwner As Object
        Private moApp As Outlook.Application
        Private moHandler As Outlook.InspectorsEvents_NewInspectorEventHandler

        Public Event ADXNewInspector As ADXOlFormsManagerNewInspector_EventHandler
        Public Event ADXBeforeFormInstanceCreate As ADXOlFormsManagerBeforeFormInstanceCreate_EventHandler
        Public Event OnError As ADXOlFormsManagerError_EventHandler

        Public Sub New()
            Items = New ADXOlFormsCollection(Me)
        End Sub

        Public Sub New(container As IContainer)
            Me.New()
            container.Add(Me)
        End Sub

        ''' <summary>The add-in module whose assembly holds the form classes.</summary>
        Public Sub SetOwner(owner As Object)
            moOwner = owner
        End Sub

        Friend Sub ConnectHost(hostApp As Object) Implements AddinExpress.MSO.IADXHostComponent.ConnectHost
            moApp = TryCast(hostApp, Outlook.Application)
            If moApp Is Nothing Then Return
            moHandler = AddressOf OnNewInspector
            AddHandler moApp.Inspectors.NewInspector, moHandler
        End Sub

        Friend Sub DisconnectHost() Implements AddinExpress.MSO.IADXHostComponent.DisconnectHost
            If moApp Is Nothing Then Return
            RemoveHandler moApp.Inspectors.NewInspector, moHandler
            For Each it In Items.ToArray()
                For Each f In it.Forms.ToArray()
                    it.DeleteForm(f)
                Next
            Next
            moApp = Nothing
        End Sub

        Private Sub OnNewInspector(insp As Outlook.Inspector)
            Try
                RaiseEvent ADXNewInspector(insp)
                For Each it In Items.ToArray()
                    If Not it.Fits(insp) Then Continue For
                    Dim args As New BeforeFormInstanceCreateEventArgs(it, insp)
                    RaiseEvent ADXBeforeFormInstanceCreate(Me, args)
                    If args.Cancel Then Continue For
                    Dim f = it.CreateFor(insp, moOwner)
                    f.ShowInInspector()
                Next
            Catch ex As Exception
                Dim e As New ErrorEventArgs(ex)
                RaiseEvent OnError(Me, e)
                If Not e.Handled Then AddinExpress.MSO.ADXAddinModule.GuardedCurrent(Sub() Throw ex)
            End Try
        End Sub
    End Class

    ''' <summary>A Windows Forms form shown in a region of an Outlook inspector.</summary>
    Public Class ADXOlForm
        Inherits Form

        Public Class ADXInspectorActivateEventArgs
            Inherits EventArgs
        End Class

        Public Class ADXAfterFormHideEventArgs
            Inherits EventArgs
            Public ReadOnly Property CloseReason As String
            Public Sub New(sReason As String)
                CloseReason = sReason
            End Sub
        End Class

        Public Delegate Sub ADXInspectorActivateEventHandler(sender As Object, args As ADXInspectorActivateEventArgs)
        Public Delegate Sub ADXAfterFormHideEventHandler(sender As Object, e As ADXAfterFormHideEventArgs)
        Public Delegate Sub ADXBeforeFormShowEventHandler()

        Public Event ADXInspectorActivate As ADXInspectorActivateEventHandler
        Public Event ADXBeforeFormShow As ADXBeforeFormShowEventHandler
        Public Event ADXAfterFormHide As ADXAfterFormHideEventHandler

        Private moInspector As Object
        Private moItem As ADXOlFormsCollectionItem
        Private moModule As Object
        Private moCloseHandler As Outlook.InspectorEvents_10_CloseEventHandler
        Private moActivateHandler As Outlook.InspectorEvents_10_ActivateEventHandler

        ''' <summary>The inspector the form is in (Nothing while it waits in the cache).</summary>
        Public ReadOnly Property InspectorObj As Object
            Get
                Return moInspector
            End Get
        End Property

        ''' <summary>The add-in module that owns the forms manager.</summary>
        Public ReadOnly Property AddinModule As Object
            Get
                Return moModule
            End Get
        End Property

        ''' <summary>True while the form's inspector is Outlook's active window.</summary>
        Public ReadOnly Property Active As Boolean
            Get
                Dim insp = TryCast(moInspector, Outlook.Inspector)
                Return insp IsNot Nothing AndAlso insp.Application.ActiveInspector() Is insp
            End Get
        End Property

        Friend Sub Attach(item As ADXOlFormsCollectionItem, insp As Outlook.Inspector, owner As Object)
            moItem = item
            moInspector = insp
            moModule = owner
            Dim ev As Outlook.InspectorEvents_10_Event = insp
            moCloseHandler = Sub() OnInspectorClosed()
            moActivateHandler = Sub() AddinExpress.MSO.ADXAddinModule.GuardedCurrent(Sub() RaiseEvent ADXInspectorActivate(Me, New ADXInspectorActivateEventArgs()))
            AddHandler ev.Close, moCloseHandler
            AddHandler ev.Activate, moActivateHandler
        End Sub

        ''' <summary>ADXBeforeFormShow, then the form shows; ADXInspectorActivate follows whenever its inspector is activated.</summary>
        Friend Sub ShowInInspector()
            AddinExpress.MSO.ADXAddinModule.GuardedCurrent(Sub() RaiseEvent ADXBeforeFormShow())
            Me.ShowInTaskbar = False
            ' The stub shows the form as a separate top-level window and ignores InspectorLayout.
            ' Add-in Express embeds the form inside the inspector's region.
            Me.Show()
        End Sub

        ''' <summary>The inspector closed: the form hides (ADXAfterFormHide) and is cached or deleted.</summary>
        Private Sub OnInspectorClosed()
            Dim ev As Outlook.InspectorEvents_10_Event = CType(moInspector, Outlook.InspectorEvents_10_Event)
            RemoveHandler ev.Close, moCloseHandler
            RemoveHandler ev.Activate, moActivateHandler
            If Not IsDisposed Then Me.Hide()
            AddinExpress.MSO.ADXAddinModule.GuardedCurrent(Sub() RaiseEvent ADXAfterFormHide(Me, New ADXAfterFormHideEventArgs("InspectorClose")))
            moInspector = Nothing
            If moItem IsNot Nothing AndAlso moItem.Cached = ADXOlCachingStrategy.acsNoCache Then moItem.DeleteForm(Me)
        End Sub
    End Class

End Namespace
