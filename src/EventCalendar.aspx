<%@ Page AutoEventWireup="false" Inherits="SyraBex.EventCalendar" %>
<%@ Register TagPrefix="uc" TagName="CalendarModule" Src="CalendarModule.ascx" %>
<html>
<head><title>Events</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript" src="scripts.js"></script>
<script type="text/javascript">
function CmdShowEvents(strDate) {
    window.open('ListEvents.aspx?TDate=' + strDate, 'ListEvents', 'width=420,height=400,resizable=yes,scrollbars=yes');
}
function CmdRecordEvent() {
    window.open('RecordEvent.aspx', 'RecordEvent', 'width=560,height=600,resizable=yes,scrollbars=yes');
}
</script>
</head>
<body class="style1">
<form id="frmEventCalendar" method="post" runat="server">
  <a href="modules/events/events.aspx">Manage events</a> | <a href="modules/events/eventcategories.aspx">Event categories</a>
  <uc:CalendarModule id="ucCalendar" runat="server" ShowTitle="True" CanRecordEvents="True" HeaderColour="#007962" WeekDaysColour="#000000" />
</form>
</body>
</html>
