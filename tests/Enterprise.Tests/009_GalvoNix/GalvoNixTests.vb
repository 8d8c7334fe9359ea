Imports GalvoNix
Imports GalvoNix.KDCommon
Imports KHOJWrap
Imports Xunit

Public Class GalvoNixTests
    <Fact>
    Public Sub ConnectionInfo_ReadsBackThroughGetDataValue()
        KHData.FullReset(False)
        Using kh As New KHData()
            kh.ApplicationName("EnterpriseTests")
        End Using
        Dim sEncrypted As String = KHData.ConnectionInfo.ConnectionString
        Assert.EndsWith("Application Name=EnterpriseTests;", KHData.GetDataValue("AllTogetherNow", sEncrypted))
        Assert.DoesNotContain("EnterpriseTests", sEncrypted)
        Assert.DoesNotContain("EnterpriseTests", KHData.GetDataValue("DTValue", sEncrypted))
        KHData.FullReset(False)
    End Sub

    <Fact>
    Public Sub KDEncryption_RoundTripsAndEmptyStaysEmpty()
        Dim sCipher As String = KDEncryption.Encrypt("http://127.0.0.1:5000/")
        Assert.NotEqual("http://127.0.0.1:5000/", sCipher)
        Assert.Equal("http://127.0.0.1:5000/", KDEncryption.Decrypt(sCipher))
        Assert.Equal("", KDEncryption.Decrypt(KDEncryption.Encrypt(Nothing)))
    End Sub

    ' New KHData hands sam.ini's tdf, or without one the default in the code, to Decrypt and goes on with what it
    ' answers. (With a sam.ini KHData reads it through kernel32, which Mono lacks, so the constructor can't be run
    ' here.) Text that is not Base64, and Base64 that is no cipher text, both answer "".
    <Fact>
    Public Sub KDEncryption_AnswersTextItCannotDecryptWithEmpty()
        Assert.Equal("", KDEncryption.Decrypt("<ENCRYPTED_DEFAULT_PASSWORD>"))
        Assert.Equal("", KDEncryption.Decrypt("QUJDRA=="))
    End Sub

    <Fact>
    Public Sub RoamingValues_CancelBlanksAndDefaultsSaveOnlyWhenAsked()
        KHData.CancelAzureLogin()
        Assert.Equal("", KHData.GetRoamingValue("RU", "unset"))
        Assert.Equal("abc", KHData.GetRoamingValue("KHTestSaved", "abc"))
        Assert.Equal("abc", KHData.GetRoamingValue("KHTestSaved", "other"))
        Assert.Equal("d1", KHData.GetRoamingValue("KHTestNotSaved", "d1", False))
        Assert.Equal("d2", KHData.GetRoamingValue("KHTestNotSaved", "d2", False))
    End Sub

    ' Mono's OleDbParameter constructor throws NotImplementedException, so only a missing parameter list runs here.
    <Fact>
    Public Sub ParameterHelper_SerializesNothingAsEmptyList()
        Assert.Equal("[]", ParameterHelper.SerializeParameters(Nothing))
    End Sub

    <Fact>
    Public Sub ReturnedData_ReadsDataSetAndReturnValue()
        Dim oRet As ProcedureReturn2 = ParameterHelper.ReturnedData("{""result"":{""ReturnValue"":7,""Parameters"":[],""Data"":{""Table"":[{""CK"":""k1"",""N"":3}]}}}")
        oRet.result.UpdateParameterList(Nothing)
        Assert.Equal(7, oRet.result.ReturnValue)
        Dim oRow As DataRow = oRet.result.ReturnedDataSet().Tables(0).Rows(0)
        Assert.Equal("k1", oRow("CK"))
        Assert.Equal(3L, oRow("N"))
        Assert.Null(ParameterHelper.ReturnedData("{""result"":null}").result)
    End Sub
End Class
