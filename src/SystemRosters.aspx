<%@ Page AutoEventWireup="false" EnableEventValidation="false" Inherits="SyraBex.SystemRosters" %>
<html>
<head><title>Rosters</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript" src="scripts.js"></script>
<script type="text/javascript">
function CmdSort(intSortBy) { document.getElementById('hdnSortBy').value = intSortBy; document.forms[0].submit(); }
function CmdArchive() { document.getElementById('hdnArchive').value = 1; document.forms[0].submit(); }
function CmdViewRoster(strID) { location.href = 'Roster.aspx?RosterID=' + strID; }
// The edit icon sits in the row, whose click would open the roster as well.
function CmdEditRoster(strID) { if (window.event) window.event.cancelBubble = true; location.href = 'ManageRoster.aspx?RosterID=' + strID; }
function CmdLocation(objSelect) {
    document.getElementById('hdnLocationID').value = objSelect.value;
    document.getElementById('txtPageNum').value = 1;
    document.getElementById('hdnMaxPages').value = 1;
    document.forms[0].submit();
}
// The list has no entry for all locations: one is put first, chosen while no filter is set.
function CmdInit() {
    var objSelect = document.getElementById('selLocation');
    objSelect.options.add(new Option('{All locations}', ''), 0);
    if (document.getElementById('hdnLocationID').value == '') objSelect.selectedIndex = 0;
}
</script>
</head>
<body class="style1" onload="CmdInit();">
<form id="frmRosters" method="post" runat="server">
  <input type="hidden" id="hdnSortBy" runat="server">
  <input type="hidden" id="hdnMaxPages" runat="server">
  <input type="hidden" id="hdnDir" runat="server" value="0">
  <input type="hidden" id="hdnLocationID" runat="server">
  <input type="hidden" id="hdnArchive" runat="server" value="0">
  <table id="Table1" runat="server" width="100%"><tr>
    <td class="heading3">Rosters</td>
    <td align="right">Location <select id="selLocation" runat="server" onchange="CmdLocation(this);"></select>
      <input type="button" id="btnNew" value="New Roster" onclick="location.href='ManageRoster.aspx';"></td>
  </tr></table>
  <asp:DataGrid id="dgRosters" runat="server" AutoGenerateColumns="false" OnItemDataBound="Bound_Rosters" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:TemplateColumn><ItemTemplate><asp:Image id="imgEdit" runat="server" ImageUrl="images/image.gif" AlternateText="Edit" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblRosterID" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblLocation" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblRosterName" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblStartDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblEndDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:CheckBox id="chkArchive" runat="server" onclick="if (window.event) window.event.cancelBubble = true;" /></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:Label id="lblSysMsg" runat="server" Visible="false" EnableViewState="false" CssClass="bold1" Text="No rosters found." />
  <table id="tblPager" runat="server"><tr><td>
    <input type="button" id="btnPrev" runat="server" value="&lt; Prev" onclick="CmdPage(-1);">
    Page <input type="text" id="txtPageNum" runat="server" size="3"> of <asp:Label id="lblNumPages" runat="server" />
    <input type="button" id="btnNext" runat="server" value="Next &gt;" onclick="CmdPage(1);">
    (<asp:Label id="lblNumRecords" runat="server" /> rosters)<asp:Label id="lblPageNum" runat="server" Visible="false" />
  </td></tr></table>
</form>
</body>
</html>
