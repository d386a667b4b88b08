<%@ Page AutoEventWireup="false" Inherits="SyraBex.usermain" %>
<html>
<head><title>Users</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
function cmdOpenUser(intUserID) {
    window.open('manage_user_details.aspx?userid=' + intUserID, 'UserDetails', 'width=640,height=520,resizable=yes');
}
function cmdAdd() { cmdOpenUser(0); }
function cmdEdit() {
    var intUserID = frames['fraUsers'].strSelectedID;
    if (intUserID) cmdOpenUser(intUserID);
}
function cmdRemove() {
    var objList = frames['fraUsers'];
    if (objList.strSelectedID && confirm('Remove ' + objList.strSelectedName + '?'))
        objList.cmdDelete();
}
</script>
</head>
<body class="style1">
<form id="frmUserMain" method="post" runat="server">
  <p class="heading3">Users</p>
  <table width="100%"><tr>
    <td width="80%"><iframe id="fraUsers" name="fraUsers" src="user_list.aspx" width="100%" height="400" frameborder="1"></iframe></td>
    <td valign="top">
      <input type="button" id="btnAdd" runat="server" value="Add" onclick="cmdAdd();"><br>
      <input type="button" value="Edit" onclick="cmdEdit();"><br>
      <input type="button" id="btnRemove" runat="server" value="Remove" onclick="cmdRemove();"><br>
      <input type="button" value="Refresh" onclick="frames['fraUsers'].location.href = 'user_list.aspx';">
    </td>
  </tr></table>
</form>
</body>
</html>
