<%@ Page AutoEventWireup="false" Inherits="SyraBex.ManageLocation" %>
<%@ Register TagPrefix="uc" TagName="StartEndTimeBox" Src="StartEndTimeBox.ascx" %>
<html>
<head><title>Location</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
function el(strID) { return document.getElementById(strID); }
function cmdSave() {
    if (!el('txtLocation').value) { alert('Enter the location name.'); return; }
    el('hdnSave').value = 1;
    document.forms[0].submit();
}
// Adds a new shift (blnNew) or updates the one picked in the list.
function cmdSaveShift(blnNew) {
    if (!el('hdnLocationID').value) { alert('Save the location first.'); return; }
    if (blnNew) el('hdnShiftID').value = '';
    else if (!el('hdnShiftID').value) { alert('Pick a shift in the list first.'); return; }
    if (typeof Page_ClientValidate == 'function' && !Page_ClientValidate('Shift')) return;
    if (!/^\d+$/.test(el('txtMinStaff').value) || !/^\d+$/.test(el('txtMaxStaff').value)) { alert('Enter the minimum and maximum staff as numbers.'); return; }
    var i, n = 0;
    for (i = 1; i <= 7; i++) if (el('chkWeekday' + i).checked) n++;
    if (!n) { alert('Tick the days the shift runs.'); return; }
    el('hdnAdd').value = 1;
    document.forms[0].submit();
}
function cmdGet(strMethod, intShiftID) {
    var objRequest = new XMLHttpRequest();
    objRequest.open('GET', 'locationshift.asmx/' + strMethod + '?ShiftID=' + intShiftID, false);
    objRequest.send();
    return objRequest.responseXML;
}
function cmdSetTime(strBox, strTime) {
    var m = /(\d+):(\d+) (AM|PM)/.exec(strTime), strID = 'vdSETime_' + strBox + '_';
    if (!m) return;
    el(strID + 'txtHH').value = m[1]; el(strID + 'txtMM').value = m[2]; el(strID + 'dropAP').value = m[3];
}
// Called by the shifts list (LocationShift.aspx) when a shift is picked.
function cmdPickShift(intShiftID) {
    var objShift = cmdGet('GetLocationShiftByID', intShiftID).getElementsByTagName('Table')[0], i;
    if (!objShift) return;
    function v(strName) { var e = objShift.getElementsByTagName(strName)[0]; return e ? e.textContent : ''; }
    el('hdnShiftID').value = intShiftID;
    el('txtMinStaff').value = v('MinNoOfStaff');
    el('txtMaxStaff').value = v('MaxNoOfStaff');
    el('chkIsCurrent').checked = v('IsCurrent') == 'True';
    el('txtShiftNotes').value = v('Notes');
    cmdSetTime('tBoxStartTime', v('StartTime'));
    cmdSetTime('tBoxEndTime', v('EndTime'));
    for (i = 1; i <= 7; i++) el('chkWeekday' + i).checked = false;
    var colDays = cmdGet('GetShiftDays', intShiftID).getElementsByTagName('WeekDay');
    for (i = 0; i < colDays.length; i++) if (el('chkWeekday' + colDays[i].textContent)) el('chkWeekday' + colDays[i].textContent).checked = true;
}
</script>
</head>
<body class="style1">
<form id="frmLocation" method="post" runat="server">
  <input type="hidden" id="hdnSave" runat="server">
  <input type="hidden" id="hdnAdd" runat="server">
  <input type="hidden" id="hdnLocationID" runat="server">
  <input type="hidden" id="hdnShiftID" runat="server">
  <p class="heading3">Location</p>
  <table>
    <tr><td class="bold1">Location</td><td><input type="text" id="txtLocation" runat="server" maxlength="255"></td>
        <td class="bold1">Display name</td><td><input type="text" id="txtDisplayName" runat="server" maxlength="255"></td></tr>
    <tr><td class="bold1">Street</td><td><input type="text" id="txtAddress1" runat="server" maxlength="255"></td>
        <td class="bold1">Street 2</td><td><input type="text" id="txtAddress2" runat="server" maxlength="255"></td></tr>
    <tr><td class="bold1">Suburb</td><td><input type="text" id="txtCity" runat="server" maxlength="255"></td>
        <td class="bold1">Staff on leave at most</td><td><input type="text" id="txtMaxLeave" runat="server" size="4"></td></tr>
    <tr><td class="bold1">Phone</td><td><input type="text" id="txtPhone1" runat="server" maxlength="50"></td>
        <td class="bold1">Phone 2</td><td><input type="text" id="txtPhone2" runat="server" maxlength="50"></td></tr>
    <tr><td class="bold1">Fax</td><td><input type="text" id="txtFax1" runat="server" maxlength="50"></td>
        <td class="bold1">Fax 2</td><td><input type="text" id="txtFax2" runat="server" maxlength="50"></td></tr>
    <tr><td class="bold1">Notes</td><td colspan="3"><asp:TextBox id="txtNotes" runat="server" TextMode="MultiLine" Columns="50" Rows="3" /></td></tr>
  </table>
  <input type="button" value="Save" onclick="cmdSave();">
  <input type="button" value="Locations" onclick="location.href = 'Location.aspx';">
  <p class="heading4">Shifts</p>
  <iframe id="ifmShifts" name="ifmShifts" runat="server" width="100%" height="200" frameborder="1"></iframe>
  <asp:ValidationSummary id="valSummary" runat="server" ValidationGroup="Shift" CssClass="bold1" />
  <table>
    <tr><td colspan="2"><uc:StartEndTimeBox id="vdSETime" runat="server" /></td></tr>
    <tr><td class="bold1">Staff</td><td>at least <input type="text" id="txtMinStaff" runat="server" size="3">
        at most <input type="text" id="txtMaxStaff" runat="server" size="3">
        <input type="checkbox" id="chkIsCurrent" runat="server" checked><label for="chkIsCurrent">Current</label></td></tr>
    <tr><td class="bold1">Days</td><td><asp:PlaceHolder id="plcWeekDays" runat="server" /></td></tr>
    <tr><td class="bold1">Notes</td><td><asp:TextBox id="txtShiftNotes" runat="server" TextMode="MultiLine" Columns="40" Rows="2" /></td></tr>
  </table>
  <input type="button" id="btnAdd" runat="server" value="Add shift" onclick="cmdSaveShift(true);">
  <input type="button" id="btnUpdate" runat="server" value="Update shift" onclick="cmdSaveShift(false);">
</form>
<script type="text/javascript">
if (el('hdnLocationID').value && !el('ifmShifts').getAttribute('src')) el('ifmShifts').src = 'LocationShift.aspx?LocationID=' + el('hdnLocationID').value;
</script>
</body>
</html>
