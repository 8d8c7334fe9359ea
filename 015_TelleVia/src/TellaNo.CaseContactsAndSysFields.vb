' Expands and prepares queued documents before they are generated.
' ProcessCaseContactsForDocumentsToGenerate scans each document's lcn: fields: list-style actions
' (@, @& @r, optionally with ?) get a SubFields block of per-contact fields, numeric actions are
' remembered, and documents holding ?? or 99 fields are cloned once per chosen case contact with
' those ids rewritten to the contact's number. ProcessSYSFieldsForDocumentsToGenerate sorts sys:
' fields into popup entries, parsed sys:run entries and plain keys, then hands them to
' ProcessSYSFields, which shows each popup dialog in turn. A cancelled contact dialog reaches the
' caller as an empty returned list, and a cancelled popup as a Nothing popup list. Several
' overloads only forward with a default False flag.
Imports System.Xml
Imports System.Linq

Partial Public Class TellaNo

    ''' <summary>
    ''' Returns a new list in input order: documents without a ?? or 99 field pass through, and each
    ''' other document is replaced by one result per chosen contact. The field XML of the input
    ''' documents is edited in place along the way. Returns an empty list when oList is empty, or as
    ''' soon as a contact choice is cancelled, comes back empty, or is unavailable, so callers can
    ''' treat an empty result as an abort.
    ''' </summary>
    Private Shared Function ProcessCaseContactsForDocumentsToGenerate(ByVal sCaseCode As String, ByVal oOwner As System.Windows.Window, ByVal oList As List(Of DocumentToGenerate), ByVal bDontPrompt As Boolean) As List(Of DocumentToGenerate)

        Dim oListFinal As New List(Of DocumentToGenerate) ' to store and return as final list after swapping out Contact-specific docs.

        ' Keyed by the document's Document value, so a document queued more than once reuses the
        ' first contact choice instead of prompting again.
        Dim listAltContacts As New Dictionary(Of String, List(Of ClientContact)) ' don't want to do prompting directly in this function so save work in an evolving list.
        ' Integer keys from KeyedListClients; a numeric field suffix whose value is already a key
        ' here is not added to listSFContacts.
        Dim keyedContacts As Dictionary(Of Integer, ClientContact) = ClientContact.KeyedListClients(sCaseCode)
        ' Numeric suffixes such as "05" that are not keys of keyedContacts, mapped to their
        ' integer value and collected across all documents processed so far; during cloning, lcn
        ' fields with these suffixes are rewritten to the current contact as well.
        Dim listSFContacts As New Dictionary(Of String, Integer)

        For Each item In oList

            Dim hasContactSpecificField As Boolean = False
            Dim contactSpecificField As String = String.Empty
            Dim sActionFound As String

            ' The node list is copied with ToList so that removing the current node from Fields
            ' further down does not disturb the iteration.
            For Each node As XmlNode In item.Fields.SelectNodes("Fields/Field").Cast(Of XmlNode)().ToList()
                Dim idAttribute As XmlAttribute
                idAttribute = node.Attributes.GetNamedItem("id")
                ' An id counts as an lcn field when it starts with "lcn:" or contains ">lcn:"
                ' anywhere; sRawField is the text after that marker, e.g. "x>lcn:Name#??" gives
                ' "Name#??".
                If idAttribute.Value.IndexOf("lcn:") = 0 Or idAttribute.Value.IndexOf(">lcn:") > -1 Then
                    Dim sRawField As String = String.Empty
                    If idAttribute.Value.IndexOf("lcn:") = 0 Then
                        sRawField = idAttribute.Value.Substring(4)
                    Else
                        sRawField = idAttribute.Value.Substring(idAttribute.Value.IndexOf(">lcn:") + 5)
                    End If
                    ' Ids without "#" carry no action and are left alone; the action is everything
                    ' after the first "#".
                    If sRawField.IndexOf("#") > -1 Then
                        sActionFound = sRawField.Substring(sRawField.IndexOf("#") + 1)
                        ' Only the last ?? or 99 field seen in a document decides which kind of
                        ' contact choice is made for it below.
                        If sActionFound = "??" Or sActionFound = "99" Then
                            'ignore and deal with below
                            hasContactSpecificField = True
                            contactSpecificField = sActionFound
                        ElseIf sActionFound = "@," Or _
                            sActionFound = "@&" Or _
                            sActionFound.ToLower = "@r" Or _
                            sActionFound = "@,?" Or _
                            sActionFound = "@&?" Or _
                            sActionFound.ToLower = "@r?" Then
                            ' reduce sRawField to get rid of the @x and ? if present.
                            sRawField = sRawField.Substring(0, sRawField.IndexOf("#"))
                            ' The case contact list that the "?" variants narrow down by selection
                            ' and the plain variants use whole.
                            Dim listContacts As List(Of ClientContact) = ClientContact.ListClients(sCaseCode)

                            ' Find out if, and where, a guide already exists in the documenttogenerate.
                            Dim oSubFields As XmlElement = Nothing
                            ' Looks for a Field whose id equals this node's full id and whose
                            ' action attribute already holds the action without "@", lowercased
                            ' (so "@R?" gives "r?"). A match means the field was expanded before,
                            ' so the current node is removed from Fields and skipped. This
                            ' includes the case where the current node itself already carries that
                            ' action.
                            Try
                                ' We have an "@x(?)" field.  is there an sf field already present?
                                Dim sRawFieldSansAction As String = String.Empty
                                Dim sAction As String = String.Empty
                                Dim attrId As XmlAttribute = Nothing
                                Try
                                    attrId = node.Attributes.GetNamedItem("id")
                                    If attrId IsNot Nothing Then
                                        sRawFieldSansAction = attrId.Value
                                        sAction = sActionFound.Substring(1).ToLower
                                    End If
                                Catch
                                End Try


                                ' sAction is empty only if reading the id failed, and then no
                                ' duplicate check is made.
                                If String.IsNullOrEmpty(sAction) = False Then
                                    oSubFields = item.Fields.SelectSingleNode("Fields/Field[@id=""" & sRawFieldSansAction & """][@action=""" & sAction & """]")
                                End If

                                If oSubFields IsNot Nothing Then
                                    item.Fields.SelectSingleNode("Fields").RemoveChild(node)
                                    node = Nothing
                                End If
                            Catch ex As Exception

                            End Try

                            ' Reached only when no already-expanded copy of this field was found.
                            If node IsNot Nothing Then

                                ' Find out now if a "guide" exists in the xml of the document.
                                Dim oFields As XmlNodeList = Nothing
                                Dim guide As XmlElement = Nothing
                                Dim guideAttr As XmlAttribute = Nothing
                                Dim guideSubFields As XmlElement = Nothing
                                Dim existingSF As XmlNode = Nothing

                                Try
                                    ' A guide is the first lcn field whose action is two
                                    ' characters starting with "&", "r" or ",". Since the action
                                    ' written below drops the "@", fields from the "?" variants
                                    ' (such as "&?") qualify, but plain "&" or "," actions do not.
                                    Dim sPath As String = "Fields/Field"
                                    ' Field must be for the On/Off (or +/-) block and must have an action with a SubFields section.
                                    sPath &= "[substring(@id, 1, 4) = ""lcn:""]"
                                    sPath &= "[string-length(@action)=2]"
                                    sPath &= "[substring(@action, 1, 1) = ""&"" or substring(@action, 1, 1) = ""r"" or substring(@action, 1, 1) = "",""]"
                                    oFields = item.Fields.SelectNodes(sPath)
                                    If oFields IsNot Nothing Then
                                        If oFields.Count = 0 Then
                                            oFields = Nothing
                                        Else
                                            ' When a guide exists, its SubFields layout is copied
                                            ' onto this node, with every guide subfield id renamed
                                            ' to this node's base name. An exception anywhere in
                                            ' this block is swallowed, and the node keeps whatever
                                            ' was built so far.
                                            guide = oFields.Item(0)
                                            guideSubFields = guide.SelectSingleNode("SubFields")

                                            ' make new SubFields node for the node
                                            existingSF = item.Fields.CreateElement("SubFields")
                                            ' Appended even when the guide has no SubFields. This
                                            ' leaves an empty SubFields here and stops the
                                            ' contact-based fill further down, because that fill
                                            ' only runs when no SubFields exists.
                                            node.AppendChild(existingSF)
                                            If guideSubFields IsNot Nothing Then
                                                ' step through the subfield of the guide
                                                For Each guideSubField As XmlElement In guideSubFields.SelectNodes("Field")
                                                    ' create Field node
                                                    Dim newField As XmlElement = item.Fields.CreateElement("Field")
                                                    existingSF.AppendChild(newField)

                                                    ' Base name of this node: the lcn prefix is cut,
                                                    ' then the action length plus two for "#@" is cut
                                                    ' from the end. "lcn:Name#@r?" with action "@r?"
                                                    ' loses 4 characters from "Name#@r?", leaving
                                                    ' "Name".
                                                    guideAttr = node.Attributes.GetNamedItem("id")
                                                    Dim sFieldnameRaw As String = guideAttr.Value
                                                    ' trim off the lcn:
                                                    sFieldnameRaw = sFieldnameRaw.Substring(If(sFieldnameRaw.IndexOf("lcn:") = 0, 4, sFieldnameRaw.IndexOf(">lcn:") + 5))
                                                    ' trim off the tailing #xx
                                                    sFieldnameRaw = sFieldnameRaw.Substring(0, sFieldnameRaw.Length - sActionFound.Substring(1).Length - 2) ' need to also strip off the "."

                                                    ' put together data based on guide based on lcn

                                                    guideAttr = guide.Attributes.GetNamedItem("id")
                                                    Dim sFieldNameFromGuide As String = guideAttr.Value
                                                    sFieldNameFromGuide = sFieldNameFromGuide.Substring(4)
                                                    ' The guide's own "#" suffix is cut off. Guide
                                                    ' "lcn:Addr#@&?" gives "Addr", so its subfield
                                                    ' "lcn:Addr.City" becomes "lcn:Name.City" below.
                                                    sFieldNameFromGuide = sFieldNameFromGuide.Substring(0, sFieldNameFromGuide.IndexOf("#")) ' need to also strip off the "."

                                                    ' The part of the guide subfield id after "lcn:" and
                                                    ' the guide base name is kept as the suffix appended
                                                    ' to this node's base name.
                                                    guideAttr = guideSubField.Attributes.GetNamedItem("id")
                                                    Dim sFieldNameFromGuideSubs As String = guideAttr.Value.Substring(4 + sFieldNameFromGuide.Length)
                                                    guideAttr = item.Fields.CreateAttribute("id")
                                                    guideAttr.Value = "lcn:" & sFieldnameRaw & sFieldNameFromGuideSubs
                                                    newField.Attributes.SetNamedItem(guideAttr)
                                                Next
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                    oFields = Nothing
                                End Try

                                ' Records the action on the node without "@" and lowercased,
                                ' keeping any "?" (e.g. "@R?" becomes "r?"). The duplicate check
                                ' above compares against this value when the same XML is processed
                                ' again.
                                idAttribute = item.Fields.CreateAttribute("action")
                                idAttribute.Value = sActionFound.Substring(1).ToLower
                                node.Attributes.SetNamedItem(idAttribute)

                                existingSF = Nothing
                                Try
                                    ' If a SubFields already exists, either from the source XML or
                                    ' from the guide copy above, no contacts are added and no
                                    ' prompt is shown.
                                    existingSF = node.SelectSingleNode("SubFields")
                                Catch
                                End Try

                                ' With bDontPrompt set, list fields without a SubFields get none
                                ' at all, not even the plain all-contact list.
                                If existingSF Is Nothing And Not bDontPrompt Then
                                    ' create new SubFields node for the node
                                    existingSF = item.Fields.CreateElement("SubFields")
                                    node.AppendChild(existingSF)

                                    If (sActionFound = "@,?" Or _
                                            sActionFound = "@&?" Or _
                                            sActionFound.ToLower = "@r?") Then

                                        ' With no case contacts the dialog is skipped, and the
                                        ' loop below adds nothing.
                                        If listContacts.Count > 0 Then
                                            Dim frmMultiSelect As MultiSelectClientContacts = Nothing
                                            Try
                                                ' The second action character (",", "&" or "r"/"R")
                                                ' is passed to the dialog along with the field name
                                                ' stripped of its action.
                                                frmMultiSelect = New MultiSelectClientContacts(listContacts, sActionFound.Substring(1, 1), sRawField, "lcn:")
                                            Catch
                                            End Try
                                            If frmMultiSelect IsNot Nothing Then
                                                frmMultiSelect.Owner = oOwner
                                                frmMultiSelect.ShowDialog()
                                            End If
                                            ' Cancelling the selection abandons the whole run: the
                                            ' caller gets an empty list, not the documents
                                            ' processed so far.
                                            If frmMultiSelect.Cancelled Then
                                                frmMultiSelect = Nothing
                                                Return New List(Of DocumentToGenerate)
                                            End If
                                            frmMultiSelect = Nothing
                                            Dim iListCount As Integer = listContacts.Count
                                            ' Walks backwards so RemoveAt does not shift entries
                                            ' still to be checked; afterwards only contacts with
                                            ' Selected set remain.
                                            For i As Integer = listContacts.Count To 1 Step -1
                                                If Not listContacts.Item(i - 1).Selected Then
                                                    listContacts.RemoveAt(i - 1)
                                                End If
                                            Next
                                        End If
                                        ' Drops the trailing "?" from the local action only; the
                                        ' action attribute written above still keeps it.
                                        sActionFound = sActionFound.Substring(0, 2)
                                    End If

                                    ' One Field per remaining contact, in list order; with no
                                    ' contacts the SubFields stays empty.
                                    For Each Client As ClientContact In listContacts
                                        ' create Field node
                                        Dim newField As XmlElement = item.Fields.CreateElement("Field")
                                        existingSF.AppendChild(newField)
                                        idAttribute = item.Fields.CreateAttribute("id")
                                        If Client.Seq = -1 Then
                                            idAttribute.Value = "lcn:" & sRawField & "#-1"
                                        Else
                                            ' Contact numbers are written as two digits by adding
                                            ' 100 and dropping the first character: Seq 3 gives
                                            ' "103", then "03", so the id becomes "lcn:Name#03".
                                            ' Seq -1 is handled separately because the same
                                            ' formula would give "9".
                                            idAttribute.Value = "lcn:" & sRawField & "#" & (100 + Client.Seq).ToString().Substring(1)
                                        End If
                                        newField.Attributes.SetNamedItem(idAttribute)
                                    Next
                                End If
                            End If
                        Else  ' not a 99, ?? or @x style - may be sf
                            ' Any other action is tried as a number. CInt failures are swallowed
                            ' and leave 0, so text actions and "0" are ignored. "05" becomes 5 and
                            ' is stored under key "05" when 5 is not a key of keyedContacts.
                            Dim iSF As Integer = 0
                            Try
                                iSF = CInt(sActionFound)
                            Catch
                            End Try
                            If iSF <> 0 Then
                                ' see if contact at sf level is already in doc
                                If Not keyedContacts.ContainsKey(iSF) Then
                                    ' see if the dictionary already has same SF key
                                    If Not listSFContacts.ContainsKey(sActionFound) Then
                                        Try
                                            listSFContacts.Add(sActionFound, iSF)
                                        Catch
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Documents with no ?? or 99 field are passed through once, changed only by the
            ' list-field edits above.
            If Not hasContactSpecificField Then
                oListFinal.Add(item)
            Else
                Dim oListForThisDoc As New List(Of DocumentToGenerate)
                oListForThisDoc.Add(item)
                Dim listContacts As List(Of ClientContact) = Nothing
                ' listAltContacts is filled only in the prompting branch, so with bDontPrompt it
                ' has no entries, listContacts stays Nothing, and the method returns an empty list
                ' below.
                If listAltContacts.ContainsKey(item.Document) Or bDontPrompt Then
                    ' use existing logic as is.
                    Try
                        If listAltContacts.ContainsKey(item.Document) Then
                            listContacts = listAltContacts(item.Document)
                        End If
                    Catch
                    End Try
                Else
                    ' Which branch runs depends on the last ?? or 99 field found in the document.
                    If contactSpecificField = "??" Then
                        Dim frmChoose As New SelectClientContactsWindow(sCaseCode, item)
                        frmChoose.Owner = oOwner
                        frmChoose.ShowDialog()
                        ' A cancelled window that sets Skip stores a single empty contact with Seq
                        ' -1, so the document is still generated once with its fields pointed at
                        ' "#-1". A cancel without Skip, or an empty selection, leaves listContacts
                        ' Nothing.
                        If Not frmChoose.Cancelled Then
                            If frmChoose.SelectedClientContacts IsNot Nothing Then
                                If frmChoose.SelectedClientContacts.Count <> 0 Then
                                    listContacts = frmChoose.SelectedClientContacts
                                    listAltContacts.Add(item.Document, listContacts)
                                End If
                            End If
                        ElseIf frmChoose.Skip Then
                            ' add an entry for a listcontacts that contains only one empty clientcontact w/ seq of -1
                            listContacts = New List(Of ClientContact)
                            listContacts.Add(New ClientContact)
                            listContacts(0).Seq = -1
                            listAltContacts.Add(item.Document, listContacts)
                        End If
                        frmChoose = Nothing
                    ElseIf contactSpecificField = "99" Then
                        ' 99 takes every case contact without asking.
                        listContacts = ClientContact.ListClients(sCaseCode)
                        listAltContacts.Add(item.Document, listContacts)
                    End If
                End If

                ' No contact list abandons the whole run: an empty list is returned, dropping
                ' documents already collected in oListFinal.
                If listContacts Is Nothing Then
                    Return New List(Of DocumentToGenerate)
                Else
                    If listContacts IsNot Nothing Then

                        Dim oListWithRS As New List(Of DocumentToGenerate)
                        For Each tmpDtG As DocumentToGenerate In oListForThisDoc
                            oListWithRS.Add(tmpDtG)
                        Next

                        oListForThisDoc = New List(Of DocumentToGenerate)

                        ' Each contact yields one result from tmpDtG.Clone(), and the rename and
                        ' id rewrite below are applied to that result.
                        For Each tmpDtG As DocumentToGenerate In oListWithRS
                            For Each contact As ClientContact In listContacts
                                Dim tmpClonedDtg As DocumentToGenerate = tmpDtG.Clone()
                                ' run renamer sub here
                                If listContacts.Count > 1 Then
                                    ' The name gets the contact number only when there are several
                                    ' contacts, e.g. "Letter Contact 2". A single contact,
                                    ' including the Seq -1 placeholder, keeps the original name.
                                    tmpClonedDtg.Name = tmpDtG.Name & " Contact " & contact.Seq.ToString
                                End If
                                ' then switcheroo for the lcn substitution.
                                For Each node As XmlNode In tmpClonedDtg.Fields.SelectNodes("Fields/Field")
                                    Dim idAttribute As XmlAttribute
                                    idAttribute = node.Attributes.GetNamedItem("id")
                                    If idAttribute.Value.IndexOf("lcn:") = 0 Or idAttribute.Value.IndexOf(">lcn:") > -1 Then
                                        Dim sRawField As String = String.Empty
                                        If idAttribute.Value.IndexOf("lcn:") = 0 Then
                                            sRawField = idAttribute.Value.Substring(4)
                                        Else
                                            sRawField = idAttribute.Value.Substring(idAttribute.Value.IndexOf(">lcn:") + 5)
                                        End If
                                        If sRawField.IndexOf("#") > -1 Then
                                            sActionFound = sRawField.Substring(sRawField.IndexOf("#") + 1)
                                            ' The fields rewritten are the ?? and 99 fields plus
                                            ' any numeric suffix collected in listSFContacts so
                                            ' far. List-style fields, and numeric suffixes that
                                            ' match keyedContacts, keep their ids.
                                            If sActionFound = "??" Or sActionFound = "99" Or listSFContacts.ContainsKey(sActionFound) Then
                                                sRawField = sRawField.Substring(0, sRawField.IndexOf("#"))
                                                ' add substitutes attribute with original value
                                                idAttribute = tmpClonedDtg.Fields.CreateAttribute("substitutes")
                                                ' The original id is kept in a "substitutes"
                                                ' attribute before the id is replaced with the
                                                ' contact's number.
                                                idAttribute.Value = node.Attributes.GetNamedItem("id").Value
                                                node.Attributes.SetNamedItem(idAttribute)

                                                idAttribute = node.Attributes.GetNamedItem("id")
                                                ' Ids that start with lcn: are rebuilt whole. For
                                                ' ids with text before ">lcn:", that prefix is kept,
                                                ' so "x>lcn:Name#??" with Seq 4 becomes
                                                ' "x>lcn:Name#04".
                                                If idAttribute.Value.IndexOf("lcn:") = 0 Then
                                                    If contact.Seq = -1 Then
                                                        idAttribute.Value = "lcn:" & sRawField & "#-1"
                                                    Else
                                                        idAttribute.Value = "lcn:" & sRawField & "#" & (100 + contact.Seq).ToString.Substring(1)
                                                    End If
                                                Else
                                                    If contact.Seq = -1 Then
                                                        idAttribute.Value = idAttribute.Value.Substring(0, idAttribute.Value.IndexOf(">lcn:")) & ">lcn:" & sRawField & "#-1"
                                                    Else
                                                        idAttribute.Value = idAttribute.Value.Substring(0, idAttribute.Value.IndexOf(">lcn:")) & ">lcn:" & sRawField & "#" & (100 + contact.Seq).ToString.Substring(1)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                oListForThisDoc.Add(tmpClonedDtg)
                            Next
                        Next
                    End If

                End If

                ' The results are appended in contact order at the place the original document
                ' would have taken.
                For Each tmpDtG As DocumentToGenerate In oListForThisDoc
                    oListFinal.Add(tmpDtG)
                Next
            End If
        Next

        Return oListFinal

    End Function

    ''' <summary>
    ''' Same as the main overload with bDontPrompt False, so sys fields are collected and popups are
    ''' shown.
    ''' </summary>
    Private Shared Sub ProcessSYSFieldsForDocumentsToGenerate(ByVal sCaseCode As String, _
                                    ByVal nActionID As Integer, _
                                    ByVal sCurrentHandler As String, _
                                    ByVal oOwner As System.Windows.Window, _
                                    ByVal oList As List(Of DocumentToGenerate), _
                                    ByVal bIgnoreSysPopups As Boolean, _
                                    ByRef oSYSPopups As List(Of SysPopupEntry), _
                                    ByRef oSYSRuns As List(Of SysRunEntry))


        Call ProcessSYSFieldsForDocumentsToGenerate(sCaseCode, nActionID, sCurrentHandler, oOwner, oList, _
                            bIgnoreSysPopups, oSYSPopups, oSYSRuns, False)

    End Sub

    ''' <summary>
    ''' Replaces both ByRef lists with new ones, then scans the first DocumentToGenerate of each
    ''' distinct Document value, so repeated documents add no duplicate popups or run entries.
    ''' Afterwards oSYSPopups is Nothing only when a popup dialog was cancelled.
    ''' </summary>
    Private Shared Sub ProcessSYSFieldsForDocumentsToGenerate(ByVal sCaseCode As String, _
                                   ByVal nActionID As Integer, _
                                   ByVal sCurrentHandler As String, _
                                   ByVal oOwner As System.Windows.Window, _
                                   ByVal oList As List(Of DocumentToGenerate), _
                                   ByVal bIgnoreSysPopups As Boolean, _
                                   ByRef oSYSPopups As List(Of SysPopupEntry), _
                                   ByRef oSYSRuns As List(Of SysRunEntry), _
                                   ByVal bDontPrompt As Boolean)

        Dim oLocalPopups As Dictionary(Of String, DocumentToGenerate) = New Dictionary(Of String, DocumentToGenerate)
        ' Plain sys: ids, used as a set; the values stay empty.
        Dim oSysKeys As Dictionary(Of String, String) = New Dictionary(Of String, String)
        oSYSPopups = New List(Of SysPopupEntry)
        oSYSRuns = New List(Of SysRunEntry)

        For Each DocumentToGenerate As DocumentToGenerate In oList

            ' Later DocumentToGenerate objects with the same Document are skipped entirely,
            ' including their sys:run fields.
            If oLocalPopups.ContainsKey(DocumentToGenerate.Document) = False Then
                oLocalPopups.Add(DocumentToGenerate.Document, DocumentToGenerate)

                'We now need to get all sys: and sys:dpopup and sys:run fields
                'in the DocumentToGenerate object.
                GetFieldNames(DocumentToGenerate)

                'Step thru and see if we have any sys: fields
                For Each node As XmlNode In DocumentToGenerate.Fields.SelectNodes("Fields/Field")
                    ' Order matters: the sys:dpopup and sys:run prefixes are tested before the
                    ' general sys: prefix, so those ids never land in oSysKeys. Ids containing
                    ' sys:runtime anywhere fall through to the plain sys: keys.
                    Dim idAttribute As XmlAttribute = node.Attributes.GetNamedItem("id")
                    'have we found our first sys: field?  If so, add it to our hash table.
                    If idAttribute.Value.IndexOf("sys:dpopup") = 0 Then
                        ' Every sys:dpopup occurrence gets its own entry, including repeated ids
                        ' within one document.
                        Dim newEntry As SysPopupEntry = New SysPopupEntry
                        newEntry.TargetDocument = DocumentToGenerate
                        newEntry.sPopup = idAttribute.Value
                        oSYSPopups.Add(newEntry)
                    ElseIf idAttribute.Value.IndexOf("sys:run") = 0 And _
                           idAttribute.Value.IndexOf("sys:runtime") = -1 Then
                        ' Statements that ProcessSysRun cannot parse return Nothing and are
                        ' dropped without notice.
                        Dim oPart As SysRunEntry = ProcessSysRun(idAttribute.Value)
                        If oPart IsNot Nothing Then
                            oSYSRuns.Add(oPart)
                        End If
                    ElseIf idAttribute.Value.IndexOf("sys:") = 0 Then
                        If oSysKeys.ContainsKey(idAttribute.Value) = False Then
                            oSysKeys.Add(idAttribute.Value, "")
                        End If
                    End If
                Next
            End If

        Next

        ' With bDontPrompt, ProcessSYSFields is not called, so no popup is shown and oSYSPopups
        ' keeps the collected entries.
        If Not bDontPrompt Then

            ' A False result means the user cancelled a popup; setting oSYSPopups to Nothing is
            ' how the caller learns of it.
            If ProcessSYSFields(oSysKeys, oOwner, oSYSPopups, sCaseCode, nActionID, sCurrentHandler, bIgnoreSysPopups) = False Then
                ' a popup was cancelled.
                oSYSPopups = Nothing
            End If
        End If

    End Sub

    Private Shared Function ProcessSYSFields(ByVal oSYSFields As Dictionary(Of String, String), _
                                      ByVal oOwner As System.Windows.Window, _
                                      ByVal oSysPopups As List(Of SysPopupEntry), _
                                      ByVal sCaseCode As String, _
                                      ByVal nActionID As Integer, _
                                      ByVal sCurrentHandler As String) As Boolean
        ' Forwards with bIgnoreSysPopups False, so every popup is shown.
        Return (ProcessSYSFields(oSYSFields, oOwner, oSysPopups, sCaseCode, nActionID, sCurrentHandler, False))

    End Function

    ''' <summary>
    ''' Returns True when no popup was shown or all were confirmed, and False at the first cancelled
    ''' popup.
    ''' </summary>
    Private Shared Function ProcessSYSFields(ByVal oSYSFields As Dictionary(Of String, String), _
                                      ByVal oOwner As System.Windows.Window, _
                                      ByVal oSysPopups As List(Of SysPopupEntry), _
                                      ByVal sCaseCode As String, _
                                      ByVal nActionID As Integer, _
                                      ByVal sCurrentHandler As String, _
                                      ByVal bIgnoreSysPopups As Boolean) As Boolean

        'ProcessSYSFields prompts the user for values for sys:dpopup fields,
        'unless bIgnoreSysPopups is true.
        Dim bReturn As Boolean = True

        ' The document gets one SYS element per key that contains a colon; for "sys:today" it is
        ' <SYS name="today"/>. The prefix test is case-insensitive, and a key whose text before
        ' the first colon is not sys still gets a SYS element, only without a name.
        Dim oSysFieldsXml As XmlDocument = New XmlDocument
        'We need to build an xml file with the form:
        'sRoot = <SYSFields case="case_number">
        '        <SYS name="sysfieldname"/>
        '        <SYS name="sysfieldname"/>
        '          "
        '        <SYS name="sysfieldname"/>
        '       </SYSFields>
        Dim oRoot As XmlElement = oSysFieldsXml.CreateElement("SYSFields")
        oSysFieldsXml.AppendChild(oRoot)
        Dim newAttribute As XmlAttribute = oSysFieldsXml.CreateAttribute("case")
        newAttribute.Value = sCaseCode
        oRoot.Attributes.SetNamedItem(newAttribute)

        For Each entry As KeyValuePair(Of String, String) In oSYSFields

            'Only adds new SYS elements if the key contains a ':'.
            Dim iLocation As Integer = entry.Key.IndexOf(":")
            Dim oSYSField As XmlElement

            If iLocation > -1 Then
                oSYSField = oSysFieldsXml.CreateElement("SYS")
                oRoot.AppendChild(oSYSField)
                If entry.Key.Substring(0, iLocation + 1).ToUpper = "SYS:" Then
                    Dim sField As String = entry.Key.Substring(iLocation + 1)
                    newAttribute = oSysFieldsXml.CreateAttribute("name")
                    newAttribute.Value = sField
                    oSYSField.Attributes.SetNamedItem(newAttribute)
                End If
            End If

        Next

        ' Popups are shown in list order, and the first cancellation stops the rest.
        If Not bIgnoreSysPopups Then
            For Each sysPopup As SysPopupEntry In oSysPopups
                If PromptForPopups(sCaseCode, nActionID, sCurrentHandler, oOwner, sysPopup) = False Then
                    bReturn = False
                    Exit For
                End If
            Next
        End If

        Return bReturn

    End Function

    ''' <summary>
    ''' Shows one modal popup owned by oOwner and returns True unless its Cancelled flag is set.
    ''' </summary>
    Private Shared Function PromptForPopups(ByVal sCaseCode As String, _
                                            ByVal nActionID As Integer, _
                                            ByVal sCurrentHandler As String, _
                                            ByVal oOwner As System.Windows.Window, _
                                            ByVal oSysPopup As SysPopupEntry) As Boolean

        Dim oPromptSysFields As SysPopupWindow = New SysPopupWindow(sCaseCode, nActionID, sCurrentHandler, oSysPopup)
        oPromptSysFields.Owner = oOwner
        oPromptSysFields.ShowDialog()
        Return oPromptSysFields.Cancelled = False

    End Function

    ''' <summary>
    ''' Parses a sys:run statement into program, parameters and wait mode. Only the text between the
    ''' first "(" and the last ")" is used. A statement missing either bracket, or with fewer than 3
    ''' trimmed characters inside, gives Nothing. Example: sys:run("notepad.exe" c:\a.txt, 1) yields
    ''' Exe notepad.exe, Parameters c:\a.txt and mode Wait.
    ''' </summary>
    Private Shared Function ProcessSysRun(ByVal sStatement As String) As SysRunEntry

        ' Typographic single and double quotes are turned into plain ones so the quote tests below
        ' also recognise them.
        Dim sTmp As String = sStatement
        ' first replace the fancy quotes with plain ones.
        sTmp = sTmp.Replace("‘", "'")
        sTmp = sTmp.Replace("’", "'")
        sTmp = sTmp.Replace(ChrW(&H201C), """")
        sTmp = sTmp.Replace(ChrW(&H201D), """")

        If String.IsNullOrEmpty(sTmp) Then
            Return Nothing
        End If
        If sTmp.IndexOf("(") < 0 Then
            Return Nothing
        End If
        If sTmp.LastIndexOf(")") < 0 Then
            Return Nothing
        End If
        sTmp = sTmp.Substring(sTmp.IndexOf("(") + 1, sTmp.LastIndexOf(")") - sTmp.IndexOf("(") - 1).Trim
        If sTmp.Length < 3 Then
            ' 3 character min.  x,x + almost nothing else
            Return Nothing
        End If

        ' must be an exe (simplest)  x,x or exe x,x  (and maybe nowait or wait 1)

        Dim rMode As SysRunEntry.RunModes

        ' The mode is read only from a comma among the last three characters. In "a.exe x, 1" the
        ' comma is at Length - 3 and the trimmed tail is "1", so the mode is Wait and ", 1" is
        ' removed. Without such a comma the mode is NoWait and the text is kept whole, commas
        ' included.
        If sTmp.LastIndexOf(",") < sTmp.Length - 3 Then
            rMode = SysRunEntry.RunModes.NoWait
        Else
            If sTmp.Substring(sTmp.LastIndexOf(",") + 1).Trim = "1" Then
                rMode = SysRunEntry.RunModes.Wait
            Else
                rMode = SysRunEntry.RunModes.NoWait
            End If
            ' do not assume mode is required... but...
            sTmp = sTmp.Substring(0, sTmp.LastIndexOf(",")).Trim
        End If

        If String.IsNullOrEmpty(sTmp) Then
            Return Nothing
        End If
        ' Checked again because removing the mode may leave too little text.
        If sTmp.Length < 3 Then
            Return Nothing
        End If

        Dim exe As String
        Dim parms As String
        Dim bSingleQuote As Boolean = False

        ' A leading single quote is removed here but re-added at the start of the parameters
        ' whenever parameters are split off.
        If sTmp.Substring(0, 1) = "'" Then
            bSingleQuote = True
            sTmp = sTmp.Substring(1)
        End If

        ' A double-quoted program name runs up to the next double quote and may contain spaces;
        ' everything after that quote, trimmed, becomes the parameters. A missing closing quote or
        ' an empty name gives Nothing.
        If sTmp.Substring(0, 1) = """" Then
            If sTmp.IndexOf("""", 1) < 0 Then
                Return Nothing
            End If
            exe = sTmp.Substring(1, sTmp.IndexOf("""", 1) - 1)
            If bSingleQuote Then
                parms = "'"
            Else
                parms = ""
            End If
            parms &= sTmp.Substring(sTmp.IndexOf("""", 1) + 1).Trim
            If String.IsNullOrEmpty(exe) Then
                Return Nothing
            End If
        Else
            ' Unquoted: the program name ends at the first space. With no space the whole text is
            ' the program, and after a leading single quote the last character is dropped, so
            ' 'calc.exe' gives calc.exe.
            If sTmp.IndexOf(" ") < 0 Then
                If bSingleQuote Then
                    exe = sTmp.Trim.Substring(0, sTmp.Trim.Length - 1)
                Else
                    exe = sTmp
                End If

                parms = String.Empty
            Else
                exe = sTmp.Substring(0, sTmp.IndexOf(" "))
                If bSingleQuote Then
                    parms = "'"
                Else
                    parms = ""
                End If
                parms &= sTmp.Substring(sTmp.IndexOf(" ") + 1).Trim
            End If
        End If

        Dim oRunEntry As New SysRunEntry
        oRunEntry.RunMode = rMode
        ' Statement keeps the original text, before quote replacement and trimming.
        oRunEntry.Statement = sStatement
        oRunEntry.Exe = exe
        oRunEntry.Parameters = parms

        Return oRunEntry

    End Function

    ''' <summary>
    ''' Forwards to the overload that takes one more Boolean, passing False for it.
    ''' </summary>
    Private Shared Sub ProcessUDFsForDocumentsToGenerate(ByVal oOwnerWindow As System.Windows.Window, _
                                                    ByVal oList As List(Of DocumentToGenerate), _
                                                    ByVal nActionID As Integer, _
                                                    ByVal sCaseCode As String, _
                                                    ByVal bIterative As Boolean)
        Call ProcessUDFsForDocumentsToGenerate(oOwnerWindow, oList, nActionID, sCaseCode, bIterative, False)

    End Sub

End Class
