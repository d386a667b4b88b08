<%@ Page AutoEventWireup="false" ValidateRequest="false" Inherits="SyraBex.ManageReport" %>
<html>
<head><title>Report</title><link rel="stylesheet" type="text/css" href="styles.css"></head>
<body class="style1">
<form id="frmReport" method="post" runat="server">
  <input type="hidden" id="hdnReportID" runat="server">
  <table>
    <tr><td class="bold1">Name</td><td><asp:TextBox id="txtName" runat="server" Columns="50" /></td></tr>
    <tr><td class="bold1">Description</td><td><asp:TextBox id="txtDescription" runat="server" Columns="50" /></td></tr>
    <tr><td class="bold1">Report</td><td><asp:TextBox id="txtReport" runat="server" TextMode="MultiLine" Columns="50" Rows="12" /></td></tr>
    <tr><td></td><td><asp:CheckBox id="chkStatus" runat="server" Text="Active" /></td></tr>
  </table>
  <asp:Button id="btnSave" runat="server" Text="Save" /> <input type="button" value="Cancel" onclick="window.close();">
</form>
</body>
</html>
