<%@ Page AutoEventWireup="false" Inherits="SyraBex.user_list" %>
<html>
<head><title>User List</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
var strSelectedID = '', strSelectedName = '', objSelectedRow = null;
function cmdSelect(objRow, strID, strName) {
    if (objSelectedRow) objSelectedRow.className = '';
    objRow.className = 'comp1';
    objSelectedRow = objRow; strSelectedID = strID; strSelectedName = strName;
}
// Removes the selected user: a post of this page's own form, which the server alone acts on.
function cmdDelete() {
    var objForm = document.forms[0];
    objForm.del.value = 1;
    objForm.userid.value = strSelectedID;
    objForm.submit();
}
</script>
</head>
<body class="style1" ondblclick="if (strSelectedID) parent.cmdOpenUser(strSelectedID);">
<form id="frmUserList" method="post" runat="server">
  <input type="hidden" name="del"><input type="hidden" name="userid">
  <asp:DataGrid id="dgUsers" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckUser" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:TemplateColumn HeaderText="Name">
        <ItemTemplate><asp:Label id="lblUserFullName" runat="server" /></ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn DataField="Username" HeaderText="User name" />
    </Columns>
  </asp:DataGrid>
</form>
</body>
</html>
