<%@ Page Language="vb" AutoEventWireup="false" Inherits="GlobalSearch.SearchLR" %>
<html>
<head><title>Search</title></head>
<body style="margin:0">
    <iframe id="frmTop" name="SearchBar" src="QuickSearch.aspx" runat="server" style="width:100%;height:140px;border:0"></iframe>
    <iframe id="frmBottom" name="SearchResult" src="QuickResult.aspx" runat="server" style="width:100%;height:600px;border:0"></iframe>
</body>
</html>
