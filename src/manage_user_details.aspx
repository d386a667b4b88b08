<%@ Page AutoEventWireup="false" ValidateRequest="false" Inherits="SyraBex.manage_user_details" %>
<html>
<head><title>User Details</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
function cmdPWDChange() { document.getElementById('pwdupdate').value = 1; }
function cmdSave() {
    document.getElementById('txtSignature').value = document.getElementById('divSignature').innerHTML;
    document.forms[0].submit();
}
</script>
</head>
<body class="style1">
<form id="frmUser" method="post" runat="server">
  <input type="hidden" name="userid" value="<%# oUserDetails.UserID %>">
  <input type="hidden" id="pwdupdate" runat="server" value="0">
  <input type="hidden" id="txtSignature" runat="server">
  <table>
    <tr><td class="bold1">User name</td><td><asp:TextBox id="txtUsername" runat="server" /></td>
        <td class="bold1">Password</td><td><asp:TextBox id="txtPassword" runat="server" /></td></tr>
    <tr><td class="bold1">Title</td><td><asp:DropDownList id="lstTitle" runat="server" /></td>
        <td class="bold1">User type</td><td><asp:DropDownList id="lstUserType" runat="server" /></td></tr>
    <tr><td class="bold1">First name</td><td><asp:TextBox id="txtFirstName" runat="server" /></td>
        <td class="bold1">Last name</td><td><asp:TextBox id="txtLastName" runat="server" /></td></tr>
    <tr><td class="bold1">Job title</td><td><asp:TextBox id="txtJobTitle" runat="server" /></td>
        <td class="bold1">Organisation</td><td><asp:TextBox id="txtOrganisation" runat="server" /></td></tr>
    <tr><td class="bold1">Address</td><td><asp:TextBox id="txtAddress" runat="server" /></td>
        <td class="bold1">City</td><td><asp:TextBox id="txtCity" runat="server" /></td></tr>
    <tr><td class="bold1">State</td><td><asp:TextBox id="txtState" runat="server" /></td>
        <td class="bold1">Zip</td><td><asp:TextBox id="txtZip" runat="server" /></td></tr>
    <tr><td class="bold1">Country</td><td><asp:TextBox id="txtCountry" runat="server" /></td>
        <td class="bold1">E-mail</td><td><asp:TextBox id="txtEmail" runat="server" /></td></tr>
    <tr><td class="bold1">Home phone</td><td><asp:TextBox id="txtHome" runat="server" /></td>
        <td class="bold1">Work phone</td><td><asp:TextBox id="txtWork" runat="server" /></td></tr>
    <tr><td class="bold1">Mobile</td><td><asp:TextBox id="txtMobile" runat="server" /></td>
        <td class="bold1">Pager</td><td><asp:TextBox id="txtPage" runat="server" /></td></tr>
    <tr><td colspan="4"><asp:CheckBox id="cbLog" runat="server" Text="Can log on" />
        <asp:CheckBox id="cbReports" runat="server" Text="Can run reports" />
        <asp:CheckBox id="cbAdminReports" runat="server" Text="Can run admin reports" /></td></tr>
    <tr><td class="bold1">Signature</td><td colspan="3"><div id="divSignature" runat="server" contenteditable="true" style="border:1px solid #cccccc; min-height:40px"></div></td></tr>
    <tr><td class="bold1">Notes</td><td colspan="3"><asp:TextBox id="txtNotes" runat="server" TextMode="MultiLine" Columns="50" Rows="3" /></td></tr>
  </table>
  <input type="button" id="btnOK" runat="server" value="OK" onclick="cmdSave();">
  <input type="button" value="Cancel" onclick="window.close();">
</form>
</body>
</html>
