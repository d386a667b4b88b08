<%@ Page AutoEventWireup="false" Inherits="SyraBex.StaffAvailability" %>
<html>
<head><title>Unavailable</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript" src="scripts.js"></script>
<script type="text/javascript">
function cmdRecordClick(objRow, intID) {
    CmdRecordClick(objRow);
    document.getElementById('hdnAvailableID').value = intID;
}
function cmdDelete(intID) {
    if (!confirm('Delete this period?')) return;
    document.getElementById('hdnAvailableID').value = intID;
    document.getElementById('hdnDelete').value = 1;
    document.forms[0].submit();
}
</script>
</head>
<body class="style1" style="margin:2px">
<form id="frmAvailability" method="post" runat="server">
  <input type="hidden" id="hdnStaffID" runat="server">
  <input type="hidden" id="hdnAvailableID" runat="server">
  <input type="hidden" id="hdnDelete" runat="server">
  <input type="hidden" id="hdnAddNew" runat="server">
  <input type="hidden" id="hdnSDate" runat="server">
  <input type="hidden" id="hdnEDate" runat="server">
  <input type="hidden" id="hdnReason" runat="server">
  <input type="hidden" id="hdnRecurrence" runat="server">
  <input type="hidden" id="hdnOccurrences" runat="server">
  <asp:DataGrid id="dgAvailability" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckTemplate" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:TemplateColumn HeaderText="From"><ItemTemplate><asp:Label id="lblStartDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn HeaderText="To"><ItemTemplate><asp:Label id="lblEndDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:BoundColumn DataField="AbsenceType" HeaderText="Reason" />
      <asp:TemplateColumn><ItemTemplate><a href="javascript:cmdDelete(<%# DataBinder.Eval(Container.DataItem, "pkAvailabilityID") %>);">Delete</a></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
</form>
</body>
</html>
