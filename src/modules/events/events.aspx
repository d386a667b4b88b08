<%@ Page AutoEventWireup="false" EnableEventValidation="false" Inherits="SyraBex.EventsMain" %>
<html>
<head><title>Events</title>
<link rel="stylesheet" type="text/css" href="../../styles.css">
<script type="text/javascript" src="../../scripts.js"></script>
<script type="text/javascript">
function cmdPost(strField, strValue) {
    document.getElementById(strField).value = strValue;
    document.forms[0].submit();
}
function cmdSort(intSort) { cmdPost('hdnSortBy', intSort); }
function cmdDelete() { if (confirm('Delete the ticked events?')) cmdPost('hdnDelete', 1); }
function cmdRecordClick(objRow, strEventID, strCanEdit) { CmdRecordClick(objRow); }
function cmdEditEvents(strEventID, strCanEdit) { location.href = 'EventsManager.aspx?EventID=' + strEventID; }
function cmdViewEvents(strEventID) { CmdViewEvent(strEventID); }
</script>
</head>
<body class="style1">
<form id="frmEvents" method="post" runat="server">
  <input type="hidden" id="hdnDay" runat="server"><input type="hidden" id="hdnMonth" runat="server"><input type="hidden" id="hdnYear" runat="server">
  <input type="hidden" id="hdnCategory" runat="server"><input type="hidden" id="hdnKeywords" runat="server">
  <input type="hidden" id="hdnSortBy" runat="server"><input type="hidden" id="hdnMaxPages" runat="server"><input type="hidden" id="hdnDir" runat="server"><input type="hidden" id="hdnDelete" runat="server" value="0">
  <table id="Table1" runat="server" width="100%"><tr><td class="heading3">Events</td>
    <td align="right"><a href="EventsManager.aspx">New event</a> | <a href="eventcategories.aspx">Categories</a> | <a href="../../EventCalendar.aspx">Calendar</a></td></tr></table>
  <table id="tblSysMsg" runat="server"><tr><td class="bold1"><asp:Label id="lblSysMsg" runat="server" /></td></tr></table>
  <asp:DataGrid id="dgEventCalendar" runat="server" AutoGenerateColumns="false" OnItemDataBound="Check_Events" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1" CssClass="style1">
    <Columns>
      <asp:TemplateColumn><ItemTemplate><asp:Image id="imgEdit" runat="server" ImageUrl="../../images/image.gif" AlternateText="View" ToolTip="Click to view" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Literal id="ltrAttach" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblEventID" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblTitle" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblCategory" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblStartDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblEndDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblStatus" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:CheckBox id="chkDelete" runat="server" /></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <table id="tblPager" runat="server"><tr><td class="footer1">
    <input type="button" id="btnPrev" runat="server" value="&lt; Prev" onclick="cmdPost('hdnDir', -1);">
    Page <asp:Label id="lblPageNum" runat="server" /> of <asp:Label id="lblNumPages" runat="server" /> (<asp:Label id="lblNumRecords" runat="server" /> events), go to page
    <input type="text" id="txtPageNum" runat="server" size="3">
    <input type="button" id="btnNext" runat="server" value="Next &gt;" onclick="cmdPost('hdnDir', 1);">
  </td></tr></table>
</form>
</body>
</html>
