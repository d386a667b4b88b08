<%@ Page AutoEventWireup="false" Inherits="SyraBex.about" %>
<html>
<head><title>About <%# objAssemblyInfo.Title %></title><link rel="stylesheet" type="text/css" href="styles.css"></head>
<body class="style1">
  <form runat="server">
    <p class="heading3"><%# objAssemblyInfo.Product %></p>
    <p><%# objAssemblyInfo.Description %></p>
    <p>Version <%# objAssemblyInfo.Version %></p>
    <p class="smtext1"><%# objAssemblyInfo.Company %><br><%# objAssemblyInfo.Copyright %></p>
    <input type="hidden" id="hdnPassword" runat="server">
  </form>
</body>
</html>
