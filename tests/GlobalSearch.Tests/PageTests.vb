Imports System.Data.SqlClient
Imports Xunit

''' <summary>The pages through the running site (scripts/start), as a browser uses them.</summary>
Public Class PageTests
    ''' <summary>
    ''' xUnit builds a new PageTests for each fact, so every test starts with its own Browser; the
    ''' asserts read Html as the page last fetched by Open or Post.
    ''' </summary>
    Private ReadOnly Browser As New Browser

    <Fact>
    Public Sub GlobalSearchListsModulesAndSendsTheSearchToSearchLR()
        Assert.Contains("<option value=""Products"">Products</option>", Browser.Open("GlobalSearch.aspx"))
        Assert.Contains("<option value=""Documents"">Documents</option>", Browser.Html)
        ' A search that passes gives no results page here, only a script that sends the parent
        ' document to SearchLR.aspx with the new search's id as CSID; \d+ accepts any id.
        Assert.Matches("<script>window\.parent\.document\.location\.replace\('/portal/GlobalSearch/GlobalSearch/SearchLR\.aspx\?CSID=\d+'\);</script>",
                       Browser.Post("GlobalSearch.aspx", "txtSearch", "oak", "btnSearch", "Search", "ddlModules", "-1"))
    End Sub

    <Fact>
    Public Sub EmptySearchAlertsAndStays()
        Browser.Open("GlobalSearch.aspx")
        Browser.Post("GlobalSearch.aspx", "txtSearch", "", "btnSearch", "Search", "ddlModules", "-1")
        Assert.Contains("<script>alert('Invalid search string. Please refine your search string.');</script>", Browser.Html)
        Assert.DoesNotContain("SearchLR.aspx", Browser.Html)
    End Sub

    <Fact>
    Public Sub SearchLRGivesEachFrameTheOthersAddressAndTheQuery()
        Browser.Open("SearchLR.aspx?CSID=7&ModName=Products")
        ' Each frame's src names the other frame's page: the top bar gets bp=QuickResult.aspx and
        ' the bottom frame tp=QuickSearch.aspx, both followed by the CSID and ModName passed in,
        ' with & written as &amp; in the attribute.
        Assert.Contains("id=""frmTop"" name=""SearchBar"" src=""QuickSearch.aspx?bp=QuickResult.aspx&amp;CSID=7&amp;ModName=Products""", Browser.Html)
        Assert.Contains("id=""frmBottom"" name=""SearchResult"" src=""QuickResult.aspx?tp=QuickSearch.aspx&amp;CSID=7&amp;ModName=Products""", Browser.Html)
        ' An address with a query of its own, and a value holding an &, reach each frame whole.
        Browser.Open("SearchLR.aspx?CSID=7&ModName=Tables%20%26%20Chairs&bp=QuickResult.aspx%3Fx%3D1")
        ' Worked case: bp arrives as QuickResult.aspx?x=1 and the top frame carries it re-encoded
        ' as QuickResult.aspx%3fx%3d1, while ModName "Tables & Chairs" becomes Tables+%26+Chairs,
        ' so its & cannot split the query.
        Assert.Contains("src=""QuickSearch.aspx?bp=QuickResult.aspx%3fx%3d1&amp;CSID=7&amp;ModName=Tables+%26+Chairs""", Browser.Html)
        ' The bottom frame uses bp as its own address, so its x=1 comes first and tp, CSID and
        ' ModName follow with &amp; rather than a second ?.
        Assert.Contains("src=""QuickResult.aspx?x=1&amp;tp=QuickSearch.aspx&amp;CSID=7&amp;ModName=Tables+%26+Chairs""", Browser.Html)
    End Sub

    <Fact>
    Public Sub QuickSearchLoadsTheResultsOfTheNewSearch()
        Dim earlier As Integer = Browser.Search("oak")
        Browser.Open("QuickSearch.aspx?bp=QuickResult.aspx&CSID=" & earlier)
        Browser.Post("QuickSearch.aspx?bp=QuickResult.aspx&CSID=" & earlier, "txtSearch", "table", "btnSearch", "Search", "ddlModules", "-1")
        ' The posted search answers with a script that turns PleaseWait.aspx into QuickResult.aspx
        ' and ends the address with &csid=; the number captured there is the new search's id,
        ' which must exceed the earlier one.
        Dim csid As Integer = CInt(Text.RegularExpressions.Regex.Match(Browser.Html, ".replace\('PleaseWait\.aspx','QuickResult\.aspx'\) \+ .*? \+ '&csid=(\d+)';window\.parent\.frames\['SearchResult'\]\.document\.location\.replace\(").Groups(1).Value)
        Assert.True(csid > earlier)
    End Sub

    <Fact>
    Public Sub QuickResultListsStrongestFirstAndPages()
        Dim csid As Integer = Browser.Search("oak")
        Browser.Open("QuickResult.aspx?csid=" & csid)
        ' The seven hits are SearchTests' six Products rows plus its one Documents row; the four
        ' scoring 100 lead Oak Office Desk at 60, and the page stops after five titles.
        Assert.Equal({"Oak Dining Table", "Oak Coffee Table", "Oak Wardrobe", "Oak care guide", "Oak Office Desk"}, Browser.Titles)
        Assert.Contains("<span id=""lblResultCount"">7</span>", Browser.Html)
        Browser.Post("QuickResult.aspx?csid=" & csid, "__EVENTTARGET", "NextPage")
        Assert.Equal({"Red Bookshelf", "Queen Bed Frame"}, Browser.Titles)
    End Sub

    <Fact>
    Public Sub SortHeaderTurnsTheOrderAndBack()
        Dim csid As Integer = Browser.Search("oak")
        Browser.Open("QuickResult.aspx?csid=" & csid)
        ' dgResult$ctl00$ctl00 is the grid header's sort link: one post lists weakest first (40,
        ' 40, 60, 100, 100), and a second post restores strongest first.
        Browser.Post("QuickResult.aspx?csid=" & csid, "__EVENTTARGET", "dgResult$ctl00$ctl00")
        Assert.Equal({"Red Bookshelf", "Queen Bed Frame", "Oak Office Desk", "Oak Dining Table", "Oak Coffee Table"}, Browser.Titles)
        Browser.Post("QuickResult.aspx?csid=" & csid, "__EVENTTARGET", "dgResult$ctl00$ctl00")
        Assert.Equal({"Oak Dining Table", "Oak Coffee Table", "Oak Wardrobe", "Oak care guide", "Oak Office Desk"}, Browser.Titles)
    End Sub

    <Fact>
    Public Sub AdvancedOptionsListTheModulesFieldsAllChecked()
        Browser.Open("GlobalSearch.aspx")
        ' The lbnAdvOpt link posts back with Products chosen; each of its fields comes as a
        ' checked box whose value is its number, 1 for Name and 2 for Details.
        Browser.Post("GlobalSearch.aspx", "__EVENTTARGET", "lbnAdvOpt", "ddlModules", "Products")
        Assert.Contains("name=""cblFields$0"" checked=""checked"" value=""1"" /><label for=""cblFields_0"">Name</label>", Browser.Html)
        Assert.Contains("name=""cblFields$1"" checked=""checked"" value=""2"" /><label for=""cblFields_1"">Details</label>", Browser.Html)
    End Sub

    <Fact>
    Public Sub QuickSearchShowsTheSessionsSearchTextOnce()
        Browser.Search("oak table")
        Assert.Contains("value=""oak table""", Browser.Open("QuickSearch.aspx?bp=QuickResult.aspx"))
        ' The session's search text fills the box on the first load only; loading the page again
        ' must leave it out.
        Assert.DoesNotContain("value=""oak table""", Browser.Open("QuickSearch.aspx?bp=QuickResult.aspx"))
    End Sub

    <Fact>
    Public Sub BothSearchPagesSearchAModuleInTheDatabaseThatItsConnStrRowNames()
        Dim archive As String = Configuration.ConfigurationManager.AppSettings("ArchiveDB")
        ' The stand-in keeps this second database until the next start, so the sample goes in once.
        Try
            ' The probe throws SqlException while the archive lacks tblProducts, and only then is
            ' the sample script run there to build and fill it.
            Count(archive, "SELECT COUNT(*) FROM tblProducts")
        Catch ex As SqlException
            Count(archive, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../src/App_Data/GlobalSearch.sql")))
        End Try
        Dim main As String = Configuration.ConfigurationManager.ConnectionStrings.Item("CydeVio").ConnectionString
        ' This lookup row gives Products a ConnStr naming the ArchiveDB setting, so both search
        ' pages search that module in the archive database.
        Count(main, "INSERT INTO tblMainLookup VALUES (N'Products', N'ConnStr', N'ArchiveDB', 0)")
        Try
            Dim csid As Integer = Browser.Search("oak")
            Assert.Equal(6, Count(archive, "SELECT COUNT(*) FROM tblGlobalSearchResult WHERE SearchID = @SearchID", csid))
            Browser.Open("QuickSearch.aspx?bp=QuickResult.aspx")
            Browser.Post("QuickSearch.aspx?bp=QuickResult.aspx", "txtSearch", "oak", "btnSearch", "Search", "ddlModules", "Products")
            csid = CInt(Text.RegularExpressions.Regex.Match(Browser.Html, "'&csid=(\d+)'").Groups(1).Value)
            Assert.Equal(6, Count(archive, "SELECT COUNT(*) FROM tblGlobalSearchResult WHERE SearchID = @SearchID", csid))
        Finally
            ' Deleting the row in Finally points Products back at the main database for later
            ' tests, even when an assert above fails.
            Count(main, "DELETE FROM tblMainLookup WHERE LookupCat = N'Products' AND LookupKey = N'ConnStr'")
        End Try
    End Sub

    ''' <summary>Runs SQL, with any @SearchID, on the database of ConnStr; gives the first value, or 0.</summary>
    Private Shared Function Count(ByVal ConnStr As String, ByVal SQL As String, Optional ByVal SearchID As Integer = 0) As Integer
        Using cnn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, cnn)
            ' @SearchID is bound only for a positive id, so SQL without that parameter, such as
            ' the INSERT and DELETE above, runs with none.
            If SearchID > 0 Then cmd.Parameters.AddWithValue("@SearchID", SearchID)
            cnn.Open()
            Return CInt(If(cmd.ExecuteScalar(), 0))
        End Using
    End Function
End Class
