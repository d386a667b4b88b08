<%@ Page AutoEventWireup="false" Inherits="SyraBex.Logon1" %>
<html>
<head><title>Log On</title><link rel="stylesheet" type="text/css" href="styles.css"></head>
<body class="style1">
  <form id="Form1" method="post" runat="server">
    <p class="heading3">Log On</p>
    <table>
      <tr><td class="bold1">User name</td>
          <td><asp:TextBox id="txtUsername" runat="server" />
              <asp:RequiredFieldValidator id="valRequired1" runat="server" ControlToValidate="txtUsername" ErrorMessage="Please enter your user name." Display="Dynamic" /></td></tr>
      <tr><td class="bold1">Password</td>
          <td><asp:TextBox id="txtPassword" runat="server" TextMode="Password" />
              <asp:RequiredFieldValidator id="valRequired2" runat="server" ControlToValidate="txtPassword" ErrorMessage="Please enter your password." Display="Dynamic" /></td></tr>
      <tr><td></td><td><asp:Button id="btnLogon" runat="server" Text="Log On" /></td></tr>
    </table>
    <p class="bold1"><asp:Label id="lblLabel1" runat="server" /></p>
    <input type="hidden" id="hdnPassword" runat="server">
  </form>
</body>
</html>
