' Stand-in for Add-in Express (AddinExpress.MSO): the add-in module base that an Office host creates, connects, starts, clicks and shuts down.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Xml.Linq

Namespace AddinExpress.MSO

    <Flags>
    Public Enum ADXOfficeHostApp
        ohaNone = 0
        ohaExcel = 1
        ohaWord = 2
        ohaOutlook = 4
        ohaPowerPoint = 8
    End Enum

    Public Class ADXErrorEventArgs
        Inherits EventArgs
        Public ReadOnly Property ADXError As Exception
        Public Property Handled As Boolean
        Public Sub New(ex As Exception)
            ADXError = ex
        End Sub
    End Class

    Public Class ADXRibbonBeforeLoadEventArgs
        Inherits EventArgs
        Public ReadOnly Property RibbonID As String
        Public Property Xml As String
        Public Sub New(sRibbonId As String, sXml As String)
            RibbonID = sRibbonId
            Xml = sXml
        End Sub
    End Class

    Public Delegate Sub ADXErrorEventHandler(e As ADXErrorEventArgs)
    Public Delegate Sub ADXRibbonBeforeLoadEventHandler(sender As Object, e As ADXRibbonBeforeLoadEventArgs)

    ''' <summary>A component that listens to the host once the module is connected to it.</summary>
    Friend Interface IADXHostComponent
        Sub ConnectHost(hostApp As Object)
        Sub DisconnectHost()
    End Interface

    ''' <summary>
    ''' The add-in module. The host creates it (the constructor makes it CurrentInstance), then calls
    ''' ConnectHost (AddinInitialize, OnRibbonBeforeLoad per ribbon, AddinStartupComplete), Click for the
    ''' controls the user presses, and DisconnectHost (AddinBeginShutdown, then the module is disposed).
    ''' </summary>
    Public Class ADXAddinModule
        Inherits Component

        Private Shared moCurrent As ADXAddinModule
        Private moHost As Object
        Private ReadOnly moRibbonXml As New Dictionary(Of ADXRibbons, String)

        Public Event AddinInitialize As EventHandler
        Public Event AddinStartupComplete As EventHandler
        Public Event AddinBeginShutdown As EventHandler
        Public Event AddinFinalize As EventHandler
        Public Event OnRibbonBeforeLoad As ADXRibbonBeforeLoadEventHandler
        Public Event OnError As ADXErrorEventHandler

        Public Property AddinName As String = ""
        Public Property Description As String = ""
        Public Property RegisterForAllUsers As Boolean
        Public Property SupportedApps As ADXOfficeHostApp

        Public Sub New()
            moCurrent = Me
        End Sub

        Public Shared ReadOnly Property CurrentInstance As ADXAddinModule
            Get
                Return moCurrent
            End Get
        End Property

        ''' <summary>The host's Application object (Outlook, Word, Excel or PowerPoint), Nothing until connected.</summary>
        Public ReadOnly Property HostApplication As Object
            Get
                Return moHost
            End Get
        End Property

        Public ReadOnly Property HostName As String
            Get
                If moHost Is Nothing Then Return ""
                Dim s As String = moHost.GetType().Namespace
                Return s.Substring(s.LastIndexOf("."c) + 1)
            End Get
        End Property

        ''' <summary>The components the module's designer code created; the module overrides this.</summary>
        Public Overridable Function GetContainer() As IContainer
            Return Nothing
        End Function

        Public Overridable Sub UninstallControls()
        End Sub

#Region "Registration"
        ''' <summary>The registrations file: one line per add-in, "ProgId|AddinName|assembly path".</summary>
        Public Shared ReadOnly Property RegistrationFile As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "AddinExpress", "registered-addins.txt")
            End Get
        End Property

        ''' <summary>Registers the add-in type with the hosts (records its ProgId and assembly).</summary>
        Public Shared Sub ADXRegister(t As Type)
            Dim sProgId As String = ProgIdOf(t)
            Dim lines As List(Of String) = ReadRegistrations(sProgId)
            Dim sName As String = t.Name
            Try
                Dim o = TryCast(Activator.CreateInstance(t), ADXAddinModule)
                If o IsNot Nothing AndAlso o.AddinName <> "" Then sName = o.AddinName
                If o IsNot Nothing Then o.Dispose()
            Catch ex As Exception
                ' A module that cannot be built here is registered under its type name.
            End Try
            lines.Add(sProgId & "|" & sName & "|" & t.Assembly.Location)
            Directory.CreateDirectory(Path.GetDirectoryName(RegistrationFile))
            File.WriteAllLines(RegistrationFile, lines)
        End Sub

        Public Shared Sub ADXUnregister(t As Type)
            Dim lines As List(Of String) = ReadRegistrations(ProgIdOf(t))
            If File.Exists(RegistrationFile) Then File.WriteAllLines(RegistrationFile, lines)
        End Sub

        ''' <summary>The registered assembly path of a ProgId, or Nothing.</summary>
        Public Shared Function RegisteredAssembly(sProgId As String) As String
            If Not File.Exists(RegistrationFile) Then Return Nothing
            For Each l In File.ReadAllLines(RegistrationFile)
                Dim p = l.Split("|"c)
                If p.Length = 3 AndAlso String.Equals(p(0), sProgId, StringComparison.OrdinalIgnoreCase) Then Return p(2)
            Next
            Return Nothing
        End Function

        Private Shared Function ReadRegistrations(sWithout As String) As List(Of String)
            Dim l As New List(Of String)
            If File.Exists(RegistrationFile) Then l.AddRange(File.ReadAllLines(RegistrationFile))
            l.RemoveAll(Function(s) s.StartsWith(sWithout & "|", StringComparison.OrdinalIgnoreCase))
            Return l
        End Function

        Public Shared Function ProgIdOf(t As Type) As String
            For Each a In t.GetCustomAttributes(GetType(System.Runtime.InteropServices.ProgIdAttribute), False)
                Return CType(a, System.Runtime.InteropServices.ProgIdAttribute).Value
            Next
            Return t.FullName
        End Function
#End Region

#Region "Host side"
        ''' <summary>The ADX components of the module (from its container).</summary>
        Public Function ModuleComponents() As List(Of IComponent)
            Dim l As New List(Of IComponent)
            Dim c = GetContainer()
            If c IsNot Nothing Then
                For Each o As IComponent In c.Components
                    l.Add(o)
                Next
            End If
            Return l
        End Function

        ''' <summary>Connects the module to the host: components start listening, AddinInitialize, the ribbons load, AddinStartupComplete.</summary>
        Public Sub ConnectHost(hostApp As Object)
            moHost = hostApp
            moCurrent = Me
            For Each c In ModuleComponents()
                Dim h = TryCast(c, IADXHostComponent)
                If h IsNot Nothing Then h.ConnectHost(hostApp)
            Next
            Guarded(Sub() RaiseEvent AddinInitialize(Me, EventArgs.Empty))
            For Each r In RibbonsOfHost()
                Dim sXml As String = BuildRibbonXml(r)
                If sXml Is Nothing Then Continue For
                Dim e As New ADXRibbonBeforeLoadEventArgs(RibbonId(r), sXml)
                Guarded(Sub() RaiseEvent OnRibbonBeforeLoad(Me, e))
                moRibbonXml(r) = e.Xml
            Next
            Guarded(Sub() RaiseEvent AddinStartupComplete(Me, EventArgs.Empty))
        End Sub

        ''' <summary>Shuts the add-in down: AddinBeginShutdown, the components stop listening, AddinFinalize, then the module is disposed.</summary>
        Public Sub DisconnectHost()
            Guarded(Sub() RaiseEvent AddinBeginShutdown(Me, EventArgs.Empty))
            For Each c In ModuleComponents()
                Dim h = TryCast(c, IADXHostComponent)
                If h IsNot Nothing Then h.DisconnectHost()
            Next
            Guarded(Sub() RaiseEvent AddinFinalize(Me, EventArgs.Empty))
            moHost = Nothing
            Dispose()
            If moCurrent Is Me Then moCurrent = Nothing
        End Sub

        ''' <summary>The ribbon XML the host loaded for a ribbon (after OnRibbonBeforeLoad), or Nothing.</summary>
        Public Function LoadedRibbonXml(r As ADXRibbons) As String
            Dim s As String = Nothing
            moRibbonXml.TryGetValue(r, s)
            Return s
        End Function

        Public ReadOnly Property LoadedRibbons As IEnumerable(Of ADXRibbons)
            Get
                Return moRibbonXml.Keys
            End Get
        End Property

        ''' <summary>Finds a control of the module by Id, IdMso, caption, component name or shortcut text.</summary>
        Public Function FindControl(sName As String) As ADXRibbonComponent
            Dim l = ModuleComponents()
            For Each c In l
                Dim rc = TryCast(c, ADXRibbonComponent)
                If rc IsNot Nothing AndAlso rc.Matches(sName) Then Return rc
            Next
            ' Controls the container does not know (fields set up elsewhere) are found through the module's fields.
            For Each f In Me.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                Dim rc = TryCast(f.GetValue(Me), ADXRibbonComponent)
                If rc IsNot Nothing AndAlso (rc.Matches(sName) OrElse String.Equals(f.Name.TrimStart("_"c), sName, StringComparison.OrdinalIgnoreCase)) Then Return rc
            Next
            Return Nothing
        End Function

        ''' <summary>The host presses a control: OnClick, OnAction or Action runs in the module. Returns False when a command cancelled the built-in action.</summary>
        Public Function Click(control As ADXRibbonComponent, Optional builtIn As Action = Nothing) As Boolean
            Dim bRun As Boolean = True
            Guarded(Sub() bRun = control.Press())
            If bRun AndAlso builtIn IsNot Nothing Then builtIn()
            Return bRun
        End Function

        ''' <summary>Runs module code as the host does: an exception goes to OnError; unhandled, it is written to the error output.</summary>
        Friend Sub Guarded(a As Action)
            Try
                a()
            Catch ex As Exception
                Dim e As New ADXErrorEventArgs(If(TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex))
                Try
                    RaiseEvent OnError(e)
                Catch exHandler As Exception
                    Console.Error.WriteLine("Add-in error handler failed: " & exHandler.Message)
                End Try
                If Not e.Handled Then Console.Error.WriteLine("Add-in error: " & e.ADXError.GetType().Name & ": " & e.ADXError.Message)
            End Try
        End Sub

        Friend Shared Sub GuardedCurrent(a As Action)
            If moCurrent Is Nothing Then
                a()
            Else
                moCurrent.Guarded(a)
            End If
        End Sub

        Private Function RibbonsOfHost() As List(Of ADXRibbons)
            Dim l As New List(Of ADXRibbons)
            Select Case HostName
                Case "Outlook" : l.AddRange({ADXRibbons.msrOutlookExplorer, ADXRibbons.msrOutlookMailRead, ADXRibbons.msrOutlookMailCompose, ADXRibbons.msrOutlookAppointment})
                Case "Word" : l.Add(ADXRibbons.msrWordDocument)
                Case "Excel" : l.Add(ADXRibbons.msrExcelWorkbook)
                Case "PowerPoint" : l.Add(ADXRibbons.msrPowerPointPresentation)
            End Select
            Return l
        End Function

        Private Shared Function RibbonId(r As ADXRibbons) As String
            Select Case r
                Case ADXRibbons.msrOutlookExplorer : Return "Microsoft.Outlook.Explorer"
                Case ADXRibbons.msrOutlookMailRead : Return "Microsoft.Outlook.Mail.Read"
                Case ADXRibbons.msrOutlookMailCompose : Return "Microsoft.Outlook.Mail.Compose"
                Case ADXRibbons.msrOutlookAppointment : Return "Microsoft.Outlook.Appointment"
                Case ADXRibbons.msrWordDocument : Return "Microsoft.Word.Document"
                Case ADXRibbons.msrExcelWorkbook : Return "Microsoft.Excel.Workbook"
                Case ADXRibbons.msrPowerPointPresentation : Return "Microsoft.PowerPoint.Presentation"
            End Select
            Return r.ToString()
        End Function

        ''' <summary>The customUI XML of the tabs, commands and backstage items shown in one ribbon; Nothing when the module has none there.</summary>
        Public Function BuildRibbonXml(r As ADXRibbons) As String
            Dim ns As XNamespace = "http://schemas.microsoft.com/office/2009/07/customui"
            Dim tabs As New XElement(ns + "tabs")
            Dim cmds As New XElement(ns + "commands")
            Dim back As New XElement(ns + "backstage")
            For Each c In ModuleComponents()
                Dim rc = TryCast(c, ADXRibbonComponent)
                If rc Is Nothing OrElse (rc.Ribbons And r) = 0 Then Continue For
                If TypeOf rc Is ADXRibbonTab Then
                    tabs.Add(rc.ToXml(ns))
                ElseIf TypeOf rc Is ADXRibbonCommand Then
                    cmds.Add(rc.ToXml(ns))
                ElseIf TypeOf rc Is ADXBackstageView Then
                    For Each x In rc.ToXml(ns).Elements()
                        back.Add(x)
                    Next
                End If
            Next
            If Not tabs.HasElements AndAlso Not cmds.HasElements AndAlso Not back.HasElements Then Return Nothing
            Dim root As New XElement(ns + "customUI", New XAttribute("onLoad", "ribbonLoaded_Callback"))
            If cmds.HasElements Then root.Add(cmds)
            If tabs.HasElements Then root.Add(New XElement(ns + "ribbon", tabs))
            If back.HasElements Then root.Add(back)
            Return root.ToString(SaveOptions.DisableFormatting)
        End Function
#End Region

    End Class

End Namespace
