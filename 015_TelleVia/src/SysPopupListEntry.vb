''' <summary>
''' Parses a popup text of the form sys:dpopup('category'), after turning curly single quotes into
''' straight ones. It passes the category as the only parameter to DBCode.FillDataSet with the name
''' DocumentPopupsForCategory, then maps each row of the first returned table into a new entry.
''' Malformed text, a failed query or an empty result all give an empty list.
''' </summary>
Friend Class SysPopupListEntry
    Public Shared Function ListSysPopupListEntries(oSysPopupEntry As SysPopupEntry) As List(Of SysPopupListEntry)
        '    1. Parse out
        '       1.  the SQL Category text string, if there is one
        '    2.  Call DocumentPopupsForCategory to get the popups specific to the SQL Category
        '    3.  Create and fill a List(of SysPopupListEntry) to pass back
        Dim list As New List(Of SysPopupListEntry)
        Dim sCategory As String = String.Empty
        If (oSysPopupEntry Is Nothing) Then Return list
        If (String.IsNullOrEmpty(oSysPopupEntry.sPopup)) Then Return list
        sCategory = oSysPopupEntry.sPopup
        ' Word-processor smart quotes are normalised here so that the quote checks below still
        ' match.
        sCategory = sCategory.Replace("‘", "'")
        sCategory = sCategory.Replace("’", "'")

        If (sCategory.IndexOf("sys:dpopup(") < 0) Then Return list
        ' Worked example: sys:dpopup('Vitals') becomes 'Vitals') here, then Vitals') after the
        ' next trim, Vitals' after the ) is removed, and finally Vitals.
        sCategory = sCategory.Substring(Len("sys:dpopup("))
        ' After each trim, an empty remainder returns the empty list, so no later Substring gets a
        ' negative length.
        If (String.IsNullOrEmpty(sCategory)) Then Return list
        If (Not sCategory.Substring(0, 1) = "'") Then Return list
        sCategory = sCategory.Substring(1)
        If (String.IsNullOrEmpty(sCategory)) Then Return list
        If (Not sCategory.Substring(sCategory.Length - 1, 1) = ")") Then Return list
        sCategory = sCategory.Substring(0, sCategory.Length - 1)
        If (String.IsNullOrEmpty(sCategory)) Then Return list
        If (Not sCategory.Substring(sCategory.Length - 1, 1) = "'") Then Return list
        sCategory = sCategory.Substring(0, sCategory.Length - 1)
        If (String.IsNullOrEmpty(sCategory)) Then Return list

        Dim ds As System.Data.DataSet = Nothing

        Try
            ' Any exception from the query is swallowed, which leaves ds as Nothing and the result
            ' empty.
            ds = DBCode.FillDataSet("DocumentPopupsForCategory", New String() {sCategory})
        Catch
        End Try
        If (ds IsNot Nothing) AndAlso (ds.Tables IsNot Nothing) AndAlso (ds.Tables.Count <> 0) AndAlso
            (ds.Tables(0).Rows IsNot Nothing) AndAlso (ds.Tables(0).Rows.Count <> 0) Then
            For Each row As System.Data.DataRow In ds.Tables(0).Rows
                Dim onew As New SysPopupListEntry
                ' Each row must supply columns named exactly KEYFIELD, ActualPopupText,
                ' ListPopupText and Title.
                onew.KEYFIELD = CInt(row.Item("KEYFIELD"))
                onew.ActualPopupText = CStr(row.Item("ActualPopupText"))
                onew.ListPopupText = CStr(row.Item("ListPopupText"))
                onew.Title = CStr(row.Item("Title"))
                list.Add(onew)
            Next
        End If
        Try
            ' Errors while disposing are ignored, so the list already built is still returned.
            If (ds IsNot Nothing) Then ds.Dispose()
        Catch
        End Try
        Try
            ds = Nothing
        Catch
        End Try
        Return list
    End Function

#Region "Properties"
    Public Property KEYFIELD As Integer
    Public Property ActualPopupText As String
    Public Property ListPopupText As String
    Public Property Title As String
    ''' <summary>
    ''' ListSysPopupListEntries never sets Search or Selected, so they stay Nothing and False.
    ''' </summary>
    Public Property Search As String
    Public Property Selected As Boolean
#End Region


End Class
