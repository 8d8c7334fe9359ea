' Stand-in for Add-in Express application-event components (AddinExpress.MSO): they listen to the host's Outlook, Word, Excel or PowerPoint object and raise the module's events when the host does the thing.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace AddinExpress.MSO

    Public Class ADXOlItemSendEventArgs
        Inherits EventArgs
        Public ReadOnly Property Item As Object
        Public Property Cancel As Boolean
        Public Sub New(oItem As Object)
            Item = oItem
        End Sub
    End Class

    Public Class ADXOlExplorerBeforeItemPasteEventArgs
        Inherits EventArgs
        Public Property ClipboardContent As Object
        Public ReadOnly Property Target As Object
        Public ReadOnly Property Explorer As Object
        Public Property Cancel As Boolean
        Public Sub New(oExplorer As Object, oContent As Object, oTarget As Object)
            Explorer = oExplorer
            ClipboardContent = oContent
            Target = oTarget
        End Sub
    End Class

    Public Class ADXHostBeforeActionEventArgs
        Inherits EventArgs
        Public ReadOnly Property HostObject As Object
        Public Property Cancel As Boolean
        Public Sub New(oHostObject As Object)
            HostObject = oHostObject
        End Sub
    End Class

    Public Class ADXPowerPointPresentationBeforeCloseEventArgs
        Inherits EventArgs
        Public ReadOnly Property Presentation As Object
        Public Property Cancel As Boolean
        Public Sub New(oPresentation As Object)
            Presentation = oPresentation
        End Sub
    End Class

    Public Delegate Sub ADXOlItemSend_EventHandler(sender As Object, e As ADXOlItemSendEventArgs)
    Public Delegate Sub ADXOlNewMailEx_EventHandler(sender As Object, entryIDCollection As String)
    Public Delegate Sub ADXOlItem_EventHandler(sender As Object, item As Object)
    Public Delegate Sub ADXOlNewInspector_EventHandler(sender As Object, inspector As Object, folderName As String)
    Public Delegate Sub ADXOlExplorer_EventHandler(sender As Object, explorer As Object)
    Public Delegate Sub ADXOlExplorerBeforeItemPaste_EventHandler(sender As Object, e As ADXOlExplorerBeforeItemPasteEventArgs)
    Public Delegate Sub ADXOlExplorerInlineResponseEx_EventHandler(sender As Object, itemObject As Object, sourceObject As Object)
    Public Delegate Sub ADXHostActiveObject_EventHandler(sender As Object, hostObj As Object)
    Public Delegate Sub ADXHostBeforeAction_EventHandler(sender As Object, e As ADXHostBeforeActionEventArgs)
    Public Delegate Sub ADXPowerPointPresentationBeforeClose_EventHandler(sender As Object, e As ADXPowerPointPresentationBeforeCloseEventArgs)

    ''' <summary>Base of the application-event components: created in the module's container, connected with the module.</summary>
    Public MustInherit Class ADXAppEventsBase
        Inherits Component
        Implements IADXHostComponent

        Protected Sub New()
        End Sub

        Protected Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Friend MustOverride Sub ConnectHost(hostApp As Object) Implements IADXHostComponent.ConnectHost
        Friend MustOverride Sub DisconnectHost() Implements IADXHostComponent.DisconnectHost

        ''' <summary>Runs a handler as the host does: its exception goes to the module's OnError.</summary>
        Protected Shared Sub Run(a As Action)
            ADXAddinModule.GuardedCurrent(a)
        End Sub
    End Class

    ''' <summary>Outlook's application, inspector, explorer and reminder events.</summary>
    Public Class ADXOutlookAppEvents
        Inherits ADXAppEventsBase

        Public Event ItemSend As ADXOlItemSend_EventHandler
        Public Event NewMail As EventHandler
        Public Event NewMailEx As ADXOlNewMailEx_EventHandler
        Public Event Quit As EventHandler
        Public Event Reminder As ADXOlItem_EventHandler
        Public Event ReminderRemove As EventHandler
        Public Event NewInspector As ADXOlNewInspector_EventHandler
        Public Event ExplorerActivate As ADXOlExplorer_EventHandler
        Public Event ExplorerSelectionChange As ADXOlExplorer_EventHandler
        Public Event ExplorerBeforeItemPaste As ADXOlExplorerBeforeItemPaste_EventHandler
        Public Event ExplorerInlineResponse As ADXOlItem_EventHandler
        Public Event ExplorerInlineResponseEx As ADXOlExplorerInlineResponseEx_EventHandler

        Private moApp As Outlook.Application
        Private ReadOnly moUnhook As New List(Of Action)

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Friend Overrides Sub ConnectHost(hostApp As Object)
            moApp = TryCast(hostApp, Outlook.Application)
            If moApp Is Nothing Then Return
            Dim ev As Outlook.ApplicationEvents_11_Event = moApp
            Dim hSend As Outlook.ApplicationEvents_11_ItemSendEventHandler =
                Sub(item As Object, ByRef cancel As Boolean)
                    Dim e As New ADXOlItemSendEventArgs(item) With {.Cancel = cancel}
                    Run(Sub() RaiseEvent ItemSend(Me, e))
                    cancel = e.Cancel
                End Sub
            Dim hNew As Outlook.ApplicationEvents_11_NewMailEventHandler = Sub() Run(Sub() RaiseEvent NewMail(Me, EventArgs.Empty))
            Dim hNewEx As Outlook.ApplicationEvents_11_NewMailExEventHandler = Sub(ids) Run(Sub() RaiseEvent NewMailEx(Me, ids))
            Dim hQuit As Outlook.ApplicationEvents_11_QuitEventHandler = Sub() Run(Sub() RaiseEvent Quit(Me, EventArgs.Empty))
            Dim hRem As Outlook.ApplicationEvents_11_ReminderEventHandler = Sub(item) Run(Sub() RaiseEvent Reminder(Me, item))
            Dim hRemove As Outlook.ReminderCollectionEvents_ReminderRemoveEventHandler = Sub() Run(Sub() RaiseEvent ReminderRemove(Me, EventArgs.Empty))
            Dim hInsp As Outlook.InspectorsEvents_NewInspectorEventHandler =
                Sub(insp)
                    Dim sFolder As String = ""
                    Dim it = TryCast(insp.CurrentItem, Outlook.OutlookItem)
                    If it IsNot Nothing AndAlso it.Parent IsNot Nothing Then sFolder = it.Parent.Name
                    Run(Sub() RaiseEvent NewInspector(Me, insp, sFolder))
                End Sub
            AddHandler ev.ItemSend, hSend
            AddHandler ev.NewMail, hNew
            AddHandler ev.NewMailEx, hNewEx
            AddHandler ev.Quit, hQuit
            AddHandler ev.Reminder, hRem
            AddHandler moApp.Reminders.ReminderRemove, hRemove
            AddHandler moApp.Inspectors.NewInspector, hInsp
            moUnhook.Add(Sub()
                             RemoveHandler ev.ItemSend, hSend
                             RemoveHandler ev.NewMail, hNew
                             RemoveHandler ev.NewMailEx, hNewEx
                             RemoveHandler ev.Quit, hQuit
                             RemoveHandler ev.Reminder, hRem
                             RemoveHandler moApp.Reminders.ReminderRemove, hRemove
                             RemoveHandler moApp.Inspectors.NewInspector, hInsp
                         End Sub)
            ' Only the explorers already open when the host connects get handlers here. This stub
            ' hooks no explorer that opens later, whereas Add-in Express raises the explorer
            ' events for those windows as well.
            For Each exp As Outlook.Explorer In moApp.Explorers
                HookExplorer(exp)
            Next
        End Sub

        Private Sub HookExplorer(exp As Outlook.Explorer)
            Dim ev As Outlook.ExplorerEvents_10_Event = exp
            Dim hAct As Outlook.ExplorerEvents_10_ActivateEventHandler = Sub() Run(Sub() RaiseEvent ExplorerActivate(Me, exp))
            Dim hSel As Outlook.ExplorerEvents_10_SelectionChangeEventHandler = Sub() Run(Sub() RaiseEvent ExplorerSelectionChange(Me, exp))
            Dim hPaste As Outlook.ExplorerEvents_10_BeforeItemPasteEventHandler =
                Sub(ByRef content As Object, target As Outlook.MAPIFolder, ByRef cancel As Boolean)
                    Dim e As New ADXOlExplorerBeforeItemPasteEventArgs(exp, content, target) With {.Cancel = cancel}
                    Run(Sub() RaiseEvent ExplorerBeforeItemPaste(Me, e))
                    content = e.ClipboardContent
                    cancel = e.Cancel
                End Sub
            Dim hInline As Outlook.ExplorerEvents_10_InlineResponseEventHandler =
                Sub(item)
                    Run(Sub() RaiseEvent ExplorerInlineResponse(Me, item))
                    Run(Sub() RaiseEvent ExplorerInlineResponseEx(Me, item, exp))
                End Sub
            AddHandler ev.Activate, hAct
            AddHandler ev.SelectionChange, hSel
            AddHandler ev.BeforeItemPaste, hPaste
            AddHandler ev.InlineResponse, hInline
            moUnhook.Add(Sub()
                             RemoveHandler ev.Activate, hAct
                             RemoveHandler ev.SelectionChange, hSel
                             RemoveHandler ev.BeforeItemPaste, hPaste
                             RemoveHandler ev.InlineResponse, hInline
                         End Sub)
        End Sub

        Friend Overrides Sub DisconnectHost()
            For Each a In moUnhook
                a()
            Next
            moUnhook.Clear()
            moApp = Nothing
        End Sub
    End Class

    ''' <summary>Word's document events.</summary>
    Public Class ADXWordAppEvents
        Inherits ADXAppEventsBase

        Public Event DocumentOpen As ADXHostActiveObject_EventHandler
        Public Event NewDocument As ADXHostActiveObject_EventHandler
        Public Event DocumentBeforeClose As ADXHostBeforeAction_EventHandler
        Public Event DocumentBeforeSave As ADXHostBeforeAction_EventHandler
        Public Event Quit As EventHandler

        Private moUnhook As Action

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Friend Overrides Sub ConnectHost(hostApp As Object)
            Dim app = TryCast(hostApp, Word.Application)
            If app Is Nothing Then Return
            Dim ev As Word.ApplicationEvents4_Event = app
            Dim hOpen As Word.ApplicationEvents4_DocumentOpenEventHandler = Sub(d) Run(Sub() RaiseEvent DocumentOpen(Me, d))
            Dim hNew As Word.ApplicationEvents4_NewDocumentEventHandler = Sub(d) Run(Sub() RaiseEvent NewDocument(Me, d))
            Dim hClose As Word.ApplicationEvents4_DocumentBeforeCloseEventHandler =
                Sub(d As Word.Document, ByRef cancel As Boolean)
                    Dim e As New ADXHostBeforeActionEventArgs(d) With {.Cancel = cancel}
                    Run(Sub() RaiseEvent DocumentBeforeClose(Me, e))
                    cancel = e.Cancel
                End Sub
            Dim hSave As Word.ApplicationEvents4_DocumentBeforeSaveEventHandler =
                Sub(d As Word.Document, ByRef asUI As Boolean, ByRef cancel As Boolean)
                    Dim e As New ADXHostBeforeActionEventArgs(d) With {.Cancel = cancel}
                    Run(Sub() RaiseEvent DocumentBeforeSave(Me, e))
                    cancel = e.Cancel
                End Sub
            Dim hQuit As Word.ApplicationEvents4_QuitEventHandler = Sub() Run(Sub() RaiseEvent Quit(Me, EventArgs.Empty))
            AddHandler ev.DocumentOpen, hOpen
            AddHandler ev.NewDocument, hNew
            AddHandler ev.DocumentBeforeClose, hClose
            AddHandler ev.DocumentBeforeSave, hSave
            AddHandler ev.Quit, hQuit
            moUnhook = Sub()
                           RemoveHandler ev.DocumentOpen, hOpen
                           RemoveHandler ev.NewDocument, hNew
                           RemoveHandler ev.DocumentBeforeClose, hClose
                           RemoveHandler ev.DocumentBeforeSave, hSave
                           RemoveHandler ev.Quit, hQuit
                       End Sub
        End Sub

        Friend Overrides Sub DisconnectHost()
            If moUnhook IsNot Nothing Then moUnhook()
            moUnhook = Nothing
        End Sub
    End Class

    ''' <summary>Excel's workbook events.</summary>
    Public Class ADXExcelAppEvents
        Inherits ADXAppEventsBase

        Public Event WorkbookOpen As ADXHostActiveObject_EventHandler
        Public Event NewWorkbook As ADXHostActiveObject_EventHandler
        Public Event WorkbookBeforeClose As ADXHostBeforeAction_EventHandler
        Public Event WorkbookBeforeSave As ADXHostBeforeAction_EventHandler

        Private moUnhook As Action

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Friend Overrides Sub ConnectHost(hostApp As Object)
            Dim app = TryCast(hostApp, Excel.Application)
            If app Is Nothing Then Return
            Dim ev As Excel.AppEvents_Event = app
            Dim hOpen As Excel.AppEvents_WorkbookOpenEventHandler = Sub(wb) Run(Sub() RaiseEvent WorkbookOpen(Me, wb))
            Dim hNew As Excel.AppEvents_NewWorkbookEventHandler = Sub(wb) Run(Sub() RaiseEvent NewWorkbook(Me, wb))
            Dim hClose As Excel.AppEvents_WorkbookBeforeCloseEventHandler =
                Sub(wb As Excel.Workbook, ByRef cancel As Boolean)
                    Dim e As New ADXHostBeforeActionEventArgs(wb) With {.Cancel = cancel}
                    Run(Sub() RaiseEvent WorkbookBeforeClose(Me, e))
                    cancel = e.Cancel
                End Sub
            Dim hSave As Excel.AppEvents_WorkbookBeforeSaveEventHandler =
                Sub(wb As Excel.Workbook, asUI As Boolean, ByRef cancel As Boolean)
                    Dim e As New ADXHostBeforeActionEventArgs(wb) With {.Cancel = cancel}
                    Run(Sub() RaiseEvent WorkbookBeforeSave(Me, e))
                    cancel = e.Cancel
                End Sub
            AddHandler ev.WorkbookOpen, hOpen
            AddHandler ev.NewWorkbook, hNew
            AddHandler ev.WorkbookBeforeClose, hClose
            AddHandler ev.WorkbookBeforeSave, hSave
            moUnhook = Sub()
                           RemoveHandler ev.WorkbookOpen, hOpen
                           RemoveHandler ev.NewWorkbook, hNew
                           RemoveHandler ev.WorkbookBeforeClose, hClose
                           RemoveHandler ev.WorkbookBeforeSave, hSave
                       End Sub
        End Sub

        Friend Overrides Sub DisconnectHost()
            If moUnhook IsNot Nothing Then moUnhook()
            moUnhook = Nothing
        End Sub
    End Class

    ''' <summary>PowerPoint's presentation events.</summary>
    Public Class ADXPowerPointAppEvents
        Inherits ADXAppEventsBase

        Public Event PresentationOpen As ADXHostActiveObject_EventHandler
        Public Event PresentationBeforeClose As ADXPowerPointPresentationBeforeClose_EventHandler
        Public Event PresentationBeforeSave As ADXHostBeforeAction_EventHandler

        Private moUnhook As Action

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        Friend Overrides Sub ConnectHost(hostApp As Object)
            Dim app = TryCast(hostApp, PowerPoint.Application)
            If app Is Nothing Then Return
            Dim ev As PowerPoint.EApplication_Event = app
            Dim hOpen As PowerPoint.EApplication_AfterPresentationOpenEventHandler = Sub(p) Run(Sub() RaiseEvent PresentationOpen(Me, p))
            Dim hClose As PowerPoint.EApplication_PresentationBeforeCloseEventHandler =
                Sub(p As PowerPoint.Presentation, ByRef cancel As Boolean)
                    Dim e As New ADXPowerPointPresentationBeforeCloseEventArgs(p) With {.Cancel = cancel}
                    Run(Sub() RaiseEvent PresentationBeforeClose(Me, e))
                    cancel = e.Cancel
                End Sub
            Dim hSave As PowerPoint.EApplication_PresentationBeforeSaveEventHandler =
                Sub(p As PowerPoint.Presentation, ByRef cancel As Boolean)
                    Dim e As New ADXHostBeforeActionEventArgs(p) With {.Cancel = cancel}
                    Run(Sub() RaiseEvent PresentationBeforeSave(Me, e))
                    cancel = e.Cancel
                End Sub
            AddHandler ev.AfterPresentationOpen, hOpen
            AddHandler ev.PresentationBeforeClose, hClose
            AddHandler ev.PresentationBeforeSave, hSave
            moUnhook = Sub()
                           RemoveHandler ev.AfterPresentationOpen, hOpen
                           RemoveHandler ev.PresentationBeforeClose, hClose
                           RemoveHandler ev.PresentationBeforeSave, hSave
                       End Sub
        End Sub

        Friend Overrides Sub DisconnectHost()
            If moUnhook IsNot Nothing Then moUnhook()
            moUnhook = Nothing
        End Sub
    End Class

End Namespace
