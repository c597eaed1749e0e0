Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Class DGPaging

    ''' <summary>
    ''' Selects what GenGrid does before it queries. RegenPaging recounts the rows and rebuilds the
    ''' page list, RegenGridOnly keeps the current page, and the Goto values move the selection in
    ''' cmbPage.
    ''' </summary>
    Friend Enum Paging
        RegenPaging = 0
        RegenGridOnly = 1
        GotoFirstPage = 2
        GotoPrevPage = 3
        GotoNextPage = 4
        GotoLastPage = 5
    End Enum

    ''' <summary>
    ''' These are SQL fragments pasted verbatim into the generated statements. strFields, strFrom
    ''' and strKeyField are always used; the others are added only when non-empty. If strPagingCnt
    ''' is empty, BindPaging builds it and keeps it for later calls.
    ''' </summary>
    Public strFields As String
    Public strFrom As String
    Public strKeyField As String
    Public strWhere As String
    Public strOrderBy As String
    Public strPagingCnt As String
    Public strGroupBy As String

    ''' <summary>
    ''' When strOriAlias and strExtJoin are both non-empty, the page query becomes a derived table
    ''' under strOriAlias. The Ext fields then add columns, a join, a filter and an order to it.
    ''' </summary>
    Public strOriAlias As String
    Public strExtFields As String
    Public strExtJoin As String
    Public strExtWhere As String
    Public strExtOrderBy As String

    Dim DG As DataGrid
    Dim PC As Panel
    Dim SqlConnection1 As SqlConnection
    Dim lblNR As Label
    Dim cmbPage As DropDownList
    Dim FirstPage As LinkButton
    Dim NextPage As LinkButton
    Dim PreviousPage As LinkButton
    Dim LastPage As LinkButton
    Dim lblTotalPages As Label
    Dim lblResultCount As Label

    ''' <summary>
    ''' The panel must contain controls with these IDs, because later code uses the found controls
    ''' without null checks.
    ''' </summary>
    Friend Sub New(ByVal DataGrid1 As DataGrid, ByVal PanelControls As Panel, ByVal lblNoRecords As Label, ByVal cnn As SqlConnection)
        DG = DataGrid1
        PC = PanelControls
        lblNR = lblNoRecords
        SqlConnection1 = cnn
        cmbPage = PC.FindControl("cmbPage")
        FirstPage = PC.FindControl("FirstPage")
        NextPage = PC.FindControl("NextPage")
        PreviousPage = PC.FindControl("PreviousPage")
        LastPage = PC.FindControl("LastPage")
        lblTotalPages = PC.FindControl("lblTotalPages")
        lblResultCount = PC.FindControl("lblResultCount")
    End Sub

    ''' <summary>
    ''' Moves or rebuilds the page selection first. It then reads the chosen page number from
    ''' cmbPage, restyles the pager links, and fetches only that page's rows into the grid.
    ''' </summary>
    Friend Sub GenGrid(Optional ByVal PagingFunc As Paging = Paging.RegenPaging, Optional ByVal bShowHeader As Boolean = False)

        Select Case PagingFunc
            Case Paging.RegenPaging
                BindPaging()
            Case Paging.GotoFirstPage
                cmbPage.SelectedValue = "1"
            Case Paging.GotoPrevPage
                ' PageLinkUpdate makes the Previous and Next links cancel their click on the first
                ' and last pages. This keeps these steps within the listed page numbers.
                cmbPage.SelectedValue = CInt(cmbPage.SelectedValue) - 1
            Case Paging.GotoNextPage
                cmbPage.SelectedValue = CInt(cmbPage.SelectedValue) + 1
            Case Paging.GotoLastPage
                cmbPage.SelectedValue = lblTotalPages.Text
        End Select

        ' A query runs only while the dropdown holds a numeric selection.
        If Len(cmbPage.SelectedValue) > 0 And IsNumeric(cmbPage.SelectedValue) Then
            PageLinkUpdate()

            Dim DataAdapter1 As SqlDataAdapter
            Dim DataSet1 As DataSet

            Dim SqlCommand1 As SqlCommand
            Dim strSQLStmt As String
            Dim strWCnd As String
            ' Earlier pages are skipped by excluding the keys of the first (page-1)*PageSize rows
            ' under the same filter, grouping and order. For example, with PageSize 10 and page 3,
            ' the inner TOP 20 keys are excluded and the outer TOP 10 returns rows 21–30. On page
            ' 1 the offset is 0, so only the plain filter is applied.
            If (CInt(cmbPage.SelectedValue) - 1) * DG.PageSize > 0 Then
                strWCnd = " WHERE " & IIf(Len(strWhere) > 0, "(" + strWhere + ") AND ", "") & strKeyField & " NOT IN (" &
                          "SELECT TOP " & (CInt(cmbPage.SelectedValue) - 1) * DG.PageSize & " " & strKeyField & " FROM " & strFrom &
                          IIf(Len(strWhere) > 0, " WHERE " + strWhere, "") & IIf(Len(strGroupBy) > 0, " Group By " + strGroupBy, "") &
                          IIf(Len(strOrderBy) > 0, " ORDER BY " + strOrderBy, "") & ")"
            Else
                strWCnd = IIf(Len(strWhere) > 0, " WHERE " + strWhere, "")
            End If
            strSQLStmt = "SELECT TOP " & DG.PageSize & " " & strFields & " FROM " & strFrom & strWCnd &
                         IIf(Len(strGroupBy) > 0, " Group By " & strGroupBy, "") &
                         IIf(Len(strOrderBy) > 0, " ORDER BY " & strOrderBy, "")
            ' The extended query may have its own ORDER BY, which then decides the final row order
            ' within the page.
            If Len(strOriAlias) > 0 And Len(strExtJoin) > 0 Then
                strSQLStmt = "SELECT " + strOriAlias + ".*" & IIf(Len(strExtFields) > 0, ", " + strExtFields, "") & " FROM (" & strSQLStmt & ") " & strOriAlias & " " &
                        strExtJoin & IIf(Len(strExtWhere) > 0, " WHERE " + strExtWhere, "") & IIf(Len(strExtOrderBy) > 0, " ORDER BY " + strExtOrderBy, "")
            End If

            DataSet1 = New DataSet
            SqlCommand1 = New SqlCommand(strSQLStmt, SqlConnection1)
            DataAdapter1 = New SqlDataAdapter(SqlCommand1)

            ' Fill opens the closed connection itself and closes it again afterwards, so no
            ' explicit Open is needed here.
            DataSet1.Tables.Add(New DataTable("tblData"))
            DataAdapter1.Fill(DataSet1.Tables(0))

            DG.DataSource = DataSet1
            DG.DataBind()

        End If

    End Sub

    Private Sub BindPaging()
        On Error GoTo L1
        ' The generated count query is stored in strPagingCnt, so later calls reuse it without
        ' rebuilding it.
        If Len(strPagingCnt) = 0 Then
            strPagingCnt = "SELECT Count(" & strKeyField & ") FROM " & strFrom &
                    IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")
            ' With grouping the grid lists one row for each group, so the groups are counted.
            If Len(strGroupBy) > 0 Then strPagingCnt = "SELECT Count(*) FROM (SELECT " & strKeyField & " AS K FROM " & strFrom &
                    IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & " Group By " & strGroupBy & ") G"
        End If

        Dim SqlCommand1 As SqlCommand
        Dim RecordCount As Integer
        Dim TotalPages As Integer

        SqlCommand1 = New SqlCommand(strPagingCnt, SqlConnection1)
        SqlConnection1.Open()
        RecordCount = SqlCommand1.ExecuteScalar
        SqlConnection1.Close()
        lblResultCount.Text = RecordCount
        ' This is a ceiling division. For example, 25 rows with PageSize 10 gives (24\10)+1 = 3.
        ' With 0 rows the result is 1, but that branch shows the no-records message instead.
        TotalPages = ((RecordCount - 1) \ DG.PageSize) + 1
        If RecordCount > 0 Then
            Dim i As Integer

            lblNR.Text = ""
            lblTotalPages.Text = TotalPages
            ' Each item uses the page number as both text and value, so SelectedValue converts
            ' directly to a page index. After the rebuild, the DropDownList reports its first item
            ' as selected, so the grid restarts at page 1.
            cmbPage.Items.Clear()
            For i = 1 To TotalPages
                cmbPage.Items.Add(New ListItem(i, i))
            Next
            PC.Visible = True
        Else
            lblNR.Text = "No records found.<br>"
            PC.Visible = False
        End If
L0:
        SqlCommand1 = Nothing
        Exit Sub
' The error handler closes the connection, shows the HTML-encoded error text, hides the pager, and
' then rejoins the shared cleanup at L0.
L1:
        SqlConnection1.Close()
        lblNR.Text = HttpUtility.HtmlEncode(Err.Description) & "<br>"
        PC.Visible = False
        GoTo L0
    End Sub

    ''' <summary>
    ''' Links at an edge get PagingDisabled and an OnClick of "return false", which stops their
    ''' postback. The other links get PagingEnabled and lose that handler. With a single page, all
    ''' four links end up disabled.
    ''' </summary>
    Private Sub PageLinkUpdate()

        If CInt(cmbPage.SelectedValue) = 1 Then
            FirstPage.CssClass = "PagingDisabled"
            PreviousPage.CssClass = "PagingDisabled"
            FirstPage.Attributes.Add("OnClick", "return false")
            PreviousPage.Attributes.Add("OnClick", "return false")
            If CInt(lblTotalPages.Text) > 1 Then
                NextPage.CssClass = "PagingEnabled"
                LastPage.CssClass = "PagingEnabled"
                NextPage.Attributes.Remove("OnClick")
                LastPage.Attributes.Remove("OnClick")
            Else
                NextPage.CssClass = "PagingDisabled"
                LastPage.CssClass = "PagingDisabled"
                NextPage.Attributes.Add("OnClick", "return false")
                LastPage.Attributes.Add("OnClick", "return false")
            End If
        Else
            FirstPage.CssClass = "PagingEnabled"
            PreviousPage.CssClass = "PagingEnabled"
            FirstPage.Attributes.Remove("OnClick")
            PreviousPage.Attributes.Remove("OnClick")
            If CInt(cmbPage.SelectedValue) <> CInt(lblTotalPages.Text) Then
                NextPage.CssClass = "PagingEnabled"
                LastPage.CssClass = "PagingEnabled"
                NextPage.Attributes.Remove("OnClick")
                LastPage.Attributes.Remove("OnClick")
            Else
                NextPage.CssClass = "PagingDisabled"
                LastPage.CssClass = "PagingDisabled"
                NextPage.Attributes.Add("OnClick", "return false")
                LastPage.Attributes.Add("OnClick", "return false")
            End If
        End If
    End Sub

End Class
