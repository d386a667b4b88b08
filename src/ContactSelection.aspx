<%@ Page AutoEventWireup="false" Inherits="SyraBex.ContactSelection" %>
<html>
<head><title>Select</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
// The roster slot the list is for (RosterID 0: the list holds the contacts the page read).
var intRosterID = <%# intRosterID %>, strUpdateField = '<%# HttpUtility.JavaScriptStringEncode(strUpdateField) %>';
function el(strID) { return document.getElementById(strID); }
// Lists the staff available for the slot whose name holds the name box, casual or not.
function cmdSearch() {
    var objRequest = new XMLHttpRequest(), objList = el('selContacts'), colRows, i;
    objRequest.open('POST', 'wsStaffMember.asmx/GetAvailableStaff', false);
    objRequest.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    objRequest.send('FullName=' + encodeURIComponent(el('txtName').value) + '&RosterID=' + intRosterID + '&WeekNum=<%# intWeekNum %>&ShiftID=<%# intShiftID %>&DayID=<%# intWeekDayID %>' +
        '&StartDate=' + encodeURIComponent('<%# HttpUtility.JavaScriptStringEncode(strStartDate) %>') + '&EndDate=' + encodeURIComponent('<%# HttpUtility.JavaScriptStringEncode(strEndDate) %>') +
        '&Casual=' + (el('chkCasual').checked ? 1 : 0));
    colRows = objRequest.responseXML.getElementsByTagName('Table');
    objList.length = 0;
    for (i = 0; i < colRows.length; i++)
        objList.options.add(new Option(colRows[i].getElementsByTagName('LastName')[0].textContent + ', ' + colRows[i].getElementsByTagName('FirstName')[0].textContent,
            colRows[i].getElementsByTagName('pkStaffID')[0].textContent));
    objList.disabled = !objList.length;
}
// Adds the ones picked in the list to those chosen (in single mode: replaces them).
function cmdTo() {
    var objList = el('selContacts'), objChosen = el('selChosen'), i;
    if (<%# intSelectMode %> != 2) objChosen.length = 0;
    for (i = 0; i < objList.length; i++)
        if (objList.options[i].selected && !objChosen.querySelector('option[value="' + objList.options[i].value + '"]'))
            objChosen.options.add(new Option(objList.options[i].text, objList.options[i].value));
}
// Hands the chosen ones to the opener: their values, comma separated, into the field it named,
// then to its cmdContactsChosen(field, values, names) when it has one.
function cmdOK() {
    var objChosen = el('selChosen'), arrValues = [], arrNames = [], i;
    if (!objChosen.length) cmdTo();
    for (i = 0; i < objChosen.length; i++) { arrValues.push(objChosen.options[i].value); arrNames.push(objChosen.options[i].text); }
    if (!arrValues.length) { alert('Choose from the list first.'); return; }
    if (window.opener && !window.opener.closed) {
        var objField = opener.document.getElementById(strUpdateField);
        if (objField) objField.value = arrValues.join(',');
        if (opener.cmdContactsChosen) opener.cmdContactsChosen(strUpdateField, arrValues.join(','), arrNames.join('; '));
    }
    window.close();
}
function cmdInit() {
    if (intRosterID) cmdSearch(); else el('trSearch').style.display = 'none';
    el('selContacts').disabled = !el('selContacts').length;
}
</script>
</head>
<body class="style1" onload="cmdInit();">
<form id="frmContacts" method="post" runat="server" onsubmit="if (intRosterID) cmdSearch(); return false;">
  <input type="hidden" id="hdnSortBy" runat="server">
  <input type="hidden" id="hdnMaxPages" runat="server">
  <table>
    <tr id="trSearch"><td colspan="2">Name <input type="text" id="txtName" runat="server">
      <input type="checkbox" id="chkCasual" runat="server" onclick="cmdSearch();"><label for="chkCasual">Casual</label>
      <input type="button" value="Search" onclick="cmdSearch();"></td></tr>
    <tr><td><select id="selContacts" runat="server" size="12" style="width:200px" Multiple="<%# intSelectMode == 2 %>" ondblclick="cmdTo();"></select><%# intRosterID == 0 ? Display_Contacts() : null %></td>
      <td valign="top"><input type="button" id="btnTo" runat="server" value="Add &gt;&gt;" onclick="cmdTo();"><br>
        <input type="button" id="btnCc" runat="server" value="Cc" style="display:none"><input type="button" id="btnBcc" runat="server" value="Bcc" style="display:none">
        <select id="selChosen" size="8" style="width:200px"></select><br>
        <input type="button" id="btnClear" runat="server" value="Clear" onclick="el('selChosen').length = 0;"></td></tr>
  </table>
  <asp:DataGrid id="dgSelectContact" runat="server" />
  <input type="button" id="btnOK" runat="server" value="OK" onclick="cmdOK();">
  <input type="button" id="btnCancel" runat="server" value="Cancel" onclick="window.close();">
</form>
</body>
</html>
