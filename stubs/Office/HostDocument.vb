' Stand-in helper for the Office document hosts (Word, Excel, PowerPoint): a file held in memory with its custom document properties, saved back to disk, and converted by LibreOffice to PDF or another format; not part of Office's own model.
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml.Linq

Namespace Microsoft.Office.Core
    ''' <summary>Stand-in helper, not part of Office's model: the Count and For Each that the hosts' 1-based collections share.</summary>
    Public MustInherit Class OfficeCollection(Of T)
        Implements System.Collections.IEnumerable
        Protected ReadOnly moList As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return moList.ToArray().GetEnumerator()
        End Function
    End Class


    ''' <summary>
    ''' What the stand-in documents share: the file name, the bytes read from disk, the text typed in,
    ''' and the custom document properties. Office Open XML files (docx/xlsx/pptx, any zip package)
    ''' keep their custom properties in docProps/custom.xml: they are read on open and written on save.
    ''' </summary>
    Public MustInherit Class HostDocument
        Private Const CustomNs As String = "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties"
        Private Const VtNs As String = "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes"
        Private Const CustomRel As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/custom-properties"
        Private Const CustomType As String = "application/vnd.openxmlformats-officedocument.custom-properties+xml"

        Private msFullName As String
        Private mbData As Byte()
        Friend mbSaved As Boolean = True
        Friend mbReadOnly As Boolean
        Friend mbClosed As Boolean
        Private ReadOnly moCustom As New DocumentProperties()
        Private ReadOnly moBuiltIn As New DocumentProperties()
        Protected ReadOnly msbText As New StringBuilder()
        Private mbTextChanged As Boolean

        ''' <summary>Opens the file (when sFile names one) and reads its custom properties.</summary>
        Protected Sub New(sFile As String, sNewName As String, bReadOnly As Boolean)
            If Not String.IsNullOrEmpty(sFile) Then
                msFullName = System.IO.Path.GetFullPath(sFile)
                mbData = File.ReadAllBytes(msFullName)
                mbReadOnly = bReadOnly OrElse (File.GetAttributes(msFullName) And FileAttributes.ReadOnly) <> 0
                ReadCustomProperties()
                If IsZip(mbData) Then
                    Using z As New ZipArchive(New MemoryStream(mbData), ZipArchiveMode.Read)
                        msbText.Append(ReadText(z))
                    End Using
                End If
            Else
                msFullName = sNewName
            End If
            moBuiltIn.Add("Title", False, MsoDocProperties.msoPropertyTypeString, System.IO.Path.GetFileNameWithoutExtension(msFullName))
            moBuiltIn.Add("Author", False, MsoDocProperties.msoPropertyTypeString, Environment.UserName)
            AddHandler moCustom.Changed, Sub() mbSaved = False
        End Sub

        Public ReadOnly Property FullName As String
            Get
                Return msFullName
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return System.IO.Path.GetFileName(msFullName)
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return If(System.IO.Path.GetDirectoryName(msFullName), "")
            End Get
        End Property

        Public ReadOnly Property CustomDocumentProperties As Object
            Get
                Return moCustom
            End Get
        End Property

        Public ReadOnly Property BuiltInDocumentProperties As Object
            Get
                Return moBuiltIn
            End Get
        End Property

        ''' <summary>The document's text as typed in (for a file that was opened: what was typed since).</summary>
        Friend ReadOnly Property Text As String
            Get
                Return msbText.ToString()
            End Get
        End Property

        Friend Sub AppendText(s As String)
            msbText.Append(s)
            mbSaved = False
            mbTextChanged = True
        End Sub

        Friend Sub SetText(s As String)
            msbText.Clear().Append(s)
            mbSaved = False
            mbTextChanged = True
        End Sub

        ''' <summary>The text of an opened package (the format's own part); none by default.</summary>
        Protected Overridable Function ReadText(z As ZipArchive) As String
            Return ""
        End Function

        ''' <summary>The package with the changed text written into it; unchanged by default.</summary>
        Protected Overridable Function WithText(b As Byte()) As Byte()
            Return b
        End Function

        ''' <summary>Hands the package as it stands (the typed text and the custom properties written in) to fEdit; the package it gives back,
        ''' when it changed one (Nothing: no change), becomes the document's, unsaved, and its text is read again. Only for a file opened from a package.</summary>
        Protected Sub EditPackage(fEdit As Func(Of Byte(), Byte()))
            If Not IsZip(mbData) Then Return
            Dim b As Byte() = fEdit(CurrentBytes())
            If b Is Nothing Then Return
            mbData = b
            mbTextChanged = False
            mbSaved = False
            msbText.Clear()
            Using z As New ZipArchive(New MemoryStream(mbData), ZipArchiveMode.Read)
                msbText.Append(ReadText(z))
            End Using
        End Sub

        ''' <summary>Writes the document to its own file.</summary>
        Protected Sub SaveDocument()
            If mbClosed Then Throw New InvalidOperationException("The document is closed")
            If mbReadOnly Then Throw New IOException("The document is read-only: " & msFullName)
            If System.IO.Path.GetDirectoryName(msFullName) = "" OrElse Not System.IO.Path.IsPathRooted(msFullName) Then msFullName = System.IO.Path.Combine(Environment.CurrentDirectory, msFullName)
            WriteTo(msFullName)
            mbSaved = True
        End Sub

        ''' <summary>Writes the document under another name, which it then has.</summary>
        Protected Sub SaveDocumentAs(sFile As String)
            If mbClosed Then Throw New InvalidOperationException("The document is closed")
            Dim sTarget As String = System.IO.Path.GetFullPath(sFile)
            WriteTo(sTarget)
            msFullName = sTarget
            mbReadOnly = False
            mbSaved = True
        End Sub

        ''' <summary>Writes the document under another name in the format sExt names ("docx", "xlsx", "xls", "csv"): as it is when
        ''' it is in that format already, else converted by LibreOffice. The document then has that name and format.</summary>
        Protected Sub SaveDocumentAs(sFile As String, sExt As String)
            If mbClosed Then Throw New InvalidOperationException("The document is closed")
            Dim b As Byte() = CurrentBytes()
            If Not String.Equals(CurrentExtension(b), sExt, StringComparison.OrdinalIgnoreCase) AndAlso Not (IsZip(b) AndAlso sExt = PackageExtension()) Then
                mbData = Converted(sExt)
                mbTextChanged = False
                msbText.Clear()
                If IsZip(mbData) Then
                    Using z As New ZipArchive(New MemoryStream(mbData), ZipArchiveMode.Read)
                        msbText.Append(ReadText(z))
                    End Using
                End If
            End If
            SaveDocumentAs(sFile)
        End Sub

        Private Sub WriteTo(sTarget As String)
            Dim b As Byte() = CurrentBytes()
            File.WriteAllBytes(sTarget, b)
            mbData = b
            mbTextChanged = False
        End Sub

        ''' <summary>The document's bytes as they stand: the typed text and the custom properties written in.</summary>
        Private Function CurrentBytes() As Byte()
            Dim b As Byte() = mbData
            If b Is Nothing OrElse Not IsZip(b) AndAlso msbText.Length > 0 Then b = NewPackage()
            If IsZip(b) AndAlso mbTextChanged AndAlso b Is mbData Then b = WithText(b)
            If IsZip(b) Then b = WithCustomProperties(b)
            Return b
        End Function

        ''' <summary>The extension of the format the bytes are in: the file's own, or the format's package for a new document.</summary>
        Private Function CurrentExtension(b As Byte()) As String
            If IsZip(b) AndAlso Not IsZip(mbData) Then Return PackageExtension()
            Return System.IO.Path.GetExtension(msFullName).TrimStart("."c)
        End Function

        ''' <summary>The document as it stands, converted by LibreOffice (run as the Aspose stand-in runs it) to the format sFilter names.</summary>
        Private Function Converted(sFilter As String) As Byte()
            Dim b As Byte() = CurrentBytes()
            Dim sTemp As String = Global.Aspose.Office.TempName(CurrentExtension(b))
            File.WriteAllBytes(sTemp, b)
            Try
                Return Global.Aspose.Office.ConvertToBytes(sTemp, sFilter)
            Finally
                Global.Aspose.Office.DeleteQuietly(sTemp)
            End Try
        End Function

        ''' <summary>The extension of the format's package (docx, xlsx, pptx).</summary>
        Protected MustOverride Function PackageExtension() As String

        ''' <summary>A new file: the format's minimal package, holding the typed text.</summary>
        Protected MustOverride Function NewPackage() As Byte()

        Private Shared Function IsZip(b As Byte()) As Boolean
            Return b IsNot Nothing AndAlso b.Length > 3 AndAlso b(0) = &H50 AndAlso b(1) = &H4B
        End Function

        ''' <summary>Builds a zip package from part names and their text.</summary>
        Protected Shared Function Package(parts As IDictionary(Of String, String)) As Byte()
            Using ms As New MemoryStream()
                Using z As New ZipArchive(ms, ZipArchiveMode.Create, True)
                    For Each kv In parts
                        Using w As New StreamWriter(z.CreateEntry(kv.Key).Open(), New UTF8Encoding(False))
                            w.Write(kv.Value)
                        End Using
                    Next
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Private Sub ReadCustomProperties()
            If Not IsZip(mbData) Then Return
            Try
                Using z As New ZipArchive(New MemoryStream(mbData), ZipArchiveMode.Read)
                    Dim e = z.GetEntry("docProps/custom.xml")
                    If e Is Nothing Then Return
                    Dim x As XDocument
                    Using s = e.Open()
                        x = XDocument.Load(s)
                    End Using
                    For Each p In x.Root.Elements(XName.Get("property", CustomNs))
                        Dim v = p.Elements().FirstOrDefault()
                        If v Is Nothing Then Continue For
                        Dim oType As MsoDocProperties = MsoDocProperties.msoPropertyTypeString
                        Dim oVal As Object = v.Value
                        Select Case v.Name.LocalName
                            Case "i4", "i8", "int" : oType = MsoDocProperties.msoPropertyTypeNumber : oVal = CInt(v.Value)
                            Case "bool" : oType = MsoDocProperties.msoPropertyTypeBoolean : oVal = (v.Value = "true" OrElse v.Value = "1")
                            Case "filetime" : oType = MsoDocProperties.msoPropertyTypeDate : oVal = Date.Parse(v.Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind)
                            Case "r8" : oType = MsoDocProperties.msoPropertyTypeFloat : oVal = Double.Parse(v.Value, Globalization.CultureInfo.InvariantCulture)
                        End Select
                        moCustom.Add(CStr(p.Attribute("name")), False, oType, oVal)
                    Next
                End Using
            Catch ex As InvalidDataException
                ' Not a package after all: the file keeps no properties.
            End Try
        End Sub

        ''' <summary>Replaces docProps/custom.xml (and registers it) with the current custom properties.</summary>
        Private Function WithCustomProperties(b As Byte()) As Byte()
            Dim vt As XNamespace = VtNs
            Dim cx As XNamespace = CustomNs
            Dim root As New XElement(cx + "Properties", New XAttribute(XNamespace.Xmlns + "vt", VtNs))
            Dim pid As Integer = 2
            For Each p As DocumentProperty In moCustom
                Dim v As XElement
                Select Case p.Type
                    Case MsoDocProperties.msoPropertyTypeNumber : v = New XElement(vt + "i4", CInt(p.Value))
                    Case MsoDocProperties.msoPropertyTypeBoolean : v = New XElement(vt + "bool", If(CBool(p.Value), "true", "false"))
                    Case MsoDocProperties.msoPropertyTypeDate : v = New XElement(vt + "filetime", CDate(p.Value).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ"))
                    Case MsoDocProperties.msoPropertyTypeFloat : v = New XElement(vt + "r8", CDbl(p.Value).ToString(Globalization.CultureInfo.InvariantCulture))
                    Case Else : v = New XElement(vt + "lpwstr", Convert.ToString(p.Value))
                End Select
                root.Add(New XElement(cx + "property", New XAttribute("fmtid", "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"), New XAttribute("pid", pid), New XAttribute("name", p.Name), v))
                pid += 1
            Next
            Using ms As New MemoryStream()
                ms.Write(b, 0, b.Length)
                Using z As New ZipArchive(ms, ZipArchiveMode.Update, True)
                    Dim e = z.GetEntry("docProps/custom.xml")
                    If e IsNot Nothing Then e.Delete()
                    Using w As New StreamWriter(z.CreateEntry("docProps/custom.xml").Open(), New UTF8Encoding(False))
                        w.Write(New XDocument(New XDeclaration("1.0", "UTF-8", "yes"), root).ToString())
                    End Using
                    EnsureRegistered(z)
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Private Shared Sub EnsureRegistered(z As ZipArchive)
            Dim ct = z.GetEntry("[Content_Types].xml")
            If ct IsNot Nothing Then
                Dim x As XDocument
                Using s = ct.Open()
                    x = XDocument.Load(s)
                End Using
                Dim ns = x.Root.Name.Namespace
                If Not x.Root.Elements(ns + "Override").Any(Function(o) CStr(o.Attribute("PartName")) = "/docProps/custom.xml") Then
                    x.Root.Add(New XElement(ns + "Override", New XAttribute("PartName", "/docProps/custom.xml"), New XAttribute("ContentType", CustomType)))
                    Rewrite(z, ct, x)
                End If
            End If
            Dim rel = z.GetEntry("_rels/.rels")
            If rel IsNot Nothing Then
                Dim x As XDocument
                Using s = rel.Open()
                    x = XDocument.Load(s)
                End Using
                Dim ns = x.Root.Name.Namespace
                If Not x.Root.Elements(ns + "Relationship").Any(Function(o) CStr(o.Attribute("Type")) = CustomRel) Then
                    x.Root.Add(New XElement(ns + "Relationship", New XAttribute("Id", "rIdCustom" & Guid.NewGuid().ToString("N").Substring(0, 6)), New XAttribute("Type", CustomRel), New XAttribute("Target", "docProps/custom.xml")))
                    Rewrite(z, rel, x)
                End If
            End If
        End Sub

        Private Shared Sub Rewrite(z As ZipArchive, e As ZipArchiveEntry, x As XDocument)
            Dim sName = e.FullName
            e.Delete()
            Using w As New StreamWriter(z.CreateEntry(sName).Open(), New UTF8Encoding(False))
                w.Write(x.Declaration?.ToString() & x.ToString())
            End Using
        End Sub

        ''' <summary>Writes the PDF of the document as it stands, converted by LibreOffice.</summary>
        Protected Sub WritePdf(sFile As String)
            File.WriteAllBytes(sFile, Converted("pdf"))
        End Sub
    End Class

End Namespace
