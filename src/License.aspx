<%@ Page AutoEventWireup="false" Inherits="SyraBex.License" %>
<html>
<head><title>License</title><link rel="stylesheet" type="text/css" href="styles.css"></head>
<body class="style1">
  <p class="heading3">License</p>
  <p class="bold1"><asp:Label id="lblSysMessage" runat="server" /></p>
  <p>To enter a license key, <a href="activate.aspx">activate</a> the application.</p>
  <p class="smtext1">Please contact the administrator: <asp:HyperLink id="hlkAdminEmail" runat="server" /></p>
</body>
</html>
