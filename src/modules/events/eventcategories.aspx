<%@ Page AutoEventWireup="false" Inherits="SyraBex.eventcategories" %>
<html>
<head><title>Event Categories</title>
<link rel="stylesheet" type="text/css" href="../../styles.css">
<script type="text/javascript">
function cmdDelete() {
    if (document.getElementById('hdnCategoryID').value && confirm('Delete this category?')) {
        document.getElementById('hdnDelete').value = 1;
        document.forms[0].submit();
    }
}
</script>
</head>
<body class="style1">
<form id="frmCategories" method="post" runat="server">
  <input type="hidden" id="hdnDelete" runat="server"><input type="hidden" id="hdnCategoryID" runat="server">
  <p class="heading3">Event Categories</p>
  <table>
    <tr><td class="bold1">Title</td><td><input type="text" id="txtCategoryName" runat="server" maxlength="100" size="40"></td></tr>
    <tr><td class="bold1">Description</td><td><asp:TextBox id="txtCategoryDesc" runat="server" TextMode="MultiLine" Columns="40" Rows="3" /></td></tr>
    <tr><td></td><td><input type="button" id="btnAdd" runat="server" value="Add &gt;&gt;" onclick="document.forms[0].submit();">
      <input type="button" value="Delete" onclick="cmdDelete();"> <a href="eventcategories.aspx">New category</a></td></tr>
  </table>
  <asp:DataGrid id="dgCategories" runat="server" AutoGenerateColumns="false" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:HyperLinkColumn HeaderText="Category" DataTextField="CategoryTitle" DataNavigateUrlField="CategoryID" DataNavigateUrlFormatString="eventcategories.aspx?CategoryID={0}" />
      <asp:BoundColumn DataField="CategoryDesc" HeaderText="Description" />
    </Columns>
  </asp:DataGrid>
</form>
</body>
</html>
