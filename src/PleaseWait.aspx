<%@ Page Language="vb" AutoEventWireup="false" Inherits="GlobalSearch.PleaseWait" %>
<html>
<head><title>Please wait</title></head>
<body>
    <form id="Form1" runat="server">
        <p>Searching, please wait&hellip;</p>
    </form>
</body>
</html>
