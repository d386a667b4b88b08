<%@ Page AutoEventWireup="false" Inherits="SyraBex.calendar" %>
<html>
<head><title>Calendar</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
var strField = '<asp:Literal id="Literal1" runat="server" />', intRegion = <%# oDateFormat.Region %>;
var intDay = <asp:Literal id="Literal3" runat="server" />, intMonth = <asp:Literal id="Literal4" runat="server" />, intYear = <asp:Literal id="Literal5" runat="server" />;
var intHour = <asp:Literal id="Literal6" runat="server" />, intMinute = <asp:Literal id="Literal7" runat="server" />, intPM = <asp:Literal id="Literal8" runat="server" />;
var strMode = '<asp:Literal id="Literal9" runat="server" />';
</script>
<script type="text/javascript">
var datShown = new Date(intYear, intMonth - 1, 1);
function pad(n) { return (n < 10 ? '0' : '') + n; }
function cmdMove(n) { datShown.setMonth(datShown.getMonth() + n); cmdDraw(); }
function cmdDraw() {
    var y = datShown.getFullYear(), m = datShown.getMonth(), intFirst = (datShown.getDay() + 6) % 7, intLast = new Date(y, m + 1, 0).getDate();
    var s = '<table width="100%" cellspacing="0" cellpadding="2"><tr class="bold1"><td>Mo</td><td>Tu</td><td>We</td><td>Th</td><td>Fr</td><td>Sa</td><td>Su</td></tr><tr>';
    for (var i = 0; i < intFirst; i++) s += '<td></td>';
    for (var d = 1; d <= intLast; d++) {
        s += '<td align="right"' + (d == intDay && m == intMonth - 1 && y == intYear ? ' class="comp1 bold1"' : '') + '><a href="javascript:cmdPick(' + d + ');">' + d + '</a></td>';
        if ((intFirst + d) % 7 == 0) s += '</tr><tr>';
    }
    document.getElementById('divDays').innerHTML = s + '</tr></table>';
    document.getElementById('spnMonth').innerHTML = datShown.toLocaleString('en-US', { month: 'long' }) + ' ' + y;
}
function cmdPick(d) {
    var m = datShown.getMonth() + 1, s = (intRegion == 2 ? pad(d) + '/' + pad(m) : pad(m) + '/' + pad(d)) + '/' + datShown.getFullYear();
    if (strMode != '1') s += ' ' + document.getElementById('selHour').value + ':' + pad(document.getElementById('selMinute').value) + ' ' + document.getElementById('selAmPm').value;
    var objField = top.opener && top.opener.document.getElementById(strField);
    if (objField) objField.value = s;
    top.close();
}
function cmdLoad() {
    var objHour = document.getElementById('selHour'), objMinute = document.getElementById('selMinute');
    if (objHour) {
        for (var h = 1; h <= 12; h++) objHour.options.add(new Option(h, h, false, h == intHour));
        for (var n = 0; n < 60; n++) objMinute.options.add(new Option(pad(n), n, false, n == intMinute));
        document.getElementById('selAmPm').selectedIndex = intPM;
    }
    cmdDraw();
}
</script>
</head>
<body class="style1" onload="cmdLoad();">
<asp:Literal id="Literal2" runat="server" />
<table width="100%" cellspacing="0" cellpadding="2">
  <tr class="comp1"><td><a href="javascript:cmdMove(-1);">&lt;&lt;</a></td><td align="center" class="bold1"><span id="spnMonth"></span></td><td align="right"><a href="javascript:cmdMove(1);">&gt;&gt;</a></td></tr>
  <tr><td colspan="3"><div id="divDays"></div></td></tr>
  <tr id="settime" runat="server"><td colspan="3">Time <select id="selHour"></select> : <select id="selMinute"></select> <select id="selAmPm"><option>AM</option><option>PM</option></select></td></tr>
</table>
</body>
</html>
