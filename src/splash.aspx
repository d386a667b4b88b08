<%@ Page AutoEventWireup="false" Inherits="SyraBex.splash" %>
<html>
<head><title><%# objAssemblyInfo.Title %></title><link rel="stylesheet" type="text/css" href="styles.css"></head>
<body class="style1" onload="window.setTimeout('if (top == self) location.href = \'main.aspx\';', <%# intSplashDuration %>);">
  <p class="heading3"><%# objAssemblyInfo.Product %></p>
  <p><%# objAssemblyInfo.Description %></p>
  <p class="smtext1">Version <%# objAssemblyInfo.Version %><br><%# objAssemblyInfo.Copyright %></p>
</body>
</html>
