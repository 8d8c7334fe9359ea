' Gathers the user-defined field references used by documents about to be generated, and prompts
' for any whose values are missing. ProcessUDFsForDocumentsToGenerate prunes each document's Field
' XML and collects udf: names and aud:/aus: references into two sets. ProcessUDFs and ProcessAUDs
' turn those sets into request XML. The PromptFor methods send that XML to a data query and raise
' one prompt event per returned row, setting HardCancelC when the user cancels.
' InsertUDFsForDocumentsToGenerate copies each included document to a temporary file and hands it
' to InsertFieldNames, ProcessSYSFunctions fills sys: items through an event, and the remaining
' Friend methods only raise this class's shared events for callers elsewhere in the assembly.
Imports System.Windows

Imports System.Xml
Imports EvlavelCOM


Partial Public Class TellaNo

    ''' <summary>
    ''' Walks each document's field XML, removes fields that fail the tests below, and gathers udf:
    ''' names into oUDFs and aud:/aus: references into oAUDs, both used as sets with empty values.
    ''' In non-iterative mode it calls GetFieldNames for every entry and, after the walk, hands all
    ''' the XML to CheckForMissingFields. In iterative mode Fields must already be filled. Unless
    ''' bDontPrompt is set, the collected sets then go on to the prompting methods.
    ''' </summary>
    Private Shared Sub ProcessUDFsForDocumentsToGenerate(oOwnerWindow As Window, oList As List(Of DocumentToGenerate), nActionID As Integer, sCaseCode As String, bIterative As Boolean, bDontPrompt As Boolean)

        ' Used only as a set of Document values already seen; the entries stored in it are never
        ' read back.
        Dim oCheckedDocs As New Dictionary(Of String, DocumentToGenerate)
        Dim oUDFs As New Dictionary(Of String, String)
        Dim oAUDs As New Dictionary(Of String, String)
        Dim oXMLs As List(Of XmlDocument)
        oXMLs = Nothing
        ' oXMLs stays Nothing in iterative mode, and every later use of it is guarded by the same
        ' flag.
        If Not bIterative Then
            oXMLs = New List(Of XmlDocument)
        End If
        For Each oDTG As DocumentToGenerate In oList
            Dim bInDictionary As Boolean = False
            If Not oCheckedDocs.ContainsKey(oDTG.Document) Then
                bInDictionary = True
                oCheckedDocs.Add(oDTG.Document, oDTG)
            End If
            If Not bIterative Then
                ' GetFieldNames runs for every entry, duplicates included, so each entry's Fields
                ' reaches oXMLs even when that entry is not scanned below.
                GetFieldNames(oDTG)
                oXMLs.Add(oDTG.Fields)
            End If
            ' In non-iterative mode only the first entry for each Document is pruned and scanned;
            ' in iterative mode every entry is.
            If bInDictionary Or bIterative Then

                ' The root must be an element named Fields with Field children; a document without
                ' it is left untouched.
                Dim oFields As XmlElement = oDTG.Fields.SelectSingleNode("Fields")
                If Not oFields Is Nothing Then
                    Dim oList2 As XmlNodeList = oFields.SelectNodes("Field")
                    If Not oList2 Is Nothing Then
                        ' nFieldCount drops by one with each RemoveChild, so the loop ends at the current
                        ' last field.
                        Dim nFieldCount As Integer = oList2.Count
                        Dim nC As Integer = 0
                        While nC < nFieldCount
                            ' The node list is fetched again on each pass because RemoveChild
                            ' shifts every later field down one index, so after a removal the same
                            ' index nC must be read again.
                            Dim oField As XmlElement = oFields.SelectNodes("Field").Item(nC)
                            Dim oThingToCheck As XmlAttribute = Nothing
                            ' A field carrying a substitutes attribute is judged by its id only in
                            ' iterative mode; otherwise oThingToCheck becomes Nothing and the
                            ' field is removed just below. Fields without substitutes are always
                            ' judged by id.
                            oThingToCheck = CType(oField.Attributes.GetNamedItem("substitutes"), XmlAttribute)
                            If oThingToCheck Is Nothing Then
                                oThingToCheck = CType(oField.Attributes.GetNamedItem("id"), XmlAttribute)
                            Else
                                If bIterative Then
                                    oThingToCheck = CType(oField.Attributes.GetNamedItem("id"), XmlAttribute)
                                Else
                                    oThingToCheck = Nothing
                                End If

                            End If
                            ' These first four tests remove fields with no attribute, an empty
                            ' value, no colon, or brackets that don't balance outside quoted text.
                            ' The removals here leave nC unchanged and skip the increment at the
                            ' end, so the next field, now at the same index, is read next.
                            If oThingToCheck Is Nothing Then
                                oFields.RemoveChild(oField)
                                nFieldCount = nFieldCount - 1
                            Else
                                If String.IsNullOrEmpty(oThingToCheck.Value) Then
                                    oFields.RemoveChild(oField)
                                    nFieldCount = nFieldCount - 1
                                Else
                                    ' Only values holding a colon go on to classification.
                                    If oThingToCheck.Value.IndexOf(":") < 0 Then
                                        oFields.RemoveChild(oField)
                                        nFieldCount = nFieldCount - 1
                                    Else

                                        If Not StringIsOkAfterIgnoringEmbeddedStrings(oThingToCheck.Value) Then
                                            oFields.RemoveChild(oField)
                                            nFieldCount = nFieldCount - 1
                                        Else

                                            ' A value that begins with lower-case udf: is itself
                                            ' the key; a bare "udf:" with nothing after it is
                                            ' removed.
                                            If oThingToCheck.Value.IndexOf("udf:") = 0 Then
                                                If oThingToCheck.Value.Length = 4 Then
                                                    oFields.RemoveChild(oField)
                                                    nFieldCount = nFieldCount - 1
                                                    nC = nC - 1
                                                Else
                                                    ' Each set is filled only after a ContainsKey test,
                                                    ' because Dictionary.Add throws on a duplicate key.
                                                    If Not oUDFs.ContainsKey(oThingToCheck.Value) Then
                                                        oUDFs.Add(oThingToCheck.Value, "")
                                                    End If
                                                End If
                                            ElseIf oThingToCheck.Value.IndexOf("udf:", 1, StringComparison.CurrentCultureIgnoreCase) > 0 Then
                                                Dim bIsOK = False
                                                ' Stripping one bracket kind and comparing lengths
                                                ' compares their counts, so this needs as many [ as
                                                ' ] and as many ( as ).
                                                If oThingToCheck.Value.Replace("[", "").Length = oThingToCheck.Value.Replace("]", "").Length And oThingToCheck.Value.Replace("(", "").Length = oThingToCheck.Value.Replace(")", "").Length Then
                                                    bIsOK = True
                                                End If
                                                If bIsOK Then

                                                    Dim sUDFName As String

                                                    ' The name runs from the first udf: up to the first
                                                    ' ), comma, space or operator, with quotes removed.
                                                    ' For iif(udf:Amt > 5, 'a', 'b') the text from udf:
                                                    ' is "udf:amt > 5, 'a', 'b')"; the ) cut gives
                                                    ' "udf:amt > 5, 'a', 'b'", the comma cut gives
                                                    ' "udf:amt > 5", and the space cut gives "udf:amt".
                                                    ' Only the first udf: in the value is taken.
                                                    sUDFName = oThingToCheck.Value.ToLower
                                                    sUDFName = sUDFName.Substring(sUDFName.IndexOf("udf:"))
                                                    If sUDFName.IndexOf(")") > -1 Then
                                                        sUDFName = sUDFName.Substring(0, sUDFName.IndexOf(")"))
                                                    End If
                                                    If sUDFName.IndexOf(",") > -1 Then
                                                        sUDFName = sUDFName.Substring(0, sUDFName.IndexOf(","))
                                                    End If
                                                    ' Removes the typographic quote characters listed,
                                                    ' and then plain single and double quotes, that can
                                                    ' wrap a name in the expression.
                                                    sUDFName = sUDFName.Replace(ChrW(8216), "")
                                                    sUDFName = sUDFName.Replace(ChrW(8217), "")
                                                    sUDFName = sUDFName.Replace(ChrW(8219), "")
                                                    sUDFName = sUDFName.Replace(ChrW(8220), "")
                                                    sUDFName = sUDFName.Replace("'", "")
                                                    sUDFName = sUDFName.Replace(ChrW(34), "")

                                                    If sUDFName.IndexOf(" ") > -1 Then
                                                        sUDFName = sUDFName.Substring(0, sUDFName.IndexOf(" "))
                                                    End If
                                                    If sUDFName.IndexOf("*") > -1 Then
                                                        sUDFName = sUDFName.Substring(0, sUDFName.IndexOf("*"))
                                                    End If
                                                    If sUDFName.IndexOf("/") > -1 Then
                                                        sUDFName = sUDFName.Substring(0, sUDFName.IndexOf("/"))
                                                    End If
                                                    If sUDFName.IndexOf("+") > -1 Then
                                                        sUDFName = sUDFName.Substring(0, sUDFName.IndexOf("+"))
                                                    End If
                                                    If sUDFName.IndexOf("-") > -1 Then
                                                        sUDFName = sUDFName.Substring(0, sUDFName.IndexOf("-"))
                                                    End If
                                                    If sUDFName.IndexOf(">") > -1 Then
                                                        sUDFName = sUDFName.Substring(0, sUDFName.IndexOf(">"))
                                                    End If
                                                    If sUDFName.IndexOf("<") > -1 Then
                                                        sUDFName = sUDFName.Substring(0, sUDFName.IndexOf("<"))
                                                    End If

                                                    If Not oUDFs.ContainsKey(sUDFName) Then
                                                        oUDFs.Add(sUDFName, "")
                                                    End If
                                                Else
                                                    ' Unbalanced square or round brackets drop the
                                                    ' field, and no name is recorded for it.
                                                    oFields.RemoveChild(oField)
                                                    nFieldCount = nFieldCount - 1
                                                    nC = nC - 1
                                                End If
                                            ElseIf oThingToCheck.Value.IndexOf("udf(", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                                                Dim sNewString As String = oThingToCheck.Value
                                                While sNewString.IndexOf("udf(", 0, StringComparison.CurrentCultureIgnoreCase) > -1
                                                    sNewString = sNewString.Substring(sNewString.IndexOf("udf(", 0, StringComparison.CurrentCultureIgnoreCase) + 5)
                                                    If sNewString.IndexOf(")") < 0 Then
                                                        Exit While
                                                    End If
                                                    Dim sUDFName As String = "udf:" + sNewString.Substring(0, sNewString.IndexOf(")") - 1)
                                                    If Not oUDFs.ContainsKey(sUDFName.ToLower) Then
                                                        oUDFs.Add(sUDFName.ToLower, "")
                                                    End If
                                                End While
                                            ElseIf oThingToCheck.Value.IndexOf("aud:", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Or oThingToCheck.Value.IndexOf("aus:", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                                                Dim sPartToCheck As String = oThingToCheck.Value.ToLower
                                                Dim sPartToUse As String = String.Empty
                                                Dim nP As Integer = -1
                                                Dim nAusPos As Integer = -1
                                                Dim nAudPos As Integer = -1
                                                nAusPos = sPartToCheck.IndexOf("aus:")
                                                nAudPos = sPartToCheck.IndexOf("aud:")
                                                While nAudPos > -1 Or nAusPos > -1
                                                    If nAudPos < 0 Then
                                                        sPartToCheck = sPartToCheck.Substring(nAusPos)
                                                    Else
                                                        If nAusPos < 0 Then
                                                            sPartToCheck = sPartToCheck.Substring(nAudPos)
                                                        Else
                                                            If nAudPos < nAusPos Then
                                                                sPartToCheck = sPartToCheck.Substring(nAudPos)
                                                            Else
                                                                sPartToCheck = sPartToCheck.Substring(nAusPos)
                                                            End If
                                                        End If
                                                    End If
                                                    ' The scan starts at the first # if there is one
                                                    ' before the next reference, otherwise at the start
                                                    ' of the reference. The four
                                                    ' prefix characters are never terminators, so at
                                                    ' least four characters are consumed and the loop
                                                    ' always moves forward.
                                                    nP = sPartToCheck.IndexOf("#")
                                                    Dim nNextAus As Integer = sPartToCheck.IndexOf("aus:", 4)
                                                    Dim nNextAud As Integer = sPartToCheck.IndexOf("aud:", 4)
                                                    If nP = -1 OrElse (nNextAus > -1 AndAlso nP > nNextAus) OrElse (nNextAud > -1 AndAlso nP > nNextAud) Then
                                                        nP = 0
                                                    End If
                                                    ' The scan stops at the first terminator. Because it
                                                    ' starts at the #, a name with a space before its
                                                    ' number stays whole: "aud:client name#02 + x"
                                                    ' yields "aud:client name#02".
                                                    While nP < sPartToCheck.Length
                                                        Dim sThing As String = sPartToCheck.Substring(nP, 1)
                                                        Select Case sThing
                                                            Case "+", "-", "*", "/", "\", " ", ",", ")", "@"
                                                                Exit While
                                                        End Select
                                                        nP = nP + 1
                                                    End While
                                                    ' A reference with no number gets #00, so the key
                                                    ' always carries a number for ProcessAUDs to split
                                                    ' off.
                                                    sPartToUse = sPartToCheck.Substring(0, nP)
                                                    If sPartToUse.Length > 0 Then
                                                        If sPartToUse.IndexOf("#") < 0 Then
                                                            sPartToUse = sPartToUse & "#00"
                                                        End If
                                                    End If
                                                    ' Whatever follows the terminator becomes the text
                                                    ' for the next search. When the reference ran to the
                                                    ' end, the copy is emptied and the loop ends.
                                                    If nP < sPartToCheck.Length Then
                                                        sPartToCheck = sPartToCheck.Substring(nP)
                                                    Else
                                                        sPartToCheck = String.Empty
                                                    End If
                                                    sPartToUse = sPartToUse.Replace(ChrW(8216), "")
                                                    sPartToUse = sPartToUse.Replace(ChrW(8217), "")
                                                    sPartToUse = sPartToUse.Replace(ChrW(8219), "")
                                                    sPartToUse = sPartToUse.Replace(ChrW(8220), "")
                                                    sPartToUse = sPartToUse.Replace("'", "")
                                                    sPartToUse = sPartToUse.Replace(ChrW(34), "")

                                                    If Not oAUDs.ContainsKey(sPartToUse) Then
                                                        oAUDs.Add(sPartToUse, "")
                                                    End If
                                                    nAusPos = sPartToCheck.IndexOf("aus:")
                                                    nAudPos = sPartToCheck.IndexOf("aud:")
                                                End While

                                            ElseIf oThingToCheck.Value.IndexOf(":") <> 3 Then
                                                If oThingToCheck.Value.IndexOf("date:", 0, StringComparison.InvariantCultureIgnoreCase) <> 0 Then
                                                    If oThingToCheck.Value.IndexOf(">", 0) > -1 Then
                                                        Dim sChas As String = oThingToCheck.Value.Substring(oThingToCheck.Value.IndexOf(">", 0) + 1)
                                                        If sChas.IndexOf(":") = 3 Then
                                                            If sChas.Substring(0, 1).ToLower < "a" Then
                                                                oFields.RemoveChild(oField)
                                                                nFieldCount = nFieldCount - 1
                                                                nC = nC - 1
                                                            ElseIf sChas.Substring(0, 1).ToLower > "z" Then
                                                                oFields.RemoveChild(oField)
                                                                nFieldCount = nFieldCount - 1
                                                                nC = nC - 1
                                                            End If
                                                        Else
                                                            oFields.RemoveChild(oField)
                                                            nFieldCount = nFieldCount - 1
                                                            nC = nC - 1
                                                        End If

                                                    Else
                                                        oFields.RemoveChild(oField)
                                                        nFieldCount = nFieldCount - 1
                                                        nC = nC - 1
                                                    End If
                                                End If
                                            Else
                                                If oThingToCheck.Value.Substring(0, 1).ToLower < "a" Then
                                                    oFields.RemoveChild(oField)
                                                    nFieldCount = nFieldCount - 1
                                                    nC = nC - 1
                                                ElseIf oThingToCheck.Value.Substring(0, 1).ToLower > "z" Then
                                                    oFields.RemoveChild(oField)
                                                    nFieldCount = nFieldCount - 1
                                                    nC = nC - 1
                                                Else
                                                    If oThingToCheck.Value.Length = 4 Then
                                                        oFields.RemoveChild(oField)
                                                        nFieldCount = nFieldCount - 1
                                                        nC = nC - 1
                                                    End If
                                                End If
                                            End If
                                            ' Reached by every field that passed the first four
                                            ' tests. Branches that removed a field subtracted one
                                            ' from nC first, so the index stays on the field that
                                            ' slid into that slot.
                                            nC = nC + 1
                                        End If
                                    End If
                                End If
                            End If
                        End While
                    End If
                End If

            End If

        Next
        ' The missing-fields check runs once, after every entry has been walked, and receives the
        ' XML of all entries, including duplicates.
        If Not bIterative Then
            Dim bDone As Boolean = True
            RaiseEvent CheckForMissingFields(oOwnerWindow, oXMLs, bDone)
        End If

        ' In iterative mode udf: names are collected but not prompted for; aud:/aus: references
        ' are prompted for in both modes.
        If Not bDontPrompt Then
            If Not bIterative Then
                ProcessUDFs(oUDFs, nActionID, sCaseCode)
            End If
            ProcessAUDs(oAUDs, nActionID, sCaseCode)
        End If

    End Sub

    ''' <summary>
    ''' Tracks nesting of {}, () and [] while ignoring everything between single quotes, and returns
    ''' true when the three counters sum to zero; null or empty input counts as balanced. For
    ''' udf:x('(') the quoted ( is skipped and the outer pair balances, giving true; for f(x the
    ''' result is false.
    ''' </summary>
    Private Shared Function StringIsOkAfterIgnoringEmbeddedStrings(sOriginal As String) As Boolean
        Dim bRetVal As Boolean
        If String.IsNullOrEmpty(sOriginal) Then
            bRetVal = True
        Else
            Dim bInsideString = False
            Dim nCurlyBraces As Integer = 0
            Dim nParenthesis As Integer = 0
            Dim nSquareBrackets As Integer = 0

            For i As Integer = 0 To sOriginal.Length - 1

                Dim oCharToCheck As Char = sOriginal.Substring(i, 1)

                ' The quote toggles before the Select, so after an unmatched quote the rest of the
                ' string is not counted.
                If oCharToCheck = "'" Then
                    bInsideString = Not bInsideString
                End If

                If Not bInsideString Then
                    Select Case oCharToCheck
                        Case "{"c
                            nCurlyBraces = nCurlyBraces + 1
                        Case "}"c
                            nCurlyBraces = nCurlyBraces - 1
                        Case "("c
                            nParenthesis = nParenthesis + 1
                        Case ")"c
                            nParenthesis = nParenthesis - 1
                        Case "["c
                            nSquareBrackets = nSquareBrackets + 1
                        Case "]"c
                            nSquareBrackets = nSquareBrackets - 1
                    End Select
                End If

            Next
            ' Only the total of the three counters is tested, not each counter on its own.
            bRetVal = ((nCurlyBraces + nParenthesis + nSquareBrackets) = 0)
        End If

        Return bRetVal
    End Function

    ''' <summary>
    ''' Builds a request of the form &lt;UDFS case="..."&gt;&lt;UDF name="..."/&gt;&lt;/UDFS&gt;
    ''' from the collected keys and passes it to PromptForMissingUDFs; the dictionary values are not
    ''' read. For the key udf:clientname the element gets name="clientname".
    ''' </summary>
    Public Shared Sub ProcessUDFs(oUDFs As Dictionary(Of String, String), nActionID As Integer, sCaseCode As String)

        Dim oDoc As New XmlDocument
        Dim oElm As XmlElement
        oElm = oDoc.CreateElement("UDFS")
        oDoc.AppendChild(oElm)
        Dim oAttr As XmlAttribute
        oAttr = oDoc.CreateAttribute("case")
        oAttr.Value = sCaseCode
        oElm.Attributes.SetNamedItem(oAttr)
        For Each K As KeyValuePair(Of String, String) In oUDFs
            Dim nIsThere As Integer
            Dim oSubElm As XmlElement
            Dim sUDFType As String = Nothing
            nIsThere = K.Key.IndexOf(":")
            ' Keys without a colon add nothing. A key with a colon always adds a UDF element, but
            ' the name attribute is written only when the prefix, upper-cased, is UDF:.
            If nIsThere > -1 Then
                oSubElm = oDoc.CreateElement("UDF")
                oElm.AppendChild(oSubElm)
                sUDFType = K.Key.Substring(0, nIsThere + 1).ToUpper
                If sUDFType = "UDF:" Then
                    Dim sUDFName As String
                    sUDFName = K.Key.Substring(nIsThere + 1)
                    oAttr = oDoc.CreateAttribute("name")
                    oAttr.Value = sUDFName
                    oSubElm.Attributes.SetNamedItem(oAttr)
                End If
            End If
        Next
        PromptForMissingUDFs(oDoc)

    End Sub
    ''' <summary>
    ''' Same shape for references: &lt;AUDS case="..."&gt; holds one &lt;AUD name type number/&gt;
    ''' per key, and PromptForMissingAUDs then queries and prompts. A key is split at the first .
    ''' into name and type, and the type is split at # into type and number, so "aud:client.name#02"
    ''' gives name client, type name and number 02.
    ''' </summary>
    Public Shared Sub ProcessAUDs(oAUDs As Dictionary(Of String, String), nActionID As Integer, sCaseCode As String)

        Dim oDoc As New XmlDocument
        Dim oElm As XmlElement
        oElm = oDoc.CreateElement("AUDS")
        oDoc.AppendChild(oElm)
        Dim oAttr As XmlAttribute
        oAttr = oDoc.CreateAttribute("case")
        oAttr.Value = sCaseCode
        oElm.Attributes.SetNamedItem(oAttr)
        For Each K As KeyValuePair(Of String, String) In oAUDs
            Dim nIsThere As Integer
            Dim oSubElm As XmlElement
            Dim sAUDType As String = Nothing
            nIsThere = K.Key.IndexOf(":")
            If nIsThere > -1 Then
                oSubElm = oDoc.CreateElement("AUD")
                oElm.AppendChild(oSubElm)
                sAUDType = K.Key.Substring(0, nIsThere + 1).ToUpper
                If sAUDType = "AUD:" Or sAUDType = "AUS:" Then
                    Dim sAUDName As String = String.Empty
                    Dim sAUDTypeName As String = String.Empty
                    Dim sAUDNumber As String = String.Empty
                    sAUDName = K.Key.Substring(nIsThere + 1)
                    If sAUDName.IndexOf(".") > -1 Then
                        sAUDTypeName = sAUDName.Substring(sAUDName.IndexOf(".") + 1)
                        sAUDName = sAUDName.Substring(0, sAUDName.IndexOf("."))
                    End If
                    ' Without a # the number defaults to 01. A key without a . leaves the type
                    ' empty, so "aud:client#02" keeps "client#02" as the name and gets number 01.
                    If sAUDTypeName.IndexOf("#") > -1 Then
                        sAUDNumber = sAUDTypeName.Substring(sAUDTypeName.IndexOf("#") + 1)
                        sAUDTypeName = sAUDTypeName.Substring(0, sAUDTypeName.IndexOf("#"))
                    Else
                        sAUDNumber = "01"
                    End If
                    ' Only the first two characters of the number are kept, so #123 becomes 12.
                    If sAUDNumber.Length > 2 Then
                        sAUDNumber = sAUDNumber.Substring(0, 2)
                    End If
                    Dim nTemp As Integer
                    ' A number that does not parse as an integer takes the element out of the
                    ' request; the attributes set below then go only onto the detached element.
                    If Integer.TryParse(sAUDNumber, nTemp) Then

                    Else
                        oElm.RemoveChild(oSubElm)
                    End If
                    oAttr = oDoc.CreateAttribute("name")
                    oAttr.Value = sAUDName
                    oSubElm.Attributes.SetNamedItem(oAttr)
                    oAttr = oDoc.CreateAttribute("type")
                    oAttr.Value = sAUDTypeName
                    oSubElm.Attributes.SetNamedItem(oAttr)
                    oAttr = oDoc.CreateAttribute("number")
                    oAttr.Value = sAUDNumber
                    oSubElm.Attributes.SetNamedItem(oAttr)
                End If
            End If
        Next
        PromptForMissingAUDs(oDoc)

    End Sub
    ''' <summary>
    ''' For each included entry, in list order, it takes a folder from CreateATempFolder, copies
    ''' TempFile there under a name built from Name and TempFile's extension, and records both paths
    ''' on the entry. It then calls InsertFieldNames with the shared parser. Progress events bracket
    ''' the loop.
    ''' </summary>
    Private Shared Sub InsertUDFsForDocumentsToGenerate(oList As List(Of DocumentToGenerate), oParser As UDFParsing)

        Dim oCheckedDocs As New Dictionary(Of String, DocumentToGenerate)
        Dim oUDFs As New Dictionary(Of String, String)
        RaiseEvent ShowGenProgress()
        Dim nTotal, nDone As Integer
        nTotal = 0
        nDone = 0
        ' A first pass counts the included entries so that ChangeGenProgress can report a fixed
        ' total, for example 1 of 3, 2 of 3, 3 of 3.
        For Each DTG_Loop As DocumentToGenerate In oList
            If DTG_Loop.IncludeDocument Then
                nTotal = nTotal + 1
            End If
        Next
        For Each oDTG As DocumentToGenerate In oList
            If oDTG.IncludeDocument Then
                nDone = nDone + 1
                RaiseEvent ChangeGenProgress(nDone, nTotal)
                oDTG.TempGenLocation = CreateATempFolder(False)
                ' MakeFilePathEvenSafer is applied to Name only; the extension comes from
                ' TempFile, so a TempFile ending in .docx keeps .docx.
                oDTG.TempGenFile = System.IO.Path.Combine(oDTG.TempGenLocation, MakeFilePathEvenSafer(oDTG.Name) & System.IO.Path.GetExtension(oDTG.TempFile))
                GarlaZo.NetworkSecurity.FileCopy(oDTG.TempFile, oDTG.TempGenFile)
                InsertFieldNames(oDTG, oParser)
            End If
        Next
        RaiseEvent CloseGenProgress()

    End Sub


    ''' <summary>
    ''' Fills parser items whose key starts with lower-case sys: and whose value is still empty. It
    ''' raises DoSysFunction with the key and stores what sSYS holds afterwards. Items that already
    ''' have a value are not asked again.
    ''' </summary>
    Private Shared Sub ProcessSYSFunctions(oOwner As Window, oParser As UDFParsing)
        Dim sSYS As String = String.Empty
        For Each sKey As String In oParser.ParseItems.Keys
            ' Reset on each pass so that a key whose handler sets nothing stores an empty string
            ' rather than the previous key's result.
            sSYS = String.Empty
            If sKey.IndexOf("sys:") = 0 Then
                Dim oItem As UDFParseItem
                oItem = oParser.ParseItems(sKey)
                If String.IsNullOrEmpty(oItem.sValue) Then
                    RaiseEvent DoSysFunction(oOwner, sKey, sSYS)
                    oItem.sValue = sSYS
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends the UDFS request to the GetMissingOrMustPromptUDFs query and raises
    ''' PromptForMissingUDF with each returned row's FIELDNAME. Any exception from the query is
    ''' swallowed, which leaves no data set and so no prompt.
    ''' </summary>
    Public Shared Sub PromptForMissingUDFs(oXML As XmlDocument)


        Dim odsMissing As DataSet = Nothing
        Try
            ' The request goes over as the XML text of the whole document.
            odsMissing = DBCode.FillDataSetWithoutTransaction("GetMissingOrMustPromptUDFs", oXML.OuterXml)
        Catch ex As Exception

        End Try
        If Not odsMissing Is Nothing Then
            If Not odsMissing.Tables Is Nothing Then
                If Not odsMissing.Tables.Count = 0 Then
                    If Not odsMissing.Tables(0).Rows Is Nothing Then
                        If Not odsMissing.Tables(0).Rows.Count = 0 Then

                            ' With RepeatAfterListChange set, the user must first confirm. Cancel
                            ' is the default button and sets HardCancelC without any prompt. When
                            ' the flag is false, AndAlso skips the message box and the rows are
                            ' prompted directly.
                            If RepeatAfterListChange AndAlso MsgBox("The document(s) you are generating require you to" & vbCrLf &
                                      "select individuals or items from a list." & vbCrLf &
                                      vbCrLf &
                                      "The program prompted you to enter such data." & vbCrLf &
                                      vbCrLf &
                                      "The Generation cannot complete until all the required" & vbCrLf &
                                      "information has been entered.",
                                  MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Information, "Please select required items") = MsgBoxResult.Cancel Then
                                HardCancelC = True
                            Else

                                For Each oItem As DataRow In odsMissing.Tables(0).Rows

                                    Dim bCancel As Boolean = False
                                    ' A handler that sets bCancel stops the remaining prompts and
                                    ' sets HardCancelC.
                                    RaiseEvent PromptForMissingUDF(CStr(oItem.Item("FIELDNAME")), bCancel)

                                    If bCancel Then
                                        HardCancelC = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Disposes the data set whenever the query produced one, including when no rows came back;
        ' errors here are ignored.
        Try
            If Not odsMissing Is Nothing Then
                odsMissing.Dispose()
            End If
        Catch ex As Exception

        End Try
        Try
            odsMissing = Nothing
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Mirrors PromptForMissingUDFs for the AUDS request, passing each row's FIELDNAME, FIELDTYPE
    ''' and FIELDNUMBER. The event has no cancel argument, so once past the confirmation box every
    ''' returned row is prompted.
    ''' </summary>
    Public Shared Sub PromptForMissingAUDs(oXML As XmlDocument)


        Dim odsMissing As DataSet = Nothing
        Try
            odsMissing = DBCode.FillDataSetWithoutTransaction("GetMissingOrMustPromptAUDs", oXML.OuterXml)
        Catch ex As Exception

        End Try

        If Not odsMissing Is Nothing Then
            If Not odsMissing.Tables Is Nothing Then
                If Not odsMissing.Tables.Count = 0 Then
                    If Not odsMissing.Tables(0).Rows Is Nothing Then
                        If Not odsMissing.Tables(0).Rows.Count = 0 Then

                            If RepeatAfterListChange AndAlso MsgBox("The document(s) you are generating require you to" & vbCrLf &
                                       "select individuals or items from a list." & vbCrLf &
                                       vbCrLf &
                                       "The program prompted you to enter such data." & vbCrLf &
                                       vbCrLf &
                                       "The Generation cannot complete until all the required" & vbCrLf &
                                       "information has been entered.",
                                   MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Information, "Please select required items") = MsgBoxResult.Cancel Then
                                HardCancelC = True
                            Else

                                For Each oItem As DataRow In odsMissing.Tables(0).Rows

                                    RaiseEvent PromptForMissingAUD(CStr(oItem.Item("FIELDNAME")), CStr(oItem.Item("FIELDTYPE")), CInt(oItem.Item("FIELDNUMBER")))
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Try
            If Not odsMissing Is Nothing Then
                odsMissing.Dispose()
            End If
        Catch ex As Exception

        End Try
        Try
            odsMissing = Nothing
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The Friend Raise methods from here on let other code in the assembly fire this class's
    ''' shared events, which Visual Basic allows to be raised only inside the declaring class. The
    ''' two ByRef parameters are handed straight to the event.
    ''' </summary>
    Friend Shared Sub RaiseMaintainCaseAssociates(oOwner As Window, sAssociateType As String, nForceNewConnum As Integer, ByRef NewAssociateCode As String, ByRef NewAssociateType As String)
        RaiseEvent MaintainCaseAssociates(oOwner, sAssociateType, nForceNewConnum, NewAssociateCode, NewAssociateType)
    End Sub
    Friend Shared Sub RaiseEditCaseAssociate(oOwner As Window, sNameCode As String, sAssociateType As String, nSeq As Integer)
        RaiseEvent EditCaseAssociate(oOwner, sNameCode, sAssociateType, nSeq)
    End Sub

    ''' <summary>
    ''' Passes the contact code and every contact detail field to EditClientContact unchanged and in
    ''' the same order.
    ''' </summary>
    Friend Shared Sub RaiseEditClientContact(oOwner As Window,
                                             ContactCode As String,
                                             OtherContactDetailsInitials As String,
                                             OtherContactDetailsFullName As String,
                                             OtherContactDetailsHomePhone As String,
                                             OtherContactDetailsFWorkPhone As String,
                                             OtherContactDetailsMobile As String,
                                             OtherContactDetailsFirstName As String,
                                             OtherContactDetailsSurname As String,
                                             OtherContactDetailsSalutation As String,
                                             OtherContactDetailsPPSNumber As String,
                                             OtherContactDetailsTitle As String,
                                             OtherContactDetailsAddress As String,
                                             OtherContactDetailsEamilAddress As String,
                                             OtherContactDetailsDOB As String,
                                             OtherContactDetailsMarriageDate As String,
                                             OtherContactDetailsOccupation As String,
                                             OtherContactDetailsDateofDeath As String,
                                             OtherContactDetailsMaritalStatus As String,
                                             OtherContactDetailsFaxNumber As String,
                                             OtherContactDetailsPostalCode As String,
                                             OtherContactDetailsCounty As String,
                                             OtherContactDetailsClientNumber As String)

        RaiseEvent EditClientContact(oOwner, ContactCode, OtherContactDetailsInitials, OtherContactDetailsFullName, OtherContactDetailsHomePhone, OtherContactDetailsFWorkPhone, OtherContactDetailsMobile, OtherContactDetailsFirstName, OtherContactDetailsSurname, OtherContactDetailsSalutation, OtherContactDetailsPPSNumber, OtherContactDetailsTitle, OtherContactDetailsAddress, OtherContactDetailsEamilAddress, OtherContactDetailsDOB, OtherContactDetailsMarriageDate, OtherContactDetailsOccupation, OtherContactDetailsDateofDeath, OtherContactDetailsMaritalStatus, OtherContactDetailsFaxNumber, OtherContactDetailsPostalCode, OtherContactDetailsCounty, OtherContactDetailsClientNumber)
    End Sub
    Friend Shared Sub RaiseMaintainClientContacts(oOwner As Window)
        RaiseEvent MaintainClientContacts(oOwner)
    End Sub

    Friend Shared Sub RaiseMaintainPopupParagraphs(oOwner As Window)
        RaiseEvent MaintainPopupParagraphs(oOwner)
    End Sub
    ''' <summary>
    ''' The entry is passed to the LaunchPrecedent event, and the next method passes it to
    ''' FetchPrecedent.
    ''' </summary>
    Friend Shared Sub RaiseLaunchDocument(oDTG As DocumentToGenerate)
        RaiseEvent LaunchPrecedent(oDTG)
    End Sub
    Friend Shared Sub RaiseFetchDocument(oDTG As DocumentToGenerate)
        RaiseEvent FetchPrecedent(oDTG)
    End Sub

    ''' <summary>
    ''' Raises StartDocAssist only when MyAuthorisations is set and grants CanDocumentAssists; with
    ''' no authorisations nothing happens.
    ''' </summary>
    Friend Shared Sub RaiseStartDocAssist()
        Dim oAuths As HandlerAuthorisations = Nothing

        oAuths = TellaNo.MyAuthorisations
        If Not oAuths Is Nothing Then

            If oAuths.CanDocumentAssists Then
                RaiseEvent StartDocAssist()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the current process name cut at its first dot, so "Tool.Test" gives "Tool"; a name
    ''' without a dot is returned whole.
    ''' </summary>
    Public Shared Function GetMyRunName() As String

        GetMyRunName = System.Diagnostics.Process.GetCurrentProcess().ProcessName
        Dim nPoint As Integer = GetMyRunName.IndexOf(".")

        If nPoint > -1 Then
            GetMyRunName = GetMyRunName.Substring(0, nPoint)
        End If

    End Function

End Class
