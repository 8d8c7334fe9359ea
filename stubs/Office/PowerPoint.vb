' Stand-in for Microsoft.Office.Interop.PowerPoint: PowerPoint with its open presentations (custom properties, save, close, PDF export) and the events it raises.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpSaveAsFileType
        ppSaveAsPresentation = 1
        ppSaveAsDefault = 11
        ppSaveAsOpenXMLPresentation = 24
        ppSaveAsPDF = 32
        ppSaveAsOpenDocumentPresentation = 35
    End Enum

    Public Enum PpFixedFormatType
        ppFixedFormatTypeXPS = 1
        ppFixedFormatTypePDF = 2
    End Enum

    Public Enum PpFixedFormatIntent
        ppFixedFormatIntentScreen = 1
        ppFixedFormatIntentPrint = 2
    End Enum

    Public Enum PpPrintHandoutOrder
        ppPrintHandoutVerticalFirst = 1
        ppPrintHandoutHorizontalFirst = 2
    End Enum

    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
    End Enum

    Public Enum PpPrintRangeType
        ppPrintAll = 1
    End Enum

    Public Delegate Sub EApplication_AfterPresentationOpenEventHandler(Pres As Presentation)
    Public Delegate Sub EApplication_PresentationBeforeCloseEventHandler(Pres As Presentation, ByRef Cancel As Boolean)
    Public Delegate Sub EApplication_PresentationBeforeSaveEventHandler(Pres As Presentation, ByRef Cancel As Boolean)

    Public Interface EApplication_Event
        Event AfterPresentationOpen As EApplication_AfterPresentationOpenEventHandler
        Event PresentationBeforeClose As EApplication_PresentationBeforeCloseEventHandler
        Event PresentationBeforeSave As EApplication_PresentationBeforeSaveEventHandler
    End Interface

    ''' <summary>PowerPoint. CreateObject("PowerPoint.Application") gives a new instance.</summary>
    <ComVisible(True), ProgId("PowerPoint.Application")>
    Public Class Application
        Implements EApplication_Event

        Public Event AfterPresentationOpen As EApplication_AfterPresentationOpenEventHandler Implements EApplication_Event.AfterPresentationOpen
        Public Event PresentationBeforeClose As EApplication_PresentationBeforeCloseEventHandler Implements EApplication_Event.PresentationBeforeClose
        Public Event PresentationBeforeSave As EApplication_PresentationBeforeSaveEventHandler Implements EApplication_Event.PresentationBeforeSave

        Public ReadOnly Property Presentations As Presentations
        Public Property Visible As MsoTriState = MsoTriState.msoFalse
        Public Property DisplayAlerts As Integer
        ''' <summary>
        ''' Version is fixed at "16.0" in this stub, whereas real PowerPoint reports the version
        ''' that is installed.
        ''' </summary>
        Public Property Version As String = "16.0"
        Public Property Name As String = "Microsoft PowerPoint"
        Friend mbQuit As Boolean

        Public Sub New()
            Presentations = New Presentations(Me)
        End Sub

        Public ReadOnly Property ActivePresentation As Presentation
            Get
                If Presentations.Active Is Nothing Then Throw New COMException("No presentation is currently open.")
                Return Presentations.Active
            End Get
        End Property

        ''' <summary>Closes every presentation (each may be cancelled) and ends PowerPoint.</summary>
        Public Sub Quit()
            For Each p In Presentations.ToArray()
                p.Close()
                If Not p.mbClosed Then Return
            Next
            mbQuit = True
        End Sub

        Friend Sub OnOpen(p As Presentation)
            RaiseEvent AfterPresentationOpen(p)
        End Sub
        Friend Function OnBeforeClose(p As Presentation) As Boolean
            Dim bCancel As Boolean = False
            RaiseEvent PresentationBeforeClose(p, bCancel)
            Return bCancel
        End Function
        Friend Function OnBeforeSave(p As Presentation) As Boolean
            Dim bCancel As Boolean = False
            RaiseEvent PresentationBeforeSave(p, bCancel)
            Return bCancel
        End Function
    End Class

    Public Class Presentations
        Inherits Core.OfficeCollection(Of Presentation)
        Private ReadOnly moApp As Application
        Private mnNew As Integer
        Friend Property Active As Presentation

        Friend Sub New(app As Application)
            moApp = app
        End Sub

        ''' <summary>Opens a file (AfterPresentationOpen fires).</summary>
        Public Function Open(FileName As String, Optional [ReadOnly] As MsoTriState = MsoTriState.msoFalse, Optional Untitled As MsoTriState = MsoTriState.msoFalse, Optional WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            ' Untitled and WithWindow are ignored in this stub. Real PowerPoint opens an untitled
            ' copy when Untitled is true and opens with no window when WithWindow is false, while
            ' here every presentation gets exactly one window.
            Dim sFull As String = System.IO.Path.GetFullPath(FileName)
            If Not File.Exists(sFull) Then Throw New COMException("PowerPoint could not open the file " & sFull)
            Dim p As New Presentation(moApp, sFull, [ReadOnly] <> MsoTriState.msoFalse)
            moList.Add(p)
            Active = p
            moApp.OnOpen(p)
            Return p
        End Function

        Public Function Add(Optional WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            mnNew += 1
            Dim p As New Presentation(moApp, Nothing, False, "Presentation" & mnNew)
            moList.Add(p)
            Active = p
            Return p
        End Function

        Friend Sub RemovePresentation(p As Presentation)
            moList.Remove(p)
            If Active Is p Then Active = If(moList.Count > 0, moList(moList.Count - 1), Nothing)
        End Sub

        Friend Function ToArray() As Presentation()
            Return moList.ToArray()
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Presentation
            Get
                ' A name that matches no open presentation gives Nothing in this stub, unlike
                ' PowerPoint, which raises an error.
                If TypeOf Index Is String Then Return moList.Find(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return moList(CInt(Index) - 1)
            End Get
        End Property

    End Class

    Public Class _Presentation
        Inherits HostDocument
        Friend ReadOnly moApp As Application
        Public ReadOnly Property Windows As DocumentWindows

        Friend Sub New(app As Application, sFile As String, bReadOnly As Boolean, Optional sNewName As String = "")
            MyBase.New(sFile, sNewName, bReadOnly)
            moApp = app
            Windows = New DocumentWindows(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return moApp
            End Get
        End Property

        Public Property Saved As MsoTriState
            Get
                Return If(mbSaved, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
            Set(v As MsoTriState)
                mbSaved = v <> MsoTriState.msoFalse
            End Set
        End Property

        Public ReadOnly Property [ReadOnly] As MsoTriState
            Get
                Return If(mbReadOnly, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        Public Sub Save()
            If moApp.OnBeforeSave(CType(Me, Presentation)) Then Return
            SaveDocument()
        End Sub

        Public Sub SaveAs(FileName As String, Optional FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            ' Apart from PDF, FileFormat and EmbedTrueTypeFonts are ignored here, so a format such
            ' as ppSaveAsOpenDocumentPresentation is not written in that format as PowerPoint
            ' would do.
            If FileFormat = PpSaveAsFileType.ppSaveAsPDF Then
                WritePdf(FileName)
                Return
            End If
            If moApp.OnBeforeSave(CType(Me, Presentation)) Then Return
            SaveDocumentAs(FileName)
        End Sub

        Public Sub ExportAsFixedFormat(Path As String, FixedFormatType As PpFixedFormatType, Optional Intent As PpFixedFormatIntent = PpFixedFormatIntent.ppFixedFormatIntentScreen,
                                       Optional FrameSlides As MsoTriState = MsoTriState.msoFalse, Optional HandoutOrder As PpPrintHandoutOrder = PpPrintHandoutOrder.ppPrintHandoutVerticalFirst,
                                       Optional OutputType As PpPrintOutputType = PpPrintOutputType.ppPrintOutputSlides, Optional PrintHiddenSlides As MsoTriState = MsoTriState.msoFalse,
                                       Optional PrintRange As Object = Nothing, Optional RangeType As PpPrintRangeType = PpPrintRangeType.ppPrintAll, Optional SlideShowName As String = "",
                                       Optional IncludeDocProperties As Boolean = False, Optional KeepIRMSettings As Boolean = True, Optional DocStructureTags As Boolean = True,
                                       Optional BitmapMissingFonts As Boolean = True, Optional UseISO19005_1 As Boolean = False, Optional ExternalExporter As Object = Nothing)
            ' Real PowerPoint also exports XPS, but this stub throws for it. Every other option,
            ' such as Intent, PrintRange and PrintHiddenSlides, is ignored.
            If FixedFormatType <> PpFixedFormatType.ppFixedFormatTypePDF Then Throw New COMException("Only PDF export is available")
            WritePdf(Path)
        End Sub

        ''' <summary>Closes the presentation unless PresentationBeforeClose cancels; unsaved changes are dropped.</summary>
        Public Sub Close()
            If mbClosed Then Throw New COMException("Object does not exist.")
            If moApp.OnBeforeClose(CType(Me, Presentation)) Then Return
            mbClosed = True
            moApp.Presentations.RemovePresentation(CType(Me, Presentation))
        End Sub

        Protected Overrides Function PackageExtension() As String
            Return "pptx"
        End Function

        Protected Overrides Function NewPackage() As Byte()
            Return Package(New Dictionary(Of String, String) From {
                {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/ppt/presentation.xml"" ContentType=""application/vnd.openxmlformats-officedocument.presentationml.presentation.main+xml""/></Types>"},
                {"_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""ppt/presentation.xml""/></Relationships>"},
                {"ppt/presentation.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><p:presentation xmlns:p=""http://schemas.openxmlformats.org/presentationml/2006/main""/>"}})
        End Function
    End Class

    Public Class Presentation
        Inherits _Presentation
        Friend Sub New(app As Application, sFile As String, bReadOnly As Boolean, Optional sNewName As String = "")
            MyBase.New(app, sFile, bReadOnly, sNewName)
        End Sub
    End Class

    ''' <summary>The presentation's one window; Activate makes the presentation the active one.</summary>
    Public Class DocumentWindow
        Private ReadOnly moPres As _Presentation
        Friend Sub New(p As _Presentation)
            moPres = p
        End Sub
        Public Sub Activate()
            moPres.moApp.Presentations.Active = CType(moPres, Presentation)
        End Sub
    End Class

    Public Class DocumentWindows
        Private ReadOnly moWin As DocumentWindow
        Friend Sub New(p As _Presentation)
            moWin = New DocumentWindow(p)
        End Sub
        Default Public ReadOnly Property Item(Index As Integer) As DocumentWindow
            Get
                If Index <> 1 Then Throw New COMException("Integer out of range")
                Return moWin
            End Get
        End Property
    End Class

End Namespace
