' Writes four custom document properties into an Office Open XML package and pushes their values
' into the visible text of a Word document. SetEvlavelDocumentProperties checks the extension and
' gets a scratch folder from CreateTempPath. It then works on one LanneVan.ZipFile opened over
' sPath: each part it touches is extracted to the scratch folder, edited as an XmlDocument, saved
' back there and written into the archive with UpdateFile. The first stage makes sure
' docProps/custom.xml exists, is registered in _rels/.rels and [Content_Types].xml, and holds the
' four values; the second rewrites placeholders and DOCPROPERTY fields in word/document.xml and in
' numbered footer and header parts. The archive is saved over sPath only when neither stage
' failed, and the first failure is handed back in the result.
Imports System.IO
Imports System.Xml
Imports System.Windows
Imports GarlaZo

Partial Public Class DocManager

#Region "Properties"

    ''' <summary>
    ''' Sets the four Evlavel custom properties on a DOCX or XLSX package. It replaces the
    ''' [DIA:TrackReference] and [DIA:Document] placeholders and refreshes DOCPROPERTY fields in the
    ''' body, footers and headers, then saves over sPath. Any other extension, or none, returns
    ''' NoConverterForThisType before the file is opened. Errors after the type check come back in
    ''' DocManagerException instead of being thrown.
    ''' </summary>
    Public Shared Function SetEvlavelDocumentProperties(sPath As String, _
        sEvlavelSiteID As String, sEvlavelTrackReference As String, _
        sEvlavelMatterReference As String, sEvlavelVersionNumber As String, sDocumentName As String _
    ) As DocManagerResult
        ' Declared outside every Try block so the save and dispose steps near the end, which run
        ' after each stage's Try has closed, can still reach the one archive opened over sPath.
        Dim oArchive As LanneVan.ZipFile = Nothing
        ' Carries the first exception from stage to stage. Each later stage tests it and is
        ' skipped once it is set, and whatever it holds at the end becomes the DocManagerException
        ' of the returned result.
        Dim oExceptionHold As Exception = Nothing
        ' True when custom.xml came out of the archive. When False, the relationship entry, the
        ' content type override and an empty properties part are all created before the values are
        ' written.
        Dim bPropertyExists As Boolean = False
        ' Scratch folder from CreateTempPath; every extracted part is edited there under its
        ' package path, e.g. sTempDir\word\document.xml.
        Dim sTempDir As String

        ' Path.GetExtension returns the extension with its leading dot, so "report.docx" gives
        ' ".docx"; it returns an empty string when the name has no extension, and Nothing for a
        ' Nothing path, which sends both cases to the Else branch below.
        Dim sDocType As String = Path.GetExtension(sPath)
        If Not String.IsNullOrEmpty(sDocType) Then
            ' The dot is stripped and the rest is upper-cased, so "docx", "Docx" and "DOCX" all
            ' pass the check below while "doc", "xlsm" or "pdf" do not.
            If sDocType.Substring(0, 1) = "." Then sDocType = sDocType.Substring(1)
            sDocType = sDocType.ToUpper
            ' The early return carries both an exception and extra output naming the path and the
            ' type, e.g. "Cannot add evlavel properties to document c:\a.pdf of type "PDF"", so a
            ' caller can log which file was refused.
            If sDocType <> "DOCX" And sDocType <> "XLSX" Then
                Dim oRToReturn As New DocManagerResult
                oRToReturn.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType
                oRToReturn.DocManagerException = New Exception("We cannot add evlavel properties to this type of document")
                oRToReturn.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo
                oRToReturn.DocManagerAdditionalOutput = "Cannot add evlavel properties to document " & sPath & " of type """ & sDocType & """"
                Return oRToReturn
            End If
        Else
            ' Reached for names such as "c:\docs\report" or a Nothing path; the extra output
            ' differs from the one above so a caller can tell a missing extension from an
            ' unsupported one.
            Dim oRToReturn As New DocManagerResult
            oRToReturn.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType
            oRToReturn.DocManagerException = New Exception("We cannot add evlavel properties to this type of document")
            oRToReturn.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo
            oRToReturn.DocManagerAdditionalOutput = "Cannot convert document " & sPath & ". It contains no extension so we cannot establish its type"
            Return oRToReturn
        End If


        ' The type is worked out again from the last dot in the whole path. For a path that passed
        ' the check above this is the same upper-case "DOCX" or "XLSX", and it is this value that
        ' later decides which namespace prefix the field queries get.
        If sPath.LastIndexOf(".") < 0 Then
            sDocType = String.Empty
        Else
            sDocType = sPath.Substring(sPath.LastIndexOf(".") + 1).ToUpper()
        End If

        ' A result that carries an exception is returned to the caller unchanged, so a failure to
        ' get a scratch folder ends the call before the archive is opened; otherwise Output is the
        ' folder used for every extracted part.
        Dim oCreateTempPathRes As DocManagerResult = CreateTempPath()
        If oCreateTempPathRes.DocManagerException IsNot Nothing Then Return oCreateTempPathRes
        sTempDir = oCreateTempPathRes.Output
        oCreateTempPathRes = Nothing
        ' OR is a Visual Basic keyword, so the name must be bracketed. The only field set on this
        ' result is DocManagerException at the very end.
        Dim [oR] As New DocManagerResult
        Try
            ' Opening the archive sits inside the Try, so a missing, locked or unreadable file
            ' becomes oExceptionHold instead of an error thrown to the caller.
            oArchive = New LanneVan.ZipFile(sPath)
            ' The file check on the next line, not any return value of this call, decides whether
            ' the package already had a custom properties part.
            oArchive.ExtractSelectedEntry("docProps\custom.xml", sTempDir)
            If NetworkSecurity.FileExists(System.IO.Path.Combine(sTempDir, "docProps", "custom.xml")) Then bPropertyExists = True
            ' oPartX is used first for the relationships part and is then replaced by a fresh
            ' document for custom.xml below.
            Dim oPartX As XmlDocument = Nothing
            Dim oXatt As XmlAttribute = Nothing
            ' When custom.xml is absent, the package relationships must also point at it. That
            ' entry is added only if none with the target "docProps/custom.xml" is found.
            If Not bPropertyExists Then
                oArchive.ExtractSelectedEntry("_rels\.rels", sTempDir)
                oPartX = New XmlDocument()
                ' The relationships part is only read and changed when the package had no
                ' custom.xml, since an existing part is taken to be registered already.
                oPartX.Load(System.IO.Path.Combine(sTempDir, "_rels\.rels"))
                Dim oNsMgr As XmlNamespaceManager = New XmlNamespaceManager(oPartX.NameTable)
                ' The prefix "w" is only a local alias for the package-relationships namespace.
                ' XPath 1.0 cannot match elements in a default namespace without a prefix, so
                ' every query on this part goes through oNsMgr.
                oNsMgr.AddNamespace("w", "http://schemas.openxmlformats.org/package/2006/relationships")
                ' The existing relationship is matched on the literal Target value "docProps/custom.xml".
                Dim oElr As XmlElement = CType(oPartX.SelectSingleNode("w:Relationships/w:Relationship[@Target=""docProps/custom.xml""]", oNsMgr), XmlElement)
                If oElr Is Nothing Then
                    ' We do not yet find reference to entry for custom.xml
                    ' Now create it! First figure out the number of "Relationship" -tags being used
                    Dim iCount As Integer = 0
                    ' Finds the highest number among ids of the form rId followed by digits, so
                    ' the new relationship gets an id one above it. For ids rId1, rId3 and rIdX,
                    ' iCount ends at 3 and the new entry is rId4; ids not starting with "rId" are
                    ' skipped.
                    For Each oElr In oPartX.SelectNodes("w:Relationships/w:Relationship", oNsMgr)
                        oXatt = CType(oElr.Attributes.GetNamedItem("Id"), XmlAttribute)
                        If Not String.IsNullOrEmpty(oXatt.Value) AndAlso oXatt.Value.IndexOf("rId") = 0 Then
                            Dim iNum As Integer = 0
                            ' Substring(3) drops the "rId" prefix. A tail that CInt cannot convert
                            ' leaves iNum at 0, so it is ignored just like an id of "rId0".
                            Dim sNum As String = oXatt.Value.Substring(3)
                            Try
                                iNum = CInt(sNum)
                            Catch

                            End Try
                            If iNum <> 0 Then
                                ' Apparently we do actually have the relid of "rIdXX" format, so we remember the highest number
                                If iNum > iCount Then iCount = iNum
                            End If
                        End If
                    Next
                    ' Now create the actual element to add
                    oElr = oPartX.CreateElement("Relationship", "http://schemas.openxmlformats.org/package/2006/relationships")
                    ' The element is appended before its attributes are set; this is harmless
                    ' because all three attributes are attached to the same element object before
                    ' the document is saved.
                    oPartX.SelectSingleNode("w:Relationships", oNsMgr).AppendChild(oElr)
                    oXatt = oPartX.CreateAttribute("Id")
                    ' With no numbered ids at all iCount stays 0 and the new id is "rId1".
                    oXatt.Value = "rId" & (iCount + 1).ToString()
                    oElr.Attributes.SetNamedItem(oXatt)
                    oXatt = oPartX.CreateAttribute("Type")
                    ' The Type URI marks the target as the custom properties part, and Target is
                    ' relative to the package root, without a leading slash.
                    oXatt.Value = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/custom-properties"
                    oElr.Attributes.SetNamedItem(oXatt)
                    oXatt = oPartX.CreateAttribute("Target")
                    oXatt.Value = "docProps/custom.xml"
                    oElr.Attributes.SetNamedItem(oXatt)
                    ' The edited part is saved over its extracted copy and then written into the
                    ' archive as _rels/.rels.
                    oPartX.Save(System.IO.Path.Combine(sTempDir, "_rels\.rels"))
                    oArchive.UpdateFile(sTempDir, "_rels", ".rels")
                End If
                ' The part also needs its content type, or Office does not read it.
                oArchive.ExtractSelectedEntry("[Content_Types].xml", sTempDir)
                Dim oTypesX As XmlDocument = New XmlDocument()
                oTypesX.Load(System.IO.Path.Combine(sTempDir, "[Content_Types].xml"))
                Dim oTypesNsMgr As XmlNamespaceManager = New XmlNamespaceManager(oTypesX.NameTable)
                oTypesNsMgr.AddNamespace("t", "http://schemas.openxmlformats.org/package/2006/content-types")
                ' Content type part names carry a leading slash, unlike the relationship target
                ' above. The Override is added only when none for /docProps/custom.xml exists, so
                ' a types file that already lists the part is left untouched.
                If oTypesX.SelectSingleNode("t:Types/t:Override[@PartName=""/docProps/custom.xml""]", oTypesNsMgr) Is Nothing Then
                    Dim oOverride As XmlElement = oTypesX.CreateElement("Override", "http://schemas.openxmlformats.org/package/2006/content-types")
                    oOverride.SetAttribute("PartName", "/docProps/custom.xml")
                    oOverride.SetAttribute("ContentType", "application/vnd.openxmlformats-officedocument.custom-properties+xml")
                    ' Appended straight to the Types root through DocumentElement, with the
                    ' content-types namespace so it does not get an empty xmlns.
                    oTypesX.DocumentElement.AppendChild(oOverride)
                    oTypesX.Save(System.IO.Path.Combine(sTempDir, "[Content_Types].xml"))
                    ' [Content_Types].xml sits at the package root, so this UpdateFile call names
                    ' no folder, unlike the others in this method.
                    oArchive.UpdateFile(sTempDir, "[Content_Types].xml")
                End If
            End If

            ' A fresh document, so nothing from the relationships part carries over into the
            ' properties part.
            oPartX = New XmlDocument()
            If Not bPropertyExists Then
                ' When the part was missing, a skeleton with an empty Properties root declaring
                ' the custom-properties and vt namespaces is written, so the code below treats a
                ' new and an existing part the same way.
                If Not NetworkSecurity.DirectoryExists(System.IO.Path.Combine(sTempDir, "docProps")) Then _
                    NetworkSecurity.DirectoryCreate(System.IO.Path.Combine(sTempDir, "docProps"))
                NetworkSecurity.FileWriteAllText(System.IO.Path.Combine(sTempDir, "docProps", "custom.xml"), _
                    "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbCrLf & _
                    "<Properties xmlns=""http://schemas.openxmlformats.org/officeDocument/2006/custom-properties"" xmlns:vt=""http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes""></Properties>")
            End If
            ' From here on the part is loaded from disk whether it came out of the archive or from
            ' the skeleton just written.
            oPartX.Load(System.IO.Path.Combine(sTempDir, "docProps", "custom.xml"))
            Dim oNsMgr2 As XmlNamespaceManager = New XmlNamespaceManager(oPartX.NameTable)
            ' "x" maps the default namespace of the Properties element and "vt" the variant types
            ' namespace that the value elements use.
            oNsMgr2.AddNamespace("x", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
            oNsMgr2.AddNamespace("vt", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
            Dim oEl As XmlElement, oElf As XmlElement, oElP As XmlElement = CType(oPartX.SelectSingleNode("x:Properties", oNsMgr2), XmlElement)
            ' iNewPid starts at 2, is raised to the highest positive pid found, and is then
            ' incremented. With pids 2, 5 and "abc" present it reaches 5 and then 6, so new
            ' properties get 6, 7 and so on; with no properties the first new one gets 3.
            Dim iNewPid As Integer = 2
            For Each oEl In oElP.SelectNodes("x:property", oNsMgr2)
                oXatt = CType(oEl.Attributes.GetNamedItem("pid"), XmlAttribute)
                If oXatt IsNot Nothing Then
                    Dim iNewPid2 As Integer = 0
                    Try
                        ' A pid that CInt cannot convert leaves iNewPid2 at 0, and zero or
                        ' negative pids are ignored as well.
                        iNewPid2 = CInt(oXatt.Value)
                    Catch

                    End Try
                    If iNewPid2 > 0 Then
                        If iNewPid < iNewPid2 Then iNewPid = iNewPid2
                    End If
                End If
            Next
            iNewPid += 1
            ' Each property is looked up by its name attribute. An existing one keeps its pid,
            ' fmtid and position and only has its value replaced, so running the method twice on
            ' the same file does not add duplicates.
            oEl = CType(oElP.SelectSingleNode("x:property[@name=""EvlavelSiteID""]", oNsMgr2), XmlElement)
            If oEl Is Nothing Then
                oEl = oPartX.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oElP.AppendChild(oEl)
                oXatt = oPartX.CreateAttribute("fmtid")
                oXatt.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oEl.Attributes.SetNamedItem(oXatt)
                oXatt = oPartX.CreateAttribute("pid")
                ' pid is only advanced when a property is actually created, so new pids stay
                ' consecutive. If EvlavelSiteID exists and the other three are new, with a highest
                ' pid of 5 they get 6, 7 and 8.
                oXatt.Value = iNewPid.ToString
                oEl.Attributes.SetNamedItem(oXatt)
                iNewPid += 1
                oXatt = oPartX.CreateAttribute("name")
                oXatt.Value = "EvlavelSiteID"
                oEl.Attributes.SetNamedItem(oXatt)
            End If
            ' The value is the first vt:lpwstr child. If a property holds its value under another
            ' vt type, that element is kept and an lpwstr is added after it.
            oElf = CType(oEl.SelectSingleNode("vt:lpwstr", oNsMgr2), XmlElement)
            If oElf Is Nothing Then
                ' Passing the qualified name "vt:lpwstr" with the vt namespace URI writes the
                ' element with that prefix, which the Properties root already declares.
                oElf = oPartX.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oEl.AppendChild(oElf)
            End If
            ' InnerText is escaped when the document is saved, so characters such as & or < in the
            ' value are stored as entities and the part stays well-formed.
            oElf.InnerText = sEvlavelSiteID
            oEl = CType(oElP.SelectSingleNode("x:property[@name=""EvlavelTrackReference""]", oNsMgr2), XmlElement)
            If oEl Is Nothing Then
                oEl = oPartX.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oElP.AppendChild(oEl)
                oXatt = oPartX.CreateAttribute("fmtid")
                oXatt.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oEl.Attributes.SetNamedItem(oXatt)
                oXatt = oPartX.CreateAttribute("pid")
                oXatt.Value = iNewPid.ToString
                oEl.Attributes.SetNamedItem(oXatt)
                iNewPid += 1
                oXatt = oPartX.CreateAttribute("name")
                oXatt.Value = "EvlavelTrackReference"
                oEl.Attributes.SetNamedItem(oXatt)
            End If
            oElf = CType(oEl.SelectSingleNode("vt:lpwstr", oNsMgr2), XmlElement)
            If oElf Is Nothing Then
                oElf = oPartX.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oEl.AppendChild(oElf)
            End If
            oElf.InnerText = sEvlavelTrackReference
            ' The matter reference is only stored as a property; unlike the other three values it
            ' has no DOCPROPERTY field pass in the second stage.
            oEl = CType(oElP.SelectSingleNode("x:property[@name=""EvlavelMatterReference""]", oNsMgr2), XmlElement)
            If oEl Is Nothing Then
                oEl = oPartX.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oElP.AppendChild(oEl)
                oXatt = oPartX.CreateAttribute("fmtid")
                oXatt.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oEl.Attributes.SetNamedItem(oXatt)
                oXatt = oPartX.CreateAttribute("pid")
                oXatt.Value = iNewPid.ToString
                oEl.Attributes.SetNamedItem(oXatt)
                iNewPid += 1
                oXatt = oPartX.CreateAttribute("name")
                oXatt.Value = "EvlavelMatterReference"
                oEl.Attributes.SetNamedItem(oXatt)
            End If
            oElf = CType(oEl.SelectSingleNode("vt:lpwstr", oNsMgr2), XmlElement)
            If oElf Is Nothing Then
                oElf = oPartX.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oEl.AppendChild(oElf)
            End If
            oElf.InnerText = sEvlavelMatterReference
            ' The version number is stored as lpwstr text like the others, not as a numeric type,
            ' so "3" or "3a" are both kept as given.
            oEl = CType(oElP.SelectSingleNode("x:property[@name=""EvlavelVersionNumber""]", oNsMgr2), XmlElement)
            If oEl Is Nothing Then
                oEl = oPartX.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")
                oElP.AppendChild(oEl)
                oXatt = oPartX.CreateAttribute("fmtid")
                oXatt.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}"
                oEl.Attributes.SetNamedItem(oXatt)
                oXatt = oPartX.CreateAttribute("pid")
                oXatt.Value = iNewPid.ToString
                oEl.Attributes.SetNamedItem(oXatt)
                iNewPid += 1
                oXatt = oPartX.CreateAttribute("name")
                oXatt.Value = "EvlavelVersionNumber"
                oEl.Attributes.SetNamedItem(oXatt)
            End If
            oElf = CType(oEl.SelectSingleNode("vt:lpwstr", oNsMgr2), XmlElement)
            If oElf Is Nothing Then
                oElf = oPartX.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes")
                oEl.AppendChild(oElf)
            End If
            oElf.InnerText = sEvlavelVersionNumber
            ' The part is saved and written into the archive's docProps folder only after all four
            ' values are set.
            oPartX.Save(System.IO.Path.Combine(sTempDir, "docProps", "custom.xml"))
            oArchive.UpdateFile(sTempDir, "docProps", "custom.xml")
        Catch ex As Exception
            ' Any error in the property stage skips the body, footer and header stage as well as
            ' the save.
            oExceptionHold = ex
        End Try
        If oExceptionHold Is Nothing Then
            ' Second step: update the document body, the footers and the headers
            Try
                ' Stage two starts with word/document.xml, which is only processed when the
                ' extracted file is found on disk.
                oArchive.ExtractSelectedEntry("word\document.xml", sTempDir)
                Dim sPathX As String = System.IO.Path.Combine(sTempDir, "word\document.xml")
                If NetworkSecurity.FileExists(sPathX) Then
                    Dim xmlDoc As XmlDocument = New XmlDocument()
                    xmlDoc.Load(sPathX)
                    ' The search and replace run on the serialized XML text, and the document is
                    ' then rebuilt with LoadXml. A placeholder is therefore only found when its
                    ' characters are contiguous in that text and not split by run or other markup.
                    If xmlDoc.OuterXml.IndexOf("[DIA:TrackReference]") > -1 Then
                        ' Drop in track reference
                        Dim oElt As XmlElement = xmlDoc.CreateElement("test")
                        ' Setting the value as InnerText of a scratch element and reading InnerXml
                        ' back escapes it, so "R&D" becomes "R&amp;D" and the LoadXml reparse does
                        ' not fail on it.
                        oElt.InnerText = sEvlavelTrackReference
                        xmlDoc.LoadXml(xmlDoc.OuterXml.Replace("[DIA:TrackReference]", oElt.InnerXml))
                    End If
                    If xmlDoc.OuterXml.IndexOf("[DIA:Document]") > -1 Then
                        ' Drop in document name
                        Dim oEll As XmlElement = xmlDoc.CreateElement("test")
                        oEll.InnerText = sDocumentName
                        ' The document name is escaped by making it the text of a scratch element.
                        ' OuterXml is then "<test>…</test>", so Substring(6, Length - 13) cuts off
                        ' "<test>" (6 chars) and "</test>" (7 chars). For "A&B" the OuterXml is
                        ' "<test>A&amp;B</test>" (20 chars), and Substring(6, 7) yields "A&amp;B".
                        xmlDoc.LoadXml(xmlDoc.OuterXml.Replace("[DIA:Document]", oEll.OuterXml.Substring(6, oEll.OuterXml.Length - 13)))
                    End If

                    ' The prefix registered depends on sDocType as worked out from the last dot in
                    ' the path: w for the WordprocessingML namespace, s for SpreadsheetML. The
                    ' three field queries below are all written with w.
                    Dim xmlManager As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                    If sDocType = "DOCX" Then xmlManager.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
                    If sDocType = "XLSX" Then xmlManager.AddNamespace("s", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
                    ' A DOCPROPERTY field is matched only when its instruction text holds the
                    ' property name with a space on both sides. The instruction is rewritten to
                    ' the name, then the value, then the MERGEFORMAT switch. A site ID of "12"
                    ' gives " DOCPROPERTY EvlavelSiteID 12 \* MERGEFORMAT ".
                    For Each oElf As XmlElement In xmlDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelSiteID "")]", xmlManager)
                        Dim sNewInstructionText As String = " DOCPROPERTY EvlavelSiteID " & sEvlavelSiteID & " \* MERGEFORMAT "
                        oElf.InnerText = sNewInstructionText
                        ' The code expects the field laid out as a run holding instrText, then a
                        ' sibling run whose fldChar is of type separate, then a run whose w:t
                        ' shows the field result. Only when that separate marker is found is the
                        ' displayed text rewritten as well.
                        Dim oFollowupNode As XmlElement = CType(oElf.ParentNode, XmlElement)
                        Dim bFollowSeparate As Boolean = False
                        If oFollowupNode IsNot Nothing Then
                            oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                            ' fldCharType is looked up by its qualified name "w:fldCharType" as it
                            ' appears in the attribute list, so the match depends on the document
                            ' using the w prefix for that attribute.
                            If oFollowupNode.SelectSingleNode("w:fldChar", xmlManager) IsNot Nothing AndAlso _
                            oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso _
                            oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                bFollowSeparate = True
                            End If
                        End If
                        ' Without a separate marker only the instruction text is rewritten, and
                        ' the shown value stays as it was until the field is updated in Word.
                        If Not bFollowSeparate Then oFollowupNode = Nothing
                        If oFollowupNode IsNot Nothing Then
                            ' Try to set value, if possible
                            oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                            If oFollowupNode IsNot Nothing Then
                                oFollowupNode = CType(oFollowupNode.SelectSingleNode("w:t", xmlManager), XmlElement)
                                ' The first w:t of the result run gets the raw value; its
                                ' InnerText is escaped when the document is saved.
                                If oFollowupNode IsNot Nothing Then oFollowupNode.InnerText = sEvlavelSiteID
                            End If
                        End If
                    Next
                    ' Same pass for EvlavelTrackReference: the instruction becomes the name, the
                    ' value and the MERGEFORMAT switch, and the result text is set when a separate
                    ' marker follows.
                    For Each oElf As XmlElement In xmlDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelTrackReference "")]", xmlManager)
                        Dim sNewInstructionText As String = " DOCPROPERTY EvlavelTrackReference " & sEvlavelTrackReference & " \* MERGEFORMAT "
                        oElf.InnerText = sNewInstructionText
                        Dim oFollowupNode As XmlElement = CType(oElf.ParentNode, XmlElement)
                        Dim bFollowSeparate As Boolean = False
                        If oFollowupNode IsNot Nothing Then
                            oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                            If oFollowupNode.SelectSingleNode("w:fldChar", xmlManager) IsNot Nothing AndAlso _
                            oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso _
                            oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                bFollowSeparate = True
                            End If
                        End If
                        If Not bFollowSeparate Then oFollowupNode = Nothing
                        If oFollowupNode IsNot Nothing Then
                            ' Try to set value, if possible
                            oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                            If oFollowupNode IsNot Nothing Then
                                oFollowupNode = CType(oFollowupNode.SelectSingleNode("w:t", xmlManager), XmlElement)
                                If oFollowupNode IsNot Nothing Then oFollowupNode.InnerText = sEvlavelTrackReference
                            End If
                        End If
                    Next
                    ' Same pass for EvlavelVersionNumber, the last of the three field passes on
                    ' the body.
                    For Each oElf As XmlElement In xmlDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelVersionNumber "")]", xmlManager)
                        Dim sNewInstructionText As String = " DOCPROPERTY EvlavelVersionNumber " & sEvlavelVersionNumber & " \* MERGEFORMAT "
                        oElf.InnerText = sNewInstructionText
                        Dim oFollowupNode As XmlElement = CType(oElf.ParentNode, XmlElement)
                        Dim bFollowSeparate As Boolean = False
                        If oFollowupNode IsNot Nothing Then
                            oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                            If oFollowupNode.SelectSingleNode("w:fldChar", xmlManager) IsNot Nothing AndAlso _
                            oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso _
                            oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                bFollowSeparate = True
                            End If
                        End If
                        If Not bFollowSeparate Then oFollowupNode = Nothing
                        If oFollowupNode IsNot Nothing Then
                            ' Try to set value, if possible
                            oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                            If oFollowupNode IsNot Nothing Then
                                oFollowupNode = CType(oFollowupNode.SelectSingleNode("w:t", xmlManager), XmlElement)
                                If oFollowupNode IsNot Nothing Then oFollowupNode.InnerText = sEvlavelVersionNumber
                            End If
                        End If
                    Next

                    ' The edited body is saved over its extracted copy and written back into the
                    ' archive as word/document.xml.
                    xmlDoc.Save(System.IO.Path.Combine(sTempDir, "word\document.xml"))
                    oArchive.UpdateFile(sTempDir, "word", "document.xml")
                End If

                ' Footers are probed as footer1.xml, footer2.xml and so on, and the loop stops at
                ' the first number with no entry. A package with footer1 and footer3 but no
                ' footer2 has footer3 left unchanged.
                Dim iIndex As Integer = 0
                Do
                    iIndex += 1
                    Dim sFooterItem As String = "footer" & iIndex.ToString() & ".xml"
                    sPathX = System.IO.Path.Combine(sTempDir, "word\" & sFooterItem)
                    ' A copy left in the scratch folder from an earlier run is cleared first,
                    ' because the existence check after extraction must reflect this archive only;
                    ' a stale file would otherwise be taken for an extracted entry.
                    If IO.File.Exists(sPathX) Then
                        ' remove any write protection to help with cleanup later
                        Try
                            IO.File.SetAttributes(sPathX, IO.FileAttributes.Normal)
                        Catch

                        End Try
                        Try
                            ' Delete errors are swallowed; if an old copy cannot be removed, the
                            ' existence check below still sees it.
                            File.Delete(sPathX)
                        Catch

                        End Try
                    End If
                    Try
                        ' Errors from extracting an entry are swallowed, so a missing footer
                        ' leaves no file on disk and the loop ends instead of failing.
                        oArchive.ExtractSelectedEntry("word\" & sFooterItem, sTempDir)
                    Catch

                    End Try
                    ' The file on disk, not the extraction call, decides whether the loop goes on
                    ' to the next number.
                    If Not IO.File.Exists(sPathX) Then
                        Exit Do
                    Else
                        Dim xmlDoc As XmlDocument = New XmlDocument()
                        xmlDoc.Load(sPathX)
                        ' Each footer gets the same placeholder replacement, escaping and reparse
                        ' as the body.
                        If xmlDoc.OuterXml.IndexOf("[DIA:TrackReference]") > -1 Then
                            ' Drop in track reference
                            Dim oElt As XmlElement = xmlDoc.CreateElement("test")
                            oElt.InnerText = sEvlavelTrackReference
                            xmlDoc.LoadXml(xmlDoc.OuterXml.Replace("[DIA:TrackReference]", oElt.InnerXml))
                        End If
                        If xmlDoc.OuterXml.IndexOf("[DIA:Document]") > -1 Then
                            ' Drop in document name
                            Dim oEll As XmlElement = xmlDoc.CreateElement("test")
                            oEll.InnerText = sDocumentName
                            ' The document name is escaped through the scratch element's OuterXml
                            ' with the 6 and 7 character tags cut off, as for the body.
                            xmlDoc.LoadXml(xmlDoc.OuterXml.Replace("[DIA:Document]", oEll.OuterXml.Substring(6, oEll.OuterXml.Length - 13)))
                        End If
                        ' The manager is built for this footer's document and follows the same
                        ' prefix rule as for the body.
                        Dim xmlManager As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                        If sDocType = "DOCX" Then xmlManager.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
                        If sDocType = "XLSX" Then xmlManager.AddNamespace("s", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
                        ' The three field passes repeat the body's logic on this footer, rewriting
                        ' instructions and, where a separate marker follows, the displayed result.
                        For Each oElf As XmlElement In xmlDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelSiteID "")]", xmlManager)
                            Dim sNewInstructionText As String = " DOCPROPERTY EvlavelSiteID " & sEvlavelSiteID & " \* MERGEFORMAT "
                            oElf.InnerText = sNewInstructionText
                            Dim oFollowupNode As XmlElement = CType(oElf.ParentNode, XmlElement)
                            Dim bFollowSeparate As Boolean = False
                            If oFollowupNode IsNot Nothing Then
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode.SelectSingleNode("w:fldChar", xmlManager) IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                    bFollowSeparate = True
                                End If
                            End If
                            If Not bFollowSeparate Then oFollowupNode = Nothing
                            If oFollowupNode IsNot Nothing Then
                                ' Try to set value, if possible
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode IsNot Nothing Then
                                    oFollowupNode = CType(oFollowupNode.SelectSingleNode("w:t", xmlManager), XmlElement)
                                    If oFollowupNode IsNot Nothing Then oFollowupNode.InnerText = sEvlavelSiteID
                                End If
                            End If
                        Next
                        For Each oElf As XmlElement In xmlDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelTrackReference "")]", xmlManager)
                            Dim sNewInstructionText As String = " DOCPROPERTY EvlavelTrackReference " & sEvlavelTrackReference & " \* MERGEFORMAT "
                            oElf.InnerText = sNewInstructionText
                            Dim oFollowupNode As XmlElement = CType(oElf.ParentNode, XmlElement)
                            Dim bFollowSeparate As Boolean = False
                            If oFollowupNode IsNot Nothing Then
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode.SelectSingleNode("w:fldChar", xmlManager) IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                    bFollowSeparate = True
                                End If
                            End If
                            If Not bFollowSeparate Then oFollowupNode = Nothing
                            If oFollowupNode IsNot Nothing Then
                                ' Try to set value, if possible
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode IsNot Nothing Then
                                    oFollowupNode = CType(oFollowupNode.SelectSingleNode("w:t", xmlManager), XmlElement)
                                    If oFollowupNode IsNot Nothing Then oFollowupNode.InnerText = sEvlavelTrackReference
                                End If
                            End If
                        Next
                        For Each oElf As XmlElement In xmlDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelVersionNumber "")]", xmlManager)
                            Dim sNewInstructionText As String = " DOCPROPERTY EvlavelVersionNumber " & sEvlavelVersionNumber & " \* MERGEFORMAT "
                            oElf.InnerText = sNewInstructionText
                            Dim oFollowupNode As XmlElement = CType(oElf.ParentNode, XmlElement)
                            Dim bFollowSeparate As Boolean = False
                            If oFollowupNode IsNot Nothing Then
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode.SelectSingleNode("w:fldChar", xmlManager) IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                    bFollowSeparate = True
                                End If
                            End If
                            If Not bFollowSeparate Then oFollowupNode = Nothing
                            If oFollowupNode IsNot Nothing Then
                                ' Try to set value, if possible
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode IsNot Nothing Then
                                    oFollowupNode = CType(oFollowupNode.SelectSingleNode("w:t", xmlManager), XmlElement)
                                    If oFollowupNode IsNot Nothing Then oFollowupNode.InnerText = sEvlavelVersionNumber
                                End If
                            End If
                        Next
                        ' The footer is saved under its own numbered name and written back into
                        ' the archive's word folder.
                        xmlDoc.Save(System.IO.Path.Combine(sTempDir, "word\" & sFooterItem))
                        oArchive.UpdateFile(sTempDir, "word", sFooterItem)
                    End If
                Loop
                ' The counter is reset so headers are probed from header1.xml, with the same
                ' stop-at-first-gap rule as the footers.
                iIndex = 0
                Do
                    iIndex += 1
                    Dim sHeaderItem As String = "header" & iIndex.ToString() & ".xml"
                    sPathX = System.IO.Path.Combine(sTempDir, "word\" & sHeaderItem)
                    ' A stale header copy is cleared for the same reason as with footers, so only
                    ' a freshly extracted file keeps the loop going.
                    If IO.File.Exists(sPathX) Then
                        ' remove any write protection to help with cleanup later
                        Try
                            IO.File.SetAttributes(sPathX, IO.FileAttributes.Normal)
                        Catch

                        End Try
                        Try
                            File.Delete(sPathX)
                        Catch

                        End Try
                    End If
                    Try
                        ' Extraction errors are swallowed here too; a missing header leaves no
                        ' file and ends the loop.
                        oArchive.ExtractSelectedEntry("word\" & sHeaderItem, sTempDir)
                    Catch

                    End Try
                    If Not IO.File.Exists(sPathX) Then
                        Exit Do
                    Else
                        Dim xmlDoc As XmlDocument = New XmlDocument()
                        xmlDoc.Load(sPathX)
                        ' Headers get the same placeholder replacement and reparse as the body and
                        ' footers.
                        If xmlDoc.OuterXml.IndexOf("[DIA:TrackReference]") > -1 Then
                            ' Drop in track reference
                            Dim oElt As XmlElement = xmlDoc.CreateElement("test")
                            oElt.InnerText = sEvlavelTrackReference
                            xmlDoc.LoadXml(xmlDoc.OuterXml.Replace("[DIA:TrackReference]", oElt.InnerXml))
                        End If
                        If xmlDoc.OuterXml.IndexOf("[DIA:Document]") > -1 Then
                            ' Drop in document name
                            Dim oEll As XmlElement = xmlDoc.CreateElement("test")
                            oEll.InnerText = sDocumentName
                            xmlDoc.LoadXml(xmlDoc.OuterXml.Replace("[DIA:Document]", oEll.OuterXml.Substring(6, oEll.OuterXml.Length - 13)))
                        End If
                        ' The manager is built for this header's document with the same prefix
                        ' rule.
                        Dim xmlManager As XmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                        If sDocType = "DOCX" Then xmlManager.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
                        If sDocType = "XLSX" Then xmlManager.AddNamespace("s", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
                        ' The three field passes repeat unchanged for each header.
                        For Each oElf As XmlElement In xmlDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelSiteID "")]", xmlManager)
                            Dim sNewInstructionText As String = " DOCPROPERTY EvlavelSiteID " & sEvlavelSiteID & " \* MERGEFORMAT "
                            oElf.InnerText = sNewInstructionText
                            Dim oFollowupNode As XmlElement = CType(oElf.ParentNode, XmlElement)
                            Dim bFollowSeparate As Boolean = False
                            If oFollowupNode IsNot Nothing Then
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode.SelectSingleNode("w:fldChar", xmlManager) IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                    bFollowSeparate = True
                                End If
                            End If
                            If Not bFollowSeparate Then oFollowupNode = Nothing
                            If oFollowupNode IsNot Nothing Then
                                ' Try to set value, if possible
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode IsNot Nothing Then
                                    oFollowupNode = CType(oFollowupNode.SelectSingleNode("w:t", xmlManager), XmlElement)
                                    If oFollowupNode IsNot Nothing Then oFollowupNode.InnerText = sEvlavelSiteID
                                End If
                            End If
                        Next
                        For Each oElf As XmlElement In xmlDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelTrackReference "")]", xmlManager)
                            Dim sNewInstructionText As String = " DOCPROPERTY EvlavelTrackReference " & sEvlavelTrackReference & " \* MERGEFORMAT "
                            oElf.InnerText = sNewInstructionText
                            Dim oFollowupNode As XmlElement = CType(oElf.ParentNode, XmlElement)
                            Dim bFollowSeparate As Boolean = False
                            If oFollowupNode IsNot Nothing Then
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode.SelectSingleNode("w:fldChar", xmlManager) IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                    bFollowSeparate = True
                                End If
                            End If
                            If Not bFollowSeparate Then oFollowupNode = Nothing
                            If oFollowupNode IsNot Nothing Then
                                ' Try to set value, if possible
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode IsNot Nothing Then
                                    oFollowupNode = CType(oFollowupNode.SelectSingleNode("w:t", xmlManager), XmlElement)
                                    If oFollowupNode IsNot Nothing Then oFollowupNode.InnerText = sEvlavelTrackReference
                                End If
                            End If
                        Next
                        For Each oElf As XmlElement In xmlDoc.SelectNodes("*//w:instrText[contains(., "" DOCPROPERTY EvlavelVersionNumber "")]", xmlManager)
                            Dim sNewInstructionText As String = " DOCPROPERTY EvlavelVersionNumber " & sEvlavelVersionNumber & " \* MERGEFORMAT "
                            oElf.InnerText = sNewInstructionText
                            Dim oFollowupNode As XmlElement = CType(oElf.ParentNode, XmlElement)
                            Dim bFollowSeparate As Boolean = False
                            If oFollowupNode IsNot Nothing Then
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode.SelectSingleNode("w:fldChar", xmlManager) IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType") IsNot Nothing AndAlso _
                                oFollowupNode.SelectSingleNode("w:fldChar", xmlManager).Attributes.GetNamedItem("w:fldCharType").Value = "separate" Then
                                    bFollowSeparate = True
                                End If
                            End If
                            If Not bFollowSeparate Then oFollowupNode = Nothing
                            If oFollowupNode IsNot Nothing Then
                                ' Try to set value, if possible
                                oFollowupNode = CType(oFollowupNode.NextSibling, XmlElement)
                                If oFollowupNode IsNot Nothing Then
                                    oFollowupNode = CType(oFollowupNode.SelectSingleNode("w:t", xmlManager), XmlElement)
                                    If oFollowupNode IsNot Nothing Then oFollowupNode.InnerText = sEvlavelVersionNumber
                                End If
                            End If
                        Next
                        ' The header is saved under its own numbered name and written back into
                        ' the archive's word folder.
                        xmlDoc.Save(System.IO.Path.Combine(sTempDir, "word\" & sHeaderItem))
                        oArchive.UpdateFile(sTempDir, "word", sHeaderItem)
                    End If
                Loop
            Catch ex As Exception
                ' An error in any part of stage two, including a footer or header after others
                ' were already updated, skips the save, so sPath is not overwritten.
                oExceptionHold = ex
            End Try
        End If
        ' The archive is saved over the original sPath only when both stages finished without
        ' error.
        If oExceptionHold Is Nothing Then
            Try
                oArchive.Save(sPath)
            Catch ex As Exception
                ' On a failed save the archive is disposed at once and the save error is kept; a
                ' dispose error here is dropped so it does not hide the save error.
                Try
                    If oArchive IsNot Nothing Then
                        oArchive.Dispose()
                        oArchive = Nothing
                    End If
                Catch

                End Try
                oExceptionHold = ex
            End Try
        End If

        ' After a successful save, an error from disposing is returned as the method's failure
        ' even though the file was already written.
        If oExceptionHold Is Nothing Then
            Try
                If oArchive IsNot Nothing Then
                    oArchive.Dispose()
                    oArchive = Nothing
                End If
            Catch ex As Exception
                oExceptionHold = ex
            End Try
        End If
        ' Final cleanup runs on every path. oArchive is Nothing here if it was already disposed,
        ' so this disposes it only when an earlier step left it open, as after a stage error or a
        ' failed Dispose, and its errors are dropped.
        Try
            If oArchive IsNot Nothing Then
                oArchive.Dispose()
                oArchive = Nothing
            End If
        Catch ex As Exception

        End Try
        ' A Nothing DocManagerException means success; callers test that field, as this method
        ' does with the result of CreateTempPath.
        [oR].DocManagerException = oExceptionHold
        Return [oR]
    End Function


#End Region


End Class
