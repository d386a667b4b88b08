<%@ Page AutoEventWireup="false" Inherits="SyraBex.EventsView" %>
<html>
<head><title>Event</title>
<link rel="stylesheet" type="text/css" href="<%# strStyleSheet %>">
</head>
<body class="style1">
<form id="frmEventsView" method="post" runat="server">
  <table id="Table1" runat="server" width="420" height="95%" cellspacing="0" cellpadding="3">
    <tr><td colspan="2"><asp:Label id="lblMonth" runat="server" CssClass="heading3" /></td></tr>
    <tr><td colspan="2"><asp:Label id="lblEventTitle" runat="server" CssClass="heading4" /></td></tr>
    <tr><td colspan="2" class="style1"><asp:Image id="Image1" runat="server" Visible="False" ImageAlign="Right" /><asp:Label id="lblEventDetails" runat="server" /></td></tr>
    <tr><td width="80" class="heading4">Date:</td><td width="340" class="style1"><asp:Label id="lblDate" runat="server" /></td></tr>
    <tr><td class="heading4">Location:</td><td class="style1"><asp:Label id="lblLocation" runat="server" /></td></tr>
    <tr><td class="heading4">Time:</td><td class="style1"><asp:Label id="lblEventTime" runat="server" /></td></tr>
    <tr><td class="heading4">Cost:</td><td class="style1"><asp:Label id="lblEventCost" runat="server" /></td></tr>
  </table>
  <asp:PlaceHolder id="plcAdditionalInfo" runat="server" />
</form>
</body>
</html>
