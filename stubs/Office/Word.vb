' Stand-in for Microsoft.Office.Interop.Word: Word with its open documents (text, find, fields, custom properties, save in other formats, close, PDF export) and the events it raises.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

#Region "Enums"
    ''' <summary>
    ''' Imitates Word's automation model over documents held by a host base class. Application owns
    ''' a Documents collection that opens, adds and removes Document objects, and Application's
    ''' Friend raisers fire the open, new, before-save, before-close and quit events. Each Document
    ''' builds its window, content range, story ranges, hyperlinks, selection and paragraphs when it
    ''' is created, and all of them read and write the one text the document holds. Saving, PDF
    ''' export and field updates go through the document's docx package, whose word/document.xml
    ''' receives the text and the DOCPROPERTY results.
    ''' </summary>
    Public Enum WdSaveOptions
        wdDoNotSaveChanges = 0
        wdSaveChanges = -1
        wdPromptToSaveChanges = -2
    End Enum

    Public Enum WdViewType
        wdNormalView = 1
        wdOutlineView = 2
        wdPrintView = 3
    End Enum

    Public Enum WdWindowState
        wdWindowStateNormal = 0
        wdWindowStateMaximize = 1
        wdWindowStateMinimize = 2
    End Enum

    Public Enum WdSaveFormat
        wdFormatDocument = 0
        wdFormatText = 2
        wdFormatRTF = 6
        wdFormatXMLDocument = 12
        wdFormatDocumentDefault = 16
        wdFormatPDF = 17
    End Enum

    Public Enum WdExportFormat
        wdExportFormatPDF = 17
        wdExportFormatXPS = 18
    End Enum

    Public Enum WdExportItem
        wdExportDocumentContent = 0
        wdExportDocumentWithMarkup = 7
    End Enum

    Public Enum WdExportOptimizeFor
        wdExportOptimizeForPrint = 0
        wdExportOptimizeForOnScreen = 1
    End Enum

    Public Enum WdExportRange
        wdExportAllDocument = 0
    End Enum

    Public Enum WdSpecialPane
        wdPaneNone = 0
    End Enum

    Public Enum WdSeekView
        wdSeekMainDocument = 0
        wdSeekCurrentPageHeader = 9
        wdSeekCurrentPageFooter = 10
    End Enum

    Public Enum WdFieldType
        wdFieldAsk = 38
        wdFieldFillIn = 39
        wdFieldFormTextInput = 70
    End Enum

    Public Enum WdStoryType
        wdMainTextStory = 1
    End Enum

    Public Enum WdFindWrap
        wdFindStop = 0
        wdFindContinue = 1
        wdFindAsk = 2
    End Enum

    Public Enum WdCollapseDirection
        wdCollapseEnd = 0
        wdCollapseStart = 1
    End Enum

    Public Enum WdConstants
        wdUndefined = 9999999
    End Enum

    Public Enum WdCompatibilityMode
        wdWord2010 = 14
        wdWord2013 = 15
        wdCurrent = 65535
    End Enum
#End Region

#Region "Events"
    Public Delegate Sub ApplicationEvents4_DocumentOpenEventHandler(Doc As Document)
    Public Delegate Sub ApplicationEvents4_DocumentBeforeCloseEventHandler(Doc As Document, ByRef Cancel As Boolean)
    Public Delegate Sub ApplicationEvents4_DocumentBeforeSaveEventHandler(Doc As Document, ByRef SaveAsUI As Boolean, ByRef Cancel As Boolean)
    Public Delegate Sub ApplicationEvents4_NewDocumentEventHandler(Doc As Document)
    Public Delegate Sub ApplicationEvents4_QuitEventHandler()

    Public Interface ApplicationEvents4_Event
        Event DocumentOpen As ApplicationEvents4_DocumentOpenEventHandler
        Event DocumentBeforeClose As ApplicationEvents4_DocumentBeforeCloseEventHandler
        Event DocumentBeforeSave As ApplicationEvents4_DocumentBeforeSaveEventHandler
        Event NewDocument As ApplicationEvents4_NewDocumentEventHandler
        Event Quit As ApplicationEvents4_QuitEventHandler
    End Interface
#End Region

    Public Class _Application
        Friend ReadOnly moDocs As Documents
        Friend mbQuit As Boolean
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Integer
        ''' <summary>
        ''' Version is fixed at "16.0" here, whatever Word is installed, where Word reports its own
        ''' version.
        ''' </summary>
        Public Property Version As String = "16.0"
        Public Property Name As String = "Microsoft Word"
        Public ReadOnly Property Options As New Options()

        Protected Sub New()
            moDocs = New Documents(CType(Me, Application))
        End Sub

        Public ReadOnly Property Documents As Documents
            Get
                Return moDocs
            End Get
        End Property

        Public ReadOnly Property ActiveDocument As Document
            Get
                If moDocs.Active Is Nothing Then Throw New COMException("This command is not available because no document is open.")
                Return moDocs.Active
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                Return ActiveDocument.Selection
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return ActiveDocument.ActiveWindow
            End Get
        End Property

        ''' <summary>Closes every document (saving or not as asked) and ends Word.</summary>
        Public Sub Quit(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
            For Each d In moDocs.ToArray()
                d.Close(SaveChanges)
                If Not d.mbClosed Then Return
            Next
            mbQuit = True
            CType(Me, Application).OnQuit()
        End Sub

        ''' <summary>Forgets the words ignored in spelling checks, so every open document is to be checked again.</summary>
        Public Sub ResetIgnoreAll()
            For Each d In moDocs.ToArray()
                d.SpellingChecked = False
            Next
        End Sub
    End Class

    ''' <summary>Word. CreateObject("Word.Application") gives a new, empty instance.</summary>
    <ComVisible(True), ProgId("Word.Application")>
    Public Class Application
        Inherits _Application
        Implements ApplicationEvents4_Event

        Public Event DocumentOpen As ApplicationEvents4_DocumentOpenEventHandler Implements ApplicationEvents4_Event.DocumentOpen
        Public Event DocumentBeforeClose As ApplicationEvents4_DocumentBeforeCloseEventHandler Implements ApplicationEvents4_Event.DocumentBeforeClose
        Public Event DocumentBeforeSave As ApplicationEvents4_DocumentBeforeSaveEventHandler Implements ApplicationEvents4_Event.DocumentBeforeSave
        Public Event NewDocument As ApplicationEvents4_NewDocumentEventHandler Implements ApplicationEvents4_Event.NewDocument
        Public Event ApplicationQuit As ApplicationEvents4_QuitEventHandler Implements ApplicationEvents4_Event.Quit

        Friend Sub OnOpen(d As Document)
            RaiseEvent DocumentOpen(d)
        End Sub
        Friend Sub OnNew(d As Document)
            RaiseEvent NewDocument(d)
        End Sub
        Friend Function OnBeforeClose(d As Document) As Boolean
            Dim bCancel As Boolean = False
            RaiseEvent DocumentBeforeClose(d, bCancel)
            Return bCancel
        End Function
        Friend Function OnBeforeSave(d As Document) As Boolean
            Dim bCancel As Boolean = False
            ' SaveAsUI is always False here; Word passes True when it is about to show its Save As
            ' dialog, as for a document that was never saved.
            RaiseEvent DocumentBeforeSave(d, False, bCancel)
            Return bCancel
        End Function
        Friend Sub OnQuit()
            RaiseEvent ApplicationQuit()
        End Sub
    End Class

    Public Class Options
        Public Property CheckSpellingAsYouType As Boolean = True
        Public Property CheckGrammarAsYouType As Boolean = True
        Public Property CheckGrammarWithSpelling As Boolean = True
        Public Property ContextualSpeller As Boolean = True
    End Class

    Public Class Documents
        Inherits Core.OfficeCollection(Of Document)
        Private ReadOnly moApp As Application
        Private mnNew As Integer
        Friend Property Active As Document

        Friend Sub New(app As Application)
            moApp = app
        End Sub

        ''' <summary>Opens a file (DocumentOpen fires); a file already open gives its document.</summary>
        Public Function Open(FileName As Object, Optional ConfirmConversions As Object = Nothing, Optional [ReadOnly] As Object = Nothing, Optional AddToRecentFiles As Object = Nothing,
                             Optional PasswordDocument As Object = Nothing, Optional PasswordTemplate As Object = Nothing, Optional Revert As Object = Nothing,
                             Optional WritePasswordDocument As Object = Nothing, Optional WritePasswordTemplate As Object = Nothing, Optional Format As Object = Nothing,
                             Optional Encoding As Object = Nothing, Optional Visible As Object = Nothing, Optional OpenAndRepair As Object = Nothing,
                             Optional DocumentDirection As Object = Nothing, Optional NoEncodingDialog As Object = Nothing, Optional XMLTransform As Object = Nothing) As Document
            ' Only FileName and ReadOnly are read: passwords, Format, Visible, Revert and the
            ' other arguments have no effect here, unlike in Word.
            Dim sFull As String = System.IO.Path.GetFullPath(CStr(FileName))
            Dim d As Document = moList.Find(Function(x) String.Equals(x.FullName, sFull, StringComparison.OrdinalIgnoreCase))
            If d Is Nothing Then
                If Not File.Exists(sFull) Then Throw New COMException("Sorry, we couldn't find your file. " & sFull)
                d = New Document(moApp, sFull, IsTrue([ReadOnly]))
                moList.Add(d)
                Active = d
                moApp.OnOpen(d)
            End If
            Active = d
            Return d
        End Function

        Public Function Add(Optional Template As Object = Nothing, Optional NewTemplate As Object = Nothing, Optional DocumentType As Object = Nothing, Optional Visible As Object = Nothing) As Document
            mnNew += 1
            ' Template, DocumentType and Visible are ignored here; the new document starts empty
            ' rather than from the template Word would use.
            Dim d As New Document(moApp, Nothing, False, "Document" & mnNew)
            moList.Add(d)
            Active = d
            moApp.OnNew(d)
            Return d
        End Function

        Friend Sub RemoveDocument(d As Document)
            moList.Remove(d)
            If Active Is d Then Active = If(moList.Count > 0, moList(moList.Count - 1), Nothing)
        End Sub

        Friend Function ToArray() As Document()
            Return moList.ToArray()
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Document
            Get
                ' A name or path that matches no document gives Nothing here, where Word raises an
                ' error.
                If TypeOf Index Is String Then Return moList.Find(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x.FullName, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return moList(CInt(Index) - 1)
            End Get
        End Property

        Friend Shared Function IsTrue(o As Object) As Boolean
            If o Is Nothing OrElse TypeOf o Is System.Reflection.Missing Then Return False
            Return CBool(o)
        End Function
    End Class

    Public Class _Document
        Inherits HostDocument

        Friend ReadOnly moApp As Application
        Public ReadOnly Property ActiveWindow As Window
        Public ReadOnly Property Content As Range
        Public ReadOnly Property StoryRanges As StoryRanges
        Public ReadOnly Property Hyperlinks As Hyperlinks
        Friend ReadOnly Property Selection As Selection
        Public Property SaveFormat As Integer = WdSaveFormat.wdFormatDocumentDefault
        Public Property CompatibilityMode As Integer = WdCompatibilityMode.wdCurrent
        Public ReadOnly Property Paragraphs As Paragraphs
        Public Property ShowSpellingErrors As Boolean = True
        Public Property ShowGrammaticalErrors As Boolean = True
        Public Property SpellingChecked As Boolean
        Public Property GrammarChecked As Boolean
        Friend mnNoProofing As Integer
        Private ReadOnly moCompatibility As New Dictionary(Of Integer, Boolean)

        ''' <summary>The formats a file is read in, by extension; its SaveFormat, and the format SaveAs2 converts to.</summary>
        Private Shared ReadOnly moFormats As New Dictionary(Of String, WdSaveFormat)(StringComparer.OrdinalIgnoreCase) From {
            {"docx", WdSaveFormat.wdFormatDocumentDefault}, {"doc", WdSaveFormat.wdFormatDocument}, {"rtf", WdSaveFormat.wdFormatRTF},
            {"txt", WdSaveFormat.wdFormatText}}

        Friend Sub New(app As Application, sFile As String, bReadOnly As Boolean, Optional sNewName As String = "")
            MyBase.New(sFile, sNewName, bReadOnly)
            moApp = app
            ActiveWindow = New Window(Me)
            Content = New Range(Me)
            StoryRanges = New StoryRanges(Me)
            Hyperlinks = New Hyperlinks(Me)
            Selection = New Selection(Me)
            Paragraphs = New Paragraphs(Me)
            Dim f As WdSaveFormat
            If sFile IsNot Nothing AndAlso moFormats.TryGetValue(System.IO.Path.GetExtension(sFile).TrimStart("."c), f) Then SaveFormat = f
        End Sub

        ''' <summary>The whole text, or the stretch from Start to End.</summary>
        Public Function Range(Optional Start As Object = Nothing, Optional [End] As Object = Nothing) As Range
            If Start Is Nothing OrElse TypeOf Start Is System.Reflection.Missing Then Return New Range(Me)
            Return New Range(Me, CInt(Start), If([End] Is Nothing OrElse TypeOf [End] Is System.Reflection.Missing, Text.Length, CInt([End])))
        End Function

        ''' <summary>A compatibility option (WdCompatibility), off until set.</summary>
        Public Property Compatibility(Type As Integer) As Boolean
            Get
                Return moCompatibility.ContainsKey(Type) AndAlso moCompatibility(Type)
            End Get
            Set(v As Boolean)
                moCompatibility(Type) = v
                mbSaved = False
            End Set
        End Property

        Public Sub SetCompatibilityMode(Mode As Integer)
            CompatibilityMode = Mode
            mbSaved = False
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

        Public Sub Activate()
            moApp.Documents.Active = CType(Me, Document)
        End Sub

        ''' <summary>Selects the whole document.</summary>
        Public Sub [Select]()
            Activate()
            Selection.SelectAll()
        End Sub

        ''' <summary>Saves to the document's file (DocumentBeforeSave may cancel).</summary>
        Public Sub Save()
            If moApp.OnBeforeSave(CType(Me, Document)) Then Return
            SaveDocument()
        End Sub

        Public Sub SaveAs2(Optional FileName As Object = Nothing, Optional FileFormat As Object = Nothing, Optional LockComments As Object = Nothing, Optional Password As Object = Nothing,
                           Optional AddToRecentFiles As Object = Nothing, Optional WritePassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing,
                           Optional EmbedTrueTypeFonts As Object = Nothing, Optional SaveNativePictureFormat As Object = Nothing, Optional SaveFormsData As Object = Nothing,
                           Optional SaveAsAOCELetter As Object = Nothing, Optional Encoding As Object = Nothing, Optional InsertLineBreaks As Object = Nothing,
                           Optional AllowSubstitutions As Object = Nothing, Optional LineEnding As Object = Nothing, Optional AddBiDiMarks As Object = Nothing, Optional CompatibilityMode As Object = Nothing)
            If FileName Is Nothing OrElse TypeOf FileName Is System.Reflection.Missing Then
                Save()
                Return
            End If
            If moApp.OnBeforeSave(CType(Me, Document)) Then Return
            ' Only FileName and FileFormat count here; Password, Encoding, CompatibilityMode and
            ' the other options are ignored, which Word would honor.
            If FileFormat IsNot Nothing AndAlso Not TypeOf FileFormat Is System.Reflection.Missing Then
                If CInt(FileFormat) = WdSaveFormat.wdFormatPDF Then
                    WritePdf(CStr(FileName))
                    Return
                End If
                ' Another format than the document's own is converted to (docx for both Word formats).
                Dim nAsked As Integer = If(CInt(FileFormat) = WdSaveFormat.wdFormatXMLDocument, WdSaveFormat.wdFormatDocumentDefault, CInt(FileFormat))
                Dim sExt As String = moFormats.FirstOrDefault(Function(kv) kv.Value = nAsked).Key
                Dim bConvert As Boolean = sExt IsNot Nothing AndAlso nAsked <> If(SaveFormat = WdSaveFormat.wdFormatXMLDocument, WdSaveFormat.wdFormatDocumentDefault, SaveFormat)
                SaveFormat = CInt(FileFormat)
                If bConvert Then
                    SaveDocumentAs(CStr(FileName), sExt)
                    Return
                End If
            End If
            SaveDocumentAs(CStr(FileName))
        End Sub

        Public Sub SaveAs(Optional FileName As Object = Nothing, Optional FileFormat As Object = Nothing, Optional LockComments As Object = Nothing, Optional Password As Object = Nothing,
                          Optional AddToRecentFiles As Object = Nothing, Optional WritePassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing,
                          Optional EmbedTrueTypeFonts As Object = Nothing, Optional SaveNativePictureFormat As Object = Nothing, Optional SaveFormsData As Object = Nothing,
                          Optional SaveAsAOCELetter As Object = Nothing, Optional Encoding As Object = Nothing, Optional InsertLineBreaks As Object = Nothing,
                          Optional AllowSubstitutions As Object = Nothing, Optional LineEnding As Object = Nothing, Optional AddBiDiMarks As Object = Nothing)
            ' SaveAs passes on only FileName and FileFormat, so its other arguments are dropped as
            ' well.
            SaveAs2(FileName, FileFormat)
        End Sub

        Public Sub ExportAsFixedFormat(OutputFileName As String, ExportFormat As WdExportFormat, Optional OpenAfterExport As Boolean = False, Optional OptimizeFor As WdExportOptimizeFor = WdExportOptimizeFor.wdExportOptimizeForPrint,
                                       Optional Range As WdExportRange = WdExportRange.wdExportAllDocument, Optional From As Integer = 1, Optional [To] As Integer = 1,
                                       Optional Item As WdExportItem = WdExportItem.wdExportDocumentContent, Optional IncludeDocProps As Boolean = False, Optional KeepIRM As Boolean = True,
                                       Optional CreateBookmarks As Integer = 0, Optional DocStructureTags As Boolean = True, Optional BitmapMissingFonts As Boolean = True, Optional UseISO19005_1 As Boolean = False, Optional FixedFormatExtClassPtr As Object = Nothing)
            ' XPS export throws here though Word writes XPS; OpenAfterExport, Range, From, To,
            ' Item and the other options are ignored.
            If ExportFormat <> WdExportFormat.wdExportFormatPDF Then Throw New COMException("Only PDF export is available")
            WritePdf(OutputFileName)
        End Sub

        ''' <summary>Closes the document: DocumentBeforeClose may cancel; unsaved changes are saved when asked (wdSaveChanges).</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional OriginalFormat As Object = Nothing, Optional RouteDocument As Object = Nothing)
            If mbClosed Then Throw New COMException("The object has been deleted.")
            If moApp.OnBeforeClose(CType(Me, Document)) Then Return
            ' An omitted SaveChanges or wdPromptToSaveChanges discards unsaved changes here
            ' without asking, where Word prompts the user.
            If SaveChanges IsNot Nothing AndAlso Not TypeOf SaveChanges Is System.Reflection.Missing AndAlso CInt(SaveChanges) = WdSaveOptions.wdSaveChanges AndAlso Not mbSaved Then Save()
            mbClosed = True
            moApp.Documents.RemoveDocument(CType(Me, Document))
        End Sub

        Private Const WNs As String = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"

        ''' <summary>The paragraphs of word/document.xml, one line each.</summary>
        Protected Overrides Function ReadText(z As System.IO.Compression.ZipArchive) As String
            Dim e = z.GetEntry("word/document.xml")
            If e Is Nothing Then Return ""
            Dim x As System.Xml.Linq.XDocument
            Using st = e.Open()
                x = System.Xml.Linq.XDocument.Load(st)
            End Using
            Dim w As System.Xml.Linq.XNamespace = WNs
            Return String.Join(vbCr, x.Descendants(w + "p").Select(Function(p) String.Concat(p.Descendants(w + "t").Select(Function(t) t.Value))))
        End Function

        ''' <summary>Writes the text back into the paragraphs: a line as long as its paragraph's text goes into the paragraph's own runs (its formatting
        ''' and fields are kept), another replaces the paragraph's runs. When the number of lines changed, the text becomes the body's paragraphs
        ''' (their formatting is not kept; the section settings are).</summary>
        Protected Overrides Function WithText(b As Byte()) As Byte()
            Return If(WithDocumentXml(b, AddressOf WriteText), b)
        End Function

        Private Function WriteText(x As System.Xml.Linq.XDocument) As Boolean
            Dim w As System.Xml.Linq.XNamespace = WNs
            Dim body = x.Root.Element(w + "body")
            Dim sect = body.Element(w + "sectPr")
            Dim lines As String() = Text.Replace(vbCr & vbLf, vbCr).Split(ChrW(13), ChrW(10))
            Dim ps = x.Descendants(w + "p").ToList()
            If ps.Count = lines.Length Then
                For i As Integer = 0 To ps.Count - 1
                    Dim ts = ps(i).Descendants(w + "t").ToList()
                    If String.Concat(ts.Select(Function(t) t.Value)) = lines(i) Then Continue For
                    If ts.Sum(Function(t) t.Value.Length) = lines(i).Length Then
                        Dim n As Integer = 0
                        For Each t In ts
                            t.Value = lines(i).Substring(n, t.Value.Length)
                            n += t.Value.Length
                        Next
                    Else
                        ps(i).Elements().Where(Function(el) el.Name <> w + "pPr").Remove()
                        ps(i).Add(New System.Xml.Linq.XElement(w + "r", New System.Xml.Linq.XElement(w + "t", New System.Xml.Linq.XAttribute(System.Xml.Linq.XNamespace.Xml + "space", "preserve"), lines(i))))
                    End If
                Next
            Else
                body.RemoveNodes()
                For Each l In lines
                    body.Add(New System.Xml.Linq.XElement(w + "p", New System.Xml.Linq.XElement(w + "r", New System.Xml.Linq.XElement(w + "t", New System.Xml.Linq.XAttribute(System.Xml.Linq.XNamespace.Xml + "space", "preserve"), l))))
                Next
                If sect IsNot Nothing Then body.Add(sect)
            End If
            Return True
        End Function

        ''' <summary>Hands the package's word/document.xml to fEdit; the package with the document as fEdit changed it (True), or Nothing
        ''' when the package has no such part or fEdit changed nothing.</summary>
        Private Shared Function WithDocumentXml(b As Byte(), fEdit As Func(Of System.Xml.Linq.XDocument, Boolean)) As Byte()
            Using ms As New MemoryStream()
                ms.Write(b, 0, b.Length)
                Using z As New System.IO.Compression.ZipArchive(ms, System.IO.Compression.ZipArchiveMode.Update, True)
                    Dim e = z.GetEntry("word/document.xml")
                    If e Is Nothing Then Return Nothing
                    Dim x As System.Xml.Linq.XDocument
                    Using st = e.Open()
                        x = System.Xml.Linq.XDocument.Load(st)
                    End Using
                    If Not fEdit(x) Then Return Nothing
                    e.Delete()
                    Using sw As New StreamWriter(z.CreateEntry("word/document.xml").Open(), New System.Text.UTF8Encoding(False))
                        sw.Write(x.Declaration?.ToString() & x.ToString(System.Xml.Linq.SaveOptions.DisableFormatting))
                    End Using
                End Using
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>Brings the result of each DOCPROPERTY field of word/document.xml (simple and complex fields) up to date with the document property
        ''' it names, in the package itself; 0, or the number of the first field whose property the document lacks.</summary>
        Friend Function UpdateFields() As Integer
            Dim nError As Integer = 0
            EditPackage(Function(b) WithDocumentXml(b, Function(x) FieldsUpdated(x, nError)))
            Return nError
        End Function

        ''' <summary>A field being read: its code, and the result's text elements once its separator is passed.</summary>
        Private Class FieldCode
            Public Number As Integer
            Public ReadOnly Code As New Text.StringBuilder()
            Public Separator As System.Xml.Linq.XElement
            Public ReadOnly Result As New List(Of System.Xml.Linq.XElement)
        End Class

        Private Function FieldsUpdated(x As System.Xml.Linq.XDocument, ByRef nError As Integer) As Boolean
            Dim w As System.Xml.Linq.XNamespace = WNs
            Dim sOld As String = x.ToString()
            Dim nField As Integer = 0
            Dim oOpen As New Stack(Of FieldCode)
            For Each el In x.Descendants().ToList()
                If el.Name = w + "fldSimple" Then
                    nField += 1
                    Dim f As New FieldCode With {.Number = nField}
                    f.Code.Append(CStr(el.Attribute(w + "instr")))
                    f.Result.AddRange(el.Descendants(w + "t"))
                    If Not SetFieldResult(f, Sub(r) el.Add(r)) AndAlso nError = 0 Then nError = nField
                ElseIf el.Name = w + "fldChar" Then
                    Select Case CStr(el.Attribute(w + "fldCharType"))
                        Case "begin"
                            nField += 1
                            oOpen.Push(New FieldCode With {.Number = nField})
                        Case "separate"
                            If oOpen.Count > 0 Then oOpen.Peek().Separator = el.Parent
                        Case "end"
                            If oOpen.Count = 0 Then Continue For
                            Dim f As FieldCode = oOpen.Pop()
                            If f.Separator IsNot Nothing AndAlso Not SetFieldResult(f, Sub(r) f.Separator.AddAfterSelf(r)) AndAlso nError = 0 Then nError = f.Number
                    End Select
                ElseIf el.Name = w + "instrText" AndAlso oOpen.Count > 0 AndAlso oOpen.Peek().Separator Is Nothing Then
                    oOpen.Peek().Code.Append(el.Value)
                ElseIf el.Name = w + "t" AndAlso oOpen.Count > 0 AndAlso oOpen.Peek().Separator IsNot Nothing Then
                    oOpen.Peek().Result.Add(el)
                End If
            Next
            Return x.ToString() <> sOld
        End Function

        ''' <summary>Writes a DOCPROPERTY field's property value as its result (into its first result text; fAddRun adds a run when it has none), or
        ''' Word's error text when the document has no such property (False). Other fields are left as they are.</summary>
        Private Function SetFieldResult(f As FieldCode, fAddRun As Action(Of System.Xml.Linq.XElement)) As Boolean
            Dim m = System.Text.RegularExpressions.Regex.Match(f.Code.ToString(), "^\s*DOCPROPERTY\s+(?:""([^""]*)""|(\S+))", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then Return True
            Dim sName As String = m.Groups(1).Value & m.Groups(2).Value
            Dim p As DocumentProperty = {BuiltInDocumentProperties, CustomDocumentProperties}.SelectMany(Function(o) CType(o, DocumentProperties).Cast(Of DocumentProperty)()).FirstOrDefault(Function(q) String.Equals(q.Name, sName, StringComparison.OrdinalIgnoreCase))
            Dim w As System.Xml.Linq.XNamespace = WNs
            If f.Result.Count = 0 Then
                f.Result.Add(New System.Xml.Linq.XElement(w + "t"))
                fAddRun(New System.Xml.Linq.XElement(w + "r", f.Result(0)))
            End If
            f.Result(0).Value = If(p Is Nothing, "Error! Unknown document property name.", Convert.ToString(p.Value))
            If f.Result(0).Value <> f.Result(0).Value.Trim() Then f.Result(0).SetAttributeValue(System.Xml.Linq.XNamespace.Xml + "space", "preserve")
            For Each t In f.Result.Skip(1)
                t.Value = ""
            Next
            Return p IsNot Nothing
        End Function

        Protected Overrides Function PackageExtension() As String
            Return "docx"
        End Function

        Protected Overrides Function NewPackage() As Byte()
            Dim body As New Text.StringBuilder()
            For Each l In Text.Replace(vbCr & vbLf, vbCr).Split(ChrW(13), ChrW(10))
                body.Append("<w:p><w:r><w:t xml:space=""preserve"">").Append(Security.SecurityElement.Escape(l)).Append("</w:t></w:r></w:p>")
            Next
            Return Package(New Dictionary(Of String, String) From {
                {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>"},
                {"_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>"},
                {"word/document.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" & body.ToString() & "</w:body></w:document>"}})
        End Function
    End Class

    Public Class Document
        Inherits _Document
        Friend Sub New(app As Application, sFile As String, bReadOnly As Boolean, Optional sNewName As String = "")
            MyBase.New(app, sFile, bReadOnly, sNewName)
        End Sub
    End Class

    Public Class Window
        Private ReadOnly moDoc As _Document
        Public Property WindowState As WdWindowState = WdWindowState.wdWindowStateNormal
        Public Property Visible As Boolean = True
        Public ReadOnly Property View As New View()
        Friend Sub New(d As _Document)
            moDoc = d
        End Sub
        Public ReadOnly Property Document As Document
            Get
                Return CType(moDoc, Document)
            End Get
        End Property
        Public ReadOnly Property ActivePane As Pane
            Get
                Return New Pane(View)
            End Get
        End Property
        Public Sub Activate()
            moDoc.Activate()
        End Sub
    End Class

    Public Class View
        Public Property Type As WdViewType = WdViewType.wdPrintView
        Public Property SeekView As WdSeekView = WdSeekView.wdSeekMainDocument
        ''' <summary>The pane a split window shows; the stand-in's windows are never split.</summary>
        Public ReadOnly Property SplitSpecial As WdSpecialPane = WdSpecialPane.wdPaneNone
    End Class

    ''' <summary>The window's one pane, showing its view.</summary>
    Public Class Pane
        Public ReadOnly Property View As View
        Friend Sub New(v As View)
            View = v
        End Sub
    End Class

    ''' <summary>The document's text, or the stretch of it from nStart to nEnd (which a Find redefines and Collapse narrows).</summary>
    Public Class Range
        Private ReadOnly moDoc As _Document
        Private mnStart As Integer
        Private mnEnd As Integer
        Public ReadOnly Property Find As New Find(Me)
        Friend Sub New(d As _Document, Optional nStart As Integer = -1, Optional nEnd As Integer = -1)
            moDoc = d
            mnStart = nStart
            mnEnd = nEnd
        End Sub
        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(moDoc)
            End Get
        End Property
        ''' <summary>Narrows the range to its start or its end.</summary>
        Public Sub Collapse(Optional Direction As Object = Nothing)
            If mnStart < 0 Then
                mnStart = 0
                mnEnd = moDoc.Text.Length
            End If
            If Direction IsNot Nothing AndAlso Not TypeOf Direction Is System.Reflection.Missing AndAlso CInt(Direction) = WdCollapseDirection.wdCollapseEnd Then mnStart = mnEnd Else mnEnd = mnStart
        End Sub
        ''' <summary>Redefines the range as the first match within it (after it when it is collapsed; from the start again when bWrap).</summary>
        Friend Function Search(re As System.Text.RegularExpressions.Regex, bWrap As Boolean) As Boolean
            Dim n As Integer = If(mnStart < 0, 0, Math.Min(mnStart, moDoc.Text.Length))
            Dim e As Integer = If(mnStart < 0, moDoc.Text.Length, Math.Min(Math.Max(mnEnd, n), moDoc.Text.Length))
            If e = n Then e = moDoc.Text.Length
            Dim m = re.Match(moDoc.Text.Substring(0, e), n)
            If Not m.Success AndAlso bWrap Then m = re.Match(moDoc.Text.Substring(0, n))
            If m.Success Then
                mnStart = m.Index
                mnEnd = m.Index + m.Length
            End If
            Return m.Success
        End Function
        Public Property Text As String
            Get
                If mnStart < 0 Then Return moDoc.Text
                Dim n As Integer = Math.Min(mnStart, moDoc.Text.Length)
                Return moDoc.Text.Substring(n, Math.Min(Math.Max(mnEnd, n), moDoc.Text.Length) - n)
            End Get
            Set(v As String)
                If mnStart < 0 Then
                    moDoc.SetText(v)
                Else
                    Dim n As Integer = Math.Min(mnStart, moDoc.Text.Length)
                    moDoc.SetText(moDoc.Text.Remove(n, Text.Length).Insert(n, v))
                    mnEnd = n + v.Length
                End If
            End Set
        End Property
        ''' <summary>Whether spelling and grammar skip the text: True (-1), False (0); kept for the document as a whole.</summary>
        Public Property NoProofing As Integer
            Get
                Return moDoc.mnNoProofing
            End Get
            Set(v As Integer)
                moDoc.mnNoProofing = v
            End Set
        End Property
        Public Property SpellingChecked As Boolean
            Get
                Return moDoc.SpellingChecked
            End Get
            Set(v As Boolean)
                moDoc.SpellingChecked = v
            End Set
        End Property
        ''' <summary>
        ''' InsertAfter appends to the end of the whole document here, whatever stretch the range
        ''' covers, and the range is not extended; Word inserts right after the range's end and
        ''' grows the range to include the text.
        ''' </summary>
        Public Sub InsertAfter(Text As String)
            moDoc.AppendText(Text)
        End Sub
    End Class

    ''' <summary>The document's one story, the main text: a new Range of it each time.</summary>
    Public Class StoryRanges
        Implements IEnumerable
        Private ReadOnly moDoc As _Document
        Friend Sub New(d As _Document)
            moDoc = d
        End Sub
        Default Public ReadOnly Property Item(Index As WdStoryType) As Range
            Get
                ' Only the main text story exists here, and Count stays 1; Word also hands out the
                ' header, footer, footnote and other stories a document holds.
                If Index <> WdStoryType.wdMainTextStory Then Throw New COMException("The requested member of the collection does not exist.")
                Return New Range(moDoc)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return 1
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New Range() {New Range(moDoc)}.GetEnumerator()
        End Function
    End Class

    ''' <summary>The document's paragraphs: the lines of its text.</summary>
    Public Class Paragraphs
        Private ReadOnly moDoc As _Document
        Friend Sub New(d As _Document)
            moDoc = d
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return moDoc.Text.Split(ChrW(13)).Length
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As Paragraph
            Get
                Dim parts As String() = moDoc.Text.Split(ChrW(13))
                If Index < 1 OrElse Index > parts.Length Then Throw New COMException("The requested member of the collection does not exist.")
                Dim n As Integer = parts.Take(Index - 1).Sum(Function(p) p.Length + 1)
                Return New Paragraph(New Range(moDoc, n, n + parts(Index - 1).Length))
            End Get
        End Property
    End Class

    Public Class Paragraph
        Public ReadOnly Property Range As Range
        Friend Sub New(r As Range)
            Range = r
        End Sub
    End Class

    ''' <summary>The insertion point at the end of the document's text.</summary>
    Public Class Selection
        Private ReadOnly moDoc As _Document
        Friend Sub New(d As _Document)
            moDoc = d
        End Sub
        ''' <summary>The selected stretch of the text.</summary>
        Public ReadOnly Property Range As Range
            Get
                Return New Range(moDoc, Start, Math.Min(Math.Max(mnEnd, Start), moDoc.Text.Length))
            End Get
        End Property
        Public ReadOnly Property Find As New Find(Me)
        Private mnStart As Integer = -1
        ''' <summary>Position of the insertion point in the text (the end of the text until set).</summary>
        Public Property Start As Integer
            Get
                ' Until set, the insertion point sits at the end of the text here, where Word
                ' places it at the start of a document it opens.
                Return If(mnStart < 0 OrElse mnStart > moDoc.Text.Length, moDoc.Text.Length, mnStart)
            End Get
            Set(v As Integer)
                mnStart = v
            End Set
        End Property
        Private mnEnd As Integer = -1
        ''' <summary>Word's clipboard (the host's own, shared by its documents).</summary>
        Private Shared msClipboard As String = ""
        Public Sub SetRange(Start As Integer, [End] As Integer)
            mnStart = Start
            mnEnd = [End]
        End Sub
        Friend Sub SelectAll()
            mnStart = 0
            mnEnd = moDoc.Text.Length
        End Sub
        Public Sub WholeStory()
            SelectAll()
        End Sub
        ''' <summary>Selects the first match within the selection, or after the insertion point (from the start again when bWrap).</summary>
        Friend Function Search(re As System.Text.RegularExpressions.Regex, bWrap As Boolean) As Boolean
            Dim n As Integer = Start
            Dim e As Integer = Math.Min(Math.Max(mnEnd, n), moDoc.Text.Length)
            If e = n Then e = moDoc.Text.Length
            Dim m = re.Match(moDoc.Text.Substring(0, e), n)
            If Not m.Success AndAlso bWrap Then m = re.Match(moDoc.Text.Substring(0, n))
            If m.Success Then SetRange(m.Index, m.Index + m.Length)
            Return m.Success
        End Function
        Public ReadOnly Property Text As String
            Get
                Dim e As Integer = Math.Min(Math.Max(mnEnd, Start), moDoc.Text.Length)
                Return moDoc.Text.Substring(Start, e - Start)
            End Get
        End Property
        Public Sub Copy()
            msClipboard = Text
        End Sub
        ''' <summary>Replaces the selection with the clipboard text.</summary>
        Public Sub Paste()
            Dim n As Integer = Start
            Dim e As Integer = Math.Min(Math.Max(mnEnd, n), moDoc.Text.Length)
            moDoc.SetText(moDoc.Text.Remove(n, e - n).Insert(n, msClipboard))
            mnStart = n + msClipboard.Length
            mnEnd = mnStart
        End Sub
        ''' <summary>Types the text over the selection (at the insertion point when nothing is selected); the insertion point moves past it. Typing the selected text over itself leaves the document as it is.</summary>
        Public Sub TypeText(Text As String)
            Dim n As Integer = Start
            Dim e As Integer = Math.Min(Math.Max(mnEnd, n), moDoc.Text.Length)
            If moDoc.Text.Substring(n, e - n) <> Text Then moDoc.SetText(moDoc.Text.Remove(n, e - n).Insert(n, Text))
            mnStart = n + Text.Length
            mnEnd = mnStart
        End Sub
    End Class

    ''' <summary>Find on the selection (a match is selected) or on a range (the range is redefined as the match). Execute with no arguments repeats the last search from there.</summary>
    Public Class Find
        Private ReadOnly moSel As Selection
        Private ReadOnly moRange As Range
        Private msText As String = ""
        Private mbMatchCase As Boolean
        Private mbWildcards As Boolean
        Private mnWrap As Integer
        Public ReadOnly Property Found As Boolean
            Get
                Return mbFound
            End Get
        End Property
        Private mbFound As Boolean

        Friend Sub New(s As Selection)
            moSel = s
        End Sub

        Friend Sub New(r As Range)
            moRange = r
        End Sub

        Public Function Execute(Optional FindText As Object = Nothing, Optional MatchCase As Object = Nothing, Optional MatchWholeWord As Object = Nothing, Optional MatchWildcards As Object = Nothing,
                                Optional MatchSoundsLike As Object = Nothing, Optional MatchAllWordForms As Object = Nothing, Optional Forward As Object = Nothing, Optional Wrap As Object = Nothing,
                                Optional Format As Object = Nothing) As Boolean
            ' MatchWholeWord, MatchSoundsLike, MatchAllWordForms, Forward and Format are ignored,
            ' so a search always runs forward, and wdFindAsk acts as wdFindStop since only
            ' wdFindContinue wraps; Word honors them all.
            If Given(FindText) Then msText = CStr(FindText)
            If Given(MatchCase) Then mbMatchCase = CBool(MatchCase)
            If Given(MatchWildcards) Then mbWildcards = CBool(MatchWildcards)
            If Given(Wrap) Then mnWrap = CInt(Wrap)
            Dim sPattern As String = If(mbWildcards, WildcardPattern(msText), System.Text.RegularExpressions.Regex.Escape(msText))
            Dim eOptions = If(mbWildcards OrElse mbMatchCase, System.Text.RegularExpressions.RegexOptions.None, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim re As New System.Text.RegularExpressions.Regex(sPattern, eOptions)
            mbFound = msText <> "" AndAlso If(moRange Is Nothing, moSel.Search(re, mnWrap = WdFindWrap.wdFindContinue), moRange.Search(re, mnWrap = WdFindWrap.wdFindContinue))
            Return mbFound
        End Function

        Private Shared Function Given(o As Object) As Boolean
            Return o IsNot Nothing AndAlso Not TypeOf o Is System.Reflection.Missing
        End Function

        ''' <summary>Word's wildcards as a regular expression: \x a literal x, [..] and [!..] sets, ? one character, * any run, @ one or more of the last, ( ) groups.</summary>
        Private Shared Function WildcardPattern(s As String) As String
            Dim sb As New System.Text.StringBuilder()
            Dim i As Integer = 0
            While i < s.Length
                Dim c As Char = s(i)
                Select Case c
                    Case "\"c
                        i += 1
                        If i < s.Length Then sb.Append(System.Text.RegularExpressions.Regex.Escape(s(i).ToString()))
                    Case "["c
                        sb.Append("["c)
                        i += 1
                        If i < s.Length AndAlso s(i) = "!"c Then sb.Append("^"c) : i += 1
                        While i < s.Length AndAlso s(i) <> "]"c
                            If s(i) = "\"c AndAlso i + 1 < s.Length Then i += 1
                            sb.Append(If(s(i) = "-"c, "-", System.Text.RegularExpressions.Regex.Escape(s(i).ToString()).Replace("]", "\]")))
                            i += 1
                        End While
                        sb.Append("]"c)
                    Case "?"c : sb.Append("."c)
                    Case "*"c : sb.Append(".*?")
                    Case "@"c : sb.Append("+"c)
                    Case "("c, ")"c : sb.Append(c)
                    ' Word's < and > word-boundary marks and {n,m} counts fall here and are
                    ' matched as literal characters, not as Word reads them.
                    Case Else : sb.Append(System.Text.RegularExpressions.Regex.Escape(c.ToString()))
                End Select
                i += 1
            End While
            Return sb.ToString()
        End Function
    End Class

    ''' <summary>The fields of a range. The ranges that ask for them here are whole stories, so they are the main text's fields.</summary>
    Public Class Fields
        Private ReadOnly moDoc As _Document
        Friend Sub New(d As _Document)
            moDoc = d
        End Sub
        ''' <summary>Brings each DOCPROPERTY field's result up to date with the document's property; 0, or the number of the first field whose property is missing.</summary>
        Public Function Update() As Integer
            Return moDoc.UpdateFields()
        End Function
    End Class

    Public Class Hyperlink
        Public Property Address As String
        Public Property TextToDisplay As String
    End Class

    Public Class Hyperlinks
        Implements IEnumerable
        Private ReadOnly moDoc As _Document
        Private ReadOnly moList As New List(Of Hyperlink)
        Friend Sub New(d As _Document)
            moDoc = d
        End Sub
        ''' <summary>Adds a link; its text goes into the document.</summary>
        Public Function Add(Anchor As Object, Optional Address As Object = Nothing, Optional SubAddress As Object = Nothing, Optional ScreenTip As Object = Nothing, Optional TextToDisplay As Object = Nothing, Optional Target As Object = Nothing) As Hyperlink
            Dim h As New Hyperlink With {.Address = CStr(Address), .TextToDisplay = If(TextToDisplay Is Nothing OrElse TypeOf TextToDisplay Is System.Reflection.Missing, CStr(Address), CStr(TextToDisplay))}
            moList.Add(h)
            ' Anchor, SubAddress and ScreenTip are ignored: the link's text is appended to the end
            ' of the document rather than set in place of the anchor range as Word does.
            moDoc.AppendText(h.TextToDisplay)
            Return h
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moList.GetEnumerator()
        End Function
    End Class

End Namespace
