<%@ Page AutoEventWireup="false" Inherits="SyraBex.RecordEvent" %>
<html>
<head><title>Record an event</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript" src="scripts.js"></script>
<script type="text/javascript">
function CmdClose() { window.close(); }
</script>
</head>
<body class="style1">
<form id="frmRecordEvent" method="post" enctype="multipart/form-data" runat="server">
  <p><asp:Label id="lblMessage" runat="server" /></p>
  <table>
    <tr><td class="bold1">Title</td><td><input type="text" id="txtTitle" runat="server" size="50"></td></tr>
    <tr><td class="bold1">Category</td><td><select id="selCategory" runat="server"></select></td></tr>
    <tr><td class="bold1">Start date</td><td><input type="text" id="txtSDate" runat="server" size="12"> <input type="button" value="..." onclick="cmdOpenCalendar('txtSDate', 1);"></td></tr>
    <tr><td class="bold1">End date</td><td><input type="text" id="txtEDate" runat="server" size="12"> <input type="button" value="..." onclick="cmdOpenCalendar('txtEDate', 1);"></td></tr>
    <tr><td class="bold1">Time</td><td><input type="text" id="txtTime" runat="server"></td></tr>
    <tr><td class="bold1">Location</td><td><input type="text" id="txtLocation" runat="server" size="50"></td></tr>
    <tr><td class="bold1">Cost</td><td><input type="text" id="txtCost" runat="server"></td></tr>
    <tr><td class="bold1">Web site</td><td><input type="text" id="txtURL" runat="server" size="50"></td></tr>
    <tr><td class="bold1">E-mail</td><td><input type="text" id="txtEmail" runat="server" size="50"></td></tr>
    <tr><td class="bold1">Details</td><td><textarea id="txtDetails" runat="server" cols="50" rows="5"></textarea></td></tr>
    <tr><td class="bold1">Contacts</td><td><textarea id="txtContacts" runat="server" cols="50" rows="2"></textarea></td></tr>
    <tr><td class="bold1">Image</td><td><input type="file" id="File1" runat="server"> (gif or jpeg)</td></tr>
  </table>
  <input type="button" id="btnSubmit" runat="server" value="Submit" onclick="document.forms[0].submit();">
  <input type="button" id="btnCancel" runat="server" value="Cancel" onclick="CmdClose();">
</form>
</body>
</html>
