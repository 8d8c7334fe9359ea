Imports Xunit

Public Class ZenroTroGlobalsTests

    <Fact>
    Public Sub MakeFilePathEvenSaferKeepsLengthAndReplacesUnsafeCharacters()
        Assert.Equal("a_b_c.txt", ZenroTro.Globals.MakeFilePathEvenSafer("a/b:c.txt"))
        Assert.Equal("Report #2 é&-=_.docx", ZenroTro.Globals.MakeFilePathEvenSafer("Report #2 é&-=?.docx"))
    End Sub

    <Fact>
    Public Sub SplitSearchStringsKeepsQuotedPhrasesWhole()
        Assert.Equal(New String() {"foo", "bar baz", "qux"}, ZenroTro.Globals.SplitSearchStrings("foo ""bar baz""  qux").ToArray())
        ' An unmatched quote acts as a space; blank input gives Nothing.
        Assert.Equal(New String() {"a", "b"}, ZenroTro.Globals.SplitSearchStrings("a ""b").ToArray())
        Assert.Null(ZenroTro.Globals.SplitSearchStrings("   "))
    End Sub

    <Fact>
    Public Sub HTMLEncodeTurnsEachLineBreakIntoOneBR()
        Assert.Equal("a&lt;b<BR>c<BR>d<BR>e", ZenroTro.Globals.HTMLEncode("a<b" & vbCrLf & "c" & vbCr & "d" & vbLf & "e"))
        Assert.Equal("", ZenroTro.Globals.HTMLEncode(Nothing))
    End Sub
End Class
