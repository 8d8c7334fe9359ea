' Collects the fields that document generation needs, asks the database which case contacts are
' still missing, lets the user add them, and then fills each field with its prompt and value.
' Parse items go into ParseItems from one of two sources: the sys-run entries in ParseSettings, or
' the Fields XML of the documents being generated. Each build replaces the whole dictionary.
' ProcessItems must run after a build. It turns the items into one search XML, sends it to two
' stored procedures in turn, and writes the results back onto the items and onto their linked
' sys-run entries. The outcome of the user prompts is reported through flags and counters on
' TellaNo, including Redo when the pass must be repeated.
Imports DocumentManagement.XMLParse
Imports DocumentManagement
Imports System.Windows
Imports System.Xml
Imports GalvoNix.DBCode
Imports DocumentManagement.SearchParse

''' <summary>
''' Holds the working set of parse items and the settings for one generation pass. The two Build
''' methods fill ParseItems and ProcessItems consumes it.
''' </summary>
Friend Class UDFParsing

    ''' <summary>
    ''' Keyed by field id for document fields, and by the generated RetrievalCode for sys-run items.
    ''' ProcessItems later matches database rows to items by these keys.
    ''' </summary>
    Public ParseItems As Dictionary(Of String, UDFParseItem)

    Dim _ParseSettings As UDFParseSettings
    ''' <summary>
    ''' Supplies the sys-run and sys-popup lists plus the case, handler, action id and track
    ''' reference that ProcessItems writes into the search XML.
    ''' </summary>
    Public Property ParseSettings As UDFParseSettings
        Get
            Return _ParseSettings
        End Get
        Set(ByVal value As UDFParseSettings)
            _ParseSettings = value
        End Set
    End Property


    Public Sub New()
        ' Starts with empty settings so that ProcessItems and the Build methods can read
        ' ParseSettings members without a null check on the property itself.
        ParseSettings = New UDFParseSettings

    End Sub

    ''' <summary>
    ''' Turns each sys-run entry whose parameters carry a typed prefix (can:, mat:, cnt:, lcn:) into
    ''' a parse item. Entries wrapped in single quotes are unquoted in place instead.
    ''' </summary>
    Public Sub BuildSysRunParseItemList()
        If ParseSettings Is Nothing Then Exit Sub
        If ParseSettings.SysRuns Is Nothing Then Exit Sub
        If ParseSettings.SysRuns.Count = 0 Then Exit Sub
        ' The dictionary is only recreated when there are sys runs. With no settings or an empty
        ' list, any earlier ParseItems are left as they were.
        ParseItems = New Dictionary(Of String, UDFParseItem)
        For Each oSR As SysRunEntry In ParseSettings.SysRuns
            ' Parameters without a colon are skipped entirely, so quote stripping below also only
            ' applies to text that contains a colon.
            If oSR.Parameters.IndexOf(":") > -1 Then
                If oSR.Parameters.IndexOf("can:") > -1 Then
                    Dim oParseItem As New UDFParseItem

                    Dim sparameters As String = oSR.Parameters
                    Dim sDoclistID As String = String.Empty
                    Dim sAssocName As String = String.Empty
                    If sparameters.IndexOf("#") > -1 Then
                        Dim nstart As Integer
                        Try
                            nstart = sparameters.IndexOf("#")
                            ' The reference is "#" plus the next two characters, for example
                            ' "#01". If fewer than two characters follow, Substring throws, the
                            ' catch swallows it, and sDoclistID stays empty.
                            sDoclistID = sparameters.Substring(sparameters.IndexOf("#"), 3)
                        Catch

                        End Try

                        ' assoc name
                        Try
                            Dim nCan = sparameters.IndexOf("can:")
                            If nCan > -1 Then
                                Dim nDot = sparameters.IndexOf(".", nCan + 4)
                                If nDot > -1 Then
                                    ' Worked example: "can:client.Solicitor#01 extra" has nCan 0,
                                    ' nDot 10 and nstart 20, so the associate name is
                                    ' Substring(11, 9), which gives "Solicitor". Bad positions
                                    ' throw and are swallowed, leaving the name empty.
                                    sAssocName = sparameters.Substring(nDot + 1, nstart - nDot - 1)
                                End If


                                ' Rebuilds the text as everything before "can:", then "nam:", then
                                ' the part up to the dot, then whatever follows the "#xx" token.
                                ' The example above becomes "nam:client extra".
                                sparameters = sparameters.Substring(0, nCan) & "nam:" & sparameters.Substring(nCan + 4, sparameters.IndexOf(".", nCan + 4) - nCan - 4) & sparameters.Substring(sparameters.IndexOf("#") + 3)
                            End If
                        Catch

                        End Try
                    End If
                    ' The example yields "can:name.Solicitor#01". Without a "#" the field is just
                    ' "can:name.".
                    oParseItem.sField = "can:name." & sAssocName & sDoclistID
                    oParseItem.ActualName = sparameters.Replace("can:", "nam:")
                    ' Appending Count+1 makes each key unique even when two entries produce the
                    ' same sField. The first item in the example gets "can:name.Solicitor#011".
                    ' The key and RetrievalCode are the same string, which lets ProcessItems find
                    ' the item again from a database row.
                    oParseItem.RetrievalCode = oParseItem.sField & (ParseItems.Count + 1).ToString
                    oParseItem.oSysRun = oSR
                    ParseItems.Add(oParseItem.sField & (ParseItems.Count + 1).ToString, oParseItem)
                ElseIf oSR.Parameters.IndexOf("mat:") > -1 Or oSR.Parameters.IndexOf("cnt:") > -1 Then
                    Dim oParseItem As New UDFParseItem
                    oParseItem.sField = "mat:code"
                    oParseItem.ActualName = oSR.Parameters
                    oParseItem.RetrievalCode = oParseItem.sField & (ParseItems.Count + 1).ToString
                    oParseItem.oSysRun = oSR
                    ParseItems.Add(oParseItem.sField & (ParseItems.Count + 1).ToString, oParseItem)
                ElseIf oSR.Parameters.IndexOf("lcn:") > -1 Then
                    Dim sParameters As String = oSR.Parameters
                    Dim sRef As String = String.Empty
                    If sParameters.IndexOf("#") > -1 Then
                        Try
                            ' Same "#" plus two characters rule as the can: branch. The token is
                            ' appended to the field code and then cut out of the parameters passed
                            ' on as the actual name.
                            sRef = sParameters.Substring(sParameters.IndexOf("#"), 3)
                        Catch
                        End Try

                        Try
                            sParameters = sParameters.Substring(0, sParameters.IndexOf("#")) & sParameters.Substring(sParameters.IndexOf("#") + 3)
                        Catch

                        End Try

                    End If
                    Dim oParseItem As New UDFParseItem
                    oParseItem.sField = "lcn:clnamecon" & sRef
                    oParseItem.ActualName = sParameters
                    oParseItem.RetrievalCode = oParseItem.sField & (ParseItems.Count + 1).ToString
                    oParseItem.oSysRun = oSR
                    ParseItems.Add(oParseItem.sField & (ParseItems.Count + 1).ToString, oParseItem)

                ElseIf oSR.Parameters.Trim.StartsWith("'") And oSR.Parameters.Trim.EndsWith("'") Then
                    If oSR.Parameters.Trim.Length < 2 Then
                        oSR.Parameters = String.Empty
                    Else
                        oSR.Parameters = oSR.Parameters.Trim.Substring(1, oSR.Parameters.Trim.Length - 2).Trim
                    End If
                End If

            End If
        Next

    End Sub
    ''' <summary>
    ''' Builds items from every document's Fields XML, clearing any earlier items first. Each Field
    ''' and sub-field is expected to carry an id attribute, and ids are trimmed before use as keys.
    ''' </summary>
    Public Sub BuildParseItemList(ByVal oDTGs As List(Of DocumentToGenerate))
        ParseItems = New Dictionary(Of String, UDFParseItem)
        For Each oDTG In oDTGs
            For Each oFieldNode As XmlNode In oDTG.Fields.SelectNodes("Fields/Field")
                If oFieldNode.SelectSingleNode("SubFields") Is Nothing Then

                    ' If it's a plain field - add it and loop in..
                    Dim oIDAttribute As XmlAttribute = oFieldNode.Attributes.GetNamedItem("id")
                    ' An id already present, for example from an earlier document, is skipped, so
                    ' the first occurrence wins.
                    If Not ParseItems.ContainsKey(oIDAttribute.Value.Trim) Then
                        Dim oParseItem As New UDFParseItem
                        oParseItem.sField = oIDAttribute.Value.Trim

                        ParseItems.Add(oIDAttribute.Value.Trim, oParseItem)
                    End If
                Else
                    ' aggregate field.  add all sub fields, and then the parent
                    For Each oSubFieldNode As XmlNode In oFieldNode.SelectNodes("SubFields/Field")
                        Dim oIDAttribute As XmlAttribute = oSubFieldNode.Attributes.GetNamedItem("id")
                        If Not ParseItems.ContainsKey(oIDAttribute.Value.Trim) Then
                            Dim oParseItem As New UDFParseItem
                            oParseItem.sField = oIDAttribute.Value.Trim

                            ParseItems.Add(oIDAttribute.Value.Trim, oParseItem)
                        End If

                    Next
                    Dim oIDAttribute2 As XmlAttribute = oFieldNode.Attributes.GetNamedItem("id")
                    If Not ParseItems.ContainsKey(oIDAttribute2.Value.Trim) Then
                        Dim oParseItem As New UDFParseItem
                        oParseItem.sField = oIDAttribute2.Value.Trim
                        ' This marker tells ProcessItems that the item is an aggregate. It flags
                        ' the item in the search XML, protects its prompt and value from being
                        ' overwritten, and triggers the joining step.
                        oParseItem.sPrompt = "*aggregate*"
                        ' Keeps the raw SubFields XML in the value so that ProcessItems can later
                        ' find which sub-field values to join.
                        oParseItem.sValue = oFieldNode.SelectSingleNode("SubFields").OuterXml

                        ParseItems.Add(oIDAttribute2.Value.Trim, oParseItem)
                    End If

                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs the missing-item check and user prompts, then fetches prompts and values for the items.
    ''' It can stop early on user cancel or to request a redo. oOwner is passed on to the
    ''' maintenance windows it opens.
    ''' </summary>
    Public Sub ProcessItems(ByVal oOwner As Window)
        Dim bDidMissingItem As Boolean = False

        ' build search string
        ' Find out if we need a case first..
        ' and if we do then ->
        ' maintain the case and stop until it ends.

        ' what determines if we need a case?         Exists Field ID="case"

        Dim bSearchAll As Boolean = True
        Dim xdoc As XmlDocument
        xdoc = New XmlDocument
        Dim xele As XmlElement
        Dim xparent As XmlElement
        ' The root element carries the case and handler. Each qualifying parse item is added below
        ' it as a Field element.
        xparent = xdoc.CreateElement("search")
        xdoc.AppendChild(xparent)
        Dim xatt As XmlAttribute
        xatt = xdoc.CreateAttribute("case")
        xatt.Value = ParseSettings.sCase
        xparent.Attributes.SetNamedItem(xatt)
        xatt = xdoc.CreateAttribute("handler")
        xatt.Value = ParseSettings.CurrentHandler
        xparent.Attributes.SetNamedItem(xatt)


        For Each oSR As UDFParseItem In ParseItems.Values
            ' Popup and run fields are not sent to the database. Popups get their values from
            ' ParseSettings.SysPopups below.
            If oSR.sField.IndexOf("sys:dpopup") < 0 And oSR.sField.IndexOf("sys:run") < 0 Then
                bSearchAll = False
                xele = xdoc.CreateElement("Field")
                xparent.AppendChild(xele)

                xatt = xdoc.CreateAttribute("ID")
                xatt.Value = oSR.sField
                xele.Attributes.SetNamedItem(xatt)
                xatt = xdoc.CreateAttribute("ACTIONID")
                xatt.Value = ParseSettings.nActionID.ToString
                xele.Attributes.SetNamedItem(xatt)
                xatt = xdoc.CreateAttribute("TRACKREFERENCE")
                xatt.Value = ParseSettings.nTrackReference.ToString
                xele.Attributes.SetNamedItem(xatt)

                ' Only sys-run items have an ActualName, so only they send ActualName and
                ' RetrievalCode. Document fields are identified by ID alone.
                If Not String.IsNullOrEmpty(oSR.ActualName) Then
                    xatt = xdoc.CreateAttribute("ActualName")
                    xatt.Value = oSR.ActualName
                    xele.Attributes.SetNamedItem(xatt)
                End If

                If Not String.IsNullOrEmpty(oSR.ActualName) Then
                    xatt = xdoc.CreateAttribute("RetrievalCode")
                    xatt.Value = oSR.RetrievalCode
                    xele.Attributes.SetNamedItem(xatt)
                End If

                ' Marks items flagged as aggregates by BuildParseItemList, so the redo check below
                ' can find them with XPath.
                xatt = xdoc.CreateAttribute("Aggregate")
                If oSR.sPrompt = "*aggregate*" Then
                    xatt.Value = "1"
                Else
                    xatt.Value = "0"
                End If
                xele.Attributes.SetNamedItem(xatt)
            End If
        Next

        ' Popup values are copied onto matching items after the XML is built, so they are never
        ' part of the search sent to the database.
        If ParseSettings.SysPopups IsNot Nothing Then
            For Each oSPE As SysPopupEntry In ParseSettings.SysPopups
                If ParseItems.ContainsKey(oSPE.sPopup.Trim) Then
                    ParseItems(oSPE.sPopup.Trim).sValue = oSPE.sPopupString
                End If
            Next
        End If


        If Not bSearchAll Then
            ' Run search in SQL to get list of missing items.
            Dim oMCIs As New List(Of MissingCaseItem)
            Dim oResultDS As DataSet = Nothing
            Try
                ' Any failure is swallowed and leaves oResultDS as Nothing, which is then treated
                ' the same as finding no missing items.
                oResultDS = DBCode.FillDataSetWithoutTransaction("XMLGetMissingCaseItems", {xdoc.OuterXml})
            Catch

            End Try

            Dim bDSHasItems As Boolean = False
            If oResultDS IsNot Nothing Then
                If oResultDS.Tables IsNot Nothing AndAlso oResultDS.Tables.Count > 0 Then
                    bDSHasItems = True
                End If


                ' A dataset with no tables is disposed, but processing continues normally. The
                ' Exit Sub only runs if Dispose itself throws.
                If Not bDSHasItems Then
                    ' we're done.

                    Try
                        oResultDS.Dispose()
                        oResultDS = Nothing
                    Catch

                        Exit Sub
                    End Try

                End If
            End If

            If bDSHasItems Then
                For Each oDRMCI As DataRow In oResultDS.Tables(0).Rows
                    Dim oMCI As New MissingCaseItem
                    ' Each row must supply these three columns. A "*" contact type and an empty
                    ' type are handled specially in the loop below.
                    oMCI.ContactType = CStr(oDRMCI("Contact Type"))
                    oMCI.AssociateType = CStr(oDRMCI("Associate Type"))
                    oMCI.ContactNumber = CInt(oDRMCI("Contact Number"))
                    oMCIs.Add(oMCI)
                Next
            End If

            If oResultDS IsNot Nothing Then
                Try
                    oResultDS.Dispose()
                Catch

                End Try
            End If

            oResultDS = Nothing

            ' Starts as the number of missing items and is reduced once for each item the user
            ' declines or ignores. Items being maintained stay counted.
            TellaNo.HardCancelA = oMCIs.Count
            If oMCIs.Count > 0 Then


                ' The OK/Cancel warning only appears on a repeat pass, after an earlier "all"
                ' answer set RepeatAfterListChange. Cancel sets HardCancelC and abandons the whole
                ' pass.
                If TellaNo.RepeatAfterListChange Then
                    If MsgBox("The document(s) you are generating require you to" & vbCrLf & "select individuals or items from a list." & vbCrLf & vbCrLf & "The program prompted you to enter such data." & vbCrLf & vbCrLf & "The Generation cannot complete until all the required" & vbCrLf & "information has been entered.", MsgBoxStyle.Information Or MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2, "Please select required items") = MsgBoxResult.Cancel Then

                        ' drop out of the whole thing completely
                        TellaNo.HardCancelC = True

                        Exit Sub
                    End If
                End If

                ' invoke Maintain case assocs here.

                For Each oMCI As MissingCaseItem In oMCIs
                    ' A "*" type goes straight to case associate maintenance for that contact
                    ' number, with no type and no question to the user.
                    If oMCI.ContactType = "*" Then
                        Dim sNewAdmin As String = String.Empty
                        Dim sNewClient As String = String.Empty
                        TellaNo.RaiseMaintainCaseAssociates(oOwner, String.Empty, oMCI.ContactNumber, sNewAdmin, sNewClient)
                        bDidMissingItem = True

                    Else

                        Dim fmci As New MissingCaseItemDialog(oMCI)
                        fmci.ShowDialog()
                        Select Case fmci.SelectedChoice
                            Case MissingCaseItemDialog.MissingCaseItemChoices.Yes
                                ' An "all" type means an aggregate over every contact type is in
                                ' use while the case has none. The note is shown and
                                ' RepeatAfterListChange is set, so the next pass will ask
                                ' OK/Cancel first.
                                If oMCI.ContactType.ToLower = "all" Then
                                    MsgBox("Please note:" & vbCrLf & vbCrLf & "One of your Precedents refers to a " & TellaNo.CaseLabel & " Contact aggregate of any Type but you have not added any " & TellaNo.CaseLabel & " Contacts to the current " & TellaNo.CaseLabel & ". Please add at least one to proceed.", MsgBoxStyle.Exclamation, "Aggregate Code for ALL " & TellaNo.CaseLabel & " " & TellaNo.AssociateLabel & " Types used")
                                    TellaNo.RepeatAfterListChange = True
                                End If
                                ' An empty type opens client contact maintenance. Any other type,
                                ' including "all", opens case associate maintenance for that type
                                ' and number.
                                If String.IsNullOrEmpty(oMCI.ContactType) Then
                                    TellaNo.RaiseMaintainClientContacts(oOwner)
                                Else
                                    Dim sNewAdmin As String = String.Empty
                                    Dim sNewClient As String = String.Empty
                                    TellaNo.RaiseMaintainCaseAssociates(oOwner, oMCI.ContactType, oMCI.ContactNumber, sNewAdmin, sNewClient)
                                End If
                                bDidMissingItem = True
                            Case MissingCaseItemDialog.MissingCaseItemChoices.No
                                ' Declining or ignoring only lowers the counter. No maintenance
                                ' window opens, and bDidMissingItem is not set.
                                TellaNo.HardCancelA = TellaNo.HardCancelA - 1
                            Case MissingCaseItemDialog.MissingCaseItemChoices.Ignore
                                TellaNo.HardCancelA = TellaNo.HardCancelA - 1
                        End Select
                    End If

                Next
            End If


            ' got a hit on the missing item.
            ' now - does the list have an aggregate a$$$ aud:$$$ aus:$$$ ?
            ' if so and ANY REDO ->  return with REDO FLag turned TRUE.
            If xparent.SelectNodes("Field[@Aggregate=""1""]").Count > 0 Then
                If bDidMissingItem Then
                    TellaNo.Redo = True
                    Exit Sub
                End If
            ElseIf xparent.SelectNodes("Field[substring(@ID, 1, 4)=""aud:""]").Count > 0 Then
                If bDidMissingItem Then
                    TellaNo.Redo = True
                    Exit Sub
                End If
            ElseIf xparent.SelectNodes("Field[substring(@ID, 1, 4)=""aus:""]").Count > 0 Then
                If bDidMissingItem Then
                    TellaNo.Redo = True
                    Exit Sub
                End If
            End If

            Dim oResultDS2 As DataSet = Nothing
            Try
                ' The same search XML is reused to fetch prompts and values. A failure again
                ' yields Nothing and nothing is filled in.
                oResultDS2 = DBCode.FillDataSetWithoutTransaction("XMLGetCaseFields", {xdoc.OuterXml})
            Catch

            End Try

            bDSHasItems = False
            If oResultDS2 IsNot Nothing Then
                If oResultDS2.Tables IsNot Nothing AndAlso oResultDS2.Tables.Count > 0 Then
                    bDSHasItems = True
                End If

                If Not bDSHasItems Then
                    ' we're done.

                    Try
                        oResultDS2.Dispose()
                        oResultDS2 = Nothing
                    Catch

                    End Try
                Else
                    ' The rows are only read when the table has rows and the RetrievalCode, Prompt
                    ' and VALUE columns. In every other case the dataset is disposed and the
                    ' method ends without changing any items.
                    bDSHasItems = False
                    If oResultDS2.Tables(0).Rows Is Nothing Then
                        Try
                            oResultDS2.Dispose()
                            oResultDS2 = Nothing
                        Catch

                        End Try
                    ElseIf oResultDS2.Tables(0).Rows.Count = 0 Then
                        Try
                            oResultDS2.Dispose()
                            oResultDS2 = Nothing
                        Catch

                        End Try
                    ElseIf oResultDS2.Tables(0).Columns Is Nothing Then
                        Try
                            oResultDS2.Dispose()
                            oResultDS2 = Nothing
                        Catch

                        End Try

                    ElseIf oResultDS2.Tables(0).Columns.Contains("RetrievalCode") = False Then
                        Try
                            oResultDS2.Dispose()
                            oResultDS2 = Nothing
                        Catch

                        End Try
                    ElseIf oResultDS2.Tables(0).Columns.Contains("Prompt") = False Then
                        Try
                            oResultDS2.Dispose()
                            oResultDS2 = Nothing
                        Catch

                        End Try
                    ElseIf oResultDS2.Tables(0).Columns.Contains("VALUE") = False Then
                        Try
                            oResultDS2.Dispose()
                            oResultDS2 = Nothing
                        Catch

                        End Try
                    Else
                        For Each oResultRow As DataRow In oResultDS2.Tables(0).Rows
                            Dim oParseItem As UDFParseItem = Nothing
                            Try
                                ' Rows whose code matches no dictionary key are skipped. For
                                ' sys-run items the key is their RetrievalCode, and for document
                                ' fields it is the field id.
                                If ParseItems.ContainsKey(oResultRow("RetrievalCode").ToString.Trim) Then

                                    oParseItem = ParseItems(oResultRow("RetrievalCode").ToString.Trim)
                                End If
                            Catch

                            End Try

                            If oParseItem Is Nothing Then

                            Else
                                ' Aggregates keep their SubFields XML as the value for the joining
                                ' step below. They still receive a document-naming value like any
                                ' other item.
                                If oParseItem.sPrompt <> "*aggregate*" Then

                                    oParseItem.sPrompt = CStr(oResultRow("Prompt"))

                                    oParseItem.sValue = CStr(oResultRow("VALUE"))
                                End If
                                ' A null DOCNAMING is stored as an empty string, so later readers
                                ' never see Nothing from this pass.
                                If Not IsDBNull(oResultRow("DOCNAMING")) Then
                                    oParseItem.sDocNaming = CStr(oResultRow("DOCNAMING"))
                                Else
                                    oParseItem.sDocNaming = String.Empty
                                End If


                                ' Pushes the resolved value back into the owning sys-run entry, so
                                ' the entry's Parameters now hold the value rather than the field
                                ' code.
                                If oParseItem.oSysRun IsNot Nothing Then
                                    oParseItem.oSysRun.Parameters = oParseItem.sValue
                                End If
                            End If
                        Next

                        Try
                            oResultDS2.Dispose()
                            oResultDS2 = Nothing
                        Catch

                        End Try

                        ' Runs after every row is applied, so sub-field values are already filled
                        ' in when the aggregates join them.
                        For Each oUDFParseItem As UDFParseItem In ParseItems.Values

                            If oUDFParseItem.sPrompt = "*aggregate*" Then

                                ' The last character of the field id selects the separator. A
                                ' trailing "?" is skipped, so "agg&?" uses "&".
                                Dim strConn As String = oUDFParseItem.sField.Substring(oUDFParseItem.sField.Length - 1)

                                If strConn = "?" Then
                                    strConn = oUDFParseItem.sField.Substring(oUDFParseItem.sField.Length - 2, 1)
                                End If

                                Dim xfld As New XmlDocument
                                xfld.LoadXml(oUDFParseItem.sValue)


                                Dim lstAgg As New List(Of String)


                                Dim strAggValue As String = String.Empty

                                ' Sub-field values are gathered in document order. Unknown ids are
                                ' swallowed, and empty values are left out, so they add no stray
                                ' separators.
                                For Each oSubFieldNode As XmlNode In xfld.SelectNodes("SubFields/Field")
                                    xatt = oSubFieldNode.Attributes.GetNamedItem("id")
                                    Dim sSubfieldID As String = xatt.Value
                                    Dim oTemp As UDFParseItem = Nothing

                                    Try
                                        oTemp = ParseItems(sSubfieldID)

                                    Catch

                                    End Try

                                    If oTemp IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(oTemp.sValue) Then lstAgg.Add(oTemp.sValue)
                                    End If

                                Next


                                ' Separators go between values only. "&" puts " and " before the
                                ' last value and ", " elsewhere, so A, B, C becomes "A, B and C".
                                ' "r" or "R" puts a line break between all values, and any other
                                ' character uses ", " throughout.
                                For ni As Integer = 0 To lstAgg.Count - 1


                                    If strAggValue <> String.Empty Then
                                        If strConn = "&" And ni = lstAgg.Count - 1 Then
                                            strAggValue = strAggValue & " and "
                                        Else
                                            If strConn.ToLower = "r" Then
                                                strAggValue = strAggValue & vbCrLf
                                            Else
                                                strAggValue = strAggValue & ", "
                                            End If

                                        End If

                                    End If

                                    strAggValue = strAggValue & lstAgg(ni)
                                Next

                                ' Clearing the marker turns the item into a plain field carrying
                                ' the joined text. Its SubFields XML is replaced by that text.
                                oUDFParseItem.sPrompt = String.Empty
                                oUDFParseItem.sValue = strAggValue

                            End If
                        Next




                    End If
                End If
            End If


        End If
    End Sub


End Class
''' <summary>
''' One field to resolve. It holds the id or generated code, the prompt and value filled in by
''' ProcessItems, and the document-naming text. A prompt of "*aggregate*" marks a field whose value
''' is joined from its sub-fields.
''' </summary>
Public Class UDFParseItem
    Public Property sField As String
    Public Property sPrompt As String
    Public Property sValue As String
    Public Property sDocNaming As String

    Public Property ActualName As String
    Public Property RetrievalCode As String
    ''' <summary>
    ''' Set only for items built from sys-run entries. ProcessItems writes the resolved value into
    ''' this entry's Parameters.
    ''' </summary>
    Friend Property oSysRun As SysRunEntry

End Class
