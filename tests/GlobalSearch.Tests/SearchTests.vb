Imports System.Data.SqlClient
Imports IGWebAppSecure
Imports Xunit

''' <summary>GSSearch's public calls against the SQL Server stand-in and the sample settings.</summary>
Public Class SearchTests
    ''' <summary>
    ''' Runs once before any test here, as SearchModule, Rows and the GSSearch calls all read
    ''' modData.ConnStr.
    ''' </summary>
    Shared Sub New()
        modData.ConnStr = Configuration.ConfigurationManager.ConnectionStrings.Item("CydeVio").ConnectionString
    End Sub

    ''' <summary>
    ''' Registers Text and fills the results of one sample module with its settings, as the search
    ''' pages do; gives its rows as "Key1 PercentMatch Title", strongest first.
    ''' </summary>
    Private Shared Function SearchModule(ByVal Text As String, ByVal ModName As String, Optional ByVal Matching As GSSearch.MatchType = GSSearch.MatchType.Partial, Optional ByVal Scope As String = Nothing) As List(Of String)
        Dim strError As String = ""
        Dim products As Boolean = ModName = "Products"
        Dim key As String = If(products, "ProductID", "DocID")
        ' Text becomes the »-delimited keyword string, which is registered for the search id that
        ' the result and display steps then fill in turn.
        Dim searchString As String = GSSearch.GenerateSearchString(Text, strError)
        Dim id As Integer = GSSearch.GenerateSearchID(searchString, "tblGlobalSearch", strError)
        ' TrimEnd turns Products into ProductFields and Documents into DocumentFields, the lookup
        ' category of the module's searchable fields; only Documents gets the access table and key
        ' that filter by login.
        GSSearch.GenerateResult(id, searchString, "tblGlobalSearchResult", "tblMainLookup", ModName.TrimEnd("s"c) & "Fields", ModName, key, "", "",
                                If(products, "", "tblDocumentAccess"), If(products, "", "{{RS}}"), If(products, "", "tblSec.DocID"), "", "", "Target", modData.ConnStr, strError, Matching, Scope)
        GSSearch.GenerateDisplay(id, "tblGlobalSearchResult", ModName, key, "", "", If(products, "ProductName", "DocTitle"), "N''", "N'#'", "N''", "N''", "N''", "N''", "N''",
                                 If(products, "tblProducts", "tblDocuments"), modData.ConnStr, strError)
        ' Each step appends any failure to strError, so an empty string means all three succeeded.
        Assert.Equal("", strError)
        Return Rows(id)
    End Function

    ''' <summary>The rows of SQL for SearchID, each row's values joined by spaces.</summary>
    Private Shared Function Rows(ByVal SearchID As Integer, Optional ByVal SQL As String = "SELECT Key1, PercentMatch, Title FROM tblGlobalSearchResult WHERE SearchID = @SearchID ORDER BY PercentMatch DESC, ID") As List(Of String)
        Dim found As New List(Of String)
        Using cnn As New SqlConnection(modData.ConnStr), cmd As New SqlCommand(SQL, cnn)
            cmd.Parameters.AddWithValue("@SearchID", SearchID)
            cnn.Open()
            Using reader As SqlDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    ' DBNull values join as empty text and Trim drops the trailing space, so a row
                    ' with no Title reads as "1 100".
                    found.Add(Trim(String.Join(" ", values)))
                End While
            End Using
        End Using
        Return found
    End Function

    <Fact>
    Public Sub OneModuleIsKeyedScoredAndTitled()
        ' Scores fall 100, 60, 40, and ties keep the order of the result rows' ID, as Rows sorts
        ' on PercentMatch, then ID.
        Assert.Equal({"1 100 Oak Dining Table", "7 100 Oak Coffee Table", "10 100 Oak Wardrobe", "5 60 Oak Office Desk", "2 40 Red Bookshelf", "8 40 Queen Bed Frame"},
                     SearchModule("oak", "Products"))
    End Sub

    ''' <summary>
    ''' Select keeps only each row's Key1.
    ''' </summary>
    <Fact>
    Public Sub ExactMatchingTakesWholeWordsOnly()
        ' "oak." ends products 2 and 8, which only partial matching finds.
        Assert.Equal({"1", "7", "10", "5"}, SearchModule("oak", "Products", GSSearch.MatchType.Exact).Select(Function(r) r.Split(" "c)(0)))
    End Sub

    <Fact>
    Public Sub RequiredAndExcludedWordsScoreAndDrop()
        ' Only the fields holding +oak score; every product with "table" is dropped.
        Assert.Equal({"10 100 Oak Wardrobe", "5 60 Oak Office Desk", "2 40 Red Bookshelf", "8 40 Queen Bed Frame"}, SearchModule("+oak -table", "Products"))
    End Sub

    <Fact>
    Public Sub FieldScopeSearchesOnlyTheChosenFields()
        ' Scope "1" limits matching to the module's field numbered 1; every hit then scores 60, so
        ' the ties fall to ID order and product 5 moves up to second.
        Assert.Equal({"1 60 Oak Dining Table", "5 60 Oak Office Desk", "7 60 Oak Coffee Table", "10 60 Oak Wardrobe"}, SearchModule("oak", "Products", GSSearch.MatchType.Partial, "1"))
    End Sub

    <Fact>
    Public Sub SecurityJoinKeepsWhatTheLoginMaySee()
        ' Document 3 mentions oak too, but only admin may see it.
        Assert.Equal({"1 100 Oak care guide"}, SearchModule("oak", "Documents"))
    End Sub

    <Fact>
    Public Sub ResultAndDisplayRefuseAModuleWithoutKeys()
        Dim strError As String = ""
        ' Empty key fields make both calls return -1, and their messages are appended to strError
        ' back to back with no separator.
        Assert.Equal(-1, GSSearch.GenerateResult(1, "»oak»", "tblGlobalSearchResult", "tblMainLookup", "ProductFields", "Products", "", "", "", "", "", "", "", "", "Target", modData.ConnStr, strError))
        Assert.Equal(-1, GSSearch.GenerateDisplay(1, "tblGlobalSearchResult", "Products", "", "", "", "ProductName", "N''", "N'#'", "N''", "N''", "N''", "N''", "N''", "tblProducts", modData.ConnStr, strError))
        Assert.Equal("Invalid key fieldInvalid Keys Fields", strError)
    End Sub

    <Fact>
    Public Sub SelfContainedSearchRegistersAndScores()
        Dim strError As String = ""
        ' Search registers and scores in one call, with no display step, so Rows shows no titles.
        Dim id As Integer = GSSearch.Search(modData.ConnStr, "oak", "tblGlobalSearch", "tblGlobalSearchResult", "tblMainLookup", "ProductSearchFields", "Key1", strError)
        Assert.Equal("", strError)
        Assert.Equal({"1 100", "7 100", "10 100", "5 60", "2 40", "8 40"}, Rows(id))
        ' Empty text makes Search return 0 in place of an id, with the refinement message.
        Assert.Equal(0, GSSearch.Search(modData.ConnStr, "", "tblGlobalSearch", "tblGlobalSearchResult", "tblMainLookup", "ProductSearchFields", "Key1", strError))
        Assert.Equal("Invalid search string. Please refine your search string.", strError)
    End Sub

    <Fact>
    Public Sub AppendSearchStringExtendsTheSearchOrFails()
        Dim strError As String = ""
        Dim id As Integer = GSSearch.GenerateSearchID("»oak»", "tblGlobalSearch", strError)
        ' A return of 1 marks success; the new keyword is added after the stored string's closing
        ' ».
        Assert.Equal(1, GSSearch.AppendSearchString(id, "table»", "tblGlobalSearch", strError))
        Assert.Equal({"»oak»table»"}, Rows(id, "SELECT SearchString FROM tblGlobalSearch WHERE SearchID = @SearchID"))
        Assert.Equal("", strError)
        ' An id 100000 past the new one matches no search, so 0 comes back and the error names the
        ' table.
        Assert.Equal(0, GSSearch.AppendSearchString(id + 100000, "table»", "tblGlobalSearch", strError))
        Assert.Equal("Error updating tblGlobalSearch", strError)
    End Sub

    <Fact>
    Public Sub QuotedPhraseStaysOneKeyword()
        ' The quotes keep red car, space included, as one keyword, while the + and - prefixes stay
        ' on their words for the required and excluded rules.
        Assert.Equal("»red car»+blue»-green»", GSSearch.GenerateSearchString("""red car"" +blue -green"))
    End Sub
End Class
