' Stand-in for Add-in Express ribbon components (AddinExpress.MSO): tabs, groups, buttons, menus, commands, backstage items and keyboard shortcuts that hold their settings and raise their events when the host presses them.
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Xml.Linq

Namespace AddinExpress.MSO

    <Flags>
    Public Enum ADXRibbons
        msrNone = 0
        msrOutlookExplorer = 1
        msrOutlookMailRead = 2
        msrOutlookMailCompose = 4
        msrOutlookAppointment = 8
        msrOutlookMeetingRequestRead = 16
        msrWordDocument = 32
        msrExcelWorkbook = 64
        msrPowerPointPresentation = 128
    End Enum

    Public Enum ADXRibbonXControlSize
        Regular = 0
        RibbonXControlSizeRegular = 0
        RibbonXControlSizeLarge = 1
    End Enum

    ''' <summary>What a callback learns of the control that was used.</summary>
    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Tag As String
        ReadOnly Property Context As Object
    End Interface

    Friend Class RibbonControl
        Implements IRibbonControl
        Public Sub New(sId As String, sTag As String, oContext As Object)
            Id = sId
            Tag = sTag
            Context = oContext
        End Sub
        Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
    End Class

    Public Class ADXCancelEventArgs
        Inherits EventArgs
        Public Property Cancel As Boolean
    End Class

    Public Delegate Sub ADXClickRibbonControlEventHandler(sender As Object, control As IRibbonControl, pressed As Boolean)
    Public Delegate Sub ADXRibbonCommandActionEventHandler(sender As Object, control As IRibbonControl, pressed As Boolean, e As ADXCancelEventArgs)
    Public Delegate Sub ADXBackstageClickEventHandler(sender As Object, control As IRibbonControl)
    Public Delegate Sub ADXKeyboardShortcutActionEventHandler(sender As Object)

    ''' <summary>The child controls of a tab, group, menu or backstage view.</summary>
    Public Class ADXRibbonControlCollection
        Implements IEnumerable
        Private ReadOnly moList As New List(Of ADXRibbonComponent)
        Public Sub Add(c As ADXRibbonComponent)
            moList.Add(c)
        End Sub
        Public Sub AddRange(c As ADXRibbonComponent())
            moList.AddRange(c)
        End Sub
        Public Sub Remove(c As ADXRibbonComponent)
            moList.Remove(c)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(i As Integer) As ADXRibbonComponent
            Get
                Return moList(i)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function
    End Class

    ''' <summary>What the ribbon components share: identity, placement, look and their children.</summary>
    Public MustInherit Class ADXRibbonComponent
        Inherits Component

        Public Property Id As String = ""
        Public Property IdMso As String = ""
        Public Property Caption As String = ""
        Public Property Description As String = ""
        Public Property ScreenTip As String = ""
        Public Property Tag As Object
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property Glyph As Image
        Public Property Image As Integer = -1
        Public Property ImageMso As String = ""
        Public Property ImageTransparentColor As Color = Color.Transparent
        Public Property Size As ADXRibbonXControlSize = ADXRibbonXControlSize.RibbonXControlSizeRegular
        Public Property Ribbons As ADXRibbons
        Public Property InsertAfterId As String = ""
        Public Property InsertAfterIdMso As String = ""
        Public Property InsertBeforeId As String = ""
        Public Property InsertBeforeIdMso As String = ""
        Public ReadOnly Property Controls As New ADXRibbonControlCollection()

        Protected Sub New()
        End Sub

        Protected Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Friend Function Matches(sName As String) As Boolean
            Return (Id <> "" AndAlso String.Equals(Id, sName, StringComparison.OrdinalIgnoreCase)) OrElse
                   (IdMso <> "" AndAlso String.Equals(IdMso, sName, StringComparison.OrdinalIgnoreCase)) OrElse
                   (Caption <> "" AndAlso String.Equals(Caption, sName, StringComparison.OrdinalIgnoreCase)) OrElse
                   (Site IsNot Nothing AndAlso String.Equals(Site.Name, sName, StringComparison.OrdinalIgnoreCase)) OrElse
                   MatchesOther(sName)
        End Function

        Protected Overridable Function MatchesOther(sName As String) As Boolean
            Return False
        End Function

        Friend Function ControlInfo() As IRibbonControl
            Dim host As Object = Nothing
            ' Context is set to the host application object here, or left empty when there is no
            ' current module instance. In Office, the context handed to a ribbon callback is the
            ' window that holds the ribbon: an Explorer, an Inspector or a document window.
            If ADXAddinModule.CurrentInstance IsNot Nothing Then host = ADXAddinModule.CurrentInstance.HostApplication
            Return New RibbonControl(If(Id <> "", Id, IdMso), If(Tag Is Nothing, "", Convert.ToString(Tag)), host)
        End Function

        ''' <summary>The host presses the control. Returns False when the built-in action is to be skipped.</summary>
        Friend Overridable Function Press() As Boolean
            Throw New InvalidOperationException(Me.GetType().Name & " """ & If(Caption <> "", Caption, Id) & """ cannot be pressed")
        End Function

        Protected MustOverride ReadOnly Property XmlName As String

        Friend Overridable Function ToXml(ns As XNamespace) As XElement
            Dim x As New XElement(ns + XmlName)
            If Not Visible Then x.Add(New XAttribute("visible", "false")) Else x.Add(New XAttribute("getVisible", "getVisible_Callback"))
            If IdMso <> "" Then x.Add(New XAttribute("idMso", IdMso)) Else x.Add(New XAttribute("id", Id))
            If Caption <> "" Then x.Add(New XAttribute("label", Caption))
            If ScreenTip <> "" Then x.Add(New XAttribute("screentip", ScreenTip))
            If Size = ADXRibbonXControlSize.RibbonXControlSizeLarge Then x.Add(New XAttribute("size", "large"))
            If Glyph IsNot Nothing Then x.Add(New XAttribute("getImage", "getImage_Callback"))
            If ImageMso <> "" Then x.Add(New XAttribute("imageMso", ImageMso))
            If InsertAfterId <> "" Then x.Add(New XAttribute("insertAfterQ", InsertAfterId))
            If InsertAfterIdMso <> "" Then x.Add(New XAttribute("insertAfterMso", InsertAfterIdMso))
            If InsertBeforeId <> "" Then x.Add(New XAttribute("insertBeforeQ", InsertBeforeId))
            If InsertBeforeIdMso <> "" Then x.Add(New XAttribute("insertBeforeMso", InsertBeforeIdMso))
            If Not Enabled Then x.Add(New XAttribute("enabled", "false"))
            For Each c As ADXRibbonComponent In Controls
                x.Add(c.ToXml(ns))
            Next
            Return x
        End Function
    End Class

    Public Class ADXRibbonTab
        Inherits ADXRibbonComponent
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Protected Overrides ReadOnly Property XmlName As String
            Get
                Return "tab"
            End Get
        End Property
    End Class

    Public Class ADXRibbonGroup
        Inherits ADXRibbonComponent
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Protected Overrides ReadOnly Property XmlName As String
            Get
                Return "group"
            End Get
        End Property
    End Class

    Public Class ADXRibbonMenu
        Inherits ADXRibbonComponent
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Protected Overrides ReadOnly Property XmlName As String
            Get
                Return "menu"
            End Get
        End Property
    End Class

    ''' <summary>A button; the host pressing it raises OnClick (toggle buttons flip Pressed first).</summary>
    Public Class ADXRibbonButton
        Inherits ADXRibbonComponent
        Public Property ToggleButton As Boolean
        Public Property Pressed As Boolean
        Public Event OnClick As ADXClickRibbonControlEventHandler
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Protected Overrides ReadOnly Property XmlName As String
            Get
                Return If(ToggleButton, "toggleButton", "button")
            End Get
        End Property
        Friend Overrides Function ToXml(ns As XNamespace) As XElement
            Dim x = MyBase.ToXml(ns)
            x.Add(New XAttribute("onAction", "OnClick_Callback"))
            Return x
        End Function
        Friend Overrides Function Press() As Boolean
            If Not Enabled Then Return False
            If ToggleButton Then Pressed = Not Pressed
            RaiseEvent OnClick(Me, ControlInfo(), Pressed)
            Return True
        End Function
    End Class

    ''' <summary>A split button: pressing its main part raises OnClick; its menu holds the other controls.</summary>
    Public Class ADXRibbonSplitButton
        Inherits ADXRibbonComponent
        Public Event OnClick As ADXClickRibbonControlEventHandler
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Protected Overrides ReadOnly Property XmlName As String
            Get
                Return "splitButton"
            End Get
        End Property
        Friend Overrides Function Press() As Boolean
            RaiseEvent OnClick(Me, ControlInfo(), False)
            Return True
        End Function
    End Class

    ''' <summary>Takes over a built-in control (IdMso): OnAction runs before the built-in action, which e.Cancel stops.</summary>
    Public Class ADXRibbonCommand
        Inherits ADXRibbonComponent
        Public Event OnAction As ADXRibbonCommandActionEventHandler
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Protected Overrides ReadOnly Property XmlName As String
            Get
                Return "command"
            End Get
        End Property
        Friend Overrides Function ToXml(ns As XNamespace) As XElement
            ' Only idMso and onAction are written here, so Enabled, Visible and the other settings
            ' of a command have no effect on the XML. The RibbonX command element can carry an
            ' enabled attribute.
            Return New XElement(ns + "command", New XAttribute("idMso", IdMso), New XAttribute("onAction", "OnAction_Callback"))
        End Function
        Friend Overrides Function Press() As Boolean
            Dim e As New ADXCancelEventArgs()
            RaiseEvent OnAction(Me, ControlInfo(), False, e)
            Return Not e.Cancel
        End Function
    End Class

    ''' <summary>The File tab (backstage) items of the module.</summary>
    Public Class ADXBackstageView
        Inherits ADXRibbonComponent
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Protected Overrides ReadOnly Property XmlName As String
            Get
                Return "backstage"
            End Get
        End Property
    End Class

    Public Class ADXBackstageFastCommandButton
        Inherits ADXRibbonComponent
        Public Event OnClick As ADXBackstageClickEventHandler
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Protected Overrides ReadOnly Property XmlName As String
            Get
                Return "button"
            End Get
        End Property
        Friend Overrides Function ToXml(ns As XNamespace) As XElement
            Dim x = MyBase.ToXml(ns)
            x.Add(New XAttribute("isDefinitive", "true"), New XAttribute("onAction", "OnClick_Callback"))
            Return x
        End Function
        Friend Overrides Function Press() As Boolean
            RaiseEvent OnClick(Me, ControlInfo())
            Return True
        End Function
    End Class

    ''' <summary>A key combination (ShortcutText, e.g. "F12" or "Ctrl+S"); the host pressing it raises Action.</summary>
    Public Class ADXKeyboardShortcut
        Inherits ADXRibbonComponent
        Public Property ShortcutText As String = ""
        Public Event Action As ADXKeyboardShortcutActionEventHandler
        Public Sub New()
        End Sub
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Protected Overrides ReadOnly Property XmlName As String
            Get
                Return "shortcut"
            End Get
        End Property
        Protected Overrides Function MatchesOther(sName As String) As Boolean
            Return ShortcutText <> "" AndAlso String.Equals(ShortcutText.Replace(" ", ""), sName.Replace(" ", ""), StringComparison.OrdinalIgnoreCase)
        End Function
        Friend Overrides Function Press() As Boolean
            If Not Enabled Then Return False
            RaiseEvent Action(Me)
            Return True
        End Function
    End Class

End Namespace
