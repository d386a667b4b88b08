<%@ Page AutoEventWireup="false" Inherits="SyraBex.ListEvents" %>
<html>
<head><title>Events of the day</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript" src="scripts.js"></script>
</head>
<body class="style1">
<form id="frmListEvents" method="post" runat="server">
  <asp:Label id="lblTitle" runat="server" CssClass="heading3" />
  <asp:DataGrid id="dgEventCalendar" runat="server" AutoGenerateColumns="false" OnItemDataBound="Check_Events" Width="100%" CellPadding="3" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:BoundColumn DataField="EventTitle" HeaderText="Event (double click to view)" />
    </Columns>
  </asp:DataGrid>
  <p><input type="button" value="Close" onclick="window.close();"></p>
</form>
</body>
</html>
