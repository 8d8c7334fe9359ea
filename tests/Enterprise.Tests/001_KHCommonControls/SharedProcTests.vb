Imports KHCommonControls
Imports Xunit

Namespace KHCommonControlsTests
    Public Class SharedProcTests
        ' Digits only; "00" international prefix dropped; one leading zero becomes the Irish 353.
        ' Under five characters gives "", under five digits is returned without prefix handling.
        <Theory>
        <InlineData("087 123 4567", "353871234567")>
        <InlineData("0044 20 1234", "44201234")>
        <InlineData("+353 87 123", "35387123")>
        <InlineData("0-1-2-3", "0123")>
        <InlineData("0123", "")>
        <InlineData(Nothing, "")>
        Public Sub TryConvertToMobileNo(sInput As String, sExpected As String)
            Assert.Equal(sExpected, SharedProc.TryConvertToMobileNo(sInput))
        End Sub

        ' A label set by the program gives the short forms: initials of two words, "F/e" style.
        <Fact>
        Public Sub FeeEarnerLabelGivesShortLabels()
            SharedProc.FeeEarnerLabel = "Legal Executive"
            Assert.Equal("LE", SharedProc.FELabel)
            Assert.Equal("L/e", SharedProc.FSlashELabel)
        End Sub

        ' No settings table to read: the default comes back, and a Nothing default as "".
        <Fact>
        Public Sub SettingsFallBackToDefault()
            Assert.Equal("dflt", SharedProc.GetConfigurationSetting("NoSuchKey", "dflt"))
            Assert.Equal("", SharedProc.GetUserSetting("NoSuchKey", Nothing))
        End Sub
    End Class
End Namespace
