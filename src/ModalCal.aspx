<%@ Page AutoEventWireup="false" Inherits="SyraBex.ModalCal" %>
<html>
<head><title>Calendar</title></head>
<body style="margin:0">
<iframe id="ifmCalendar" runat="server" width="100%" height="100%" frameborder="0"></iframe>
</body>
</html>
