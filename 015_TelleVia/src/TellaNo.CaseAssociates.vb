' Expands a list of documents to generate by working through field ids that carry a "can:", "aud:"
' or "aus:" marker followed by "#" and a code, reading each document's Fields XML. List-style
' markers ("@,", "@&", "@r", each with an optional "?") get an "action" attribute and a SubFields
' child holding one Field per case associate of that type. A "?" marker either copies the
' SubFields built earlier for the same prefix and type, or asks the user to pick associates.
' Per-document markers ("??" for chosen associates, "99" for every associate) turn each document
' into one clone per associate, and into the cartesian product when several types appear.
' Selections are cached per type and document name for the whole call, and some cancel paths
' return an empty list for the whole call.
Option Strict Off
Imports Microsoft.Office.Interop
Imports System.Xml
Imports System.Windows
Imports System.Data.SqlClient
Imports System.Windows.Controls
Imports KH_DataAccess.Methods
Imports flexcel.core
Imports Microsoft.Win32
Imports KHCommonControls
Imports System.Security.Cryptography.X509Certificates

Partial Public Class TellaNo


    ''' <summary>
    ''' Returns the expanded list of documents. Each input document's fields are edited in place
    ''' first, then it is either passed through or replaced by its clones. Passing bDontPrompt as
    ''' True skips the multi-select dialog and the per-document expansion.
    ''' </summary>
    Private Shared Function ProcessCaseAssociatesForDocumentsToGenerate(ByVal sCaseCode As String, ByVal oOwner As Window, ByVal oList As List(Of DocumentToGenerate), ByVal bDontPrompt As Boolean) As List(Of DocumentToGenerate)
        Dim oNewList As New List(Of DocumentToGenerate)
        ' Keyed by type code & "_" & document name, so a later document with the same name reuses
        ' the earlier choice without asking again.
        Dim oAssociateCache As New Dictionary(Of String, List(Of CaseAssociate))

        For Each oDoc As DocumentToGenerate In oList
            ' Per-document map from type code to the first "??"/"99" marker seen for it. Later
            ' fields of the same type keep the first entry's sequence code and prefix.
            Dim oAssociateTypes As New Dictionary(Of String, CAType)
            For Each oNode As XmlNode In oDoc.Fields.SelectNodes("Fields/Field")
                Dim oAttr As XmlAttribute
                Dim sPrefix As String = String.Empty
                oAttr = oNode.Attributes.GetNamedItem("id")
                ' IndexOf matches the marker anywhere in the id, not only at its start. When
                ' several markers are present, "can:" wins, then "aud:", then "aus:".
                If oAttr.Value.IndexOf("can:") > -1 Or oAttr.Value.IndexOf("aud:") > -1 Or oAttr.Value.IndexOf("aus:") > -1 Then
                    Dim sCode As String = String.Empty
                    If oAttr.Value.IndexOf("can:") > -1 Then
                        sCode = oAttr.Value.Substring(oAttr.Value.IndexOf("can:") + 4)
                        sPrefix = "can:"
                    ElseIf oAttr.Value.IndexOf("aud:") > -1 Then
                        sCode = oAttr.Value.Substring(oAttr.Value.IndexOf("aud:") + 4)
                        sPrefix = "aud:"
                    ElseIf oAttr.Value.IndexOf("aus:") > -1 Then
                        sCode = oAttr.Value.Substring(oAttr.Value.IndexOf("aus:") + 4)
                        sPrefix = "aus:"
                    End If

                    ' Code after "#" is cut to two characters, or three when the third is "?". For
                    ' example "@r?xyz" becomes "@r?", "??.name" becomes "??", and a single
                    ' character stays as it is.
                    Dim nPos As Integer = sCode.IndexOf("#")
                    If nPos > -1 Then
                        Dim sAfter As String = sCode.Substring(nPos + 1).Trim
                        If sAfter.Length > 1 Then
                            If sAfter.Length > 2 Then
                                If sAfter.Substring(2, 1) = "?" Then
                                    sAfter = sAfter.Substring(0, 3)
                                Else
                                    sAfter = sAfter.Substring(0, 2)
                                End If
                            Else
                                sAfter = sAfter.Substring(0, 2)
                            End If
                        End If

                        If sAfter = "??" Or sAfter = "99" Then
                            sCode = sCode.Substring(0, nPos)
                            Dim nLastStop As Integer = sCode.LastIndexOf(".")
                            ' A type code is taken only after the last "." before "#". An id
                            ' without a dot adds no per-document expansion.
                            If nLastStop > -1 Then
                                sCode = sCode.Substring(nLastStop + 1)
                                If Not oAssociateTypes.ContainsKey(sCode) Then
                                    Dim oCAT As New CAType
                                    oCAT.sSeq = sAfter
                                    oCAT.sPrefix = sPrefix
                                    oAssociateTypes.Add(sCode, oCAT)
                                End If
                            End If

                        ElseIf sAfter = "@," Or sAfter = "@&" Or sAfter.ToLower = "@r" Or sAfter = "@,?" Or sAfter = "@&?" Or sAfter = "@r?" Then
                            ' List marker: the text before "#" is split at its last "." into a
                            ' qualifier and a type code. For example "x.y.T#@," gives sConCode
                            ' "x.y" and sTypeCode "T"; with no dot the whole text becomes sConCode
                            ' and the type code stays empty.
                            sCode = sCode.Substring(0, nPos)
                            Dim sTypeCode As String = String.Empty
                            Dim sConCode As String = String.Empty
                            Dim nLastStop As Integer = sCode.LastIndexOf(".")
                            If nLastStop > -1 Then
                                sTypeCode = sCode.Substring(nLastStop + 1)
                                sConCode = sCode.Substring(0, nLastStop)
                            Else
                                sConCode = sCode
                            End If

                            Dim oParentNode As XmlNode = Nothing
                            ' All associates of this type on the case are fetched here. The "?"
                            ' branch may filter them in place; otherwise every one is used.
                            Dim oLCAT As List(Of CaseAssociate) = CaseAssociate.ListAssociates(sCaseCode, sTypeCode, False)

                            If sAfter = "@,?" Or sAfter = "@&?" Or sAfter = "@r?" Then
                                Dim oList2 As XmlNodeList = Nothing
                                Dim oNode2 As XmlElement = Nothing
                                Dim oAttr2 As XmlAttribute = Nothing
                                Dim oSourceNode As XmlElement = Nothing

                                Try
                                    ' Finds another field with the same 4-character prefix whose
                                    ' id ends in "#@&?", "#@r?" or "#@,?", has "." & type code &
                                    ' "#" right before that tail, and already owns a SubFields
                                    ' child. That lets later "?" fields of one type reuse an
                                    ' earlier selection.
                                    Dim sXPath As String = "Fields/Field"
                                    sXPath += "[substring(@id, 1, 4) = """ & sPrefix & """]"
                                    sXPath += "[substring(@id, string-length(@id) - 3, 4) = ""#@&?"" or substring(@id, string-length(@id) - 3, 4) = ""#@r?"" or substring(@id, string-length(@id) - 3, 4) = ""#@,?""]"
                                    sXPath += "[substring(@id, string-length(@id) - 4 - string-length(""" & sTypeCode & """), string-length(""" & sTypeCode & """) + 2) = ""." & sTypeCode & "#""]"
                                    sXPath += "[SubFields]"

                                    oList2 = oDoc.Fields.SelectNodes(sXPath)
                                    If oList2 IsNot Nothing Then
                                        If oList2.Count = 0 Then
                                            oList2 = Nothing
                                        Else
                                            ' Only the first match is copied; its SubFields become
                                            ' the template for this field.
                                            oNode2 = DirectCast(oList2.Item(0), XmlElement)
                                            oSourceNode = DirectCast(oNode2.SelectSingleNode("SubFields"), XmlElement)

                                            oParentNode = oDoc.Fields.CreateElement("SubFields")
                                            ' Appending the new SubFields here makes oParentNode
                                            ' non-Nothing, which suppresses both the prompt and
                                            ' the default SubFields built further down.
                                            oNode.AppendChild(oParentNode)
                                            For Each oCurrNode As XmlElement In oSourceNode.SelectNodes("Field")
                                                Dim oNewNode As XmlElement = oDoc.Fields.CreateElement("Field")
                                                oParentNode.AppendChild(oNewNode)
                                                oAttr2 = oNode.Attributes.GetNamedItem("id")
                                                Dim sColumnCode As String = oAttr2.Value

                                                sColumnCode = sColumnCode.Substring(4)
                                                ' Removes the 4-character prefix and the "#" marker
                                                ' tail. For "#@,?", sAfter.Substring(1) has length
                                                ' 2, so 2 + 2 = 4 characters come off the end.
                                                sColumnCode = sColumnCode.Substring(0, sColumnCode.Length - sAfter.Substring(1).Length - 2)

                                                oAttr2 = oNode2.Attributes.GetNamedItem("id")
                                                Dim sRefColumnCode As String = oAttr2.Value
                                                sRefColumnCode = sRefColumnCode.Substring(4)
                                                sRefColumnCode = sRefColumnCode.Substring(0, sRefColumnCode.Length - sAfter.Substring(1).Length - 2)

                                                oAttr2 = oCurrNode.Attributes.GetNamedItem("id")
                                                ' The part of the template sub-field id that follows
                                                ' its prefix and its own column code is kept. It is
                                                ' then reattached to this field's column code, so
                                                ' the copied ids point at this field.
                                                Dim sOldCode As String = oAttr2.Value.Substring(4 + sRefColumnCode.Length)

                                                oAttr2 = oDoc.Fields.CreateAttribute("id")
                                                oAttr2.Value = sPrefix & sColumnCode & sOldCode
                                                oNewNode.Attributes.SetNamedItem(oAttr2)
                                            Next
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' Any failure while copying leaves oParentNode as it was, so a
                                    ' node created before the failure still counts as handled.
                                    oList2 = Nothing
                                End Try
                                ' The multi-select dialog appears only when nothing was copied,
                                ' prompting is allowed and the case has associates of this type.
                                ' It receives the marker's middle character (",", "&" or "r").
                                If oParentNode Is Nothing And Not bDontPrompt Then
                                    If oLCAT.Count > 0 Then
                                        Dim oMSCA As MultiSelectCaseAssociates = Nothing
                                        Try
                                            oMSCA = New MultiSelectCaseAssociates(oLCAT, sAfter.Substring(1, 1), sTypeCode, sConCode, sPrefix)
                                        Catch ex As Exception

                                        End Try

                                        If oMSCA IsNot Nothing Then
                                            oMSCA.Owner = oOwner
                                            oMSCA.ShowDialog()
                                        End If

                                        ' Cancelling the dialog aborts the whole call with an
                                        ' empty list, not just this document.
                                        If oMSCA.Cancelled Then
                                            oMSCA = Nothing
                                            Return New List(Of DocumentToGenerate)
                                        End If

                                        oMSCA = Nothing
                                        Dim nCount As Integer = oLCAT.Count
                                        ' Walks backwards so that removing an unselected associate
                                        ' does not shift the indexes still to be visited.
                                        For x As Integer = oLCAT.Count To 1 Step -1
                                            If Not oLCAT(x - 1).Selected Then
                                                oLCAT.RemoveAt(x - 1)
                                            End If
                                        Next

                                    End If
                                End If

                                ' Drops the trailing "?", so the rest of this block handles "@,?"
                                ' the same as "@,".
                                sAfter = sAfter.Substring(0, 2)

                            End If

                            oAttr = oDoc.Fields.CreateAttribute("action")
                            ' Action is the marker character in lower case: "@R" and "@r" both
                            ' give "r", and "@&" gives "&".
                            oAttr.Value = sAfter.Substring(1).ToLower
                            oNode.Attributes.SetNamedItem(oAttr)

                            ' Type code "all" gets no generated SubFields. A field that already
                            ' received copied SubFields is also left alone.
                            If oParentNode Is Nothing AndAlso sTypeCode.ToLower <> "all" Then
                                oParentNode = oDoc.Fields.CreateElement("SubFields")
                                oNode.AppendChild(oParentNode)

                                For Each oCAT As CaseAssociate In oLCAT
                                    Dim oNewNode As XmlNode = oDoc.Fields.CreateElement("Field")
                                    oParentNode.AppendChild(oNewNode)
                                    oAttr = oDoc.Fields.CreateAttribute("id")
                                    If oCAT.Seq = -1 Then
                                        oAttr.Value = sPrefix & sCode & "#" & "-1"
                                    Else
                                        ' The sequence is padded to two digits through 100 + Seq:
                                        ' Seq 7 gives "107" and then "07". A Seq of 100 or more
                                        ' keeps only its last two digits, and -1 is written
                                        ' literally.
                                        oAttr.Value = sPrefix & sCode & "#" & (100 + oCAT.Seq).ToString.Substring(1)
                                    End If
                                    oNewNode.Attributes.SetNamedItem(oAttr)
                                Next


                            End If

                        End If
                    End If
                End If
            Next

            ' Documents with no "??"/"99" markers, or any document when prompting is off, pass
            ' through unchanged.
            If oAssociateTypes.Count = 0 Or bDontPrompt Then
                oNewList.Add(oDoc)
            Else
                ' oOldList holds the current set of variants. Each type below multiplies it by
                ' that type's associate list.
                Dim oOldList As New List(Of DocumentToGenerate)
                oOldList.Add(oDoc)
                For Each sType As String In oAssociateTypes.Keys

                    Dim frmSelectAssociates As CaseAssociateSelectionWindow
                    Dim oCAList As List(Of CaseAssociate) = Nothing
                    If oAssociateCache.ContainsKey(sType & "_" & oDoc.Document) Then
                        oCAList = oAssociateCache(sType & "_" & oDoc.Document)

                    ElseIf oAssociateTypes(sType).sSeq = "??" Then
                        oCAList = CaseAssociate.ListAssociates(sCaseCode, sType, False)
                        If oCAList.Count = 0 Then
                            ' The warning is shown only when this case and type are not marked as
                            ' ignored. Choosing Cancel leaves the empty list from ListAssociates,
                            ' so this document yields no clones.
                            If DBCode.ExecuteScalar("HasIgnoredCaseAssociate", {sCaseCode, sType}) = 0 Then
                                If MsgBox("You are generating document(s) for selected" & vbCrLf & TellaNo.AssociateLabel & " in a capacity of """ & CaseAssociate.GetConTypeDescription(sType) & """" & vbCrLf & vbCrLf & "There are no " & TellaNo.AssociateLabel & "s in this capacity for this " & TellaNo.CaseLabel & vbCrLf & vbCrLf & "You will be prompted to add these " & TellaNo.AssociateLabel & "s to the " & TellaNo.CaseLabel & " now", MsgBoxStyle.Question + MsgBoxStyle.OkCancel, "Cannot generate documents") = MsgBoxResult.Ok Then
                                    ' A single blank associate with Seq 1 keeps generation going,
                                    ' and HardCancelA counts each time this happens.
                                    oCAList = New List(Of CaseAssociate)
                                    oCAList.Add(New CaseAssociate)
                                    oCAList(0).Seq = 1
                                    HardCancelA += 1
                                End If

                            Else
                                oCAList = New List(Of CaseAssociate)
                                oCAList.Add(New CaseAssociate)
                                oCAList(0).Seq = 1
                                HardCancelA += 1

                            End If
                            ' Cached even when empty, so the same document name does not show the
                            ' warning again in this call.
                            oAssociateCache.Add(sType & "_" & oDoc.Document, oCAList)
                        Else
                            frmSelectAssociates = New CaseAssociateSelectionWindow(sCaseCode, sType, oDoc, False)
                            frmSelectAssociates.Owner = oOwner
                            frmSelectAssociates.ShowDialog()
                            If Not frmSelectAssociates.Cancelled Then
                                ' When the window closes without cancelling but with no selection,
                                ' oCAList stays Nothing, and the check below returns an empty list
                                ' for the whole call.
                                If frmSelectAssociates.SelectedCaseAssociates IsNot Nothing AndAlso frmSelectAssociates.SelectedCaseAssociates.Count <> 0 Then
                                    oCAList = frmSelectAssociates.SelectedCaseAssociates
                                    oAssociateCache.Add(sType & "_" & oDoc.Document, oCAList)
                                End If
                            ElseIf frmSelectAssociates.Skip Then
                                ' Skip yields one placeholder with Seq -1, which is written into
                                ' the field ids as "#-1".
                                oCAList = New List(Of CaseAssociate)
                                oCAList.Add(New CaseAssociate)
                                oCAList(0).Seq = -1
                                oAssociateCache.Add(sType & "_" & oDoc.Document, oCAList)
                            Else
                                ' A plain cancel gives an empty list that is not cached, so this
                                ' document produces no clones while the others continue.
                                oCAList = New List(Of CaseAssociate)
                            End If

                            frmSelectAssociates = Nothing
                        End If
                    ElseIf oAssociateTypes(sType).sSeq = "99" Then
                        ' "99": every associate of the type is used without asking. When there are
                        ' none, the OK answer adds a Seq 1 placeholder and sets HardCancelB to 2.
                        oCAList = CaseAssociate.ListAssociates(sCaseCode, sType, False)
                        If oCAList.Count = 0 Then
                            If MsgBox("You are generating document(s) for each" & vbCrLf & TellaNo.AssociateLabel & " in a capacity of """ & CaseAssociate.GetConTypeDescription(sType) & """" & vbCrLf & vbCrLf & "There are no " & TellaNo.AssociateLabel & "s in this capacity for this " & TellaNo.CaseLabel & vbCrLf & vbCrLf & "You will be prompted to add these " & TellaNo.AssociateLabel & "s to the " & TellaNo.CaseLabel & " now", MsgBoxStyle.Question + MsgBoxStyle.OkCancel, "Cannot generate documents") = MsgBoxResult.Ok Then
                                oCAList = New List(Of CaseAssociate)
                                oCAList.Add(New CaseAssociate)
                                oCAList(0).Seq = 1
                                HardCancelB = 2
                            End If
                        End If
                        ' Cached in every case, including the empty list left after Cancel, which
                        ' drops this document.
                        oAssociateCache.Add(sType & "_" & oDoc.Document, oCAList)

                    End If

                    ' The only way to reach Nothing here is a selection window closed with no
                    ' selection; that aborts every document.
                    If oCAList Is Nothing Then
                        Return New List(Of DocumentToGenerate)
                    ElseIf oCAList IsNot Nothing Then
                        ' The current variants are copied out before oOldList is reset, because
                        ' the loop below rebuilds it from them.
                        Dim oLX As New List(Of DocumentToGenerate)
                        For Each o0 As DocumentToGenerate In oOldList
                            oLX.Add(o0)
                        Next
                        oOldList = New List(Of DocumentToGenerate)

                        For Each o0 As DocumentToGenerate In oLX
                            For Each oc As CaseAssociate In oCAList
                                Dim sCode As String = String.Empty
                                ' Each variant is cloned once per associate. With two types having
                                ' 2 and 3 associates, one document becomes 2 × 3 = 6 clones.
                                Dim oX As DocumentToGenerate = o0.Clone
                                ' Names get a suffix only when the type has more than one
                                ' associate: ConType and Seq, or Seq alone when ConType is empty.
                                If oCAList.Count > 1 Then
                                    If String.IsNullOrEmpty(oc.ConType) Then
                                        oX.Name = o0.Name & " " & oc.Seq.ToString
                                    Else
                                        oX.Name = o0.Name & " " & oc.ConType.Trim & " " & oc.Seq.ToString
                                    End If
                                End If

                                ' Only fields still carrying "??" or "99" for this type are
                                ' rewritten. Fields already rewritten for an earlier type no
                                ' longer match, so each type changes just its own fields.
                                For Each oNode As XmlNode In oX.Fields.SelectNodes("Fields/Field")
                                    Dim oAttr As XmlAttribute = oNode.Attributes.GetNamedItem("id")
                                    If oAttr.Value.IndexOf("can:") > -1 Or oAttr.Value.IndexOf("aud:") > -1 Or oAttr.Value.IndexOf("aus:") > -1 Then
                                        Dim sCode2 As String = String.Empty
                                        If oAttr.Value.IndexOf("can:") > -1 Then
                                            sCode2 = oAttr.Value.Substring(oAttr.Value.IndexOf("can:") + 4)
                                            sCode = "can:"
                                        ElseIf oAttr.Value.IndexOf("aud:") > -1 Then
                                            sCode2 = oAttr.Value.Substring(oAttr.Value.IndexOf("aud:") + 4)
                                            sCode = "aud:"
                                        ElseIf oAttr.Value.IndexOf("aus:") > -1 Then
                                            sCode2 = oAttr.Value.Substring(oAttr.Value.IndexOf("aus:") + 4)
                                            sCode = "aus:"
                                        End If

                                        Dim nPos As Integer = sCode2.IndexOf("#")
                                        If nPos > -1 Then
                                            Dim sAfter As String = sCode2.Substring(nPos + 1)
                                            If sAfter.Length > 1 Then
                                                If sAfter.Length > 2 Then
                                                    If sAfter.Substring(2, 1) = "?" Then
                                                        sAfter = sAfter.Substring(0, 3)
                                                    Else
                                                        sAfter = sAfter.Substring(0, 2)
                                                    End If
                                                Else
                                                    sAfter = sAfter.Substring(0, 2)
                                                End If
                                            End If

                                            If sAfter = "??" Or sAfter = "99" Then
                                                sCode2 = sCode2.Substring(0, nPos)
                                                Dim nLastStop As Integer = sCode2.LastIndexOf(".")
                                                If nLastStop > -1 Then
                                                    If sCode2.Substring(nLastStop + 1).ToLower = sType.ToLower Then
                                                        ' The "substitutes" attribute keeps the id as it was
                                                        ' before rewriting.
                                                        Dim oAttr2 As XmlAttribute = oX.Fields.CreateAttribute("substitutes")
                                                        oAttr2.Value = oAttr.Value
                                                        oNode.Attributes.SetNamedItem(oAttr2)

                                                        Dim sNewCode As String = String.Empty
                                                        Dim sOldCode As String = String.Empty
                                                        Dim sBit As String = String.Empty
                                                        Dim sCode3 As String = sCode2
                                                        ' For type "all", the type segment is replaced by
                                                        ' the associate's ConType in lower case, or by "all"
                                                        ' when ConType is empty.
                                                        If sType.ToLower = "all" Then
                                                            If String.IsNullOrEmpty(oc.ConType) Then
                                                                sCode2 = sCode2.Substring(0, nLastStop) & "." & sType.ToLower
                                                            Else
                                                                sCode2 = sCode2.Substring(0, nLastStop) & "." & oc.ConType.ToLower
                                                            End If
                                                        End If

                                                        ' Any text before the prefix is kept in both the new
                                                        ' and the old code, so the suffix offsets line up.
                                                        If oAttr.Value.IndexOf(sCode) = 0 Then
                                                            sNewCode = sCode & sCode2
                                                            sOldCode = sCode & sCode3
                                                            ' sBit is whatever follows "#" and the two marker
                                                            ' characters. For example "can:x.T#??.name" gives
                                                            ' ".name", which is appended again after the new
                                                            ' sequence.
                                                            sBit = oAttr.Value.Substring(sOldCode.Length + 3)
                                                        Else
                                                            sNewCode = oAttr.Value.Substring(0, oAttr.Value.IndexOf(sCode)) & sCode & sCode2
                                                            sOldCode = oAttr.Value.Substring(0, oAttr.Value.IndexOf(sCode)) & sCode & sCode3
                                                            sBit = oAttr.Value.Substring(sOldCode.Length + 3)
                                                        End If
                                                        If oc.Seq = -1 Then
                                                            oAttr.Value = sNewCode & "#" & "-1" & sBit
                                                        Else
                                                            ' Example: "can:x.T#??" with Seq 3 becomes
                                                            ' "can:x.T#03" and keeps substitutes="can:x.T#??".
                                                            oAttr.Value = sNewCode & "#" & (100 + oc.Seq).ToString.Substring(1) & sBit
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                    End If
                                Next
                                oOldList.Add(oX)

                            Next

                        Next
                    End If
                Next

                ' The variants that remain after every type has been processed replace the
                ' original document in the result.
                For Each o0 As DocumentToGenerate In oOldList
                    oNewList.Add(o0)
                Next
            End If

        Next

        Return oNewList

    End Function

    ''' <summary>
    ''' Lets other code raise the shared CreateCaseAssociateType event. bSuccess is passed ByRef, so
    ''' a value set by a handler reaches the caller.
    ''' </summary>
    Public Shared Sub RaiseCreateCaseAssociateType(ByVal oOwner As Window, ByVal sCode As String, ByRef bSuccess As Boolean)
        RaiseEvent CreateCaseAssociateType(oOwner, sCode, bSuccess)
    End Sub

    ''' <summary>
    ''' Convenience overload that passes False as the fourth argument to the four-argument overload.
    ''' </summary>
    Private Shared Function ProcessCaseContactsForDocumentsToGenerate(ByVal sCaseCode As String, ByVal oOwner As Window, ByVal oList As List(Of DocumentToGenerate)) As List(Of DocumentToGenerate)
        Return ProcessCaseContactsForDocumentsToGenerate(sCaseCode, oOwner, oList, False)
    End Function

End Class
