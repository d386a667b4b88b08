<%@ Page AutoEventWireup="false" Inherits="SyraBex.ManageStaff" %>
<html>
<head><title>Staff Details</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript" src="scripts.js"></script>
<script type="text/javascript">
function el(strID) { return document.getElementById(strID); }
function cmdGet(strUrl) {
    var objRequest = new XMLHttpRequest();
    objRequest.open('GET', strUrl, false);
    objRequest.send();
    return objRequest.responseXML;
}
function cmdSave() {
    if (!el('txtFirstName').value || !el('txtLastName').value) { alert('Enter the first and last name.'); return; }
    var objHome = el('selListLocation').querySelector('option[value="' + el('selLocation').value + '"]');
    if (objHome) objHome.selected = true;
    el('hdnSave').value = 1;
    document.forms[0].submit();
}
// Adds the unavailable period (or series) through the form of the list below; warns first when a
// location of the staff member already has as many staff on leave in the period as it allows.
function cmdAddAbsence() {
    var strStaffID = el('hdnStaffID').value, objDoc = el('ifmAvailability').contentWindow.document, i;
    if (!strStaffID) { alert('Save the staff member first.'); return; }
    if (el('selReason').value == '0' || !el('txtSDate').value || !el('txtEDate').value) { alert('Choose the reason and enter the start and end.'); return; }
    var colRows = cmdGet('wsStaffMember.asmx/CheckCurrentLeaveCount?StaffID=' + strStaffID + '&StartDate=' + encodeURIComponent(el('txtSDate').value) +
        '&EndDate=' + encodeURIComponent(el('txtEDate').value)).getElementsByTagName('Table');
    for (i = 0; i < colRows.length; i++) {
        var v = function (s) { var e = colRows[i].getElementsByTagName(s)[0]; return e ? parseInt(e.textContent, 10) : NaN; };
        if (v('OnLeaveCount') >= v('MaxLeaveAllow') && !confirm(v('OnLeaveCount') + ' staff of ' + colRows[i].getElementsByTagName('LocationName')[0].textContent + ' are on leave then. Add anyway?')) return;
    }
    objDoc.getElementById('hdnSDate').value = el('txtSDate').value;
    objDoc.getElementById('hdnEDate').value = el('txtEDate').value;
    objDoc.getElementById('hdnReason').value = el('selReason').value;
    objDoc.getElementById('hdnRecurrence').value = el('selRecurrence').value;
    objDoc.getElementById('hdnOccurrences').value = el('txtOccurrences').value || 1;
    objDoc.getElementById('hdnAddNew').value = 1;
    objDoc.forms[0].submit();
}
function cmdSelectContact() {
    window.open('ContactSelection.aspx?updateField=hdnContactID&selMode=1', 'ContactSelection', 'width=520,height=420,resizable=yes');
}
// Called by ContactSelection.aspx with the chosen contact; its name reads "Last, First".
function cmdContactsChosen(strField, strValues, strNames) {
    var m = /^(.*), (.*)$/.exec(strNames);
    if (m) { el('txtLastName').value = m[1]; el('txtFirstName').value = m[2]; }
}
function cmdRosterLocation() {
    var objSelect = el('selRoster'), colRows, i;
    objSelect.length = 1;
    if (el('selRLocation').value == '0') return;
    colRows = cmdGet('rosterfunctions.asmx/GetLocationRoster?LocationID=' + el('selRLocation').value).getElementsByTagName('Table');
    for (i = 0; i < colRows.length; i++)
        objSelect.options.add(new Option(colRows[i].getElementsByTagName('RosterName')[0].textContent, colRows[i].getElementsByTagName('pkRosterID')[0].textContent));
}
function cmdViewRoster() {
    if (el('selRoster').value != '0') location.href = 'Roster.aspx?RosterID=' + el('selRoster').value + '&StaffID=' + el('hdnStaffID').value;
}
</script>
</head>
<body class="style1">
<form id="frmStaff" method="post" runat="server">
  <input type="hidden" id="hdnSave" runat="server">
  <input type="hidden" id="hdnStaffID" runat="server">
  <input type="hidden" id="hdnContactID" runat="server" value="0">
  <input type="hidden" id="hdnAvailabilityID" runat="server">
  <p class="heading3">Staff Details</p>
  <table>
    <tr><td class="bold1">First name</td><td><input type="text" id="txtFirstName" runat="server" maxlength="255"></td>
        <td class="bold1">Last name</td><td><input type="text" id="txtLastName" runat="server" maxlength="255">
        <input type="button" value="Contact..." onclick="cmdSelectContact();" style="<%# intExternalContact == 1 ? "" : "display:none" %>"></td></tr>
    <tr><td class="bold1">Employee ID</td><td><input type="text" id="txtEmployeeID" runat="server" maxlength="50"></td>
        <td class="bold1">Level</td><td><input type="text" id="txtLevel" runat="server" size="4"></td></tr>
    <tr><td class="bold1">FTE</td><td><input type="text" id="txtFTE" runat="server" size="4"></td>
        <td class="bold1">Hours per week</td><td><input type="text" id="txtHoursperWeek" runat="server" size="4"></td></tr>
    <tr><td class="bold1">Flags</td><td colspan="3"><asp:PlaceHolder id="plcCheckboxes" runat="server" /></td></tr>
    <tr><td class="bold1">Home location</td><td colspan="3"><select id="selLocation" runat="server"></select></td></tr>
    <tr><td class="bold1" valign="top">Works at</td><td colspan="3"><asp:PlaceHolder id="plcLocations" runat="server" /></td></tr>
    <tr><td class="bold1">Notes</td><td colspan="3"><asp:TextBox id="txtNotes" runat="server" TextMode="MultiLine" Columns="50" Rows="3" /></td></tr>
  </table>
  <input type="button" value="Save" onclick="cmdSave();">
  <input type="button" class="keep" value="Staff" onclick="location.href = 'Staff.aspx';">
  <p class="heading4">Unavailable</p>
  <table>
    <tr><td class="bold1">Reason</td><td><select id="selReason" runat="server"></select></td>
        <td class="bold1">Repeat</td><td><select id="selRecurrence" runat="server"></select>
        <input type="text" id="txtOccurrences" runat="server" size="3" title="Occurrences"> times</td></tr>
    <tr><td class="bold1">From</td><td><input type="text" id="txtSDate" runat="server"><input type="button" value="..." onclick="cmdOpenCalendar('txtSDate');"></td>
        <td class="bold1">To</td><td><input type="text" id="txtEDate" runat="server"><input type="button" value="..." onclick="cmdOpenCalendar('txtEDate');">
        <input type="button" id="btnAdd" runat="server" value="Add" onclick="cmdAddAbsence();"></td></tr>
  </table>
  <iframe id="ifmAvailability" runat="server" width="100%" height="160" frameborder="1"></iframe>
  <p class="heading4">Rosters</p>
  <select id="selRLocation" runat="server" class="keep" onchange="cmdRosterLocation();"></select>
  <select id="selRoster" runat="server" class="keep" onchange="cmdViewRoster();"></select>
</form>
<script type="text/javascript">
if (<%# intReadOnly %>) {
    var colInputs = document.querySelectorAll('input, select, textarea'), i;
    for (i = 0; i < colInputs.length; i++) if (colInputs[i].className != 'keep') colInputs[i].disabled = true;
}
</script>
</body>
</html>
