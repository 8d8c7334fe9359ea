Imports Xunit

''' <summary>
''' These tests call shared static helpers directly, and one reaches a private cached field through
''' reflection.
''' </summary>
Public Class ZenroTroGlobalsTests

    <Fact>
    Public Sub MakeFilePathEvenSaferKeepsLengthAndReplacesUnsafeCharacters()
        ' The slash and colon each become an underscore, so the length stays the same.
        Assert.Equal("a_b_c.txt", ZenroTro.Globals.MakeFilePathEvenSafer("a/b:c.txt"))
        ' Only the question mark is replaced. The hash, space, accented letter, ampersand, hyphen
        ' and equals sign are kept.
        Assert.Equal("Report #2 é&-=_.docx", ZenroTro.Globals.MakeFilePathEvenSafer("Report #2 é&-=?.docx"))
    End Sub

    <Fact>
    Public Sub SplitSearchStringsKeepsQuotedPhrasesWhole()
        ' Two spaces in a row produce no empty entry, and the quoted phrase stays one token.
        Assert.Equal(New String() {"foo", "bar baz", "qux"}, ZenroTro.Globals.SplitSearchStrings("foo ""bar baz""  qux").ToArray())
        ' An unmatched quote acts as a space; blank input gives Nothing.
        Assert.Equal(New String() {"a", "b"}, ZenroTro.Globals.SplitSearchStrings("a ""b").ToArray())
        Assert.Null(ZenroTro.Globals.SplitSearchStrings("   "))
    End Sub

    <Fact>
    Public Sub HTMLEncodeTurnsEachLineBreakIntoOneBR()
        ' A CRLF pair yields a single BR, just as a lone CR or LF does, and the less-than sign is
        ' encoded.
        Assert.Equal("a&lt;b<BR>c<BR>d<BR>e", ZenroTro.Globals.HTMLEncode("a<b" & vbCrLf & "c" & vbCr & "d" & vbLf & "e"))
        ' Nothing gives an empty string rather than Nothing.
        Assert.Equal("", ZenroTro.Globals.HTMLEncode(Nothing))
    End Sub

    <Fact>
    Public Sub CreateATempFolderGivesEmptyWhenTheTempPathCannotBeResolved()
        ' A local application data folder that does not exist leaves the temp path empty.
        Dim oCache = GetType(ZenroTro.Globals).GetField("msEvlavelTempFolderPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        ' The cached temp path and the environment variable are saved so Finally can restore both.
        ' Otherwise later tests in the same process would see a cleared cache and a changed
        ' setting.
        Dim sCached = oCache.GetValue(Nothing)
        Dim sDataHome = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        Try
            ' Clearing the cache forces CreateATempFolder to work the path out again.
            oCache.SetValue(Nothing, Nothing)
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N")))
            Dim sFolder = ZenroTro.Globals.CreateATempFolder(False)
            ' Any folder created despite the expectation is removed, so a failing run leaves
            ' nothing behind.
            If sFolder <> "" AndAlso IO.Directory.Exists(sFolder) Then IO.Directory.Delete(sFolder)
            Assert.Equal("", sFolder)
        Finally
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", sDataHome)
            oCache.SetValue(Nothing, sCached)
        End Try
    End Sub
End Class
