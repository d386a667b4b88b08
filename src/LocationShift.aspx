<%@ Page AutoEventWireup="false" Inherits="SyraBex.LocationShift" %>
<html>
<head><title>Shifts</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
var objSelectedRow = null;
function el(strID) { return document.getElementById(strID); }
function CmdSort(intSortBy) {
    location.href = 'LocationShift.aspx?LocationID=' + el('hdnLocationID').value + '&SortBy=' + intSortBy;
}
// A row is one day of a shift: the day cell carries the weekday number.
function cmdRecordClick(objRow, intShiftID) {
    if (objSelectedRow) objSelectedRow.className = '';
    objRow.className = 'comp1';
    objSelectedRow = objRow;
    el('hdnShiftID').value = intShiftID;
    el('hdnWeekDay').value = objRow.cells[1].getElementsByTagName('span')[0].title;
    if (parent.cmdPickShift) parent.cmdPickShift(intShiftID);
}
function cmdDelete() {
    if (!el('hdnShiftID').value) { alert('Pick a shift day first.'); return; }
    if (!confirm('Delete this day of the shift?')) return;
    if (parent.document.getElementById('hdnShiftID')) parent.document.getElementById('hdnShiftID').value = '';
    el('hdnDelete').value = 1;
    document.forms[0].submit();
}
</script>
</head>
<body class="style1">
<form id="frmLocationShift" method="post" runat="server">
  <input type="hidden" id="hdnDelete" runat="server">
  <input type="hidden" id="hdnShiftID" runat="server">
  <input type="hidden" id="hdnWeekDay" runat="server">
  <input type="hidden" id="hdnLocationID" runat="server">
  <input type="hidden" id="hdnSortBy" runat="server" value="1">
  <asp:DataGrid id="dgLocationShift" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckTemplate" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:BoundColumn DataField="pkShiftID" />
      <asp:TemplateColumn><ItemTemplate><span title='<%# DataBinder.Eval(Container.DataItem, "WeekDay") %>'><%# DataBinder.Eval(Container.DataItem, "DayName") %></span></ItemTemplate></asp:TemplateColumn>
      <asp:BoundColumn DataField="StartTime" DataFormatString="{0:h:mm tt}" />
      <asp:BoundColumn DataField="EndTime" DataFormatString="{0:h:mm tt}" />
      <asp:BoundColumn DataField="MinNoOfStaff" />
      <asp:BoundColumn DataField="MaxNoOfStaff" />
    </Columns>
  </asp:DataGrid>
  <input type="button" value="Delete day" onclick="cmdDelete();">
</form>
</body>
</html>
