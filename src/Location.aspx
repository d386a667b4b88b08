<%@ Page AutoEventWireup="false" EnableEventValidation="false" Inherits="SyraBex.Location" %>
<html>
<head><title>Locations</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
var objSelectedRow = null;
function el(strID) { return document.getElementById(strID); }
function CmdSort(intSortBy) { el('hdnSortBy').value = intSortBy; document.forms[0].submit(); }
function CmdPage(intDir) { el('hdnDir').value = intDir; document.forms[0].submit(); }
function CmdArchive() {
    if (confirm('Archive the ticked locations on this page and unarchive the others?')) { el('hdnArchive').value = 1; document.forms[0].submit(); }
}
function CmdRecordClick(objRow) {
    if (objSelectedRow) objSelectedRow.className = '';
    objRow.className = 'comp1';
    objSelectedRow = objRow;
}
function CmdEditLocation(strLocationID) { location.href = 'ManageLocation.aspx?LocationID=' + strLocationID; }
</script>
</head>
<body class="style1">
<form id="frmLocation" method="post" runat="server">
  <input type="hidden" id="hdnArchive" runat="server">
  <input type="hidden" id="hdnSortBy" runat="server">
  <input type="hidden" id="hdnMaxPages" runat="server">
  <input type="hidden" id="hdnDir" runat="server">
  <p class="heading3">Locations <input type="button" value="New location" onclick="location.href = 'ManageLocation.aspx';"></p>
  <asp:DataGrid id="dgLocation" runat="server" AutoGenerateColumns="false" OnItemDataBound="Bound_Locations" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblLocation" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblStreet" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblSuburb" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblPhone" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><span onclick="event.cancelBubble = true;"><input type="hidden" id="hdnLocationID" runat="server"><asp:CheckBox id="chkArchive" runat="server" /></span></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:Label id="lblSysMsg" runat="server" Visible="false" CssClass="bold1" Text="No locations found." />
  <table id="tblPager" runat="server" class="style1"><tr>
    <td><input type="button" id="btnPrev" runat="server" value="&lt; Prev" onclick="CmdPage(-1);"></td>
    <td>Page <input type="text" id="txtPageNum" runat="server" size="3"> (<asp:Label id="lblPageNum" runat="server" /> of <asp:Label id="lblNumPages" runat="server" />, <asp:Label id="lblNumRecords" runat="server" /> locations)</td>
    <td><input type="button" id="btnNext" runat="server" value="Next &gt;" onclick="CmdPage(1);"></td>
  </tr></table>
</form>
</body>
</html>
