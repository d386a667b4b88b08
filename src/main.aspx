<%@ Page AutoEventWireup="false" Inherits="SyraBex.main" %>
<html>
<head><title><%# strApplicationName %></title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript" src="scripts.js"></script>
<script type="text/javascript">
function cmdLogout() {
    document.getElementById('hdnLogout').value = 1;
    document.forms[0].submit();
}
</script>
</head>
<body class="style1" style="margin:0">
<form id="frmMain" method="post" runat="server">
  <input type="hidden" id="hdnLogout" runat="server">
  <table width="100%" cellspacing="0" cellpadding="4" class="comp1">
    <tr>
      <td class="heading3"><%# strApplicationName %></td>
      <td align="right">
        <table cellspacing="2" cellpadding="0"><tr>
          <td><a class="menuButton" href="SystemRosters.aspx" target="fraMain">Rosters</a></td>
          <td><a class="menuButton" href="Staff.aspx" target="fraMain">Staff</a></td>
          <td><a class="menuButton" href="EventCalendar.aspx" target="fraMain">Events</a></td>
          <td><span id="AdminSep" runat="server"></span><a id="hypReport" runat="server" class="menuButton" href="reportsmain.aspx" target="fraMain">Reports</a></td>
          <td><asp:Literal id="Literal1" runat="server" />
            <div id="adminMenu" class="menu" style="display:none; position:absolute; background-color:#ffffff; border:1px solid #cccccc;">
              <a class="menuButton" href="UserMain.aspx" target="fraMain">Users</a>
              <a class="menuButton" href="Location.aspx" target="fraMain">Locations</a>
              <a id="hypAbsType" runat="server" class="menuButton" href="ManageAbsenceType.aspx" target="fraMain">Absence Types</a>
              <a id="hypRules" runat="server" class="menuButton" href="ManageRules.aspx" target="fraMain">Rules</a>
              <a class="menuButton" href="modules/events/eventcategories.aspx" target="fraMain">Event Categories</a>
            </div></td>
          <td><a class="menuButton" href="about.aspx" target="fraMain">About</a></td>
          <td><a class="menuButton" href="javascript:cmdLogout();">Log Out</a></td>
        </tr></table>
      </td>
    </tr>
  </table>
  <table width="100%" height="90%" cellspacing="0" cellpadding="0">
    <tr>
      <td width="160" valign="top"><iframe name="fraContents" src="Contents.aspx" width="160" height="100%" frameborder="0"></iframe></td>
      <td valign="top"><iframe name="fraMain" src="SystemRosters.aspx" width="100%" height="100%" frameborder="0"></iframe></td>
    </tr>
  </table>
  <iframe src="Custom_Button_Bar.aspx" width="100%" height="40" frameborder="0"></iframe>
</form>
</body>
</html>
