' Stand-in for Microsoft.Office.Interop.Excel: Excel with its open workbooks (custom properties, save, close, PDF export), its built-in commands and the events it raises.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlSaveAction
        xlSaveChanges = 1
        xlDoNotSaveChanges = 2
    End Enum

    Public Enum XlWindowState
        xlMaximized = -4137
        xlMinimized = -4140
        xlNormal = -4143
    End Enum

    Public Enum XlFixedFormatType
        xlTypePDF = 0
        xlTypeXPS = 1
    End Enum

    Public Enum XlFileFormat
        xlCSV = 6
        xlWorkbookNormal = -4143
        xlOpenXMLWorkbook = 51
        xlOpenXMLWorkbookMacroEnabled = 52
        xlWorkbookDefault = 51
    End Enum

    Public Enum XlCorruptLoad
        xlNormalLoad = 0
        xlRepairFile = 1
        xlExtractData = 2
    End Enum

    Public Delegate Sub AppEvents_WorkbookOpenEventHandler(Wb As Workbook)
    Public Delegate Sub AppEvents_WorkbookBeforeCloseEventHandler(Wb As Workbook, ByRef Cancel As Boolean)
    Public Delegate Sub AppEvents_WorkbookBeforeSaveEventHandler(Wb As Workbook, SaveAsUI As Boolean, ByRef Cancel As Boolean)
    Public Delegate Sub AppEvents_NewWorkbookEventHandler(Wb As Workbook)

    ''' <summary>
    ''' Only four of Excel's application events are declared; the real interface also has others
    ''' such as SheetChange and WindowActivate.
    ''' </summary>
    Public Interface AppEvents_Event
        Event WorkbookOpen As AppEvents_WorkbookOpenEventHandler
        Event WorkbookBeforeClose As AppEvents_WorkbookBeforeCloseEventHandler
        Event WorkbookBeforeSave As AppEvents_WorkbookBeforeSaveEventHandler
        Event NewWorkbook As AppEvents_NewWorkbookEventHandler
    End Interface

    ''' <summary>Excel. CreateObject("Excel.Application") gives a new instance; CommandBars.ExecuteMso("FileSave") saves the active workbook.</summary>
    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        Implements AppEvents_Event

        Public Event WorkbookOpen As AppEvents_WorkbookOpenEventHandler Implements AppEvents_Event.WorkbookOpen
        Public Event WorkbookBeforeClose As AppEvents_WorkbookBeforeCloseEventHandler Implements AppEvents_Event.WorkbookBeforeClose
        Public Event WorkbookBeforeSave As AppEvents_WorkbookBeforeSaveEventHandler Implements AppEvents_Event.WorkbookBeforeSave
        Public Event NewWorkbook As AppEvents_NewWorkbookEventHandler Implements AppEvents_Event.NewWorkbook

        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property CommandBars As New CommandBars()
        Public ReadOnly Property AutoRecover As New AutoRecover()
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean = True
        ''' <summary>
        ''' Fixed at 16.0, unlike Excel, which reports the version actually installed.
        ''' </summary>
        Public Property Version As String = "16.0"
        Public Property Name As String = "Microsoft Excel"
        ''' <summary>
        ''' Always 0, whereas Excel gives the handle of its main window.
        ''' </summary>
        Public ReadOnly Property Hwnd As Integer = 0
        Friend mbQuit As Boolean

        Public Sub New()
            Workbooks = New Workbooks(Me)
            ' Only FileSave and FileClose are registered, so ExecuteMso with any other id throws,
            ' unlike Excel, which runs its built-in commands.
            CommandBars.RegisterMso("FileSave", Sub() ActiveWorkbook.Save())
            CommandBars.RegisterMso("FileClose", Sub() ActiveWorkbook.Close())
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Workbooks.Active
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return If(Workbooks.Active Is Nothing, Nothing, Workbooks.Active.Windows(1))
            End Get
        End Property

        ''' <summary>Closes every workbook (each may be cancelled) and ends Excel.</summary>
        Public Sub Quit()
            ' Each workbook is closed with SaveChanges False, so unsaved changes are dropped
            ' without a prompt whatever DisplayAlerts says; Excel asks when alerts are on.
            For Each wb In Workbooks.ToArray()
                wb.Close(False)
                If Not wb.mbClosed Then Return
            Next
            mbQuit = True
        End Sub

        Friend Sub OnOpen(wb As Workbook)
            RaiseEvent WorkbookOpen(wb)
        End Sub
        Friend Sub OnNew(wb As Workbook)
            RaiseEvent NewWorkbook(wb)
        End Sub
        Friend Function OnBeforeClose(wb As Workbook) As Boolean
            Dim bCancel As Boolean = False
            RaiseEvent WorkbookBeforeClose(wb, bCancel)
            Return bCancel
        End Function
        Friend Function OnBeforeSave(wb As Workbook, bAsUI As Boolean) As Boolean
            Dim bCancel As Boolean = False
            RaiseEvent WorkbookBeforeSave(wb, bAsUI, bCancel)
            Return bCancel
        End Function
    End Class

    Public Class AutoRecover
        Public Property Path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Excel", "AutoRecover")
        Public Property Enabled As Boolean = True
        Public Property Time As Integer = 10
    End Class

    Public Class Workbooks
        Inherits Core.OfficeCollection(Of Workbook)
        Private ReadOnly moApp As Application
        Private mnNew As Integer
        Friend Property Active As Workbook

        Friend Sub New(app As Application)
            moApp = app
        End Sub

        ''' <summary>Opens a file (WorkbookOpen fires); a workbook already open is given back as it is.</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional Format As Object = Nothing,
                             Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional IgnoreReadOnlyRecommended As Object = Nothing,
                             Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing, Optional Editable As Object = Nothing, Optional Notify As Object = Nothing,
                             Optional Converter As Object = Nothing, Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            Dim sFull As String = System.IO.Path.GetFullPath(Filename)
            Dim wb As Workbook = moList.Find(Function(x) String.Equals(x.FullName, sFull, StringComparison.OrdinalIgnoreCase))
            If wb Is Nothing Then
                If Not File.Exists(sFull) Then Throw New COMException("'" & sFull & "' could not be found.")
                ' Only Filename and ReadOnly are read; passwords, UpdateLinks, CorruptLoad and the
                ' other options are ignored, unlike Excel.
                Dim bRo As Boolean = [ReadOnly] IsNot Nothing AndAlso Not TypeOf [ReadOnly] Is System.Reflection.Missing AndAlso CBool([ReadOnly])
                wb = New Workbook(moApp, sFull, bRo)
                moList.Add(wb)
                Active = wb
                moApp.OnOpen(wb)
            End If
            Active = wb
            Return wb
        End Function

        Public Function Add(Optional Template As Object = Nothing) As Workbook
            mnNew += 1
            ' Template is ignored: each new workbook starts from the same empty package.
            Dim wb As New Workbook(moApp, Nothing, False, "Book" & mnNew)
            moList.Add(wb)
            Active = wb
            moApp.OnNew(wb)
            Return wb
        End Function

        Friend Sub RemoveWorkbook(wb As Workbook)
            moList.Remove(wb)
            If Active Is wb Then Active = If(moList.Count > 0, moList(moList.Count - 1), Nothing)
        End Sub

        Friend Function ToArray() As Workbook()
            Return moList.ToArray()
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                ' An unknown name gives Nothing and a bad number throws
                ' ArgumentOutOfRangeException, whereas Excel raises a COMException for both.
                If TypeOf Index Is String Then Return moList.Find(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return moList(CInt(Index) - 1)
            End Get
        End Property

    End Class

    Public Class _Workbook
        Inherits HostDocument
        Friend ReadOnly moApp As Application
        Public ReadOnly Property Windows As Windows
        Private moFormat As XlFileFormat = XlFileFormat.xlOpenXMLWorkbook

        ''' <summary>The formats a file is read in, by extension; its FileFormat, and the format SaveAs converts to.</summary>
        Private Shared ReadOnly moFormats As New Dictionary(Of String, XlFileFormat)(StringComparer.OrdinalIgnoreCase) From {
            {"xlsx", XlFileFormat.xlOpenXMLWorkbook}, {"xlsm", XlFileFormat.xlOpenXMLWorkbookMacroEnabled}, {"xls", XlFileFormat.xlWorkbookNormal},
            {"csv", XlFileFormat.xlCSV}}

        Friend Sub New(app As Application, sFile As String, bReadOnly As Boolean, Optional sNewName As String = "")
            MyBase.New(sFile, sNewName, bReadOnly)
            moApp = app
            Windows = New Windows(Me)
            If sFile IsNot Nothing AndAlso moFormats.ContainsKey(System.IO.Path.GetExtension(sFile).TrimStart("."c)) Then moFormat = moFormats(System.IO.Path.GetExtension(sFile).TrimStart("."c))
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return moApp
            End Get
        End Property

        Public Property Saved As Boolean
            Get
                Return mbSaved
            End Get
            Set(v As Boolean)
                mbSaved = v
            End Set
        End Property

        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return mbReadOnly
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return Windows(1)
            End Get
        End Property

        Public ReadOnly Property FileFormat As XlFileFormat
            Get
                Return moFormat
            End Get
        End Property

        Public Sub Activate()
            moApp.Workbooks.Active = CType(Me, Workbook)
        End Sub

        Public Sub Save()
            If moApp.OnBeforeSave(CType(Me, Workbook), False) Then Return
            SaveDocument()
        End Sub

        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing,
                          Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing, Optional AccessMode As Object = Nothing,
                          Optional ConflictResolution As Object = Nothing, Optional AddToMru As Object = Nothing, Optional TextCodepage As Object = Nothing,
                          Optional TextVisualLayout As Object = Nothing, Optional Local As Object = Nothing)
            ' Only Filename and FileFormat are used; passwords, access mode and the other options
            ' are ignored, unlike Excel.
            If moApp.OnBeforeSave(CType(Me, Workbook), True) Then Return
            If FileFormat IsNot Nothing AndAlso Not TypeOf FileFormat Is System.Reflection.Missing AndAlso CInt(FileFormat) <> moFormat Then
                ' Another format than the workbook's own is converted to.
                moFormat = CType(CInt(FileFormat), XlFileFormat)
                Dim sExt As String = moFormats.FirstOrDefault(Function(kv) kv.Value = moFormat).Key
                If sExt IsNot Nothing Then
                    SaveDocumentAs(CStr(Filename), sExt)
                    Return
                End If
            End If
            SaveDocumentAs(CStr(Filename))
        End Sub

        Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Optional Filename As Object = Nothing, Optional Quality As Object = Nothing, Optional IncludeDocProperties As Object = Nothing,
                                       Optional IgnorePrintAreas As Object = Nothing, Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional OpenAfterPublish As Object = Nothing, Optional FixedFormatExtClassPtr As Object = Nothing)
            ' XPS export throws here though Excel supports it; of the other options only Filename
            ' is used.
            If Type <> XlFixedFormatType.xlTypePDF Then Throw New COMException("Only PDF export is available")
            WritePdf(CStr(Filename))
        End Sub

        ''' <summary>Closes the workbook: WorkbookBeforeClose may cancel; changes are saved when SaveChanges is True.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            If mbClosed Then Throw New COMException("Object has been deleted.")
            If moApp.OnBeforeClose(CType(Me, Workbook)) Then Return
            ' When SaveChanges is omitted, unsaved changes are dropped silently, whereas Excel
            ' asks whether to save when alerts are on.
            If SaveChanges IsNot Nothing AndAlso Not TypeOf SaveChanges Is System.Reflection.Missing AndAlso CBool(SaveChanges) AndAlso Not mbSaved Then
                If Filename IsNot Nothing AndAlso Not TypeOf Filename Is System.Reflection.Missing Then SaveDocumentAs(CStr(Filename)) Else SaveDocument()
            End If
            mbClosed = True
            moApp.Workbooks.RemoveWorkbook(CType(Me, Workbook))
        End Sub

        Protected Overrides Function PackageExtension() As String
            Return "xlsx"
        End Function

        Protected Overrides Function NewPackage() As Byte()
            Return Package(New Dictionary(Of String, String) From {
                {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
                {"_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
                {"xl/workbook.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Sheet1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
                {"xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
                {"xl/worksheets/sheet1.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData/></worksheet>"}})
        End Function
    End Class

    Public Class Workbook
        Inherits _Workbook
        Friend Sub New(app As Application, sFile As String, bReadOnly As Boolean, Optional sNewName As String = "")
            MyBase.New(app, sFile, bReadOnly, sNewName)
        End Sub
    End Class

    Public Class Window
        Private ReadOnly moWb As _Workbook
        ''' <summary>
        ''' Setting WindowState or Visible only stores the value; no window is minimised or hidden
        ''' as in Excel.
        ''' </summary>
        Public Property WindowState As XlWindowState = XlWindowState.xlNormal
        Public Property Visible As Boolean = True
        Friend Sub New(wb As _Workbook)
            moWb = wb
        End Sub
        Public Sub Activate()
            moWb.Activate()
        End Sub
    End Class

    ''' <summary>
    ''' Every workbook has exactly one window here; Excel can open more and also looks one up by
    ''' caption, which here fails in CInt.
    ''' </summary>
    Public Class Windows
        Implements IEnumerable
        Private ReadOnly moWin As Window
        Friend Sub New(wb As _Workbook)
            moWin = New Window(wb)
        End Sub
        Default Public ReadOnly Property Item(Index As Object) As Window
            Get
                If CInt(Index) <> 1 Then Throw New COMException("Subscript out of range")
                Return moWin
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return 1
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New Window() {moWin}.GetEnumerator()
        End Function
    End Class

End Namespace
