<%@ Page AutoEventWireup="false" Inherits="SyraBex.SystemRefresh" %>
<html>
<head><title>Refresh</title><meta http-equiv="refresh" content="<%# intRefresh %>"></head>
<body></body>
</html>
