<%@ Page AutoEventWireup="false" Inherits="SyraBex.denied" %>
<html>
<head><title><%# strTitle %></title><link rel="stylesheet" type="text/css" href="styles.css"></head>
<body class="style1">
  <p class="heading3"><%# strTitle %></p>
  <p><%# strMessage %></p>
  <p class="smtext1">Please contact the administrator: <asp:HyperLink id="hlkAdminEmail" runat="server" /></p>
</body>
</html>
