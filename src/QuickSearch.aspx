<%@ Page Language="vb" AutoEventWireup="false" Inherits="GlobalSearch.QuickSearch" %>
<%@ Register TagPrefix="ic" Namespace="iControls" Assembly="iControls" %>
<html>
<head>
    <title>Quick Search</title>
    <script type="text/javascript">
        function LoadWaitPage() {
            window.parent.frames['SearchResult'].document.location.replace('PleaseWait.aspx');
        }
    </script>
</head>
<body>
    <form id="Form1" runat="server">
        <asp:TextBox id="txtSearch" runat="server" Columns="40" />
        <asp:Button id="btnSearch" runat="server" Text="Search" />
        <ic:iDropDownList id="ddlModules" runat="server" AutoPostBack="True"
            SQLString="SELECT LookupKey AS dvf, Description AS dtf FROM tblMainLookup WHERE LookupCat = 'Module' ORDER BY DispOrder" />
        <asp:LinkButton id="lbnAdvOpt" runat="server" Text="Advanced options" />
        <asp:Panel id="pnlAdvOpt" runat="server" Visible="False">
            <asp:Panel id="pnlMatchType" runat="server">Matching: <asp:RadioButtonList id="rblMatchType" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" /></asp:Panel>
            <asp:Panel id="pnlFields" runat="server">Fields: <ic:iCheckBoxList id="cblFields" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" /></asp:Panel>
        </asp:Panel>
        <input type="hidden" id="hBPSearch" runat="server" />
        <input type="hidden" id="hQS" runat="server" />
    </form>
</body>
</html>
