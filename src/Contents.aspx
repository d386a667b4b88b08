<%@ Page AutoEventWireup="false" Inherits="SyraBex.Contents" %>
<html>
<head><title>Contents</title><link rel="stylesheet" type="text/css" href="styles.css"></head>
<body class="style1">
  <table width="100%" cellspacing="2" cellpadding="0">
    <tr id="trRosterButton" runat="server"><td><a class="menuButton" href="SystemRosters.aspx" target="fraMain">Rosters</a></td></tr>
    <tr id="trStaffButton" runat="server"><td><a class="menuButton" href="Staff.aspx" target="fraMain">Staff</a></td></tr>
    <tr id="trLocationButton" runat="server"><td><a class="menuButton" href="Location.aspx" target="fraMain">Locations</a></td></tr>
    <tr id="trReportButton" runat="server"><td><a class="menuButton" href="<%# intReportingTool == (int)SyraBex.ReportingTool.SRS ? strReportServer : "reportsmain.aspx" %>" target="fraMain">Reports</a></td></tr>
    <tr id="trEventButton" runat="server"><td><a class="menuButton" href="EventCalendar.aspx" target="fraMain">Events</a></td></tr>
  </table>
</body>
</html>
