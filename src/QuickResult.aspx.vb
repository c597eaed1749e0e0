Public Class QuickResult
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        AddHandler PreviousPage.Click, AddressOf PreviousPage_Click
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = ""

        ' Cleared on every request, postbacks included, so no earlier LastPID value survives.
        ViewState.Remove("LastPID")

        If Not IsPostBack Then
            ' A missing csid compares equal to an empty string here, so the grid then stays
            ' unloaded with no message.
            If Request.QueryString("csid") <> "" Then
                ViewState("CSID") = Request.QueryString("csid")

                ' A header whose sort expression equals this value toggles straight to ASC on its
                ' first click.
                ViewState("strOrderBy") = "PercentMatch|PercentMatch"
                ViewState("strOrderDir") = " DESC"
                LoadData(DGPaging.Paging.RegenPaging)
            End If
        End If
    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)

        Dim p As DGPaging

        ' NZInt turns a missing or non-numeric id into 0, so only an integer reaches the query
        ' text.
        hSS.Value = ExecSQLScalar("SELECT SearchString FROM tblGlobalSearch WHERE SearchID = " & NZInt(ViewState("CSID"), 0), 240, False, "")

        p = New DGPaging(dgResult, pnlPaging, lblError, New System.Data.SqlClient.SqlConnection(modData.ConnStr))

        p.strFields = "Title, Description, Link, JS, OLLit, ILLit, IRLit, ORLit"
        p.strFrom = "tblGlobalSearchResult"
        p.strWhere = "SearchID = " & NZInt(ViewState("CSID"), 0)
        p.strKeyField = "tblGlobalSearchResult.ID"

        ' The column chosen in the header (the sort expression before '|') in its saved direction;
        ' ID breaks ties, which keeps row order stable from page to page.
        p.strOrderBy = Split(ViewState("strOrderBy"), "|")(0) & ViewState("strOrderDir") & ", tblGlobalSearchResult.ID"
        p.GenGrid(PagingOpt, False)

        dgResult.Visible = pnlPaging.Visible

        If dgResult.Items.Count = 0 Then
            lblError.Text = "No matching records found.<br>Please refine your search.<br>"
        Else
            RegisterStartupScript("TBB", "<script>ToBeBold();</script>")
        End If
    End Sub

    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        LoadData(DGPaging.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        'Save to viewstate.
        'Toggle to Desc sorting if double click detected
        If ViewState("strOrderBy") = e.SortExpression Then
            ' The leading space matters because the direction follows a column name; any value but
            ' " ASC" becomes " ASC".
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            'Save strOrderBy to look at next sort
            ViewState("strOrderBy") = e.SortExpression
            ' A newly chosen column starts descending only for match strength, so the strongest
            ' matches come first.
            ViewState("strOrderDir") = IIf(InStr(LCase(e.SortExpression), "percentmatch") > 0, " DESC", " ASC")
        End If

        LoadData()
    End Sub

End Class
