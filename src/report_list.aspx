<%@ Page AutoEventWireup="false" Inherits="SyraBex.report_list" %>
<html>
<head><title>Reports</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
var intSelectedID = 0, objSelectedRow = null;
function cmdSelect(objRow, intID) {
    if (objSelectedRow) objSelectedRow.className = '';
    objRow.className = 'comp1';
    objSelectedRow = objRow; intSelectedID = intID;
}
</script>
</head>
<body class="style1">
<form id="frmReportList" method="post" runat="server">
  <asp:DataGrid id="dgReports" runat="server" AutoGenerateColumns="false" OnItemDataBound="Bound_Report" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:BoundColumn DataField="ReportName" HeaderText="Report" />
      <asp:BoundColumn DataField="Description" HeaderText="Description" />
    </Columns>
  </asp:DataGrid>
</form>
</body>
</html>
