Imports System.Web.UI

Public Class SearchLR
    Inherits Page

#Region " Windows Form Designer generated code "

    Protected WithEvents ifrmtop As HtmlControls.HtmlGenericControl

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Gives each frame the other frame's address (bp/tp) and every other query parameter from this
    ''' page.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            ' Only same-host http(s) addresses replace the designer's src.
            If Request.QueryString("tp") <> "" AndAlso IsLocalUrl(Request.QueryString("tp")) Then frmTop.Attributes("src") = Request.QueryString("tp")
            If Request.QueryString("bp") <> "" AndAlso IsLocalUrl(Request.QueryString("bp")) Then frmBottom.Attributes("src") = Request.QueryString("bp")
            ' Both addresses are read before any appending, so each frame gets the other's plain
            ' address, URL-encoded with its own query.
            Dim TopSrc As String = frmTop.Attributes("src")
            Dim BotSrc As String = frmBottom.Attributes("src")
            frmTop.Attributes("src") &= "&bp=" & Server.UrlEncode(BotSrc)
            frmBottom.Attributes("src") &= "&tp=" & Server.UrlEncode(TopSrc)

            Dim k As String
            For Each k In Request.QueryString.Keys
                Select Case k
                ' bp and tp are skipped because they were already added above.
                Case "bp"
                Case "tp"
                Case Else
                    frmTop.Attributes("src") &= "&" & k & "=" & Server.UrlEncode(Request.QueryString(k))
                    frmBottom.Attributes("src") &= "&" & k & "=" & Server.UrlEncode(Request.QueryString(k))
                End Select
            Next

            ' Where an address has no query of its own, the first '&' becomes '?'. Example:
            ' "Top.aspx&bp=Bot.aspx&ModName=X" becomes "Top.aspx?bp=Bot.aspx&ModName=X".
            If InStr(TopSrc, "?") = 0 Then frmTop.Attributes("src") = Replace(frmTop.Attributes("src"), "&", "?", 1, 1)
            If InStr(BotSrc, "?") = 0 Then frmBottom.Attributes("src") = Replace(frmBottom.Attributes("src"), "&", "?", 1, 1)
        End If
    End Sub

    ''' <summary>
    ''' Relative addresses are resolved against the current request. The function accepts only http
    ''' or https with the same host and port.
    ''' </summary>
    Private Function IsLocalUrl(ByVal url As String) As Boolean
        Dim resolved As Uri = Nothing
        If Not Uri.TryCreate(Request.Url, url.Trim(), resolved) Then Return False
        If resolved.Scheme <> Uri.UriSchemeHttp AndAlso resolved.Scheme <> Uri.UriSchemeHttps Then Return False
        Return String.Equals(resolved.Authority, Request.Url.Authority, StringComparison.OrdinalIgnoreCase)
    End Function

    Protected WithEvents frmTop As HtmlControls.HtmlContainerControl
    Protected WithEvents frmBottom As HtmlControls.HtmlContainerControl

End Class
