<%@ Page AutoEventWireup="false" Inherits="SyraBex.reportsmain" %>
<html>
<head><title>Reports</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
function objList() { return frames['SysReportFrame']; }
function cmdOpenReport(intID) {
    window.open('ManageReport.aspx?ReportID=' + intID, 'ReportDetails', 'width=600,height=480,resizable=yes');
}
function cmdAdd() { cmdOpenReport(0); }
function cmdEdit() { if (objList().intSelectedID) cmdOpenReport(objList().intSelectedID); }
function cmdRefresh() { objList().location.reload(); }
// Selection mode: the chosen report goes back to the window that opened this one.
function cmdApply() {
    var intID = objList().intSelectedID;
    if (!intID) return;
    window.returnValue = intID;
    if (window.opener && window.opener.cmdReportSelected) window.opener.cmdReportSelected(intID);
    window.close();
}
</script>
</head>
<body class="style1">
<form id="frmReports" method="post" runat="server">
  <input type="hidden" id="txtDMode" runat="server">
  <p class="heading3">Reports</p>
  <table width="100%"><tr>
    <td id="cellIFRAME" runat="server" width="80%"><iframe id="SysReportFrame" name="SysReportFrame" runat="server" width="100%" height="400" frameborder="1"></iframe></td>
    <td id="cellButtons" runat="server" valign="top">
      <input type="button" id="btnAdd" runat="server" value="Add" onclick="cmdAdd();"><br>
      <input type="button" id="btnEdit" runat="server" value="Edit" onclick="cmdEdit();"><br>
      <input type="button" id="btnRemove" runat="server" value="Remove" disabled><br>
      <input type="button" id="btnRefresh" runat="server" value="Refresh" onclick="cmdRefresh();">
    </td>
  </tr></table>
  <input type="button" id="btnApply" runat="server" value="Apply" onclick="cmdApply();">
</form>
</body>
</html>
