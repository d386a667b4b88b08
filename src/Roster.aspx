<%@ Page AutoEventWireup="false" Inherits="SyraBex.Roster" %>
<html>
<head><title>Roster</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript" src="scripts.js"></script>
<script type="text/javascript">
var intEnableRules = <%# intEnableRules %>;
function strValue(strID) { return document.getElementById(strID).value; }
function strWeekNum() { return document.getElementById('lblPageNum').innerHTML; }
// The web services are reached over HTTP POST when needed: nothing to set up.
function initServices() { }
// Calls a web method with the given form fields; fnDone gets the answer's XML.
function CmdService(strService, strMethod, strFields, fnDone) {
    var objRequest = new XMLHttpRequest();
    objRequest.open('POST', strService + '/' + strMethod, true);
    objRequest.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    objRequest.onload = function () { if (fnDone) fnDone(objRequest.responseXML); };
    objRequest.send(strFields);
}
function CmdSubmit(strRefresh) { document.getElementById('hdnRefresh').value = strRefresh; document.forms[0].submit(); }
// Shows the week again without filling empty shifts.
function CmdRefresh() { CmdSubmit('1'); }
function CmdView(intViewType) { document.getElementById('hdnViewType').value = intViewType; CmdSubmit('1'); }
function CmdGetNotes(intDay) { document.getElementById('txtNotes' + intDay).focus(); }
function SaveRosterNotes(intDay) {
    CmdService('wsStaffMember.asmx', 'AddRosterNotes', 'RosterID=' + strValue('hdnRosterID') + '&WeekNum=' + strWeekNum() +
        '&WeekdayID=' + intDay + '&RosterNotes=' + encodeURIComponent(document.getElementById('txtNotes' + intDay).innerText.replace(/^\s+|\s+$/g, '')));
}
// The shift's start and end on the day of the column, as the page shows them.
function strShiftTime(intShiftID, intDayID, intPart) {
    var strTime = document.getElementById('lblShift' + intShiftID).innerHTML.split(' - ')[intPart];
    return document.getElementById('lblDate' + intDayID).innerHTML + ' ' + strTime.replace(/(\d)([AP]M)/, '$1 $2');
}
// Removes the person from the slot of the shown roster and week, then shows the week again.
function CmdDeleteStaffShift(intStaffID, intShiftID, intDayID, intSlotNo) {
    CmdService('wsStaffMember.asmx', 'DeleteStaffFromRosterShift', 'RosterID=' + strValue('hdnRosterID') + '&StaffID=' + intStaffID +
        '&ShiftID=' + intShiftID + '&WeekNum=' + strWeekNum() + '&WeekDayID=' + intDayID, CmdRefresh);
}
// One person's roster adds that person; the full roster picks staff from those available.
function CmdOpenContactList(intShiftID, intDayID, intMaxStaff) {
    var strSlot = 'RosterID=' + strValue('hdnRosterID') + '&WeekNum=' + strWeekNum() + '&ShiftID=' + intShiftID;
    if (strValue('hdnRStaffID') != '') {
        CmdService('wsStaffMember.asmx', 'AddStaffToRosterShift', strSlot + '&StaffID=' + strValue('hdnRStaffID') + '&WeekDayID=' + intDayID + '&SlotNo=' + intMaxStaff, CmdRefresh);
        return;
    }
    window.open('ContactSelection.aspx?' + strSlot + '&DayID=' + intDayID + '&LocationID=' + strValue('hdnLocationID') +
        '&StartDate=' + encodeURIComponent(strShiftTime(intShiftID, intDayID, 0)) + '&EndDate=' + encodeURIComponent(strShiftTime(intShiftID, intDayID, 1)) +
        '&selMode=2&updateField=Slot' + intShiftID + '_' + intDayID, 'ContactSelection', 'width=520,height=480,resizable=yes,scrollbars=yes');
}
// ContactSelection hands back the staff chosen for the slot named by strField (Slot{ShiftID}_{DayID}):
// one after the other, each goes into the next slot of the cell; the shift refuses those past its maximum.
function cmdContactsChosen(strField, strValues) {
    var arrSlot = strField.substring(4).split('_'), arrStaff = strValues.split(',');
    var intSlot = document.getElementById('tblStaffCell' + arrSlot.join('_')).getElementsByTagName('input').length;
    (function CmdAddNext() {
        if (!arrStaff.length) { CmdRefresh(); return; }
        CmdService('wsStaffMember.asmx', 'AddStaffToRosterShift', 'RosterID=' + strValue('hdnRosterID') + '&StaffID=' + arrStaff.shift() + '&ShiftID=' + arrSlot[0] +
            '&WeekNum=' + strWeekNum() + '&WeekDayID=' + arrSlot[1] + '&SlotNo=' + (++intSlot), CmdAddNext);
    })();
}
// Lists the staff who fall short of the rules under the roster.
function CmdValidate() {
    var objResult = document.getElementById('divValidation');
    if (intEnableRules != 1) { objResult.innerHTML = 'Rules are turned off.'; return; }
    objResult.innerHTML = 'Checking...';
    CmdService('wsRosterValidation.asmx', 'ValidateRoster', 'RosterID=' + strValue('hdnRosterID') + '&TotalWeeks=' + strValue('hdnMaxPages'), function (objXml) {
        var colRows = objXml.getElementsByTagName('Table'), strHtml = '';
        for (var i = 0; i < colRows.length; i++) {
            var strField = function (strName) { var objNode = colRows[i].getElementsByTagName(strName)[0]; return objNode ? objNode.textContent : ''; };
            strHtml += '<tr><td>' + strField('ErrorMessage') + '</td><td class="bold1">' + strField('FirstName') + ' ' + strField('LastName') + '</td><td>' + strField('WeekPeriod') + '</td></tr>';
        }
        objResult.innerHTML = colRows.length ? '<table cellpadding="2">' + strHtml + '</table>' : 'No staff fall short of the rules.';
    });
}
</script>
</head>
<body id="pgeBody" runat="server" class="style1">
<form id="frmRoster" method="post" runat="server">
  <input type="hidden" id="hdnSDate" runat="server">
  <input type="hidden" id="hdnEDate" runat="server">
  <input type="hidden" id="hdnRosterID" runat="server">
  <input type="hidden" id="hdnLocationID" runat="server">
  <input type="hidden" id="hdnMaxPages" runat="server">
  <input type="hidden" id="hdnDir" runat="server" value="0">
  <input type="hidden" id="hdnViewType" runat="server">
  <input type="hidden" id="hdnRefresh" runat="server">
  <script type="text/javascript">
  // Paging, a typed week and the day filter show the week as it is; only Auto Create posts this empty, to fill empty shifts.
  document.getElementById('hdnRefresh').value = '1';
  </script>
  <input type="hidden" id="hdnRemainder" runat="server">
  <input type="hidden" id="hdnRStaffID" runat="server">
  <table width="100%"><tr>
    <td><span class="heading3">Roster</span> <asp:Label id="lblPeriod" runat="server" CssClass="bold1" /> <a href="SystemRosters.aspx">Rosters</a></td>
    <td align="right">
      <input type="radio" id="radAll" name="radView" runat="server" checked onclick="CmdView(0);">All days
      <input type="radio" id="radWeekdays" name="radView" runat="server" onclick="CmdView(1);">Weekdays
      <input type="radio" id="radWeekends" name="radView" runat="server" onclick="CmdView(2);">Weekends
      <input type="button" id="btnAutoCreate" runat="server" value="Auto Create" onclick="CmdSubmit('');">
      <input type="button" id="btnValidate" runat="server" value="Validate" onclick="CmdValidate();">
      <input type="button" id="btnReport" runat="server" value="Print" onclick="window.print();">
    </td>
  </tr></table>
  <table id="tblPager" runat="server"><tr><td>
    <input type="button" id="btnPrev" runat="server" value="&lt; Prev" onclick="CmdPage(-1);">
    Week <input type="text" id="txtPageNum" runat="server" size="3"> of <asp:Label id="lblNumPages" runat="server" />
    <input type="button" id="btnNext" runat="server" value="Next &gt;" onclick="CmdPage(1);">
    (<asp:Label id="lblNumRecords" runat="server" /> weeks, showing week <asp:Label id="lblPageNum" runat="server" />)
  </td></tr></table>
  <table id="tblRoster" runat="server" EnableViewState="false" width="100%" border="1" cellspacing="0" cellpadding="2"></table>
  <div id="divValidation" class="style1"></div>
</form>
</body>
</html>
