<%@ Control AutoEventWireup="false" Inherits="SyraBex.CalendarModule" %>
<script type="text/javascript">
var strCSortID = '<%# strCSortID %>';
</script>
<script type="text/javascript">
function CmdSubmitList(strField, intSort) {
    var objField = document.getElementsByName(strField)[0] || document.querySelector('[name$="hdnCSortVal"]');
    objField.value = intSort;
    document.getElementById(strCSortID).value = 1;
}
// Sorts the event list by sort number intSort (negative: descending).
function CmdSortValue(intSort, strField) {
    CmdSubmitList(strField, intSort);
    document.forms[0].submit();
}
// Keeps the list and its sort order on a paging postback.
function CmdKeepList() {
    CmdSubmitList('', document.querySelector('[name$="hdnSortBy"]').value);
}
function CmdMonth(intDir) {
    document.forms[0].hdnMonthDir.value = intDir;
    document.forms[0].submit();
}
</script>
<input type="hidden" name="hdnMonthDir" value="">
<input type="hidden" id="hdnCal" runat="server"><input type="hidden" id="hdnDay" runat="server"><input type="hidden" id="hdnMonth" runat="server"><input type="hidden" id="hdnYear" runat="server">
<input type="hidden" id="hdnMaxPages" runat="server"><input type="hidden" id="hdnSortBy" runat="server"><input type="hidden" id="hdnCSort" runat="server">
<asp:PlaceHolder id="hldCSortVal" runat="server" />
<table id="tblTemp" runat="server" cellspacing="0" cellpadding="2">
  <tr id="trTitle" runat="server"><td><asp:Label id="lblTitle" runat="server" /><asp:Label id="lblNewLine" runat="server" /></td></tr>
  <tr id="trHyperLink" runat="server"><td><asp:HyperLink id="hypNewEvent" runat="server" Text="Record an event" /></td></tr>
  <tr><td>
    <table id="tblMainCalendar" runat="server" cellspacing="0" cellpadding="0">
      <tr id="trHeader" runat="server">
        <td onclick="CmdMonth(-1);"><asp:Label id="lblPrev" runat="server" /></td>
        <td align="center"><asp:PlaceHolder id="hldMonthYear" runat="server" EnableViewState="false" /></td>
        <td align="right" onclick="CmdMonth(1);"><asp:Label id="lblNext" runat="server" /></td>
      </tr>
      <tr><td id="tdCalendar" runat="server" colspan="3"><table id="tblCalendar" runat="server" width="100%" cellspacing="0" cellpadding="0" EnableViewState="false"></table></td></tr>
    </table>
  </td></tr>
  <tr id="trEventListing" runat="server"><td class="heading3">Events</td></tr>
  <tr><td>
    <asp:DataGrid id="dgEventCalendar" runat="server" AutoGenerateColumns="false" OnItemDataBound="Check_Events" Width="100%" CellPadding="3" CssClass="style1" HeaderStyle-CssClass="bold1">
      <Columns>
        <asp:BoundColumn DataField="EventTitle" HeaderText="Event Title" />
        <asp:BoundColumn DataField="CategoryTitle" HeaderText="Event Category" />
        <asp:TemplateColumn HeaderText="Start Date"><ItemTemplate><asp:Label id="lblStartDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="End Date"><ItemTemplate><asp:Label id="lblEndDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
    <table id="tblPager" runat="server" cellspacing="0" cellpadding="2"><tr><td class="footer1">
      <asp:Button id="btnPrev" runat="server" Text="&lt; Prev" OnClientClick="CmdKeepList();" />
      Page <asp:Label id="lblPageNum" runat="server" /> of <asp:Label id="lblNumPages" runat="server" />
      (<asp:Label id="lblNumRecords" runat="server" /> events), go to page
      <input type="text" id="txtPageNum" runat="server" size="3" onkeydown="if (event.keyCode == 13) CmdKeepList();">
      <asp:Button id="btnNext" runat="server" Text="Next &gt;" OnClientClick="CmdKeepList();" />
    </td></tr></table>
  </td></tr>
  <tr id="trEventsSearch" runat="server"><td>
    <table id="tblSearch" runat="server" cellspacing="0" cellpadding="2" width="100%">
      <tr><td class="bold1">Search <asp:TextBox id="txtKeyWords" runat="server" />
        <select id="lstUsing" runat="server"><option value="1">Any of the words</option><option value="2">The exact phrase</option></select></td></tr>
      <tr><td><asp:PlaceHolder id="plcCategories" runat="server" /></td></tr>
      <tr><td><asp:Button id="btnSearch" runat="server" Text="Search" /> <asp:Button id="btnSelectAll" runat="server" Text="Select all" /> <asp:Button id="btnClearAll" runat="server" Text="Clear all" /></td></tr>
    </table>
  </td></tr>
</table>
<table id="Table1" runat="server" visible="false"><tr><td></td></tr></table>
