<%@ Page AutoEventWireup="false" Inherits="SyraBex.activate" %>
<html>
<head><title>Activate</title><link rel="stylesheet" type="text/css" href="styles.css"></head>
<body class="style1">
  <form method="post" runat="server">
    <p class="heading3">Enter your License Key</p>
    <p><asp:TextBox id="txtLicenseKey" runat="server" Columns="40" /> <input type="submit" value="Activate"></p>
    <p class="bold1"><asp:Label id="lblSysMessage" runat="server" /></p>
  </form>
</body>
</html>
