<%@ Page AutoEventWireup="false" Inherits="SyraBex._default" %>
<html>
<head><title>Welcome</title><meta http-equiv="refresh" content="<%# intSplashDuration %>;URL=main.aspx"></head>
<body style="margin:0">
  <iframe src="splash.aspx" width="100%" height="100%" frameborder="0"></iframe>
</body>
</html>
