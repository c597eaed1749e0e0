<%@ Page Language="vb" AutoEventWireup="false" Inherits="GlobalSearch.QuickResult" %>
<html>
<head>
    <title>Search Results</title>
    <script type="text/javascript">
        // Bolds in the grid each keyword of hSS (the » separated search string), leaving out -words.
        function ToBeBold() {
            var grid = document.getElementById('dgResult');
            var words = document.getElementById('hSS').value.split('\u00bb');
            for (var i = 0; i < words.length; i++) {
                if (words[i] == '' || words[i].charAt(0) == '-') continue;
                var word = words[i].replace(/^\+/, '').replace(/[.*+?^${}()|[\]\\]/g, '\\$&');
                BoldIn(grid, new RegExp('(' + word + ')', 'gi'));
            }
        }
        function BoldIn(node, re) {
            for (var n = node.firstChild; n; n = n.nextSibling) {
                if (n.nodeType == 3 && n.nodeValue.search(re) >= 0) {
                    var span = document.createElement('span');
                    span.innerHTML = n.nodeValue.replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(re, '<b>$1</b>');
                    node.replaceChild(span, n);
                    n = span;
                } else if (n.nodeType == 1 && n.nodeName != 'B' && n.nodeName != 'SCRIPT') {
                    BoldIn(n, re);
                }
            }
        }
    </script>
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Panel id="pnlPaging" runat="server">
            Page <asp:DropDownList id="cmbPage" runat="server" AutoPostBack="True" />
            of <asp:Label id="lblTotalPages" runat="server" />
            (<asp:Label id="lblResultCount" runat="server" /> results)
            <asp:LinkButton id="FirstPage" runat="server" Text="First" />
            <asp:LinkButton id="PreviousPage" runat="server" Text="Previous" />
            <asp:LinkButton id="NextPage" runat="server" Text="Next" />
            <asp:LinkButton id="LastPage" runat="server" Text="Last" />
        </asp:Panel>
        <asp:DataGrid id="dgResult" runat="server" AutoGenerateColumns="False" AllowSorting="True" PageSize="5" GridLines="None">
            <Columns>
                <asp:TemplateColumn HeaderText="Best match" SortExpression="PercentMatch|PercentMatch">
                    <ItemTemplate>
                        <%# Eval("OLLit") %><a href="<%# Eval("Link") %>" onclick="window.open(this.href, <%# Eval("JS") %>); return false;"><%# Eval("ILLit") %><%# Eval("Title") %><%# Eval("IRLit") %></a><%# Eval("ORLit") %>
                        <br /><%# Eval("Description") %>
                    </ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Label id="lblError" runat="server" />
        <input type="hidden" id="hSS" runat="server" />
    </form>
</body>
</html>
