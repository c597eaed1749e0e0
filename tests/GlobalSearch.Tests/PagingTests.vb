Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

''' <summary>DGPaging, with the pager controls that QuickResult's markup gives it, on the sample data.</summary>
Public Class PagingTests
    ''' <summary>
    ''' Two rows per page, so small filters still span several pages.
    ''' </summary>
    Private ReadOnly Grid As New DataGrid With {.PageSize = 2}
    Private ReadOnly Pager As New Panel
    Private ReadOnly Paging As DGPaging

    Sub New()
        For Each control As Control In {New DropDownList With {.ID = "cmbPage"}, New LinkButton With {.ID = "FirstPage"}, New LinkButton With {.ID = "PreviousPage"},
                                        New LinkButton With {.ID = "NextPage"}, New LinkButton With {.ID = "LastPage"}, New Label With {.ID = "lblTotalPages"}, New Label With {.ID = "lblResultCount"}}
            Pager.Controls.Add(control)
        Next
        ' RepeaterItem is a naming container; placing Pager inside one lets Pager.FindControl
        ' reach its child labels, which fails while the panel has no container.
        Call New RepeaterItem(0, ListItemType.Item).Controls.Add(Pager)
        Paging = New DGPaging(Grid, Pager, New Label, New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings.Item("CydeVio").ConnectionString))
    End Sub

    Private ReadOnly Property Rows As String()
        Get
            ' Each row's first cell holds the single field selected.
            Return (From item As DataGridItem In Grid.Items Select item.Cells(0).Text).ToArray()
        End Get
    End Property

    <Fact>
    Public Sub LaterPagesKeepToAFilterWithOrAndGroupsAreCountedOnce()
        Paging.strFields = "ProductName"
        Paging.strFrom = "tblProducts"
        Paging.strKeyField = "ProductID"
        Paging.strWhere = "ProductName LIKE N'Oak%' OR ProductName LIKE N'Red%'"
        Paging.strOrderBy = "ProductID"
        Paging.GenGrid()
        Paging.GenGrid(DGPaging.Paging.GotoNextPage)
        ' Page two holds the third and fourth matches by ProductID, so the paging condition must
        ' apply to the whole OR filter.
        Assert.Equal({"Red Office Chair", "Oak Office Desk"}, Rows)

        Paging.strFields = "LookupCat"
        Paging.strFrom = "tblMainLookup"
        Paging.strKeyField = "LookupCat"
        Paging.strWhere = "LookupCat LIKE N'%Fields'"
        Paging.strGroupBy = "LookupCat"
        Paging.strOrderBy = "LookupCat"
        Paging.strPagingCnt = ""
        Paging.GenGrid()
        ' 3 counts the distinct LookupCat groups ending in Fields, not their rows.
        Assert.Equal("3", CType(Pager.FindControl("lblResultCount"), Label).Text)
        Paging.GenGrid(DGPaging.Paging.GotoLastPage)
        ' With two per page, the last page of three groups holds only the last by name.
        Assert.Equal({"ProductSearchFields"}, Rows)
    End Sub
End Class
