Imports KHConnectionChecker
Imports Xunit

Namespace KHConnectionCheckerTests
    Public Class ConnectionCheckerTests
        ' A connection that is not Azure SQL (no DB type stored yet) counts as valid without a server check.
        <Fact>
        Public Sub CheckConnectionValid_NonAzureConnectionIsValid()
            GalvoNix.KHData.FullReset(True)
            Assert.True(ConnectionChecker.CheckConnectionValid())
        End Sub
    End Class
End Namespace
