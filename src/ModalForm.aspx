<%@ Page AutoEventWireup="false" Inherits="SyraBex.ModalForm" %>
<html>
<head><title><%# strPageTitle %></title><base target="_self"></head>
<body style="margin:0">
  <iframe id="frmModal" name="frmModal" src="<%# strFormURL %>" width="<%# strWindowWidth %>" height="<%# strWindowHeight %>" frameborder="0"></iframe>
</body>
</html>
