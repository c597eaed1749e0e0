' Serves a quick-search bar: the user picks one module or all modules, enters text and optionally
' narrows the match type and fields, and each module's search settings are read from tblMainLookup
' rows. A click turns the text into a search string and SearchID through GSSearch, runs DoSearch
' once per chosen module, then SendData points the sibling SearchResult frame at a results page
' carrying that SearchID. Errors build up in one strError string across modules and are shown as
' an alert, but SendData still runs. The bp query value is kept in hQS on first load so that later
' postbacks can still build the results address.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class QuickSearch
    Inherits Page

    Protected WithEvents Form1 As HtmlControls.HtmlForm
    Protected WithEvents txtSearch As TextBox
    Protected WithEvents btnSearch As Button
    Protected WithEvents ddlModules As iControls.iDropDownList
    Protected WithEvents lbnAdvOpt As LinkButton
    Protected WithEvents pnlAdvOpt As Panel
    Protected WithEvents pnlMatchType As Panel
    Protected WithEvents rblMatchType As RadioButtonList
    Protected WithEvents pnlFields As Panel
    Protected WithEvents cblFields As iControls.iCheckBoxList
    Protected WithEvents hBPSearch As HtmlControls.HtmlInputHidden
    Protected WithEvents hQS As HtmlControls.HtmlInputHidden

#Region " Windows Form Designer generated code "

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            'Fill drop down list with modules from config table
            ddlModules.ConnectionString = modData.ConnStr
            ddlModules.Populate(True, "All Modules", "-1")
            If Request.QueryString("ModName") <> "" Then
                ddlModules.SelectedValue = Request.QueryString("ModName")
            End If
            ' Saved only on the first request, because SendData runs on a postback where this
            ' query value may be gone.
            hQS.Value = Request.QueryString("bp")
            'set onkeydown event to call the server side when user press enter
            txtSearch.Attributes.Add("onkeydown", "if (event.keyCode == 13) {if (document.getElementById('" & btnSearch.ClientID & "') != null) {document.getElementById('" & btnSearch.ClientID & "').click();}return false;}")
            'set OnClick to add your Javascripts
            btnSearch.Attributes.Add("onclick", "LoadWaitPage();")

            rblMatchType.DataSource = System.Enum.GetNames(GetType(GSSearch.MatchType))
            rblMatchType.DataBind()
            ' The list holds the MatchType names, so its selected value can be turned back into
            ' the enum with Enum.Parse when searching.
            rblMatchType.SelectedIndex = 0

            ' The text is used once; removing it keeps it from filling the box on a later visit.
            If Session("UserSearchText") IsNot Nothing Then
                'read search text from session variable
                txtSearch.Text = Session("UserSearchText")
                'remove the session variable
                Session.Remove("UserSearchText")
            End If
        End If
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        'Changed to use generic search class library
        Dim SearchID As Integer, SearchStr As String, strError As String = ""

        ' A non-empty strError stops the search, and SendData then runs with SearchID 0.
        SearchStr = GSSearch.GenerateSearchString(txtSearch.Text, strError)

        If Len(strError) = 0 Then

            SearchID = GSSearch.GenerateSearchID(SearchStr, "tblGlobalSearch", strError)

            ' A SearchID of zero or less counts as failure, even when strError is empty.
            If SearchID > 0 Then

                If ddlModules.SelectedValue = "-1" Then
                    ' Starts at 1 because LoadFields also treats index 0 as the all-modules entry.
                    ' Every other module is searched with the default field scope.
                    For i = 1 To ddlModules.Items.Count - 1
                        DoSearch(SearchID, SearchStr, ddlModules.Items(i).Value, strError, System.Enum.Parse(GetType(GSSearch.MatchType), rblMatchType.SelectedValue))
                    Next
                Else
                    ' Only a single-module search passes the checked fields, since cblFields is
                    ' loaded only when one module is selected.
                    DoSearch(SearchID, SearchStr, ddlModules.SelectedValue, strError, System.Enum.Parse(GetType(GSSearch.MatchType), rblMatchType.SelectedValue), cblFields.SelectedValues("|"))
                End If

                ' Both branches call SendData, so results from the modules that succeeded are
                ' still shown after an error alert.
                If Len(strError) = 0 Then
                    SendData(SearchID)
                Else
                    RegisterClientScriptBlock("Error", "<script>alert('" & GlobalSearchMod.ScriptQuotes(strError) & "');</script>")
                    SendData(SearchID)
                End If

            Else
                RegisterClientScriptBlock("Error", "<script>alert('" & GlobalSearchMod.ScriptQuotes(strError) & "');</script>")
                SendData(SearchID)
            End If
        Else
            RegisterClientScriptBlock("Error", "<script>alert('" & GlobalSearchMod.ScriptQuotes(strError) & "');</script>")
            SendData(SearchID)
        End If

    End Sub

    ''' <summary>
    ''' Reads each module's LookupKey/Description rows into local settings, then calls
    ''' GenerateResult. GenerateDisplay runs only when GenerateResult returns more than 0.
    ''' </summary>
    Private Sub DoSearch(SearchID As Integer, SearchString As String, ModName As String, ByRef strError As String, Optional Matching As GSSearch.MatchType = GSSearch.MatchType.Partial, Optional SearchScope As String = Nothing)
        'Changed to use generic search class library

        Dim sSQL As String, dt As New DataTable
        Dim ConnStr As String, CatKey1 As String, CatKey2 As String, CatKey3 As String
        Dim ViewName As String, DspTitle As String, DspDesc As String, LinkStr As String, LinkTarget As String, OLLit As String
        Dim ILLit As String, IRLit As String, ORLit As String, SearchCat As String, dr As DataRow
        Dim TblLookupCol As String, strTblSec As String, strTblSecCon As String, strFKey1 As String, strFKey2 As String, strFKey3 As String, strTargetFld As String

        'Get settings from main lookup table for the selected module
        sSQL = "SELECT LookupKey, Description FROM tblMainLookup " & _
                "WHERE LookupCat = " & SQLQuotes(ModName, DBType.DBStringN)
        Call ExecSQLDR(sSQL, dt, 240, False, "")
        If dt.Rows.Count > 0 Then
            CatKey1 = ""
            CatKey2 = ""
            CatKey3 = ""
            ViewName = ""
            ' These defaults, like the OLLit to ORLit ones below, are SQL N-string literal text,
            ' unlike the key defaults, which are empty strings.
            DspTitle = "N''"
            DspDesc = "N''"
            LinkStr = "N'#'"
            TblLookupCol = "" ' Used when search is not by CKeys
            SearchCat = ""
            LinkTarget = SQLQuotes("'_self'", DBType.DBStringN)
            OLLit = "N''"
            ILLit = "N''"
            IRLit = "N''"
            ORLit = "N''"
            ConnStr = modData.ConnStr
            strTblSec = ""
            strTblSecCon = ""
            strFKey1 = ""
            strFKey2 = ""
            strFKey3 = ""
            strTargetFld = "Target"

            For Each dr In dt.Rows
                ' LookupKey is matched without regard to case, so "ConnStr" hits CONNSTR. If a key
                ' appears more than once, the last row wins, and unknown keys are ignored.
                Select Case UCase(NZStr(dr("LookupKey"), ""))
                    Case "KEY1" : CatKey1 = NZStr(dr("Description"), "")
                    Case "KEY2" : CatKey2 = NZStr(dr("Description"), "")
                    Case "KEY3" : CatKey3 = NZStr(dr("Description"), "")
                    Case "VIEW" : ViewName = NZStr(dr("Description"), "")
                    Case "TITLE" : DspTitle = NZStr(dr("Description"), "")
                    Case "DESC" : DspDesc = NZStr(dr("Description"), "")
                    Case "LINK" : LinkStr = NZStr(dr("Description"), "")
                    Case "JS" : LinkTarget = NZStr(dr("Description"), "")
                    Case "TBLLOOKUP" : TblLookupCol = NZStr(dr("Description"), "")
                    Case "SEARCHCAT" : SearchCat = NZStr(dr("Description"), "")
                    ' The row's Description names an appSettings key, as in LoadFields. With no
                    ' such key, modData.ConnStr stays.
                    Case "CONNSTR" : ConnStr = NZStr(System.Configuration.ConfigurationManager.AppSettings(NZStr(dr("Description"), "")), ConnStr)
                    Case "OLLIT" : OLLit = NZStr(dr("Description"), "")
                    Case "ILLIT" : ILLit = NZStr(dr("Description"), "")
                    Case "IRLIT" : IRLit = NZStr(dr("Description"), "")
                    Case "ORLIT" : ORLit = NZStr(dr("Description"), "")
                    Case "TBLSEC" : strTblSec = NZStr(dr("Description"), "")
                    Case "TBLSECON" : strTblSecCon = NZStr(dr("Description"), "")
                    Case "FKEY1" : strFKey1 = NZStr(dr("Description"), "")
                    Case "FKEY2" : strFKey2 = NZStr(dr("Description"), "")
                    Case "FKEY3" : strFKey3 = NZStr(dr("Description"), "")
                End Select
            Next

            If GSSearch.GenerateResult(SearchID, SearchString, "tblGlobalSearchResult", TblLookupCol, _
                SearchCat, ModName, CatKey1, CatKey2, CatKey3, strTblSec, strTblSecCon, strFKey1, _
                strFKey2, strFKey3, strTargetFld, ConnStr, strError, Matching, SearchScope) > 0 Then

                ' Display always uses modData.ConnStr, even when a CONNSTR row changed the
                ' connection used for GenerateResult.
                If GSSearch.GenerateDisplay(SearchID, "tblGlobalSearchResult", ModName, CatKey1, CatKey2, CatKey3, _
                        DspTitle, DspDesc, LinkStr, LinkTarget, OLLit, ILLit, IRLit, ORLit, ViewName, modData.ConnStr, strError) <= 0 Then
                    'error occurred
                End If
            End If
        Else
            ' Appended with no separator, so failures from several modules in an all-modules
            ' search run together in one alert.
            strError &= "Error loading " & ModName & " search settings."
        End If

    End Sub

    Private Sub SendData(CSID As Integer)
        ' The result frame's address loses its query, PleaseWait.aspx is swapped for the saved bp
        ' page, and the search bar's query is added with any &csid and the rest after it removed.
        ' Example: PleaseWait.aspx?x=1 with hQS "Results.aspx", search "?ModName=X&csid=5" and
        ' CSID 12 gives Results.aspx?ModName=X&csid=12. If the address still has no '?', its first
        ' '&' becomes '?'. location.replace keeps the wait page out of history.
        RegisterStartupScript("ShowResult", "<script>" & _
                "var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('PleaseWait.aspx','" & HttpUtility.JavaScriptStringEncode(hQS.Value) & "') + window.parent.frames['SearchBar'].document.location.search.replace(/&csid=\d+.*?$/i,'')" & _
                IIf(CSID > 0, " + '&csid=" & CSID & "'", "") & _
                ";window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);" & _
                "</script>")
    End Sub

    Private Sub ddlModules_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlModules.SelectedIndexChanged
        Call LoadFields()
    End Sub

    Private Sub LoadFields()
        ' Index 0 is the all-modules entry, which has no field list.
        pnlFields.Visible = ddlModules.SelectedIndex > 0

        If pnlFields.Visible Then
            ' Field rows hold LookupKey "number|name", for example "3|Title" gives dvf 3 and dtf
            ' "Title". They are found through the module's SearchCat row, whose Description is the
            ' LookupCat of those field rows.
            cblFields.SQLString = "SELECT CAST(SUBSTRING(t1.LookupKey,1,CHARINDEX('|',t1.LookupKey)-1) AS INTEGER) AS dvf, " & _
                    "SUBSTRING(t1.LookupKey,CHARINDEX('|',t1.LookupKey)+1,LEN(t1.LookupKey)-CHARINDEX('|',t1.LookupKey)) AS dtf " & _
                    "FROM tblMainLookup t1 " & _
                    "INNER JOIN tblMainLookup t2 ON t1.LookupCat = t2.Description " & _
                    "WHERE t2.LookupCat = " & SQLQuotes(ddlModules.SelectedValue, DBType.DBStringN) & " " & _
                    "AND t2.LookupKey = 'SearchCat' " & _
                    "ORDER BY dvf"
            ' As in DoSearch, the module's ConnStr row names an appSettings key. If the row or the
            ' key is missing, modData.ConnStr is used.
            cblFields.ConnectionString = NZStr(System.Configuration.ConfigurationSettings.AppSettings(NZStr(ExecSQLScalar("SELECT Description FROM tblMainLookup WHERE LookupCat = " & SQLQuotes(ddlModules.SelectedValue, DBType.DBStringN) & " AND LookupKey = 'ConnStr'", 240, False, ""), "")), modData.ConnStr)

            cblFields.Populate(False, "", "")
            ' Every field starts checked, so the default scope is all fields.
            cblFields.SelectAll()
        End If
    End Sub

    Private Sub lbnAdvOpt_Click(sender As Object, e As EventArgs) Handles lbnAdvOpt.Click
        pnlAdvOpt.Visible = Not pnlAdvOpt.Visible

        ' Fields are reloaded each time the panel is toggled, which resets every checkbox to
        ' checked.
        LoadFields()
    End Sub

End Class
