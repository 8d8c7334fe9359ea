' Stand-in for the Office host (Outlook, Word, Excel, PowerPoint) loading an Add-in Express add-in: finds the add-in by ProgId, connects it to the host's Application, presses the named controls and shuts it down.
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

''' <summary>
''' Finds an add-in module type in the assemblies of a folder, plus the assembly the module class
''' reports as registered for the ProgId, and matches it by its ProgId attribute or full type name.
''' It then runs Main a second time in a new application domain based in that assembly's folder and
''' configured by its .config file. In that second run it creates the module and starts the chosen
''' Office application: the first one the module supports, or Word. It hooks the host's events for
''' logging, connects the module, opens the given files and presses each named control in order,
''' handing Click an action for the host's own behaviour on built-in commands. It then quits the
''' host and disconnects the module, returning 0, or 3 if any control was missing; 1, 2 and 4 mark a
''' bad command line or host, a ProgId not found, and a module that could not be created.
''' </summary>
Module OfficeHost

    Private Const Usage As String =
        "Usage: OfficeHost <ProgId> [--dir <folder>] [--host Outlook|Word|Excel|PowerPoint] [--open <file>]... [control]..." & vbLf &
        "  Loads the add-in class whose ProgId fits from the assemblies in <folder> (default: beside OfficeHost)," & vbLf &
        "  connects it to the host, opens the files, presses each control (Id, IdMso, caption or shortcut) and shuts down."

    Private msDir As String

    Function Main(args As String()) As Integer
        If args.Length = 0 OrElse args(0) = "--help" OrElse args(0) = "-h" Then
            Console.WriteLine(Usage)
            Return If(args.Length = 0, 1, 0)
        End If
        Dim sProgId As String = args(0)
        Dim sHost As String = Nothing
        Dim files As New List(Of String)
        Dim controls As New List(Of String)
        msDir = AppDomain.CurrentDomain.BaseDirectory
        Dim i As Integer = 1
        While i < args.Length
            Select Case args(i)
                Case "--dir" : i += 1 : msDir = Path.GetFullPath(args(i))
                Case "--host" : i += 1 : sHost = args(i)
                Case "--open" : i += 1 : files.Add(Path.GetFullPath(args(i)))
                Case Else : controls.Add(args(i))
            End Select
            i += 1
        End While
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveFromDir

        Dim t As Type = FindAddin(sProgId)
        If t Is Nothing Then
            Console.WriteLine("host: no add-in with ProgId " & sProgId & " in " & msDir)
            Return 2
        End If
        If AppDomain.CurrentDomain.IsDefaultAppDomain() Then Return RunInAddinDomain(t, args)
        Console.WriteLine("host: found " & t.FullName & " in " & t.Assembly.Location)

        Dim oModule As ADXAddinModule
        Try
            oModule = CType(Activator.CreateInstance(t), ADXAddinModule)
        Catch ex As Exception
            Dim inner As Exception = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
            Console.WriteLine("host: the add-in could not be created: " & inner.GetType().Name & ": " & inner.Message)
            Return 4
        End Try
        If sHost Is Nothing Then sHost = DefaultHost(oModule.SupportedApps)
        ' Office runs an add-in inside its own process, but here the Application object comes from
        ' automation through CreateObject, so the host is a separate process started for this run.
        Dim oApp As Object = CreateHost(sHost)
        If oApp Is Nothing Then
            Console.WriteLine("host: unknown host " & sHost)
            Return 1
        End If
        Console.WriteLine("host: " & sHost & " starts add-in " & If(oModule.AddinName <> "", oModule.AddinName, t.Name))
        WatchHost(oApp)

        oModule.ConnectHost(oApp)
        For Each r In oModule.LoadedRibbons
            Console.WriteLine("host: ribbon " & r.ToString() & " loaded (" & oModule.LoadedRibbonXml(r).Length & " characters of XML)")
        Next
        Dim ol = TryCast(oApp, Outlook.Application)
        If ol IsNot Nothing Then ol.ActiveExplorer().Activate()
        System.Windows.Forms.Application.DoEvents()

        For Each f In files
            OpenFile(oApp, f)
            System.Windows.Forms.Application.DoEvents()
        Next

        Dim nResult As Integer = 0
        For Each c In controls
            Dim ctl = oModule.FindControl(c)
            If ctl Is Nothing Then
                Console.WriteLine("host: the add-in has no control " & c)
                nResult = 3
                Continue For
            End If
            Console.WriteLine("host: click " & ctl.GetType().Name & " " & If(TypeOf ctl Is ADXKeyboardShortcut, CType(ctl, ADXKeyboardShortcut).ShortcutText, If(ctl.IdMso <> "", ctl.IdMso, ctl.Id)) & If(ctl.Caption <> "", " """ & ctl.Caption & """", ""))
            Dim bBuiltIn As Boolean = oModule.Click(ctl, BuiltIn(oApp, ctl))
            If TypeOf ctl Is ADXRibbonCommand AndAlso Not bBuiltIn Then Console.WriteLine("host: the add-in cancelled built-in " & ctl.IdMso)
            System.Windows.Forms.Application.DoEvents()
        Next

        Console.WriteLine("host: " & sHost & " shuts down")
        QuitHost(oApp)
        oModule.DisconnectHost()
        Console.WriteLine("host: add-in unloaded")
        Return nResult
    End Function

    ''' <summary>Looks through the assemblies in the folder (and the registered one) for a type whose ProgId (or full name) is the one asked for.</summary>
    Private Function FindAddin(sProgId As String) As Type
        ' Office finds a COM add-in through its registry entries, not by scanning a folder, but
        ' here every .dll and .exe in the folder is tried first, and the registered assembly only
        ' after them, so a matching type beside the host wins.
        Dim candidates As New List(Of String)
        If Directory.Exists(msDir) Then
            candidates.AddRange(Directory.GetFiles(msDir, "*.dll"))
            candidates.AddRange(Directory.GetFiles(msDir, "*.exe"))
        End If
        Dim sReg As String = ADXAddinModule.RegisteredAssembly(sProgId)
        If sReg IsNot Nothing AndAlso File.Exists(sReg) Then candidates.Add(sReg)
        For Each f In candidates
            Dim a As Assembly
            Try
                a = Assembly.LoadFrom(f)
            Catch ex As Exception
                Continue For
            End Try
            Dim types As Type()
            Try
                types = a.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = Array.FindAll(ex.Types, Function(x) x IsNot Nothing)
            Catch ex As Exception
                Continue For
            End Try
            For Each t In types
                Try
                    If Not GetType(ADXAddinModule).IsAssignableFrom(t) OrElse t.IsAbstract Then Continue For
                Catch ex As TypeLoadException
                    ' A type this runtime can't load (WPF under Mono) is no add-in module, unless it is the one asked for.
                    If String.Equals(t.FullName, sProgId, StringComparison.OrdinalIgnoreCase) Then Console.WriteLine("host: " & sProgId & " can't be loaded here: " & ex.Message)
                    Continue For
                End Try
                If String.Equals(ProgIdOf(t), sProgId, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(t.FullName, sProgId, StringComparison.OrdinalIgnoreCase) Then Return t
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>As the Office host's add-in loader does: runs the host again in a domain of the add-in's own, based in its folder and configured by its .dll.config.</summary>
    Private Function RunInAddinDomain(t As Type, args As String()) As Integer
        Dim sAssembly As String = t.Assembly.Location
        Dim setup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(sAssembly), .ConfigurationFile = sAssembly & ".config"}
        Return AppDomain.CreateDomain(t.FullName, Nothing, setup).ExecuteAssembly(Assembly.GetExecutingAssembly().Location, args)
    End Function

    ''' <summary>The ProgId attribute read without creating it (the add-in's attribute data).</summary>
    Private Function ProgIdOf(t As Type) As String
        For Each d In CustomAttributeData.GetCustomAttributes(t)
            If d.AttributeType Is GetType(ProgIdAttribute) Then Return CStr(d.ConstructorArguments(0).Value)
        Next
        Return Nothing
    End Function

    Private Function ResolveFromDir(sender As Object, e As ResolveEventArgs) As Assembly
        Dim sName As String = New AssemblyName(e.Name).Name
        For Each ext In {".dll", ".exe"}
            Dim f = Path.Combine(msDir, sName & ext)
            If File.Exists(f) Then Return Assembly.LoadFrom(f)
        Next
        Return Nothing
    End Function

    Private Function DefaultHost(apps As ADXOfficeHostApp) As String
        If (apps And ADXOfficeHostApp.ohaOutlook) <> 0 Then Return "Outlook"
        If (apps And ADXOfficeHostApp.ohaWord) <> 0 Then Return "Word"
        If (apps And ADXOfficeHostApp.ohaExcel) <> 0 Then Return "Excel"
        If (apps And ADXOfficeHostApp.ohaPowerPoint) <> 0 Then Return "PowerPoint"
        Return "Word"
    End Function

    ''' <summary>The host's Application object, made as a script would (by its ProgId).</summary>
    Private Function CreateHost(sHost As String) As Object
        Select Case sHost.ToLowerInvariant()
            Case "outlook", "word", "excel", "powerpoint"
                Return CreateObject(sHost & ".Application")
        End Select
        Return Nothing
    End Function

    ''' <summary>Prints what the host itself does, so the add-in's reactions can be followed.</summary>
    Private Sub WatchHost(oApp As Object)
        If TypeOf oApp Is Outlook.Application Then
            Dim ol = CType(oApp, Outlook.Application)
            AddHandler ol.Inspectors.NewInspector, Sub(insp) Console.WriteLine("host: inspector opened for """ & insp.Caption & """")
            AddHandler CType(ol, Outlook.ApplicationEvents_11_Event).ItemSend, Sub(item As Object, ByRef c As Boolean) Console.WriteLine("host: sending")
        ElseIf TypeOf oApp Is Word.Application Then
            Dim w = CType(oApp, Word.Application)
            AddHandler w.DocumentOpen, Sub(d) Console.WriteLine("host: document opened: " & d.Name)
            AddHandler w.DocumentBeforeClose, Sub(d As Word.Document, ByRef c As Boolean) Console.WriteLine("host: closing document " & d.Name)
        ElseIf TypeOf oApp Is Excel.Application Then
            Dim x = CType(oApp, Excel.Application)
            AddHandler x.WorkbookOpen, Sub(wb) Console.WriteLine("host: workbook opened: " & wb.Name)
            AddHandler x.WorkbookBeforeClose, Sub(wb As Excel.Workbook, ByRef c As Boolean) Console.WriteLine("host: closing workbook " & wb.Name)
        ElseIf TypeOf oApp Is PowerPoint.Application Then
            Dim p = CType(oApp, PowerPoint.Application)
            AddHandler p.AfterPresentationOpen, Sub(pr) Console.WriteLine("host: presentation opened: " & pr.Name)
            AddHandler p.PresentationBeforeClose, Sub(pr As PowerPoint.Presentation, ByRef c As Boolean) Console.WriteLine("host: closing presentation " & pr.Name)
        End If
    End Sub

    ''' <summary>Opens a file in the host: a document, workbook or presentation, or (in Outlook) a saved message in an inspector.</summary>
    Private Sub OpenFile(oApp As Object, sFile As String)
        Console.WriteLine("host: open " & sFile)
        Try
            If TypeOf oApp Is Outlook.Application Then
                Dim ol = CType(oApp, Outlook.Application)
                Dim m = CType(ol.Session.OpenSharedItem(sFile), Outlook.MailItem)
                If m.Sent Then ol.Deliver(m)
                m.Display()
            ElseIf TypeOf oApp Is Word.Application Then
                CType(oApp, Word.Application).Documents.Open(sFile)
            ElseIf TypeOf oApp Is Excel.Application Then
                CType(oApp, Excel.Application).Workbooks.Open(sFile)
            ElseIf TypeOf oApp Is PowerPoint.Application Then
                CType(oApp, PowerPoint.Application).Presentations.Open(sFile)
            End If
        Catch ex As Exception
            Console.WriteLine("host: could not open " & sFile & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>What the host does itself for a built-in control that a command has taken over (run unless the add-in cancels).</summary>
    Private Function BuiltIn(oApp As Object, ctl As ADXRibbonComponent) As Action
        If Not TypeOf ctl Is ADXRibbonCommand Then Return Nothing
        Dim sId As String = ctl.IdMso
        Return Sub()
                   Console.WriteLine("host: built-in " & sId)
                   Try
                       RunBuiltIn(oApp, sId)
                   Catch ex As Exception
                       Console.WriteLine("host: built-in " & sId & " failed: " & ex.Message)
                   End Try
               End Sub
    End Function

    Private Sub RunBuiltIn(oApp As Object, sId As String)
        If TypeOf oApp Is Outlook.Application Then
            Dim ol = CType(oApp, Outlook.Application)
            Dim item As Object = Nothing
            If ol.ActiveInspector() IsNot Nothing Then
                item = ol.ActiveInspector().CurrentItem
            ElseIf ol.ActiveExplorer().Selection.Count > 0 Then
                item = ol.ActiveExplorer().Selection(1)
            End If
            If item Is Nothing Then
                Console.WriteLine("host: nothing is selected")
                Return
            End If
            Dim m = TryCast(item, Outlook.MailItem)
            Select Case sId
                Case "Reply" : If m IsNot Nothing Then m.Reply().Display()
                Case "ReplyAll" : If m IsNot Nothing Then m.ReplyAll().Display()
                Case "Forward"
                    If m IsNot Nothing Then
                        Dim f = m.Forward()
                        If f IsNot Nothing Then f.Display()
                    End If
                Case "Delete" : CType(item, Outlook.OutlookItem).Delete()
            End Select
        ElseIf sId = "FileSave" Then
            If TypeOf oApp Is Word.Application Then
                CType(oApp, Word.Application).ActiveDocument.Save()
            ElseIf TypeOf oApp Is Excel.Application Then
                CType(oApp, Excel.Application).ActiveWorkbook.Save()
            ElseIf TypeOf oApp Is PowerPoint.Application Then
                CType(oApp, PowerPoint.Application).ActivePresentation.Save()
            End If
        End If
    End Sub

    Private Sub QuitHost(oApp As Object)
        Try
            If TypeOf oApp Is Outlook.Application Then
                CType(oApp, Outlook.Application).Quit()
            ElseIf TypeOf oApp Is Word.Application Then
                CType(oApp, Word.Application).Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
            ElseIf TypeOf oApp Is Excel.Application Then
                CType(oApp, Excel.Application).Quit()
            ElseIf TypeOf oApp Is PowerPoint.Application Then
                CType(oApp, PowerPoint.Application).Quit()
            End If
        Catch ex As Exception
            Console.WriteLine("host: quit failed: " & ex.Message)
        End Try
    End Sub

End Module
