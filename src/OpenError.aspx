<%@ Page AutoEventWireup="false" Inherits="SyraBex.ApplicationError" %>
<html>
<head><title><%# strApplicationName %>: Application Error</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
// The report frame loads only here: after Send the page runs CmdReportSent instead, and the report is gone.
function init() {
    document.getElementById('frmReport').src = 'ViewErrorReport.aspx?ReportID=' + document.getElementById('hdnReportID').value;
    document.getElementById('btnSend').focus();
}
// Leaving the page without sending keeps the report in the store: nothing to undo.
function CmdCancel() { }
function CmdSend() {
    document.getElementById('hdnSend').value = 1;
    document.forms[0].submit();
}
function CmdReportSent() {
    document.getElementById('divPrompt').innerHTML = 'Thank you. The error report has been sent.';
    if (document.getElementById('chkRestart').checked) top.location.href = 'main.aspx';
}
</script>
</head>
<body id="pgeBody" runat="server" class="style1">
<form id="frmError" method="post" runat="server">
  <input type="hidden" id="hdnReportID" runat="server">
  <input type="hidden" id="hdnSend" runat="server">
  <p class="heading3"><%# strApplicationName %> has met an error</p>
  <div id="divPrompt">Please send the report below to the support team, so that the fault can be put right.
    <input type="button" id="btnSend" value="Send Report" onclick="CmdSend();">
    <input type="button" value="Don't Send" onclick="if (document.getElementById('chkRestart').checked) top.location.href = 'main.aspx'; else history.back();">
  </div>
  <p><input type="checkbox" id="chkRestart" runat="server" checked> Restart the application</p>
  <iframe id="frmReport" width="100%" height="300" frameborder="1"></iframe>
</form>
</body>
</html>
