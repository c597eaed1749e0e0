Imports IGWebAppSecure
Imports Xunit

' InitApp changes the patterns for the whole process, which the other tests read.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    <Fact>
    Public Sub InitAppLoadsTheExclusionPatternsFromAppSettings()
        Dim list As String = GlobalSearchMod.strExcludeList, chars As String = GlobalSearchMod.strExcludeChar
        Try
            Assert.Equal("»red»and»50%»", GSSearch.GenerateSearchString("red and 50%"))
            ' As the start does; the sample settings also drop "and" and the % character.
            modData.ConnStr = GlobalSearchMod.InitApp()
            Assert.Equal("»red»50»", GSSearch.GenerateSearchString("red and 50%"))
        Finally
            GlobalSearchMod.strExcludeList = list
            GlobalSearchMod.strExcludeChar = chars
        End Try
    End Sub
End Class
