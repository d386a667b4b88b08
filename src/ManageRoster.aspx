<%@ Page AutoEventWireup="false" Inherits="SyraBex.ManageRoster" %>
<html>
<head><title>Roster</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript" src="scripts.js"></script>
<script type="text/javascript">
// A new roster starts by default the day after the location's last roster ends.
function CmdSuggestStart() {
    if (document.getElementById('hdnRosterID').value != '') return;
    var objRequest = new XMLHttpRequest();
    objRequest.open('GET', 'wsRosterValidation.asmx/GetRosterDetails?RosterID=0&LocationID=' + document.getElementById('selLocation').value, true);
    objRequest.onload = function () {
        // One row per roster of the location, the last to end last.
        var colNodes = objRequest.responseXML ? objRequest.responseXML.getElementsByTagName('NewEndDate') : [];
        var objNode = colNodes[colNodes.length - 1];
        document.getElementById('txtStartDate').value = objNode ? objNode.textContent : '';
    };
    objRequest.send();
}
</script>
</head>
<body class="style1" onload="CmdSuggestStart();">
<form id="frmRoster" method="post" runat="server">
  <input type="hidden" id="hdnRosterID" runat="server">
  <table>
    <tr><td class="bold1">Location</td><td><select id="selLocation" runat="server" onchange="CmdSuggestStart();"></select></td></tr>
    <tr><td class="bold1">Roster name</td><td><input type="text" id="txtRosterName" runat="server" maxlength="255" size="40"></td></tr>
    <tr><td class="bold1">Start date</td><td><input type="text" id="txtStartDate" runat="server" size="12"><input type="button" value="..." onclick="cmdOpenCalendar('txtStartDate', 1);"></td></tr>
    <tr><td class="bold1">End date</td><td><input type="text" id="txtEndDate" runat="server" size="12"><input type="button" value="..." onclick="cmdOpenCalendar('txtEndDate', 1);"></td></tr>
  </table>
  <asp:Label id="lblMsg" runat="server" EnableViewState="false" Style="color:#FF0000" />
  <p><input type="submit" id="btnSave" value="Save">
  <input type="button" value="Cancel" onclick="location.href='SystemRosters.aspx';"></p>
</form>
</body>
</html>
