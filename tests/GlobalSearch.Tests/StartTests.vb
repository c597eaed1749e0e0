Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub InitAppLoadsTheExclusionPatternsFromAppSettings()
        ' The sample settings also drop "and" and the % character.
        IGWebAppSecure.modData.ConnStr = GlobalSearchMod.InitApp()
        Assert.Equal("»red»50»", GSSearch.GenerateSearchString("red and 50%"))
    End Sub
End Class
