' Runs a search across configurable modules and sends the browser to a results page. On the first
' load the page fills the module list, applies the query-string options, ties the Enter key to the
' search button, lists the match types and loads the field checklist. A search click builds a
' search string, gets a search ID and runs DoSearch for one module or for every module. DoSearch
' reads that module's settings from tblMainLookup and passes them to GSSearch.GenerateResult and
' then GenerateDisplay, which use the same ID and tblGlobalSearchResult. strError is passed ByRef
' through every call, so any text in it stops the redirect and is shown in an alert.
Imports System.Configuration
Imports IGWebAppSecure
Public Class GlobalSearchMain
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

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
        'Put user code to initialize the page here
        If Not IsPostBack Then
            ddlModules.ConnectionString = ConnStr
            If NZInt(Request.QueryString.Item("BROnly"), 0) = 1 Then
                ' When BROnly=1, the quoted literal 'Module' in the list's query becomes
                ' 'ModuleBR'. This has an effect only if SQLString contains that exact quoted
                ' text.
                ddlModules.SQLString = Replace(ddlModules.SQLString, "'Module'", "'ModuleBR'")
            End If
            ' "All Modules" with value "-1" becomes item 0. btnSearch_Click loops from index 1 to
            ' skip it, and LoadFields treats index 0 as "no single module".
            ddlModules.Populate(True, "All Modules", "-1")

            If Request.QueryString.Item("ModName") <> "" Then
                ' AddIfNotPresent is False, so an unknown ModName adds no item and the selection
                ' stays on "All Modules".
                AssignDDLValue(Request.QueryString.Item("ModName"), ddlModules, False)
            End If

            ' OO defaults to 1, so only an explicit OO=0 hides the panel.
            If NZInt(Request.QueryString.Item("OO"), 1) = 0 Then
                pnlOO.Style.Add("display", "none")
            End If

            ' Key code 13 is Enter. The handler clicks the search button on the client and returns
            ' false, so the form's default submit does not fire as well.
            txtSearch.Attributes.Add("onkeydown", "if (event.keyCode == 13) {if (document.getElementById('" & btnSearch.ClientID & "') != null) {document.getElementById('" & btnSearch.ClientID & "').click();}return false;}")
            ' The options are the enum member names, and the click handler turns the chosen name
            ' back into a MatchType with Enum.Parse. Index 0 selects the first declared member.
            rblMatchType.DataSource = [Enum].GetNames(GetType(GSSearch.MatchType))
            rblMatchType.DataBind()
            rblMatchType.SelectedIndex = 0
            LoadFields()
        End If
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click

        Dim SID As Integer
        Dim SearchStr As String
        Dim strError As String = String.Empty
        ' An empty strError means the text was accepted. Any text skips the search and goes
        ' straight to the alert.
        SearchStr = GSSearch.GenerateSearchString(txtSearch.Text, strError)

        If Len(strError) <= 0 Then
            '-- Generate search ID in tblGlobalSearch table.
            SID = GSSearch.GenerateSearchID(SearchStr, "tblGlobalSearch", strError)

			' A zero or negative ID skips the searches and falls through to the alert with
			' whatever GenerateSearchID left in strError.
			If SID > 0 Then
				If ddlModules.SelectedValue = "-1" Then
					'-- All Modules
					For cnt As Integer = 1 To ddlModules.Items.Count - 1
                        ' Every module runs even if an earlier one fails; their messages pile up
                        ' in strError. No field scope is passed here, so SearchScope stays
                        ' Nothing.
                        DoSearch(SID, SearchStr, ddlModules.Items(cnt).Value, strError, [Enum].Parse(GetType(GSSearch.MatchType), rblMatchType.SelectedValue))
                    Next
				Else
					'-- One Module
					DoSearch(SID, SearchStr, ddlModules.SelectedValue, strError, [Enum].Parse(GetType(GSSearch.MatchType), rblMatchType.SelectedValue), cblFields.SelectedValues("|"))
				End If

				' A single error from any module cancels the redirect.
				If Len(strError) <= 0 Then
                    Session("UserSearchText") = txtSearch.Text
                    ' location.replace changes the parent window without adding a history entry.
                    ' The page passes the search ID as CSID and passes ModName on only when it was
                    ' given.
                    RegisterClientScriptBlock("RedirectToSearchResult", "<script>window.parent.document.location.replace('" & Request.ApplicationPath & "/GlobalSearch/GlobalSearch/SearchLR.aspx?CSID=" & SID & IIf(Request.QueryString.Item("ModName") <> "", "&ModName=" & Server.UrlEncode(Request.QueryString.Item("ModName")), "") & "');</script>")
                    Exit Sub
                End If
			End If
        End If

        ' All failure paths reach this line. ScriptQuotes escapes backslashes and single quotes so
        ' the message stays inside the JavaScript string literal.
        RegisterClientScriptBlock("Error", "<script>alert('" & ScriptQuotes(strError) & "');</script>")

    End Sub
	''' <summary>
	''' SearchID: Search ID in the Search table for the current text.
	''' </summary>
	''' <param name="SearchID"></param>
	''' <param name="SearchString"></param>
	''' <param name="ModName"></param>
	''' <param name="strError"></param>
	''' <param name="Matching"></param>
	''' <param name="SearchScope"></param>
	''' <remarks></remarks>
	Private Sub DoSearch(ByVal SearchID As Integer, ByVal SearchString As String, ByVal ModName As String, ByRef strError As String, Optional ByVal Matching As GSSearch.MatchType = GSSearch.MatchType.Partial, Optional ByVal SearchScope As String = Nothing)
        Dim strSQL As String
        Dim dt As DataTable
        Dim r As DataRow
        Dim Key1 As String
        Dim Key2 As String
        Dim Key3 As String
        Dim View As String
        Dim Title As String
        Dim Description As String
        Dim Link As String
        Dim Target As String
        Dim OLLit As String
        Dim ILLit As String
        Dim IRLit As String
        Dim ORLit As String
        Dim ConnStr As String
        Dim TblSec As String
        Dim TblSecOn As String
        Dim FKey1 As String
        Dim FKey2 As String
        Dim FKey3 As String
        Dim TblLookup As String
        Dim SearchCat As String
        Dim TargetFld As String

        '-- Select configuration data from tblMainLookup
        strSQL = "SELECT LookupKey, Description FROM tblMainLookup WHERE LookupCat = " & SQLQuotes(ModName, DBType.DBStringN)
        dt = New DataTable

        ' When no settings rows come back, the module is reported as an error and nothing is
        ' generated for it.
        If ExecSQLDR(strSQL, dt) > 0 Then
            '-- Load config data to the corresponding variables.
            Key1 = ""
            Key2 = ""
            Key3 = ""
            View = ""
            ' Title, Description, Link and the four *Lit values default to SQL Unicode literals
            ' such as N''. They are used as SQL text, and module rows may replace them.
            Title = "N''"
            Description = "N''"
            Link = "N'#'"
            TblLookup = ""
            SearchCat = ""
            Target = SQLQuotes("'_self'", DBType.DBStringN)
            OLLit = "N''"
            ILLit = "N''"
            IRLit = "N''"
            ORLit = "N''"
            ' This local value shadows the page's ConnStr. GenerateResult uses it, which may be
            ' the module's own connection, while GenerateDisplay always uses modData.ConnStr.
            ConnStr = modData.ConnStr
            TblSec = ""
            TblSecOn = ""
            FKey1 = ""
            FKey2 = ""
            FKey3 = ""
            ' TargetFld is fixed and no lookup key can change it.
            TargetFld = "Target"

            For Each r In dt.Rows
                ' UCase makes the keys case-insensitive. Unknown keys are ignored, and when a key
                ' repeats, the last row wins.
                Select Case UCase(NZStr(r.Item("LookupKey")))
                    Case "KEY1"
                        Key1 = NZStr(r.Item("Description"))
                    Case "KEY2"
                        Key2 = NZStr(r.Item("Description"))
                    Case "KEY3"
                        Key3 = NZStr(r.Item("Description"))
                    Case "VIEW"
                        View = NZStr(r.Item("Description"))
                    Case "TITLE"
                        Title = NZStr(r.Item("Description"))
                    Case "DESC"
                        Description = NZStr(r.Item("Description"))
                    Case "LINK"
                        Link = NZStr(r.Item("Description"))
                    Case "JS"
                        Target = NZStr(r.Item("Description"))
                    Case "TBLLOOKUP"
                        TblLookup = NZStr(r.Item("Description"))
                    Case "SEARCHCAT"
                        SearchCat = NZStr(r.Item("Description"))
                    Case "CONNSTR"
                        ' Its Description names an appSettings key, as in LoadFields. With no such
                        ' key, the page's ConnStr stays.
                        ConnStr = NZStr(System.Configuration.ConfigurationManager.AppSettings.Item(NZStr(r.Item("Description"))), ConnStr)
                    Case "OLLIT"
                        OLLit = NZStr(r.Item("Description"))
                    Case "ILLIT"
                        ILLit = NZStr(r.Item("Description"))
                    Case "IRLIT"
                        IRLit = NZStr(r.Item("Description"))
                    Case "ORLIT"
                        ORLit = NZStr(r.Item("Description"))
                    Case "TBLSEC"
                        TblSec = NZStr(r.Item("Description"))
                    Case "TBLSECON"
                        TblSecOn = NZStr(r.Item("Description"))
                    Case "FKEY1"
                        FKey1 = NZStr(r.Item("Description"))
                    Case "FKEY2"
                        FKey2 = NZStr(r.Item("Description"))
                    Case "FKEY3"
                        FKey3 = NZStr(r.Item("Description"))
                End Select
            Next

            '-- Generate search result.
            If GSSearch.GenerateResult(SearchID, SearchString, "tblGlobalSearchResult", TblLookup, SearchCat, ModName, Key1, Key2, Key3, TblSec, TblSecOn, FKey1, FKey2, FKey3, TargetFld, ConnStr, strError, Matching, SearchScope) > 0 Then
                '-- Generate display record.
                If GSSearch.GenerateDisplay(SearchID, "tblGlobalSearchResult", ModName, Key1, Key2, Key3, Title, Description, Link, Target, OLLit, ILLit, IRLit, ORLit, View, modData.ConnStr, strError) > 0 Then

                End If
            End If

        Else
            ' The message is appended without a separator, so in the all-modules loop several
            ' messages run together.
            strError &= "Error loading " & ModName & " search settings."
            Exit Sub
        End If

    End Sub
#Region "Advanced Options"
    Private Sub ddlModules_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlModules.SelectedIndexChanged
        ' The checklist depends on the selected module, so it is rebuilt on each change.
        LoadFields()
    End Sub
    Private Sub LoadFields()
        ' Index 0 is "All Modules", so fields are offered only when a single module is chosen.
        pnlFields.Visible = (ddlModules.SelectedIndex > 0)
        If pnlFields.Visible Then
            ' The query joins the module's SearchCat row to the category it names and splits each
            ' LookupKey at the pipe. For example, "3|Title" gives dvf 3 and dtf "Title", and rows
            ' are sorted by that number.
            cblFields.SQLString = "SELECT CAST(SUBSTRING(t1.LookupKey,1,CHARINDEX('|',t1.LookupKey)-1) AS INTEGER) AS dvf, " & _
            "SUBSTRING(t1.LookupKey,CHARINDEX('|',t1.LookupKey)+1,LEN(t1.LookupKey)-CHARINDEX('|',t1.LookupKey)) AS dtf " & _
            "FROM tblMainLookup t1 INNER JOIN tblMainLookup t2 ON t1.LookupCat = t2.Description " & _
            "WHERE t2.LookupCat = " & SQLQuotes(ddlModules.SelectedValue, DBType.DBStringN) & " AND t2.LookupKey = 'SearchCat' " & _
            "ORDER BY dvf"
            ' The module's ConnStr lookup row names an appSettings key, as DoSearch does. If there
            ' is no row or no such key, the page's ConnStr is used.
            cblFields.ConnectionString = NZStr(System.Configuration.ConfigurationSettings.AppSettings.Item(NZStr( _
                ExecSQLScalar("SELECT Description FROM tblMainLookup WHERE LookupCat = " & SQLQuotes(ddlModules.SelectedValue, DBType.DBStringN) & " AND LookupKey = 'ConnStr'"), "")), ConnStr)
            cblFields.Populate(False)
            ' Every field starts checked, so an untouched list searches all fields. The checked
            ' values are joined with "|" and passed to DoSearch as SearchScope.
            cblFields.SelectAll()
        End If
    End Sub
    Private Sub lbnAdvOpt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnAdvOpt.Click
        ' LoadFields runs again so that the panel shows fields for the module selected now.
        pnlAdvOpt.Visible = Not pnlAdvOpt.Visible
        LoadFields()
    End Sub
#End Region
End Class
