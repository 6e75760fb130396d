Imports Fenvalix.AccessSupport
Imports Xunit

Public Class VersionInfoTests
    <Fact>
    Public Sub StoredVersionTextMapsToItsVersion()
        Assert.Equal(modVersionInfo.eFenvalixVersion.v200, modVersionInfo.ClzVersionParser("2.0.0"))
        Assert.Equal(modVersionInfo.eFenvalixVersion.v99, modVersionInfo.ClzVersionParser("3.041"))
    End Sub
End Class
