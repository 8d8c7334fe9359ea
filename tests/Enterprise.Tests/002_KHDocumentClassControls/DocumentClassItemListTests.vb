Imports System.Data
Imports KHDocumentClassControls
Imports Xunit

Namespace KHDocumentClassControlsTests
    Public Class DocumentClassItemListTests
        Private Shared Function Classes(ParamArray aRows As Object()()) As DataSet
            Dim oDS As New DataSet
            Dim oT As DataTable = oDS.Tables.Add()
            oT.Columns.Add("ClassCode") : oT.Columns.Add("ClassDescription") : oT.Columns.Add("Retired")
            For Each aRow In aRows
                oT.Rows.Add(aRow)
            Next
            Return oDS
        End Function

        ' The picker's list: loading shows every class; a search keeps the classes whose code or
        ' description holds the text, ignoring case, and tells the binding that FilteredList changed.
        <Fact>
        Public Sub SearchFiltersOnCodeOrDescription()
            Dim oList As New DocumentClassItemList
            Dim lstChanged As New List(Of String)
            AddHandler oList.PropertyChanged, Sub(s, e) lstChanged.Add(e.PropertyName)
            Assert.Empty(oList.FilteredList)
            oList.SetList(Classes({"GEN", "General", "N"}, {"LET", "Letter out", "N"}, {"OLD", "Legacy gen", "Y"}))
            Assert.Equal(3, oList.FilteredList.Count)
            oList.DoSearch("gEn")
            Assert.Equal({"GEN", "OLD"}, oList.FilteredList.Select(Function(o) o.ClassCode).ToArray())
            oList.DoSearch("xyz")
            Assert.Empty(oList.FilteredList)
            Assert.Equal({"FilteredList", "FilteredList", "FilteredList"}, lstChanged.ToArray())
        End Sub

        ' A row that cannot be read ends the load; the classes read before it stay listed.
        <Fact>
        Public Sub BadRowKeepsEarlierRows()
            Dim oList As New DocumentClassItemList
            oList.SetList(Classes({"GEN", "General", "N"}, {"BAD", DBNull.Value, "N"}, {"LET", "Letter", "N"}))
            Assert.Equal("GEN", Assert.Single(oList.FilteredList).ClassCode)
        End Sub
    End Class
End Namespace
