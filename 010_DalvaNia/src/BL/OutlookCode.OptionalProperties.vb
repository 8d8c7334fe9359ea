Imports Microsoft.Office.Interop
Imports GalvoNix

Namespace BL
Partial Friend Class OutlookCode

    ''' <summary>
    ''' Looks up the active case fields and their values for sCaseCode and writes each one onto the
    ''' mail as a string property named after the field's OutlookName, then saves the item. Returns
    ''' False when the mail item or case code is missing or empty, when no field is configured, when
    ''' the value query fails, or when writing a property fails.
    ''' </summary>
    Friend Shared Function AddOptionalIMAPHeaders(ByVal oMailItem As Outlook.MailItem, _
                                                  ByVal sCaseCode As String) As Boolean
        ' A missing mail item is rejected before any database work, so no data object is taken on
        ' this path.
        If oMailItem Is Nothing Then
            Return False
        End If

        ' Nothing is also caught by the IsNullOrEmpty test below; both give False before the
        ' search document is built.
        If sCaseCode Is Nothing Then
            Return False
        End If

        If String.IsNullOrEmpty(sCaseCode) Then
            Return False
        End If

        Dim sSQL As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oSearchNode As System.Xml.XmlElement
        Dim oFieldItem As System.Xml.XmlElement
        Dim oAttrib As System.Xml.XmlAttribute
        Dim oFieldAttrib As System.Xml.XmlAttribute

        ' The root "search" element carries the case code as its case attribute, and one Field
        ' child is added for each usable field row; the whole document is later serialised as the
        ' argument of the value procedure.
        oSearchNode = oXMLDoc.CreateElement("search")
        oXMLDoc.AppendChild(oSearchNode)

        oAttrib = oXMLDoc.CreateAttribute("case")
        oAttrib.Value = sCaseCode
        oSearchNode.Attributes.SetNamedItem(oAttrib)

        '--------------------------------------	
        '   Get Fields to Update from Server	
        '--------------------------------------
        Dim oWorkDataset As DataSet = Nothing
        Dim oKHData As KHData = Nothing
        Dim oFieldRow As DataRow
        Dim sTableCode As String

        ' Errors while reading the field list are swallowed: the dataset is disposed and control
        ' falls to the ChildNodes test, so a failure before the first Field gives False, while a
        ' failure part-way keeps the Fields already added and carries on with that shorter list.
        Try
            sSQL = "EXEC [dbo].[ky_NETSPGetActiveOutlookFields]"
            oKHData = DBManager.GetGalvoNixObject()
            If Not oKHData Is Nothing Then
                oWorkDataset = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                If Not oWorkDataset Is Nothing Then
                    If Not oWorkDataset.Tables Is Nothing Then
                        If oWorkDataset.Tables.Count > 0 Then
                            If Not oWorkDataset.Tables(0).Rows Is Nothing Then
                                If oWorkDataset.Tables(0).Rows.Count > 0 Then
                                    For Each oFieldRow In oWorkDataset.Tables(0).Rows
                                        sTableCode = ""
                                        ' The table name is matched case-insensitively through
                                        ' ToUpper, and a row whose table is none of the four keeps
                                        ' an empty code and is skipped. Example: Table "Matters"
                                        ' with column " Code " gives the ID "[MAT:Code]". The same
                                        ' mapping is repeated in all four functions here, so a
                                        ' table added in one must be added in the others, or the
                                        ' added and deleted properties will disagree.
                                        Select Case oFieldRow("Table").ToString.ToUpper
                                            Case "MATTERS"
                                                sTableCode = "[MAT:"
                                            Case "CONTACTS"
                                                sTableCode = "[CNT:"
                                            Case "CASEMASTER"
                                                sTableCode = "[CSM:"
                                            Case "CLIENT"
                                                sTableCode = "[LCL:"
                                        End Select
                                        If Not String.IsNullOrEmpty(sTableCode) Then
                                            sTableCode &= oFieldRow.Item("column").ToString.Trim
                                        End If
                                        If Not String.IsNullOrEmpty(sTableCode) Then
                                            '--------------------------------------------	
                                            'Found Field to Update - Add to Search List	
                                            '--------------------------------------------	
                                            sTableCode &= "]"

                                            ' The ID must equal, character for character, the
                                            ' RetrievalCode the value procedure returns, because
                                            ' values are paired with Fields only through this ID.
                                            oFieldItem = oXMLDoc.CreateElement("Field")
                                            oSearchNode.AppendChild(oFieldItem)

                                            oFieldAttrib = oXMLDoc.CreateAttribute("ID")
                                            oFieldAttrib.Value = sTableCode
                                            oFieldItem.Attributes.SetNamedItem(oFieldAttrib)

                                            oFieldAttrib = oXMLDoc.CreateAttribute("OutlookName")
                                            ' OutlookName becomes the property name on the item.
                                            ' The row value is an Object assigned to a String
                                            ' attribute, which compiles only with Option Strict
                                            ' off and relies on implicit conversion.
                                            oFieldAttrib.Value = oFieldRow.Item("OutlookName")
                                            oFieldItem.Attributes.SetNamedItem(oFieldAttrib)

                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If

            End If

        Catch
            If Not oWorkDataset Is Nothing Then
                Try
                    oWorkDataset.Dispose()
                Catch
                End Try
                oWorkDataset = Nothing
            End If
        End Try

        ' The data object is released before leaving, since no later step on this path would
        ' release it.
        If oSearchNode.ChildNodes.Count = 0 Then
            DBManager.KillKHDataObject(oKHData)
            Return False
        End If

        ' The whole search document is sent as one quoted string literal, with each single quote
        ' doubled so the literal stays intact. Example: a case code O'B is sent as O''B inside the
        ' XML text.
        sSQL = "EXEC [dbo].[ky_NETSPXMLGetCaseFields] '" & _
                Replace(oXMLDoc.InnerXml, "'", "''") & _
                "'"

        ' If the value query fails (it throws, or gives back no data set), the data object is
        ' released and False is returned, so no header on the mail is overwritten with an empty
        ' string.
        Try
            ' A data object is always set here, because a missing one leaves no Field elements and
            ' returns at the ChildNodes test above.
            If Not oKHData Is Nothing Then
                oWorkDataset = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                If Not oWorkDataset Is Nothing Then
                    If Not oWorkDataset.Tables Is Nothing Then
                        If oWorkDataset.Tables.Count > 0 Then
                            If Not oWorkDataset.Tables(0).Rows Is Nothing Then
                                If oWorkDataset.Tables(0).Rows.Count > 0 Then

                                    Dim oReturnRow As DataRow
                                    Dim sRetrievalCode As String

                                    ' Each row pairs a RetrievalCode with a VALUE. Rows with an
                                    ' empty code, or a code matching no Field ID, are ignored, and
                                    ' a Field that no row matches gets no Value attribute.
                                    For Each oReturnRow In oWorkDataset.Tables(0).Rows
                                        sRetrievalCode = ""
                                        Dim sValue As String
                                        sRetrievalCode = oReturnRow("RetrievalCode").ToString

                                        If Not String.IsNullOrEmpty(sRetrievalCode) Then
                                            ' The XPath puts the code inside double quotes and
                                            ' matches the ID exactly, and SelectSingleNode yields
                                            ' only the first match if two Fields share an ID. If a
                                            ' code comes back twice, the later row wins, because
                                            ' SetNamedItem replaces an existing attribute of the
                                            ' same name.
                                            oFieldItem = CType(oSearchNode.SelectSingleNode("Field[@ID=""" & _
                                                                                            sRetrievalCode & """]"), System.Xml.XmlElement)
                                            If Not oFieldItem Is Nothing Then
                                                oFieldAttrib = oXMLDoc.CreateAttribute("Value")
                                                sValue = oReturnRow("VALUE").ToString
                                                oFieldAttrib.Value = sValue
                                                oFieldItem.Attributes.SetNamedItem(oFieldAttrib)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch
            If Not oWorkDataset Is Nothing Then
                Try
                    oWorkDataset.Dispose()
                Catch
                End Try
                oWorkDataset = Nothing
            End If
        End Try
        If oWorkDataset Is Nothing Then
            DBManager.KillKHDataObject(oKHData)
            Return False
        End If

        ' From here on only the XML document holds the field names and values; the database is not
        ' used again.
        DBManager.KillKHDataObject(oKHData)
        oKHData = Nothing

        Dim oFields As Outlook.PropertyAccessor = Nothing

        ' Any failure while writing stops the remaining fields and returns False without saving
        ' the item; the Finally block still releases the accessor on that path and on the normal
        ' one.
        Try
            ' A failure to get the accessor is swallowed and leaves oFields as Nothing, in which
            ' case no property is written but the item is still saved and True is returned.
            Try
                oFields = oMailItem.PropertyAccessor
            Catch
            End Try
            If Not oFields Is Nothing Then

                Dim oNameAttrib As System.Xml.XmlAttribute

                ' For Each casts each XmlNode from SelectNodes to an XmlElement, visiting the
                ' Fields in the order they were added.
                For Each oFieldItem In oSearchNode.SelectNodes("Field")
                    oNameAttrib = oFieldItem.Attributes.GetNamedItem("OutlookName")
                    oFieldAttrib = oFieldItem.Attributes.GetNamedItem("Value")

                    ' A Field without a Value attribute is still written, as an empty string, so a
                    ' configured field the value procedure did not return clears any earlier value
                    ' on the item.
                    If Not oNameAttrib Is Nothing Then
                        Dim sUPName As String
                        Dim sUPValue As String = String.Empty
                        ' The name is the fixed schema prefix, then the OutlookName, then a
                        ' closing brace. DeleteOptionalIMAPHeaders builds exactly the same string
                        ' to find the property again, so the two must be changed together.
                        sUPName = "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/" & oNameAttrib.Value & "}"
                        If Not oFieldAttrib Is Nothing Then
                            sUPValue = oFieldAttrib.Value
                        End If
                        oFields.SetProperty(sUPName, sUPValue)

                    End If
                Next

            End If

        Catch
            Return False
        Finally
            If Not oFields Is Nothing Then
                Try
                    Runtime.InteropServices.Marshal.ReleaseComObject(oFields)
                Catch
                End Try
                oFields = Nothing
            End If

        End Try

        ' A failed save is swallowed, so True reports that the properties were set, not that the
        ' item was stored.
        Try
            oMailItem.Save()
        Catch
        End Try

        Return True

    End Function

    ''' <summary>
    ''' The literal False is passed ByRef, so VB hands over a temporary and the flag the callee
    ''' raises is discarded.
    ''' </summary>
    Friend Shared Function AddOptionalUserProps(ByRef oProps As Outlook.UserProperties, _
                                                ByVal sCaseCode As String) As Boolean
        Return AddOptionalUserProps(oProps, False, sCaseCode)

    End Function

    ''' <summary>
    ''' Collects fields and values the same way as AddOptionalIMAPHeaders but writes them as text
    ''' user properties in oProps. A failed value query is not turned into False here: the write
    ''' loop still runs, creating any missing properties (and raising bSetHTMLBody) while leaving
    ''' values unchanged, since no Field then carries a Value.
    ''' </summary>
    Friend Shared Function AddOptionalUserProps(ByRef oProps As Outlook.UserProperties, _
                                                ByRef bSetHTMLBody As Boolean, _
                                                ByVal sCaseCode As String) As Boolean

        If oProps Is Nothing Then
            Return False
        End If

        ' As in AddOptionalIMAPHeaders, both Nothing and the empty string return False before the
        ' database is queried.
        If sCaseCode Is Nothing Then
            Return False
        End If

        If String.IsNullOrEmpty(sCaseCode) Then
            Return False
        End If

        Dim sSQL As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oSearchNode As System.Xml.XmlElement
        Dim oFieldItem As System.Xml.XmlElement
        Dim oAttrib As System.Xml.XmlAttribute
        Dim oFieldAttrib As System.Xml.XmlAttribute

        oSearchNode = oXMLDoc.CreateElement("search")
        oXMLDoc.AppendChild(oSearchNode)

        oAttrib = oXMLDoc.CreateAttribute("case")
        oAttrib.Value = sCaseCode
        oSearchNode.Attributes.SetNamedItem(oAttrib)

        '--------------------------------------	
        '   Get Fields to Update from Server	
        '--------------------------------------
        Dim oWorkDataset As DataSet = Nothing
        Dim oKHData As KHData = Nothing
        Dim oFieldRow As DataRow
        Dim sTableCode As String

        Try
            sSQL = "EXEC [dbo].[ky_NETSPGetActiveOutlookFields]"
            oKHData = DBManager.GetGalvoNixObject()
            If Not oKHData Is Nothing Then
                oWorkDataset = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                If Not oWorkDataset Is Nothing Then
                    If Not oWorkDataset.Tables Is Nothing Then
                        If oWorkDataset.Tables.Count > 0 Then
                            If Not oWorkDataset.Tables(0).Rows Is Nothing Then
                                If oWorkDataset.Tables(0).Rows.Count > 0 Then
                                    For Each oFieldRow In oWorkDataset.Tables(0).Rows
                                        sTableCode = ""
                                        Select Case oFieldRow("Table").ToString.ToUpper
                                            Case "MATTERS"
                                                sTableCode = "[MAT:"
                                            Case "CONTACTS"
                                                sTableCode = "[CNT:"
                                            Case "CASEMASTER"
                                                sTableCode = "[CSM:"
                                            Case "CLIENT"
                                                sTableCode = "[LCL:"
                                        End Select
                                        If Not String.IsNullOrEmpty(sTableCode) Then
                                            sTableCode &= oFieldRow.Item("column").ToString.Trim
                                        End If
                                        If Not String.IsNullOrEmpty(sTableCode) Then
                                            '--------------------------------------------	
                                            'Found Field to Update - Add to Search List	
                                            '--------------------------------------------	
                                            sTableCode &= "]"

                                            oFieldItem = oXMLDoc.CreateElement("Field")
                                            oSearchNode.AppendChild(oFieldItem)

                                            oFieldAttrib = oXMLDoc.CreateAttribute("ID")
                                            oFieldAttrib.Value = sTableCode
                                            oFieldItem.Attributes.SetNamedItem(oFieldAttrib)

                                            oFieldAttrib = oXMLDoc.CreateAttribute("OutlookName")
                                            oFieldAttrib.Value = oFieldRow.Item("OutlookName")
                                            oFieldItem.Attributes.SetNamedItem(oFieldAttrib)

                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If

            End If

        Catch
            If Not oWorkDataset Is Nothing Then
                Try
                    oWorkDataset.Dispose()
                Catch
                End Try
                oWorkDataset = Nothing
            End If
        End Try

        ' Released before returning, because on this path no later step releases the data object.
        If oSearchNode.ChildNodes.Count = 0 Then
            DBManager.KillKHDataObject(oKHData)
            Return False
        End If

        sSQL = "EXEC [dbo].[ky_NETSPXMLGetCaseFields] '" & _
                Replace(oXMLDoc.InnerXml, "'", "''") & _
                "'"

        ' Unlike AddOptionalIMAPHeaders, the outcome of this query is not checked afterwards; a
        ' failure only means that no Value attributes are added.
        Try
            If Not oKHData Is Nothing Then
                oWorkDataset = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                If Not oWorkDataset Is Nothing Then
                    If Not oWorkDataset.Tables Is Nothing Then
                        If oWorkDataset.Tables.Count > 0 Then
                            If Not oWorkDataset.Tables(0).Rows Is Nothing Then
                                If oWorkDataset.Tables(0).Rows.Count > 0 Then

                                    Dim oReturnRow As DataRow
                                    Dim sRetrievalCode As String

                                    For Each oReturnRow In oWorkDataset.Tables(0).Rows
                                        sRetrievalCode = ""
                                        sRetrievalCode = oReturnRow("RetrievalCode").ToString

                                        If Not String.IsNullOrEmpty(sRetrievalCode) Then
                                            oFieldItem = CType(oSearchNode.SelectSingleNode("Field[@ID=""" & _
                                                                                                     sRetrievalCode & """]"), System.Xml.XmlElement)
                                            If Not oFieldItem Is Nothing Then
                                                oFieldAttrib = oXMLDoc.CreateAttribute("Value")
                                                oFieldAttrib.Value = oReturnRow("VALUE").ToString
                                                oFieldItem.Attributes.SetNamedItem(oFieldAttrib)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        Catch
            If Not oWorkDataset Is Nothing Then
                Try
                    oWorkDataset.Dispose()
                Catch
                End Try
                oWorkDataset = Nothing
            End If
        End Try
        ' Released whether or not the value query worked, before any user property is touched.
        DBManager.KillKHDataObject(oKHData)
        oKHData = Nothing

        ' A COM failure on any field, such as Add or setting Value, stops the remaining fields and
        ' returns False.
        Try
            For Each oFieldItem In oSearchNode.SelectNodes("Field")
                ' oFieldAttrib first holds the OutlookName, which is used to look up or add the
                ' property, and is then reassigned to the Value attribute further down. Every
                ' Field has an OutlookName because it is set when the element is created.
                oFieldAttrib = oFieldItem.Attributes.GetNamedItem("OutlookName")

                Dim bFound As Boolean
                Dim oNewProp As Outlook.UserProperty = Nothing
                bFound = False
                ' A linear scan of the 1-based collection by exact name. Each non-matching item is
                ' released and cleared before the next, so afterwards oNewProp is either the match
                ' or Nothing. Example: with three properties and the match second, item 1 is
                ' released and the loop exits holding item 2.
                For i As Integer = 1 To oProps.Count
                    oNewProp = oProps.Item(i)
                    If oNewProp.Name = oFieldAttrib.Value Then
                        bFound = True
                        Exit For
                    End If
                    Try
                        Runtime.InteropServices.Marshal.ReleaseComObject(oNewProp)
                    Catch
                    End Try
                    oNewProp = Nothing
                Next

                If Not bFound Then
                    If Not oNewProp Is Nothing Then
                        Try
                            Runtime.InteropServices.Marshal.ReleaseComObject(oNewProp)
                        Catch
                        End Try
                        oNewProp = Nothing
                    End If
                    ' Creating a property counts as a change, so the flag is raised even when no
                    ' value is later written to it.
                    bSetHTMLBody = True
                    ' New properties are always of text type, with the two optional arguments left
                    ' to their defaults.
                    oNewProp = oProps.Add(oFieldAttrib.Value, Outlook.OlUserPropertyType.olText, _
                                          Type.Missing, Type.Missing)
                End If

                If Not oNewProp Is Nothing Then
                    oFieldAttrib = oFieldItem.Attributes.GetNamedItem("Value")

                    If Not oFieldAttrib Is Nothing Then
                        ' Value is late-bound and compared with the string, and it is written only
                        ' when it differs, so running again with unchanged values leaves both the
                        ' property and the flag untouched. Example: existing "ABC" and new "ABC"
                        ' cause no write.
                        If oNewProp.Value <> oFieldAttrib.Value Then
                            bSetHTMLBody = True
                            oNewProp.Value = oFieldAttrib.Value
                        End If
                    End If

                    ' The property is released whether it was found or newly added, so no
                    ' reference outlives one pass of the loop.
                    Try
                        Runtime.InteropServices.Marshal.ReleaseComObject(oNewProp)
                    Catch
                    End Try
                End If
            Next
        Catch
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Builds the same field list without a case attribute or value query and deletes each user
    ''' property whose name equals an OutlookName. Fields with no property on the item are skipped.
    ''' False comes only from an empty field list or a failure in the delete loop.
    ''' </summary>
    Friend Shared Function DeleteOptionalUserProps(ByRef oProps As Outlook.UserProperties) As Boolean
        If oProps Is Nothing Then
            Return False
        End If

        Dim sSQL As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oSearchNode As System.Xml.XmlElement
        Dim oFieldItem As System.Xml.XmlElement
        Dim oFieldAttrib As System.Xml.XmlAttribute

        oSearchNode = oXMLDoc.CreateElement("search")
        oXMLDoc.AppendChild(oSearchNode)

        '--------------------------------------	
        '   Get Fields to Update from Server	
        '--------------------------------------
        Dim oWorkDataset As DataSet = Nothing
        Dim oKHData As KHData = Nothing
        Dim oFieldRow As DataRow
        Dim sTableCode As String

        Try
            sSQL = "EXEC [dbo].[ky_NETSPGetActiveOutlookFields]"
            oKHData = DBManager.GetGalvoNixObject()
            If Not oKHData Is Nothing Then
                oWorkDataset = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                If Not oWorkDataset Is Nothing Then
                    If Not oWorkDataset.Tables Is Nothing Then
                        If oWorkDataset.Tables.Count > 0 Then
                            If Not oWorkDataset.Tables(0).Rows Is Nothing Then
                                If oWorkDataset.Tables(0).Rows.Count > 0 Then
                                    For Each oFieldRow In oWorkDataset.Tables(0).Rows
                                        sTableCode = ""
                                        Select Case oFieldRow("Table").ToString.ToUpper
                                            Case "MATTERS"
                                                sTableCode = "[MAT:"
                                            Case "CONTACTS"
                                                sTableCode = "[CNT:"
                                            Case "CASEMASTER"
                                                sTableCode = "[CSM:"
                                            Case "CLIENT"
                                                sTableCode = "[LCL:"
                                        End Select
                                        If Not String.IsNullOrEmpty(sTableCode) Then
                                            sTableCode &= oFieldRow.Item("column").ToString.Trim
                                        End If
                                        If Not String.IsNullOrEmpty(sTableCode) Then
                                            '--------------------------------------------	
                                            'Found Field to Update - Add to Search List	
                                            '--------------------------------------------	
                                            sTableCode &= "]"

                                            oFieldItem = oXMLDoc.CreateElement("Field")
                                            oSearchNode.AppendChild(oFieldItem)

                                            oFieldAttrib = oXMLDoc.CreateAttribute("ID")
                                            oFieldAttrib.Value = sTableCode
                                            oFieldItem.Attributes.SetNamedItem(oFieldAttrib)

                                            oFieldAttrib = oXMLDoc.CreateAttribute("OutlookName")
                                            oFieldAttrib.Value = oFieldRow.Item("OutlookName")
                                            oFieldItem.Attributes.SetNamedItem(oFieldAttrib)

                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If

            End If

        Catch
            If Not oWorkDataset Is Nothing Then
                Try
                    oWorkDataset.Dispose()
                Catch
                End Try
                oWorkDataset = Nothing
            End If
        End Try
        ' The data object is released straight after the field list is read, since no value query
        ' follows.
        DBManager.KillKHDataObject(oKHData)
        oKHData = Nothing

        If oSearchNode.ChildNodes.Count = 0 Then
            Return False
        End If

        Try
            For Each oFieldItem In oSearchNode.SelectNodes("Field")
                oFieldAttrib = oFieldItem.Attributes.GetNamedItem("OutlookName")

                Dim oUP As Outlook.UserProperty = Nothing

                ' A failed Find is treated as not found, so that field is skipped.
                Try
                    oUP = oProps.Find(oFieldAttrib.Value)
                Catch
                End Try
                If Not oUP Is Nothing Then
                    Try
                        ' Delete and release errors are swallowed separately, so one property that
                        ' cannot be removed does not stop the rest.
                        oUP.Delete()
                    Catch
                    End Try
                    Try
                        Runtime.InteropServices.Marshal.ReleaseComObject(oUP)
                    Catch
                    End Try
                    oUP = Nothing
                End If

            Next
        Catch
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Removes the named string properties that AddOptionalIMAPHeaders writes, building each name
    ''' in the same way from the OutlookName. A property is dropped only when GetStringProperty
    ''' returns a non-empty string for it, so one holding an empty string is left in place.
    ''' </summary>
    Friend Shared Function DeleteOptionalIMAPHeaders(ByRef oPA As Outlook.PropertyAccessor) As Boolean
        If oPA Is Nothing Then
            Return False
        End If

        Dim sSQL As String
        Dim oXMLDoc As New System.Xml.XmlDocument
        Dim oSearchNode As System.Xml.XmlElement
        Dim oFieldItem As System.Xml.XmlElement
        Dim oFieldAttrib As System.Xml.XmlAttribute

        oSearchNode = oXMLDoc.CreateElement("search")
        oXMLDoc.AppendChild(oSearchNode)

        '--------------------------------------	
        '   Get Fields to Update from Server	
        '--------------------------------------
        Dim oWorkDataset As DataSet = Nothing
        Dim oKHData As KHData = Nothing
        Dim oFieldRow As DataRow
        Dim sTableCode As String

        Try
            sSQL = "EXEC [dbo].[ky_NETSPGetActiveOutlookFields]"
            oKHData = DBManager.GetGalvoNixObject()
            If Not oKHData Is Nothing Then
                oWorkDataset = oKHData.FillDataSetFromStatementWithoutTransaction(sSQL)
                If Not oWorkDataset Is Nothing Then
                    If Not oWorkDataset.Tables Is Nothing Then
                        If oWorkDataset.Tables.Count > 0 Then
                            If Not oWorkDataset.Tables(0).Rows Is Nothing Then
                                If oWorkDataset.Tables(0).Rows.Count > 0 Then
                                    For Each oFieldRow In oWorkDataset.Tables(0).Rows
                                        sTableCode = ""
                                        Select Case oFieldRow("Table").ToString.ToUpper
                                            Case "MATTERS"
                                                sTableCode = "[MAT:"
                                            Case "CONTACTS"
                                                sTableCode = "[CNT:"
                                            Case "CASEMASTER"
                                                sTableCode = "[CSM:"
                                            Case "CLIENT"
                                                sTableCode = "[LCL:"
                                        End Select
                                        If Not String.IsNullOrEmpty(sTableCode) Then
                                            sTableCode &= oFieldRow.Item("column").ToString.Trim
                                        End If

                                        If Not String.IsNullOrEmpty(sTableCode) Then
                                            '--------------------------------------------	
                                            'Found Field to Update - Add to Search List	
                                            '--------------------------------------------	
                                            sTableCode &= "]"

                                            oFieldItem = oXMLDoc.CreateElement("Field")
                                            oSearchNode.AppendChild(oFieldItem)

                                            oFieldAttrib = oXMLDoc.CreateAttribute("ID")
                                            oFieldAttrib.Value = sTableCode
                                            oFieldItem.Attributes.SetNamedItem(oFieldAttrib)

                                            oFieldAttrib = oXMLDoc.CreateAttribute("OutlookName")
                                            oFieldAttrib.Value = oFieldRow.Item("OutlookName")
                                            oFieldItem.Attributes.SetNamedItem(oFieldAttrib)

                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If

            End If

        Catch
            If Not oWorkDataset Is Nothing Then
                Try
                    oWorkDataset.Dispose()
                Catch
                End Try
                oWorkDataset = Nothing
            End If
        End Try
        ' The data object is released before the accessor is used, since only the field list is
        ' needed.
        DBManager.KillKHDataObject(oKHData)
        oKHData = Nothing
        If oSearchNode.ChildNodes.Count = 0 Then
            Return False
        End If

        Try
            If Not oPA Is Nothing Then

                Dim sUPName As String

                For Each oFieldItem In oSearchNode.SelectNodes("Field")
                    oFieldAttrib = oFieldItem.Attributes.GetNamedItem("OutlookName")
                    Dim sUPValue As String = String.Empty
                    If Not oFieldAttrib Is Nothing Then
                        sUPValue = oFieldAttrib.Value
                    End If
                    ' A Field whose OutlookName is empty is skipped, so no name is built from the
                    ' bare prefix.
                    If Not String.IsNullOrEmpty(sUPValue) Then
                        ' The value read here serves only as an existence test for the drop that
                        ' follows.
                        sUPName = GetStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/" & sUPValue & "}")
                        If Not String.IsNullOrEmpty(sUPName) Then
                            DropStringProperty(oPA, "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/" & sUPValue & "}")
                        End If

                    End If
                Next
            End If
        Catch
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' As with the short AddOptionalUserProps overload, the literal False is passed ByRef as a
    ''' temporary, so any change to the flag is lost.
    ''' </summary>
    Friend Shared Sub AddUserProperty(ByVal PropName As String, _
                                      ByVal PropVal As String, _
                                      ByRef oProps As Outlook.UserProperties)
        AddUserProperty(PropName, PropVal, oProps, False)
    End Sub

    ''' <summary>
    ''' Finds or adds one text user property and sets its value, raising bSetHTMLBody when the
    ''' property is created or its value changes. Any error is logged with the name and value and
    ''' then swallowed, so the caller gets no sign of failure.
    ''' </summary>
    Friend Shared Sub AddUserProperty(ByVal PropName As String, _
                                      ByVal PropVal As String, _
                                      ByRef oProps As Outlook.UserProperties, _
                                      ByRef bSetHTMLBody As Boolean)

        Dim oNewProp As Outlook.UserProperty = Nothing
        Try
            Try
                ' A Find error is swallowed and treated as not found, which leads to a new
                ' property being added.
                oNewProp = oProps.Find(PropName)
            Catch ex As Exception

            End Try
            If oNewProp Is Nothing Then
                bSetHTMLBody = True
                oNewProp = oProps.Add(PropName, Outlook.OlUserPropertyType.olText, _
                                      Type.Missing, Type.Missing)
            End If
            ' Only a differing value is written, so setting the same value again leaves the flag
            ' as it was. If Add threw above, control has already gone to the handler and skipped
            ' this step.
            If oNewProp.Value <> PropVal Then
                bSetHTMLBody = True
                oNewProp.Value = PropVal
            End If

        Catch ex As Exception
            ' Logged at warning level only; the property may then be missing or hold its old
            ' value.
            Debug.DebugMessage(DebugLevel.Warning, _
                        "Error Setting oProperty - Name: " & PropName & " Value: " & PropVal)

        End Try


        ' This runs after the handler, so the property is released whether or not setting it
        ' worked.
        If Not oNewProp Is Nothing Then
            Try
                Runtime.InteropServices.Marshal.ReleaseComObject(oNewProp)
            Catch ex As Exception

            End Try
            oNewProp = Nothing
        End If
    End Sub

End Class
End Namespace
