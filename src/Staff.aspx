<%@ Page AutoEventWireup="false" EnableEventValidation="false" Inherits="SyraBex.Staff" %>
<html>
<head><title>Staff</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript" src="scripts.js"></script>
<script type="text/javascript">
function CmdSort(intSortBy) { document.getElementById('hdnSortBy').value = intSortBy; document.forms[0].submit(); }
function CmdArchive() { document.getElementById('hdnArchive').value = 1; document.forms[0].submit(); }
function CmdEditStaff(strID) { location.href = 'ManageStaff.aspx' + (strID ? '?StaffID=' + strID : ''); }
</script>
</head>
<body class="style1">
<form id="frmStaff" method="post" runat="server">
  <input type="hidden" id="hdnSortBy" runat="server">
  <input type="hidden" id="hdnMaxPages" runat="server">
  <input type="hidden" id="hdnDir" runat="server" value="0">
  <input type="hidden" id="hdnArchive" runat="server" value="0">
  <table width="100%"><tr>
    <td class="heading3">Staff</td>
    <td align="right"><input type="button" value="New Staff" onclick="CmdEditStaff('');"></td>
  </tr></table>
  <asp:DataGrid id="dgStaff" runat="server" AutoGenerateColumns="false" OnItemDataBound="Bound_Staff" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:TemplateColumn><ItemTemplate><input type="hidden" id="hdnStaffID" runat="server"><asp:Label id="lblFirstName" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblLastName" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:Label id="lblLevel" runat="server" /></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><img id="imgTeamLeader" runat="server" src="images/false1.gif" alt=""></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><img id="imgCoordinator" runat="server" src="images/false1.gif" alt=""></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><img id="imgCasual" runat="server" src="images/false1.gif" alt=""></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><asp:CheckBox id="chkArchive" runat="server" onclick="if (window.event) window.event.cancelBubble = true;" /></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:Label id="lblSysMsg" runat="server" Visible="false" EnableViewState="false" CssClass="bold1" Text="No Records Found" />
  <table id="tblPager" runat="server"><tr><td>
    <input type="button" id="btnPrev" runat="server" value="&lt; Prev" onclick="CmdPage(-1);">
    Page <input type="text" id="txtPageNum" runat="server" size="3"> of <asp:Label id="lblNumPages" runat="server" />
    <input type="button" id="btnNext" runat="server" value="Next &gt;" onclick="CmdPage(1);">
    (<asp:Label id="lblNumRecords" runat="server" /> staff)<asp:Label id="lblPageNum" runat="server" Visible="false" />
  </td></tr></table>
</form>
</body>
</html>
