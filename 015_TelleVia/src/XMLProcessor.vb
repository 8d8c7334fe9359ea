' Fills in or lists the field placeholders in one XML part of a generated document. The format is
' chosen by the extension of oDTG.TempFile: Word body text for docx/docm, Excel shared strings for
' xlsx/xlsm, or an SDLTXML file for sdlt. ProcessXMLFields or RemovePrecedentProps loads the part
' at sPath into oXML and edits it in memory, and nothing reaches disk until Save is called
' afterwards. ParseItems chooses the mode. When it is Nothing, the fields found, and the
' sub-expressions inside them, are recorded as Field elements in oDTG.Fields. When it is set, each
' field that resolves to a parse item is replaced by its value, and Word line breaks, _splitpar_
' markers and a SYS:RevenueDebtBreakDown paragraph are also turned into real document structure.
Imports System.Xml
Imports GarlaZo
''' <summary>
''' Works on one XML part at a time. The fields below must be set before a processing method runs,
''' and the same instance is then used for Save so that the loaded oXML is the one that gets
''' written.
''' </summary>
Friend Class XMLProcessor
    ''' <summary>
    ''' Supplies TempFile (whose extension picks the format), the optional StartToken/EndToken pair,
    ''' the Fields document that collected fields go into, and DocNaming, which grows as resolved
    ''' fields contribute their naming text.
    ''' </summary>
    Property oDTG As DocumentToGenerate
    ''' <summary>
    ''' Path of the XML part that is loaded and later overwritten by Save; the processing methods do
    ''' nothing when no file exists there.
    ''' </summary>
    Property sPath As String
    ''' <summary>
    ''' Nothing means collection mode, where fields are recorded and text is left unchanged. A
    ''' dictionary means fill mode, and it is keyed by the normalised field text that
    ''' ProcessXMLFieldsFromString builds.
    ''' </summary>
    Property ParseItems As Dictionary(Of String, UDFParseItem) = Nothing
    ''' <summary>
    ''' Set only when a processing method finds the file; Save returns False while this is still
    ''' Nothing.
    ''' </summary>
    Private oXML As XmlDocument
    ''' <summary>
    ''' Removes the EvlavelPrecedentCode and EvlavelPrecedentLocation custom properties. Lookup
    ''' failures are ignored, and a missing property or a missing Properties root is left as it is.
    ''' </summary>
    Public Sub RemovePrecedentProps()
        Dim sExt As String = IO.Path.GetExtension(Me.oDTG.TempFile)
        If sExt.Substring(0, 1) = "." Then sExt = sExt.Substring(1)
        sExt = sExt.ToLower

        ' When the file is missing, oXML is not replaced, so a following Save writes whatever
        ' document was loaded before, or returns False if none was.
        If NetworkSecurity.FileExists(Me.sPath) Then
            Me.oXML = New XmlDocument
            Me.oXML.Load(Me.sPath)

            Dim oMgr As XmlNamespaceManager
            oMgr = New XmlNamespaceManager(Me.oXML.NameTable)
            ' Custom-properties parts have a default namespace, so an explicit prefix is needed
            ' for XPath to match elements in it.
            oMgr.AddNamespace("p", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties")

            ' The path is relative to the document node, so only a root element named Properties
            ' in that namespace is found.
            Dim oProps As XmlElement = Me.oXML.SelectSingleNode("p:Properties", oMgr)
            If oProps Is Nothing = False Then
                Dim pProp As XmlElement = Nothing
                Try
                    pProp = oProps.SelectSingleNode("p:property[@name=""EvlavelPrecedentCode""]", oMgr)
                Catch
                End Try
                If pProp Is Nothing = False Then oProps.RemoveChild(pProp)
                pProp = Nothing
                Try
                    pProp = oProps.SelectSingleNode("p:property[@name=""EvlavelPrecedentLocation""]", oMgr)
                Catch
                End Try
                If pProp Is Nothing = False Then oProps.RemoveChild(pProp)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs one full pass per start/end token pair over the loaded part. Each field text is handed
    ''' to ProcessXMLFieldsFromString, which either records the field or rewrites the text, and the
    ''' result is written back into the XML only in fill mode. The Word branch also performs the
    ''' structural edits that need the DOM: line-break runs, special-code tables and paragraph
    ''' splits.
    ''' </summary>
    Public Sub ProcessXMLFields()
        ' Shared by every token pass and every format branch, and passed ByRef, so dia3 fields get
        ' one running sequence across the whole part.
        Dim nDIA3Counter As Integer = 0

        ' Normalises the extension, so ".DOCM" becomes "docm" before the comparisons below.
        Dim sExt As String = IO.Path.GetExtension(Me.oDTG.TempFile)
        If sExt.Substring(0, 1) = "." Then sExt = sExt.Substring(1)
        sExt = sExt.ToLower

        If NetworkSecurity.FileExists(Me.sPath) Then
            Me.oXML = New XmlDocument
            Me.oXML.Load(Me.sPath)

            Dim oMgr As XmlNamespaceManager
            oMgr = New XmlNamespaceManager(Me.oXML.NameTable)
            ' Only the Word and Excel branches use a prefix; the sdlt branch queries unprefixed
            ' element names.
            If sExt = "docx" Or sExt = "docm" Then
                oMgr.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
            ElseIf sExt = "xlsx" Or sExt = "xlsm" Then
                oMgr.AddNamespace("s", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")
            End If

            Dim saStartTokens() As String
            Dim saEndTokens() As String
            ' The two arrays are kept index-aligned, so a pass uses saStartTokens(n) with
            ' saEndTokens(n). The custom pair, when present, is scanned last, after "[" and "{".
            If String.IsNullOrEmpty(oDTG.StartToken) Then
                saStartTokens = {"[", "{"}
                saEndTokens = {"]", "}"}
            Else
                saStartTokens = {"[", "{", oDTG.StartToken}
                saEndTokens = {"]", "}", oDTG.EndToken}
            End If

            Dim nTokenPos As Integer
            ' The position is only a pair index; each format branch below reads its own tokens
            ' from it.
            For nTokenPos = 0 To saStartTokens.Count - 1

                If sExt = "docx" Or sExt = "docm" Then
                    Dim sStartToken As String = saStartTokens(nTokenPos)
                    Dim sEndToken As String = saEndTokens(nTokenPos)

                    ' Selects paragraphs that have any descendant element whose direct text
                    ' contains the start token, wherever it sits inside the paragraph.
                    Dim anodes As XmlNodeList = Me.oXML.SelectNodes(".//w:p[.//*[contains(text(), """ & Replace(sStartToken, """", """""") & """)]]", oMgr)
                    Dim nParaCount As Integer = anodes.Count
                    Dim nParaPos As Integer = 0
                    ' Counter-driven rather than For Each, because a special-node replacement
                    ' rebuilds anodes and resets the position to zero.
                    Do While nParaPos < nParaCount
                        Dim pNode As XmlElement = anodes.Item(nParaPos)

                        Dim nSpecialNodeType As XMLProcessor.SpecialNodeTypes = XMLProcessor.SpecialNodeTypes.None

                        ' Runs are processed only when a child of the paragraph holds a w:t
                        ' containing the token, for example w:r/w:t. Paragraphs that match only at
                        ' a deeper level fall through with nSpecialNodeType still None and are
                        ' skipped.
                        If pNode.SelectNodes("*/w:t[contains(text(), """ & Replace(sStartToken, """", """""") & """)]", oMgr).Count > 0 Then
                            ' Going to have to start this out with some hardcoded rules that are meaningful only for this paragraph
                            Dim nRunCount As Integer = pNode.SelectNodes("w:r", oMgr).Count
                            ' The run count is read once per paragraph. Runs are fetched by index
                            ' on each step, and the w:br and w:t elements added inside a run do
                            ' not change that count.
                            Dim nRunPos As Integer = 0
                            Do While nRunPos < nRunCount
                                ' Once a special code has been seen, the remaining runs and texts
                                ' of this paragraph are ignored, because the whole paragraph will
                                ' be replaced.
                                If nSpecialNodeType = XMLProcessor.SpecialNodeTypes.None Then
                                    Dim rNode As XmlElement = pNode.SelectNodes("w:r", oMgr).Item(nRunPos)
                                    'Does the run contain text
                                    For Each tNode As XmlElement In rNode.SelectNodes("w:t", oMgr)
                                        If nSpecialNodeType = XMLProcessor.SpecialNodeTypes.None Then
                                            ' Setting InnerText on a w:t with no children creates
                                            ' an empty text child, so the cast on the next line
                                            ' finds an XmlText instead of Nothing.
                                            If tNode.ChildNodes.Count = 0 Then tNode.InnerText = String.Empty
                                            Dim xtNode As XmlText = TryCast(tNode.ChildNodes.Item(0), XmlText)
                                            If xtNode Is Nothing = False Then
                                                Dim sText As String = xtNode.InnerText
                                                ' The special check is made before any field
                                                ' processing, so a text holding
                                                ' SYS:RevenueDebtBreakDown is never passed to
                                                ' ProcessXMLFieldsFromString.
                                                nSpecialNodeType = IsSpecialCode(sText)
                                                ' sText is ByRef. In fill mode it comes back with
                                                ' resolved fields substituted; in collection mode it
                                                ' is unchanged and only oDTG.Fields grows.
                                                If nSpecialNodeType = XMLProcessor.SpecialNodeTypes.None Then ProcessXMLFieldsFromString(sText, sStartToken, sEndToken, nDIA3Counter)
                                                ' The substituted text is written back only in fill
                                                ' mode, and any CR or LF in it is turned into Word
                                                ' breaks at the same time.
                                                If Me.ParseItems Is Nothing = False AndAlso nSpecialNodeType = XMLProcessor.SpecialNodeTypes.None Then
                                                    ' Picks the earlier of the first CR and the first
                                                    ' LF, so mixed line endings are split in the order
                                                    ' they appear.
                                                    Dim nSplitPos As Integer = -1
                                                    Dim nSplitPos2 As Integer = -1
                                                    nSplitPos = sText.IndexOf(vbCr)
                                                    nSplitPos2 = sText.IndexOf(vbLf)
                                                    If nSplitPos = -1 Then
                                                        nSplitPos = nSplitPos2
                                                    ElseIf nSplitPos2 > -1 And nSplitPos2 < nSplitPos Then
                                                        nSplitPos = nSplitPos2
                                                    End If
                                                    ' Each iteration keeps the text before the break in
                                                    ' the current w:t, then adds w:br and a new empty
                                                    ' w:t after it. For "a" CRLF "b" LF "c" the run ends
                                                    ' up as t(a) br t(b) br t(c).
                                                    Do While nSplitPos > -1
                                                        Dim sSplitChar As String
                                                        ' A CR directly followed by LF is consumed as one
                                                        ' break, so CRLF yields a single w:br rather than
                                                        ' two.
                                                        If sText.Substring(nSplitPos, 1) = vbCr Then
                                                            sSplitChar = vbCr
                                                            If nSplitPos < sText.Length - 1 Then
                                                                If sText.Substring(nSplitPos, 2) = vbCrLf Then sSplitChar = vbCrLf
                                                            End If
                                                        Else
                                                            sSplitChar = vbLf
                                                        End If
                                                        Dim sCopy As String = sText.Substring(0, nSplitPos)
                                                        xtNode.InnerText = sCopy
                                                        Dim brNode As XmlElement = oXML.CreateElement("w", "br", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
                                                        ' xtNode's parent is the current w:t, so the break
                                                        ' lands directly after the text it ends, and the new
                                                        ' w:t follows the break.
                                                        rNode.InsertAfter(brNode, xtNode.ParentNode)
                                                        sText = sText.Substring(nSplitPos + sSplitChar.Length)
                                                        Dim tNode2 As XmlElement = oXML.CreateElement("w", "t", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
                                                        rNode.InsertAfter(tNode2, brNode)
                                                        ' Creates the text child that the cast on the next
                                                        ' line needs; later pieces, or the final remainder,
                                                        ' are written into it.
                                                        tNode2.InnerText = String.Empty
                                                        xtNode = TryCast(tNode2.ChildNodes.Item(0), XmlText)
                                                        nSplitPos = sText.IndexOf(vbCr)
                                                        nSplitPos2 = sText.IndexOf(vbLf)
                                                        If nSplitPos = -1 Then
                                                            nSplitPos = nSplitPos2
                                                        ElseIf nSplitPos2 > -1 And nSplitPos2 < nSplitPos Then
                                                            nSplitPos = nSplitPos2
                                                        End If
                                                    Loop
                                                    ' Writes the text after the last break, or the whole
                                                    ' text when it had no break, into the last w:t.
                                                    xtNode.InnerText = sText
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                nRunPos += 1
                            Loop
                        End If
                        ' Reached only after a text in this paragraph matched IsSpecialCode; in
                        ' collection mode such paragraphs are stepped over without change.
                        If nSpecialNodeType <> SpecialNodeTypes.None Then
                            'Answer = yes for a special node
                            If Me.ParseItems Is Nothing = False Then
                                ' The table is built in the paragraph's own document and placed
                                ' where the paragraph was, and then the paragraph is removed.
                                Dim newNode As XmlElement = ProcessSpecialNode(pNode.OwnerDocument, oMgr, nSpecialNodeType)
                                If pNode.ParentNode Is Nothing = False Then
                                    pNode.ParentNode.InsertBefore(newNode, pNode)
                                    pNode.ParentNode.RemoveChild(pNode)
                                End If
                                ' The paragraph list was changed, so it is queried again and the
                                ' scan restarts at index 0, which visits the earlier matching
                                ' paragraphs a second time.
                                anodes = Me.oXML.SelectNodes(".//w:p[.//*[contains(text(), """ & Replace(sStartToken, """", """""") & """)]]", oMgr)
                                nParaCount = anodes.Count
                                nParaPos = 0
                            Else
                                nParaPos += 1 'Leave it alone for now
                            End If
                        Else
                            nParaPos += 1
                            'Not a special node, just let it go
                        End If
                        'Loop through paragraphs containing the start token
                    Loop


                    ' After the token passes, each paragraph containing the _splitpar_ marker is
                    ' split in two at the marker; this only happens in fill mode.
                    anodes = Me.oXML.SelectNodes(".//w:p[.//*[contains(text(), ""_splitpar_"")]]", oMgr)
                    If Me.ParseItems Is Nothing = False Then
                        ' The list is re-queried after every split, so a paragraph holding two
                        ' markers is split again through the new paragraph until no marker
                        ' remains.
                        Do While anodes.Count > 0
                            Dim splitPara As XmlElement = anodes.Item(0)
                            ' The deep clone keeps paragraph-level children other than runs, so
                            ' the new paragraph carries the same non-run settings.
                            Dim newPara As XmlElement = splitPara.Clone
                            Do While newPara.SelectNodes("w:r", oMgr).Count > 0
                                newPara.RemoveChild(newPara.SelectNodes("w:r", oMgr).Item(0))
                            Loop
                            Dim nPos As Integer = 0
                            Dim bSplitCopied As Boolean = False
                            ' The run count is read again on every step, because runs are removed
                            ' from splitPara as they are moved.
                            Do While nPos < splitPara.SelectNodes("w:r", oMgr).Count
                                If bSplitCopied Then
                                    ' After the marker run, each later run is copied whole into
                                    ' the new paragraph and removed. Removal shifts the next run
                                    ' into position nPos, so nPos is not advanced here.
                                    newPara.AppendChild(splitPara.SelectNodes("w:r", oMgr).Item(nPos).Clone)
                                    splitPara.RemoveChild(splitPara.SelectNodes("w:r", oMgr).Item(nPos))
                                Else
                                    Dim nPos2 As Integer = 0
                                    ' A clone of the run with its w:t children stripped keeps the
                                    ' run's other children. Moved w:t copies are appended to it
                                    ' inside the new paragraph.
                                    Dim newRun As XmlElement = splitPara.SelectNodes("w:r", oMgr).Item(nPos).Clone()
                                    Do While newRun.SelectNodes("w:t", oMgr).Count > 0
                                        newRun.RemoveChild(newRun.SelectNodes("w:t", oMgr).Item(0))
                                    Loop
                                    newPara.AppendChild(newRun)
                                    Do While nPos2 < splitPara.SelectNodes("w:r", oMgr).Item(nPos).SelectNodes("w:t", oMgr).Count
                                        Dim nSplitPos As Integer = splitPara.SelectNodes("w:r", oMgr).Item(nPos).SelectNodes("w:t", oMgr).Item(nPos2).InnerText.IndexOf("_splitpar_")
                                        If nSplitPos > -1 Then
                                            bSplitCopied = True
                                            ' The marker is ten characters long. For a w:t of
                                            ' "endA_splitpar_startB", the copy in the new run gets
                                            ' "startB" and the original keeps "endA".
                                            newRun.AppendChild(splitPara.SelectNodes("w:r", oMgr).Item(nPos).SelectNodes("w:t", oMgr).Item(nPos2).Clone()).InnerText = splitPara.SelectNodes("w:r", oMgr).Item(nPos).SelectNodes("w:t", oMgr).Item(nPos2).InnerText.Substring(nSplitPos + 10)
                                            splitPara.SelectNodes("w:r", oMgr).Item(nPos).SelectNodes("w:t", oMgr).Item(nPos2).InnerText = splitPara.SelectNodes("w:r", oMgr).Item(nPos).SelectNodes("w:t", oMgr).Item(nPos2).InnerText.Substring(0, nSplitPos)
                                            ' The position advances only past the marker text. In
                                            ' the other branch the original w:t is removed, which
                                            ' shifts the next one into nPos2.
                                            nPos2 += 1
                                        Else
                                            newRun.AppendChild(splitPara.SelectNodes("w:r", oMgr).Item(nPos).SelectNodes("w:t", oMgr).Item(nPos2).Clone)
                                            splitPara.SelectNodes("w:r", oMgr).Item(nPos).RemoveChild(splitPara.SelectNodes("w:r", oMgr).Item(nPos).SelectNodes("w:t", oMgr).Item(nPos2))
                                        End If
                                    Loop
                                    nPos += 1
                                End If
                            Loop
                            ' The new paragraph goes directly after the original, so the text
                            ' after the marker follows it in the document.
                            splitPara.ParentNode.InsertAfter(newPara, splitPara)
                            anodes = Me.oXML.SelectNodes(".//w:p[.//*[contains(text(), ""_splitpar_"")]]", oMgr)
                        Loop
                    End If
                End If

                ' Shared-string items are rewritten in place. Cells only point at them, so a
                ' replacement changes every cell that uses the same string.
                If sExt = "xlsx" Or sExt = "xlsm" Then
                    For Each tNode As XmlElement In Me.oXML.SelectNodes("*/s:si", oMgr)
                        Dim sStartToken2 As String = saStartTokens(nTokenPos)
                        Dim sEndToken2 As String = saEndTokens(nTokenPos)
                        ' Matches an item whose direct s:t contains the token.
                        If tNode.SelectNodes("s:t[contains(text(), """ & Replace(sStartToken2, """", """""") & """)]", oMgr).Count > 0 Then
                            Dim intRunCount As Integer = tNode.SelectNodes("s:r", oMgr).Count
                            ' When the item has runs, each run's s:t is processed separately, so a
                            ' field must open and close within one run's text to be recognised.
                            If intRunCount > 0 Then
                                Dim intRun As Integer = 0
                                Do While intRun < intRunCount
                                    ' Takes the first s:t of the run and its first child; a run
                                    ' whose s:t has no text child gives Nothing and is skipped.
                                    Dim xtNode As XmlText = TryCast(CType(tNode.SelectNodes("s:r", oMgr).Item(intRun), XmlElement).SelectSingleNode("s:t", oMgr).ChildNodes.Item(0), XmlText)
                                    If xtNode Is Nothing = False Then
                                        Dim sText As String = xtNode.InnerText
                                        ProcessXMLFieldsFromString(sText, sStartToken2, sEndToken2, nDIA3Counter)
                                        ' Text is written back only in fill mode, and the same
                                        ' rule is repeated in each branch below.
                                        If Me.ParseItems Is Nothing = False Then xtNode.InnerText = sText
                                    End If
                                    intRun += 1
                                Loop
                            Else
                                Dim xtNode As XmlText = TryCast(tNode.SelectSingleNode("s:t", oMgr).ChildNodes.Item(0), XmlText)
                                If xtNode Is Nothing = False Then
                                    Dim sText As String = xtNode.InnerText
                                    ProcessXMLFieldsFromString(sText, sStartToken2, sEndToken2, nDIA3Counter)
                                    If Me.ParseItems Is Nothing = False Then xtNode.InnerText = sText
                                End If
                            End If
                        End If
                        ' This block matches tokens inside a child element's s:t, that is, text
                        ' held in rich-text runs rather than directly in the item.
                        If tNode.SelectNodes("*/s:t[contains(text(), """ & Replace(sStartToken2, """", """""") & """)]", oMgr).Count > 0 Then
                            Dim i As Integer = tNode.SelectNodes("s:r", oMgr).Count
                            If i > 0 Then
                                Dim j As Integer = 0
                                Do While j < i
                                    Dim xtNode As XmlText = TryCast(CType(tNode.SelectNodes("s:r", oMgr).Item(j), XmlElement).SelectSingleNode("s:t", oMgr).ChildNodes.Item(0), XmlText)
                                    If xtNode Is Nothing = False Then
                                        Dim sText As String = xtNode.InnerText
                                        ProcessXMLFieldsFromString(sText, sStartToken2, sEndToken2, nDIA3Counter)
                                        If Me.ParseItems Is Nothing = False Then xtNode.InnerText = sText
                                    End If
                                    j += 1
                                Loop
                            Else
                                Dim xtNode As XmlText = TryCast(tNode.SelectSingleNode("s:t", oMgr).ChildNodes.Item(0), XmlText)
                                If xtNode Is Nothing = False Then
                                    Dim sText As String = xtNode.InnerText
                                    ProcessXMLFieldsFromString(sText, sStartToken2, sEndToken2, nDIA3Counter)
                                    If Me.ParseItems Is Nothing = False Then xtNode.InnerText = sText
                                End If
                            End If
                        End If
                    Next
                End If

                ' The SDLT XML has no namespace; its cells are the child elements of SDLTXML/SDLT.
                If sExt = "sdlt" Then
                    Dim sStartToken As String = saStartTokens(nTokenPos)
                    Dim sEndToken As String = saEndTokens(nTokenPos)
                    ' Dealing only with "[" tokens for now, will add "{" tokens when the time comes
                    If sStartToken = "[" Then
                        ' Each cell carries its content in a Value attribute, flagged by isText.
                        For Each cNode As XmlElement In Me.oXML.SelectSingleNode("SDLTXML/SDLT").ChildNodes
                            Dim xaCell As XmlAttribute = CType(cNode.Attributes.GetNamedItem("isText"), XmlAttribute)
                            If xaCell Is Nothing = False Then
                                ' Only the "False" cells are scanned for fields. Any other isText
                                ' value has its Value copied into the element text as it stands.
                                If xaCell.Value = "False" Then  'Saving an "is text" value will be a completely different concept...
                                    xaCell = CType(cNode.Attributes.GetNamedItem("Value"), XmlAttribute)
                                    If xaCell Is Nothing = False Then
                                        Dim sText As String = xaCell.Value
                                        ProcessXMLFieldsFromString(sText, sStartToken, sEndToken, nDIA3Counter)
                                        If Me.ParseItems Is Nothing = False Then
                                            ' The element text is overwritten only when
                                            ' substitution changed something. An unresolved cell
                                            ' therefore keeps its old inner text, and its Value is
                                            ' then dropped below.
                                            If sText <> xaCell.Value Then cNode.InnerText = sText
                                        End If
                                    End If
                                Else
                                    xaCell = CType(cNode.Attributes.GetNamedItem("Value"), XmlAttribute)
                                    If xaCell Is Nothing = False Then cNode.InnerText = xaCell.Value
                                End If
                            End If
                            ' Both attributes are removed whichever branch ran, and in both modes,
                            ' so after this pass the cell content lives only in the element text.
                            Try
                                cNode.Attributes.RemoveNamedItem("Value")
                            Catch
                            End Try
                            Try
                                cNode.Attributes.RemoveNamedItem("isText")
                            Catch
                            End Try

                        Next
                    End If
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Turns leading and trailing spaces into non-breaking spaces (Chr 160) and leaves inner spaces
    ''' alone. For "  ab " it returns two NBSPs, "ab" and one NBSP. A string made only of spaces
    ''' never reaches a non-space, so it is returned unchanged, and null or empty gives an empty
    ''' string.
    ''' </summary>
    Private Function SpacedString(ByVal sOriginal As String) As String
        If String.IsNullOrEmpty(sOriginal) Then Return String.Empty
        Dim nPos As Integer = 0
        Dim sSpaces As String = String.Empty
        Do While nPos < sOriginal.Length
            If sOriginal.Substring(nPos, 1) = " " Then
                nPos += 1
                sSpaces &= Chr(160)
            Else
                ' nPos is the number of leading spaces; exactly that many NBSPs replace them.
                If nPos > 0 Then sOriginal = sSpaces & sOriginal.Substring(nPos)
                Exit Do
            End If
        Loop
        nPos = sOriginal.Length
        sSpaces = String.Empty
        ' Walks back from the end, collecting one NBSP per trailing space until it meets the last
        ' non-space character.
        Do While nPos > 0
            nPos -= 1
            If sOriginal.Substring(nPos, 1) = " " Then
                sSpaces &= Chr(160)
            Else
                sOriginal = sOriginal.Substring(0, nPos + 1) & sSpaces
                Exit Do
            End If
        Loop
        Return sOriginal
    End Function
    ''' <summary>
    ''' Scans sOriginal for start/end token pairs, left to right. The text between a pair is the
    ''' field. In collection mode it is added to oDTG.Fields. In fill mode it is looked up in
    ''' ParseItems and, when found, the whole token-wrapped field is replaced by the item's value
    ''' through the ByRef string.
    ''' </summary>
    Private Sub ProcessXMLFieldsFromString(ByRef sOriginal As String, ByVal sStartToken As String, ByVal sEndToken As String, ByRef nDIA3Counter As Integer)
        Dim nStartPos As Integer = sOriginal.IndexOf(sStartToken)
        Do While nStartPos > -1
            ' The end token is searched from one character after the start, so a start without a
            ' matching end stops the scan, and nothing after it is processed.
            Dim nEndPos As Integer = sOriginal.IndexOf(sEndToken, nStartPos + 1)
            If nEndPos > -1 Then
                ' The field excludes both tokens, so "[Client.Name]" gives "Client.Name".
                Dim sField As String = sOriginal.Substring(nStartPos + Len(sStartToken), nEndPos - nStartPos - Len(sStartToken))
                ' Each dia3 field gets a numbered suffix from the shared counter. The third dia3
                ' field gets "#003", because 1000+3 is "1003" and the leading digit is dropped.
                ' Counter values 1 to 999 give 001 to 999.
                If sField.IndexOf("dia3:", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                    nDIA3Counter += 1
                    sField &= "#" & (1000 + nDIA3Counter).ToString.Substring(1)
                End If
                ' In collection mode the text is never changed; the field and any LCN references
                ' inside it are only registered.
                If Me.ParseItems Is Nothing Then
                    AddFieldNodeIfMissing(Me.oDTG.Fields, sField)
                    Dim sNewField As String = sField
                    ' Each lcn: occurrence, matched case-insensitively, is registered again as a
                    ' separate "LCN:" field built from the characters after the prefix.
                    Do While sNewField.ToLower.IndexOf("lcn:") > -1
                        sNewField = sNewField.Substring(sNewField.ToLower.IndexOf("lcn:") + 4)
                        Dim sLCNField As String
                        Dim nPos2 As Integer = 0
                        sLCNField = String.Empty
                        ' Letters and digits are copied until another character appears; a "#" is
                        ' accepted only when it starts a suffix handled below.
                        Do While nPos2 < sNewField.Length
                            Dim sTemp As String = sNewField.Substring(nPos2, 1)
                            If (sTemp >= "a" And sTemp <= "z") Then
                                sLCNField &= sTemp
                            ElseIf (sTemp >= "A" And sTemp <= "Z") Then
                                sLCNField &= sTemp
                            ElseIf (sTemp >= "0" And sTemp <= "9") Then
                                sLCNField &= sTemp
                            Else
                                ' The accepted suffixes are "#@" followed by "&", "," or r
                                ' (optionally with "?"), and "#" followed by two digits. For
                                ' "lcn:Ref#05" this yields "LCN:Ref#05", and "lcn:Abc12#@&?"
                                ' yields "LCN:Abc12#@&?".
                                If sTemp = "#" AndAlso nPos2 + 1 < sNewField.Length Then
                                    If sNewField.Substring(nPos2 + 1, 1) = "@" Then
                                        If Not (nPos2 + 2 < sNewField.Length AndAlso (sNewField.Substring(nPos2 + 2, 1) = "&" OrElse _
                                                                                      sNewField.Substring(nPos2 + 2, 1) = "," OrElse _
                                                                                      sNewField.Substring(nPos2 + 2, 1).ToLower = "r")) Then Exit Do
                                        If nPos2 + 3 < sNewField.Length AndAlso sNewField.Substring(nPos2 + 3, 1) = "?" Then
                                            sLCNField &= sNewField.Substring(nPos2, 4)
                                            nPos2 += 4
                                        Else
                                            sLCNField &= sNewField.Substring(nPos2, 3)
                                            nPos2 += 3
                                        End If
                                    ElseIf (sNewField.Substring(nPos2 + 1, 1) >= "0" And sNewField.Substring(nPos2 + 1, 1) <= "9") AndAlso _
                                        nPos2 + 2 < sNewField.Length AndAlso _
                                        (sNewField.Substring(nPos2 + 2, 1) >= "0" And sNewField.Substring(nPos2 + 2, 1) <= "9") Then
                                        sLCNField &= sNewField.Substring(nPos2, 3)
                                        nPos2 += 3
                                    Else
                                        Exit Do
                                    End If
                                Else
                                    Exit Do
                                End If
                            End If
                            nPos2 += 1
                        Loop
                        sLCNField = "LCN:" & sLCNField
                        AddFieldNodeIfMissing(Me.oDTG.Fields, sLCNField)
                    Loop
                    ' Scanning continues after the end token, because in collection mode the field
                    ' stays in the text.
                    nStartPos = nEndPos + Len(sEndToken)
                Else
                    ' In fill mode, any exception during the lookup is swallowed. pParseItem then
                    ' stays Nothing and the field is left untouched.
                    Dim pParseItem As UDFParseItem = Nothing
                    Try
                        Dim sSearchString As String
                        ' Builds the dictionary key. Text before a ">can:", ">lcn:" or ">cnt:"
                        ' marker keeps its case and everything from the marker on is lowercased;
                        ' other fields are lowercased outside quotes by GetLowerWithQuotes.
                        ' AddFieldNodeIfMissing builds ids the same way.
                        If sField.ToLower.IndexOf(">can:") > -1 Then
                            sSearchString = sField.Substring(0, sField.ToLower.IndexOf(">can:")) & sField.Substring(sField.ToLower.IndexOf(">can:")).ToLower
                        ElseIf sField.ToLower.IndexOf(">lcn:") > -1 Then
                            sSearchString = sField.Substring(0, sField.ToLower.IndexOf(">lcn:")) & sField.Substring(sField.ToLower.IndexOf(">lcn:")).ToLower
                        ElseIf sField.ToLower.IndexOf(">cnt:") > -1 Then
                            sSearchString = sField.Substring(0, sField.ToLower.IndexOf(">cnt:")) & sField.Substring(sField.ToLower.IndexOf(">cnt:")).ToLower
                        Else
                            sSearchString = GetLowerWithQuotes(sField)
                        End If
                        ' The key is trimmed, so spaces just inside the tokens do not stop a
                        ' match.
                        If Me.ParseItems.ContainsKey(sSearchString.Trim) Then
                            pParseItem = Me.ParseItems.Item(sSearchString.Trim)
                        Else
                            Dim SubsForGUID As String = String.Empty
                            sSearchString = sSearchString.Trim
                            ' When there is no direct hit, a Field element whose substitutes
                            ' attribute equals the key redirects to that field's id, which is
                            ' normalised the same way and looked up in its place.
                            Dim SDLTXMLNode As XmlElement = CType(Me.oDTG.Fields.SelectSingleNode("Fields/Field[@substitutes=""" & sSearchString & """]"), XmlElement)
                            If SDLTXMLNode Is Nothing = False Then
                                SubsForGUID = SDLTXMLNode.Attributes.GetNamedItem("id").Value
                            End If

                            If String.IsNullOrEmpty(SubsForGUID) = False Then
                                If SubsForGUID.ToLower.IndexOf(">can:") > -1 Then
                                    SubsForGUID = SubsForGUID.Substring(0, SubsForGUID.ToLower.IndexOf(">can:")) & SubsForGUID.Substring(SubsForGUID.ToLower.IndexOf(">can:")).ToLower
                                ElseIf SubsForGUID.ToLower.IndexOf(">lcn:") > -1 Then
                                    SubsForGUID = SubsForGUID.Substring(0, SubsForGUID.ToLower.IndexOf(">lcn:")) & SubsForGUID.Substring(SubsForGUID.ToLower.IndexOf(">lcn:")).ToLower
                                ElseIf SubsForGUID.ToLower.IndexOf(">cnt:") > -1 Then
                                    SubsForGUID = SubsForGUID.Substring(0, SubsForGUID.ToLower.IndexOf(">cnt:")) & SubsForGUID.Substring(SubsForGUID.ToLower.IndexOf(">cnt:")).ToLower
                                Else
                                    SubsForGUID = GetLowerWithQuotes(SubsForGUID)
                                End If
                                If Me.ParseItems.ContainsKey(SubsForGUID.Trim) Then
                                    pParseItem = Me.ParseItems.Item(SubsForGUID.Trim)
                                End If
                            End If
                        End If
                    Catch
                    End Try
                    ' When the field resolves, its naming text is added to oDTG.DocNaming, with a
                    ' space between entries.
                    If pParseItem Is Nothing = False Then
                        If String.IsNullOrEmpty(pParseItem.sDocNaming) = False Then
                            If String.IsNullOrEmpty(Me.oDTG.DocNaming) = False Then Me.oDTG.DocNaming &= " "
                            Me.oDTG.DocNaming &= pParseItem.sDocNaming
                        End If
                        ' Replaces the tokens as well as the field. "Dear [Name]," with key "name"
                        ' mapped to "Ann" becomes "Dear Ann,": the field spans positions 5 to 10,
                        ' and the text before 5 and after 10 is kept.
                        sOriginal = sOriginal.Substring(0, nStartPos) & pParseItem.sValue & sOriginal.Substring(nEndPos + Len(sEndToken))
                        ' Moves the resume point to the end of the inserted value, so a value that
                        ' itself contains tokens is not scanned again.
                        nEndPos = nStartPos + Len(pParseItem.sValue)
                    End If
                    ' An unresolved field resumes from its end token's position, leaving the field
                    ' in the text.
                    nStartPos = nEndPos
                End If
                ' The next start token is searched from the resume point, and the loop ends when
                ' none is found.
                nStartPos = sOriginal.IndexOf(sStartToken, nStartPos)
            Else
                nStartPos = -1

            End If
        Loop

    End Sub
    ''' <summary>
    ''' Ensures a Field element exists for sField, then scans sField for embedded aud:, aus:, can:,
    ''' lcn:, udf: and udf(' expressions and registers each one recursively. Nested references
    ''' therefore become fields too, and the "&lt;&gt; sField" checks below keep a field from
    ''' re-entering itself.
    ''' </summary>
    Private Sub AddFieldNodeIfMissing(ByVal oFields As XmlDocument, ByVal sField As String)
        Dim oNodeLevel2 As XmlElement
        ' The lookup matches the lowercased field text against existing id attributes.
        oNodeLevel2 = oFields.SelectSingleNode("Fields/Field[@id=""" & sField.Replace("""", "&quot").ToLower & """]")
        If oNodeLevel2 Is Nothing Then
            oNodeLevel2 = oFields.CreateElement("Field")
            oFields.SelectSingleNode("Fields").AppendChild(oNodeLevel2)
            Dim xaNode As XmlAttribute
            xaNode = oFields.CreateAttribute("id")
            ' The new id is normalised exactly as the fill-mode key is, so a collected field can
            ' later be matched against ParseItems keys.
            If sField.ToLower.IndexOf(">can:") > -1 Then
                xaNode.Value = sField.Substring(0, sField.ToLower.IndexOf(">can:")) & sField.Substring(sField.ToLower.IndexOf(">can:")).ToLower
            ElseIf sField.ToLower.IndexOf(">lcn:") > -1 Then
                xaNode.Value = sField.Substring(0, sField.ToLower.IndexOf(">lcn:")) & sField.Substring(sField.ToLower.IndexOf(">lcn:")).ToLower
            ElseIf sField.ToLower.IndexOf(">cnt:") > -1 Then
                xaNode.Value = sField.Substring(0, sField.ToLower.IndexOf(">cnt:")) & sField.Substring(sField.ToLower.IndexOf(">cnt:")).ToLower
            Else
                xaNode.Value = GetLowerWithQuotes(sField)
            End If
            oNodeLevel2.Attributes.SetNamedItem(xaNode)
        End If
        Dim saSearchStrings As New List(Of String) 'this was why we were letting all that stuff bleed through....
        saSearchStrings.Add("aud:")
        saSearchStrings.Add("aus:")
        saSearchStrings.Add("can:")
        saSearchStrings.Add("lcn:")
        saSearchStrings.Add("udf:")
        saSearchStrings.Add("udf('")


        ' Each prefix is handled in turn over the whole field.
        Do While saSearchStrings.Count > 0
            Dim sSearchRow As String = saSearchStrings(0)
            saSearchStrings.RemoveAt(0)
            Dim sAPSelect As String = sField
            Dim sAPSelectLast As String = String.Empty
            ' The loop also stops when sAPSelect did not change on the last pass, which ends a
            ' pass that makes no progress.
            Do While sAPSelect.ToLower.IndexOf(sSearchRow) > -1 And sAPSelect <> sAPSelectLast
                sAPSelectLast = sAPSelect
                ' Cuts the working text so that it starts at the found prefix; the offsets below
                ' count from that prefix.
                sAPSelect = sAPSelect.Substring(sAPSelect.ToLower.IndexOf(sSearchRow))  'start from the beginning of the address page expression
                Dim nPos As Integer
                Dim nPos2 As Integer
                If sSearchRow = "aud:" Or sSearchRow = "aus:" Or sSearchRow = "can:" Or sSearchRow = "lcn:" Then

                    If sSearchRow <> "lcn:" Then
                        ' For aud:, aus: and can: the name after the 4-character prefix must reach
                        ' a "." through letters and digits alone; otherwise this prefix is
                        ' abandoned.
                        nPos = GetSplitChar(".", sAPSelect, 4)
                        If nPos < 0 Then Exit Do
                        nPos2 = GetSplitChar("#", sAPSelect, nPos + 1)

                        If nPos2 < 0 Then
                            nPos2 = GetEndChar(sAPSelect, nPos + 1)
                            ' With no "#" after the dot, the expression ends at the first
                            ' non-alphanumeric character and is registered with "#01". For
                            ' "can:Addr.Line1" the dot is at 8, the end is 14, and
                            ' "can:Addr.Line1#01" is added.
                            If nPos2 > -1 Then AddFieldNodeIfMissing(oFields, sAPSelect.Substring(0, nPos2) & "#01")
                            If nPos2 < 0 Then Exit Do
                            If nPos2 < sAPSelect.Length Then
                                sAPSelect = sAPSelect.Substring(nPos2)
                                Continue Do
                            Else
                                sAPSelect = String.Empty
                                Exit Do
                            End If
                        End If
                        nPos = nPos2
                    Else
                        ' lcn: expressions have no dot; the "#" is searched straight after the
                        ' prefix.
                        nPos2 = GetSplitChar("#", sAPSelect, 4)
                        If nPos2 < 0 Then
                            nPos2 = GetEndChar(sAPSelect, nPos + 1)
                            If nPos2 > -1 Then AddFieldNodeIfMissing(oFields, sAPSelect.Substring(0, nPos2) & "#01")
                            If nPos2 < 0 Then Exit Do
                            If nPos2 < sAPSelect.Length Then
                                sAPSelect = sAPSelect.Substring(nPos2)
                                Continue Do
                            Else
                                sAPSelect = String.Empty
                                Exit Do
                            End If
                        End If
                        nPos = nPos2
                    End If
                    ' From here nPos is the "#" position, and a "#" at the very end of the text
                    ' ends the pass.
                    If nPos = sAPSelect.Length - 1 Then Exit Do
                    ' "#" followed by two digits is a complete expression, such as
                    ' "aud:Client.Name#02". It is registered unless it is the whole field, and the
                    ' scan continues after it.
                    If sAPSelect.Substring(nPos + 1, 1) >= "0" And sAPSelect.Substring(nPos + 1, 1) <= "9" Then
                        If nPos = sAPSelect.Length - 2 Then Exit Do
                        If sAPSelect.Substring(nPos + 2, 1) >= "0" And sAPSelect.Substring(nPos + 2, 1) <= "9" Then
                            If sAPSelect.Substring(0, nPos + 3) <> sField Then AddFieldNodeIfMissing(oFields, sAPSelect.Substring(0, nPos + 3))
                            sAPSelect = sAPSelect.Substring(nPos + 3)
                        Else
                            sAPSelect = sAPSelect.Substring(nPos + 2)
                        End If
                    ElseIf sAPSelect.Substring(nPos + 1, 1) = "@" Then
                        If nPos = sAPSelect.Length - 2 Then Exit Do
                        If sAPSelect.Substring(nPos + 2, 1) = "," _
                            Or sAPSelect.Substring(nPos + 2, 1) = "&" _
                            Or sAPSelect.Substring(nPos + 2, 1).ToLower = "r" Then
                            If nPos = sAPSelect.Length - 3 Then
                                If sAPSelect.Substring(0, (nPos + 3)) = sField Then
                                    Exit Do
                                Else
                                    AddFieldNodeIfMissing(oFields, sAPSelect.Substring(0, (nPos + 3)))
                                    Exit Do
                                End If
                            Else
                                If sAPSelect.Substring(nPos + 3, 1) = "?" Then
                                    If sAPSelect.Substring(0, (nPos + 4)) <> sField Then AddFieldNodeIfMissing(oFields, sAPSelect.Substring(0, (nPos + 4)))
                                    sAPSelect = sAPSelect.Substring(nPos + 4)
                                Else
                                    If sAPSelect.Substring(0, (nPos + 3)) <> sField Then AddFieldNodeIfMissing(oFields, sAPSelect.Substring(0, (nPos + 3)))
                                    sAPSelect = sAPSelect.Substring(nPos + 4)
                                End If
                            End If
                        Else
                            sAPSelect = sField.Substring(nPos + 2)
                        End If
                    ElseIf sAPSelect.Substring(nPos + 1, 1) = "?" Then
                        If nPos = sAPSelect.Length - 2 Then Exit Do
                        If sAPSelect.Substring(nPos + 2, 1) = "?" Then
                            If sAPSelect.Substring(0, (nPos + 3)) <> sField Then AddFieldNodeIfMissing(oFields, sAPSelect.Substring(0, (nPos + 3)))
                            If nPos = sAPSelect.Length - 3 Then Exit Do
                            sAPSelect = sField.Substring(nPos + 3)
                        End If
                    End If
                ElseIf sSearchRow = "udf('" Then
                    If sSearchRow.Length > 4 Then
                        nPos2 = GetSplitChar("'", sAPSelect, 5)
                        If nPos2 > -1 AndAlso nPos2 < sAPSelect.Length - 1 Then
                            nPos2 += 1
                            If sAPSelect.Substring(nPos2, 1) <> ")" Then
                                nPos = -1
                            Else
                                nPos = nPos2
                            End If
                        End If
                    Else
                        nPos = -1
                    End If
                    If nPos <= 0 Then Exit Do
                    If sAPSelect.Substring(nPos - 1, 1) = "'" Then
                        ' For "udf('Ref')" the quote is at 8 and ")" at 9, so "UDF:Ref" is
                        ' registered from the five characters after the prefix.
                        AddFieldNodeIfMissing(oFields, "UDF:" & sAPSelect.Substring(5, nPos - 6))
                        sAPSelect = sAPSelect.Substring(nPos)
                    Else
                        sAPSelect = sAPSelect.Substring(nPos)
                    End If
                ElseIf sSearchRow = "udf:" Then
                    Dim sField2 As String = (sAPSelect.Substring(0, 4))
                    nPos = 4
                    Do While nPos < sAPSelect.Length
                        If sAPSelect.Substring(nPos, 1) >= "a" And sAPSelect.Substring(nPos, 1) <= "z" Then
                            sField2 = sField2 & sAPSelect.Substring(nPos, 1)
                        ElseIf sAPSelect.Substring(nPos, 1) >= "A" And sAPSelect.Substring(nPos, 1) <= "Z" Then
                            sField2 = sField2 & sAPSelect.Substring(nPos, 1)
                        ElseIf sAPSelect.Substring(nPos, 1) >= "0" And sAPSelect.Substring(nPos, 1) <= "9" Then
                            sField2 = sField2 & sAPSelect.Substring(nPos, 1)
                        Else
                            If sField2 <> sField Then AddFieldNodeIfMissing(oFields, sField2)
                            sAPSelect = sAPSelect.Substring(nPos)
                            Exit Do
                        End If
                        nPos += 1
                    Loop
                    ' Reaching the end of the text with letters and digits only registers the
                    ' collected name and ends this prefix.
                    If nPos = sAPSelect.Length Then
                        If sField2 <> sField Then AddFieldNodeIfMissing(oFields, sField2)
                        sAPSelect = String.Empty
                        Exit Do
                    End If
                End If
            Loop
        Loop
    End Sub
    ''' <summary>
    ''' Starting at nStart, steps over ASCII letters and digits and returns the position of sChar if
    ''' that is the first other character found. It returns -1 for any other character, for end of
    ''' text, or for invalid arguments.
    ''' </summary>
    Private Function GetSplitChar(ByVal sChar As String, ByVal sData As String, ByVal nStart As Integer) As Integer
        If String.IsNullOrEmpty(sData) Then Return -1
        If String.IsNullOrEmpty(sChar) Then Return -1
        ' A letter or digit cannot serve as the split character, because it would be stepped over
        ' like the name itself.
        If sChar >= "a" And sChar <= "z" Then Return -1
        If sChar >= "A" And sChar <= "Z" Then Return -1
        If sChar >= "0" And sChar <= "9" Then Return -1
        If nStart < 0 Then Return -1
        Dim nPos As Integer
        Dim nLen As Integer = sData.Length
        If nStart >= nLen Then Return -1
        For nPos = nStart To nLen - 1
            Dim sTemp As String = sData.Substring(nPos, 1)
            If (sTemp >= "a" And sTemp <= "z") Then
            ElseIf (sTemp >= "A" And sTemp <= "Z") Then
            ElseIf (sTemp >= "0" And sTemp <= "9") Then
            ElseIf sTemp = sChar Then
                Return nPos
            Else
                Return -1
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the position of the first character at or after nStart that is not an ASCII letter
    ''' or digit, or the length when all of them are. Empty text or a start outside the string gives
    ''' -1.
    ''' </summary>
    Private Function GetEndChar(ByVal sData As String, ByVal nStart As Integer) As Integer
        If String.IsNullOrEmpty(sData) Then Return -1
        If nStart < 0 Then Return -1
        Dim nPos As Integer
        Dim nLen As Integer = sData.Length
        If nStart >= nLen Then Return -1
        For nPos = nStart To nLen - 1
            Dim sTemp As String = sData.Substring(nPos, 1)
            If (sTemp >= "a" And sTemp <= "z") Then
            ElseIf (sTemp >= "A" And sTemp <= "Z") Then
            ElseIf (sTemp >= "0" And sTemp <= "9") Then
            Else
                Return nPos
            End If
        Next
        Return nLen
    End Function
    ''' <summary>
    ''' Lowercases text outside quotes and keeps quoted text as written, turning every ', ‘ or ’
    ''' into "'". "UDF(‘MyRef’)" becomes "udf('MyRef')": "UDF(" is lowered, "MyRef" is kept, and ")"
    ''' is lowered.
    ''' </summary>
    Private Function GetLowerWithQuotes(ByVal sOriginal As String) As String
        Dim nPos As Integer = 0
        Dim bQuotes As Boolean = False
        Dim sResult As String = String.Empty
        Dim nNextQuotePos As Integer = -1
        nNextQuotePos = GetQuotePos(sOriginal, nPos)
        Do While nNextQuotePos > -1
            If Not bQuotes Then
                sResult &= sOriginal.Substring(nPos, nNextQuotePos - nPos).ToLower
            Else
                sResult &= sOriginal.Substring(nPos, nNextQuotePos - nPos)
            End If
            ' Every quote found toggles the quoted state, so an unbalanced quote leaves the rest
            ' of the text unlowered.
            sResult &= Chr(39)
            nPos = nNextQuotePos + 1
            bQuotes = Not bQuotes
            nNextQuotePos = GetQuotePos(sOriginal, nPos)
        Loop
        ' Appends the text after the last quote; when the string ends with a quote, there is
        ' nothing left to add.
        If nPos <= sOriginal.Length - 1 Then
            If Not bQuotes Then
                sResult &= sOriginal.Substring(nPos).ToLower
            Else
                sResult &= sOriginal.Substring(nPos)
            End If
        End If
        Return sResult
    End Function
    ''' <summary>
    ''' Returns the earliest position at or after intPos of a straight, left or right single quote,
    ''' or -1 when none follows.
    ''' </summary>
    Private Function GetQuotePos(ByVal sOriginal As String, ByVal intPos As Integer) As Integer
        GetQuotePos = -1
        Dim nFoundPos As Integer
        nFoundPos = sOriginal.IndexOf("'", intPos)
        If GetQuotePos = -1 Then
            GetQuotePos = nFoundPos
        ElseIf nFoundPos > -1 And nFoundPos < GetQuotePos Then
            GetQuotePos = nFoundPos
        End If
        nFoundPos = sOriginal.IndexOf("‘", intPos)
        If GetQuotePos = -1 Then
            GetQuotePos = nFoundPos
        ElseIf nFoundPos > -1 And nFoundPos < GetQuotePos Then
            GetQuotePos = nFoundPos
        End If
        nFoundPos = sOriginal.IndexOf("’", intPos)
        If GetQuotePos = -1 Then
            GetQuotePos = nFoundPos
        ElseIf nFoundPos > -1 And nFoundPos < GetQuotePos Then
            GetQuotePos = nFoundPos
        End If
    End Function
    ''' <summary>
    ''' Writes the in-memory part back to sPath. It returns False when no document was loaded or
    ''' when saving throws, and True otherwise.
    ''' </summary>
    Public Function Save() As Boolean

        If Me.oXML Is Nothing Then Return False
        Try
            Me.oXML.Save(Me.sPath)
        Catch
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Paragraph-level codes that are replaced by generated content instead of being filled as
    ''' fields.
    ''' </summary>
    Private Enum SpecialNodeTypes
        None = 0
        RevenueDebtBreakdown = 1
    End Enum
    ''' <summary>
    ''' Matches case-insensitively anywhere in the text; any other text is None.
    ''' </summary>
    Private Function IsSpecialCode(ByVal sOriginal As String) As SpecialNodeTypes

        If sOriginal.IndexOf("SYS:RevenueDebtBreakDown", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then Return SpecialNodeTypes.RevenueDebtBreakdown

        Return SpecialNodeTypes.None

    End Function
    ''' <summary>
    ''' Returns the replacement element for a special code, or Nothing for None. The caller only
    ''' calls it with a code other than None.
    ''' </summary>
    Private Function ProcessSpecialNode(ByVal oXML As XmlDocument, ByVal oMgr As XmlNamespaceManager, ByVal nSpecialNodeType As SpecialNodeTypes) As XmlElement

        If nSpecialNodeType = SpecialNodeTypes.RevenueDebtBreakdown Then Return Me.ProcessRevenueDebtBreakdown(oXML, oMgr)

        Return Nothing

    End Function
    ''' <summary>
    ''' Builds a Word table from an embedded template. Each debt row from the database is added as a
    ''' copy of the template tax row, and the totals row is filled from a second result table. When
    ''' the data is missing or empty, the tax row is removed and the totals show 0.00.
    ''' </summary>
    Private Function ProcessRevenueDebtBreakdown(ByVal oXML As XmlDocument, ByVal oMgr As XmlNamespaceManager) As XmlElement

        Dim bUseEmptyData As Boolean = False

        ' Importing into the target document lets the returned table be inserted there. The
        ' template's second child node is expected to hold w:body with the table inside it.
        Dim oTemplateTable As XmlNode = oXML.ImportNode(TellaNo.RevenueDebtBreakdownXML.ChildNodes.Item(1), True).SelectSingleNode("w:body", oMgr).SelectSingleNode("w:tbl", oMgr)
        ' The template relies on fixed positions: child 3 of the table is the per-tax row and
        ' child 4 the totals row.
        Dim oTemplateRowTax As XmlNode = oTemplateTable.ChildNodes.Item(3)
        Dim oTemplateRowTotal As XmlNode = oTemplateTable.ChildNodes.Item(4)

        Dim oData As DataSet = Nothing
        ' A failed query is treated like an empty result, so the table is still produced with zero
        ' totals.
        Try
            oData = DBCode.FillDataSet("GetDebtBreakDown", New String() {TellaNo.CaseCode})
        Catch
        End Try
        ' Each check runs only if the ones before it passed, so no member of a missing object is
        ' read.
        If oData Is Nothing Then
            bUseEmptyData = True
        End If
        If bUseEmptyData = False Then
            If oData.Tables Is Nothing Then bUseEmptyData = True
        End If
        If bUseEmptyData = False Then
            If oData.Tables.Count = 0 Then bUseEmptyData = True
        End If
        If bUseEmptyData = False Then
            If oData.Tables(0).Rows Is Nothing Then bUseEmptyData = True
        End If
        If bUseEmptyData = False Then
            If oData.Tables(0).Rows.Count = 0 Then bUseEmptyData = True
        End If

        Dim oDR As DataRow

        If bUseEmptyData = False Then

            Dim oCell As XmlNode
            Dim nAmount As Decimal
            Dim nOSInterestAmt As Decimal
            Dim nTotal As Decimal

            ' Every row of the first result table becomes one table row.
            For Each oDR In oData.Tables(0).Rows

                Dim oRow As XmlElement = oTemplateRowTax.Clone

                ' Each cell's text node is reached by position: cell, its second child, that
                ' node's second child, w:t, first child. This depends on the exact layout of the
                ' embedded template.
                oRow.ChildNodes.Item(0).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0).InnerText = oDR("TaxDescription")
                oRow.ChildNodes.Item(1).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0).InnerText = oDR("Period")
                oRow.ChildNodes.Item(2).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0).InnerText = oDR("TaxTypeDescription")

                oCell = oRow.ChildNodes.Item(3).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0)
                nAmount = CDec(oDR("OSTaxAmount"))
                If nAmount < 0D Then
                    ' "@amountplusminus" is replaced before "@amount", since "@amount" is a prefix
                    ' of it and would otherwise corrupt the longer placeholder.
                    oCell.InnerText = oCell.InnerText.Replace("@amountplusminus", "-")
                    nAmount = -nAmount
                Else
                    oCell.InnerText = oCell.InnerText.Replace("@amountplusminus", "")
                End If
                ' The sign goes into the plusminus placeholder and the magnitude is formatted with
                ' two decimals in the current culture. An amount of -1234.5 gives "-" and
                ' "1,234.50" where the comma is the group separator.
                oCell.InnerText = oCell.InnerText.Replace("@amount", Format(nAmount, "N2"))
                oCell = Nothing

                oCell = oRow.ChildNodes.Item(4).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0)
                nOSInterestAmt = CDec(oDR("OSInterestAmt"))
                If nOSInterestAmt < 0D Then
                    oCell.InnerText = oCell.InnerText.Replace("@interestplusminus", "-")
                    nOSInterestAmt = -nOSInterestAmt
                Else
                    oCell.InnerText = oCell.InnerText.Replace("@interestplusminus", "")
                End If
                oCell.InnerText = oCell.InnerText.Replace("@interest", Format(nOSInterestAmt, "N2"))
                oCell = Nothing

                oCell = oRow.ChildNodes.Item(5).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0)
                ' The row total is tax plus interest; for tax 100 and interest -30 it shows 70.00.
                nTotal = CDec(oDR("OSTaxAmount") + oDR("OSInterestAmt"))
                If nTotal < 0D Then
                    oCell.InnerText = oCell.InnerText.Replace("@totalplusminus", "-")
                    nTotal = -nTotal
                Else
                    oCell.InnerText = oCell.InnerText.Replace("@totalplusminus", "")
                End If
                oCell.InnerText = oCell.InnerText.Replace("@total", Format(nTotal, "N2"))
                oCell = Nothing

                ' Rows are inserted before the totals row in data order, so they sit between the
                ' header rows and the totals.
                oTemplateTable.InsertBefore(oRow, oTemplateRowTotal)

            Next

            ' The template tax row is dropped once the copies are in place.
            oTemplateTable.RemoveChild(oTemplateRowTax)

            oDR = Nothing

            ' Totals come from the first row of the second result table.
            oDR = oData.Tables(1).Rows(0)


            oCell = oTemplateRowTotal.ChildNodes.Item(3).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0)
            nAmount = CDec(oDR("TotalOSTaxAmount"))
            If nAmount < 0D Then
                oCell.InnerText = oCell.InnerText.Replace("@amountplusminus", "-")
                nAmount = -nAmount
            Else
                oCell.InnerText = oCell.InnerText.Replace("@amountplusminus", "")
            End If
            oCell.InnerText = oCell.InnerText.Replace("@amount", Format(nAmount, "N2"))
            oCell = Nothing

            oCell = oTemplateRowTotal.ChildNodes.Item(4).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0)
            nOSInterestAmt = CDec(oDR("TotalOSInterestAmt"))
            If nOSInterestAmt < 0D Then
                oCell.InnerText = oCell.InnerText.Replace("@interestplusminus", "-")
                nOSInterestAmt = -nOSInterestAmt
            Else
                oCell.InnerText = oCell.InnerText.Replace("@interestplusminus", "")
            End If
            oCell.InnerText = oCell.InnerText.Replace("@interest", Format(nOSInterestAmt, "N2"))
            oCell = Nothing

            oCell = oTemplateRowTotal.ChildNodes.Item(5).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0)
            nTotal = CDec(oDR("TotalOSTaxAmount") + oDR("TotalOSInterestAmt"))
            If nTotal < 0D Then
                oCell.InnerText = oCell.InnerText.Replace("@totalplusminus", "-")
                nTotal = -nTotal
            Else
                oCell.InnerText = oCell.InnerText.Replace("@totalplusminus", "")
            End If
            oCell.InnerText = oCell.InnerText.Replace("@total", Format(nTotal, "N2"))
            oCell = Nothing

        Else

            ' With no data, only the template tax row is removed, and the placeholders in the
            ' totals row are still replaced so that no placeholder text is left in the output.
            oTemplateTable.RemoveChild(oTemplateRowTax)

            Dim oCell As XmlNode

            oCell = oTemplateRowTotal.ChildNodes.Item(3).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0)
            Dim nAmount As Decimal = 0D
            If nAmount < 0D Then
                oCell.InnerText = oCell.InnerText.Replace("@amountplusminus", "-")
                nAmount = -nAmount
            Else
                oCell.InnerText = oCell.InnerText.Replace("@amountplusminus", "")
            End If
            oCell.InnerText = oCell.InnerText.Replace("@amount", Format(nAmount, "N2"))
            oCell = Nothing

            oCell = oTemplateRowTotal.ChildNodes.Item(4).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0)
            Dim nOSInterestAmt As Decimal = 0D
            If nOSInterestAmt < 0D Then
                oCell.InnerText = oCell.InnerText.Replace("@interestplusminus", "-")
                nOSInterestAmt = -nOSInterestAmt
            Else
                oCell.InnerText = oCell.InnerText.Replace("@interestplusminus", "")
            End If
            oCell.InnerText = oCell.InnerText.Replace("@interest", Format(nOSInterestAmt, "N2"))
            oCell = Nothing

            oCell = oTemplateRowTotal.ChildNodes.Item(5).ChildNodes.Item(1).ChildNodes.Item(1).SelectSingleNode("w:t", oMgr).ChildNodes.Item(0)
            Dim nTotal As Decimal = 0D
            If nTotal < 0D Then
                oCell.InnerText = oCell.InnerText.Replace("@totalplusminus", "-")
                nTotal = -nTotal
            Else
                oCell.InnerText = oCell.InnerText.Replace("@totalplusminus", "")
            End If
            oCell.InnerText = oCell.InnerText.Replace("@total", Format(nTotal, "N2"))
            oCell = Nothing

        End If

        ' The data set is disposed whichever branch ran, and a failure here is ignored.
        Try
            If oData Is Nothing = False Then oData.Dispose()
        Catch
        End Try
        Try
            oData = Nothing
        Catch
        End Try

        ' Returns the imported table. The caller puts it in place of the paragraph that held the
        ' special code.
        Return oTemplateTable

    End Function

End Class
