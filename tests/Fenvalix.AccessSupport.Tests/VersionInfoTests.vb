Imports Fenvalix.AccessSupport
Imports Xunit

Public Class VersionInfoTests
    <Fact>
    Public Sub StoredVersionTextMapsToItsVersion()
        ' ClzVersionParser turns stored version text into an eFenvalixVersion member, and by this
        ' assertion "3.041" maps to v99.
        Assert.Equal(modVersionInfo.eFenvalixVersion.v200, modVersionInfo.ClzVersionParser("2.0.0"))
        Assert.Equal(modVersionInfo.eFenvalixVersion.v99, modVersionInfo.ClzVersionParser("3.041"))
    End Sub

    ' AccessService.DBUpgrade upgrades below v348, accepts v348 and refuses anything above it.
    <Fact>
    Public Sub VersionsOrderForTheUpgradeDecision()
        ' The upgrade decision depends on ordering these enum values by plain comparison.
        Assert.True(modVersionInfo.ClzVersionParser("3.0.6") < modVersionInfo.ClzVersionParser("3.47"))
        Assert.Equal(modVersionInfo.eFenvalixVersion.v348, modVersionInfo.ClzVersionParser("3.48"))
        ' Both 3.49 and 9.9 parse to members greater than v348.
        Assert.True(modVersionInfo.ClzVersionParser("3.49") > modVersionInfo.eFenvalixVersion.v348)
        Assert.True(modVersionInfo.ClzVersionParser("9.9") > modVersionInfo.eFenvalixVersion.v348)
    End Sub
End Class
