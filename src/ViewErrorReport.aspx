<%@ Page AutoEventWireup="false" Inherits="SyraBex.ViewErrorReport" %>
<html>
<head><title>Error Report</title><link rel="stylesheet" type="text/css" href="styles.css"></head>
<body class="style1">
  <asp:Label id="lblReport" runat="server" />
</body>
</html>
