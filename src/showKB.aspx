<%@ Page Inherits="showKB" AutoEventWireup="false" %>
<html>
<body>
    <span id="spanKB" runat="server" visible="false"></span>
</body>
</html>
