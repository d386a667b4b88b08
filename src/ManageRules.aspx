<%@ Page AutoEventWireup="false" Inherits="SyraBex.ManageRules" %>
<html>
<head><title>Rules</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
function cmdSave() {
    if (!document.getElementById('hdnRuleID').value) { alert('Choose a rule in the list first.'); return; }
    document.forms[0].submit();
}
</script>
</head>
<body class="style1">
<form id="frmRules" method="post" runat="server">
  <input type="hidden" id="hdnRuleID" runat="server">
  <p class="heading3">Rules</p>
  <asp:DataGrid id="dgRules" runat="server" AutoGenerateColumns="false" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:TemplateColumn HeaderText="Rule"><ItemTemplate><a href="ManageRules.aspx?RuleID=<%# Eval("pkRuleID") %>"><%# Server.HtmlEncode(Eval("RuleName").ToString()) %></a></ItemTemplate></asp:TemplateColumn>
      <asp:BoundColumn DataField="RuleValue" HeaderText="Value" />
    </Columns>
  </asp:DataGrid>
  <p>Rule <input type="text" id="txtRuleName" runat="server" maxlength="255" size="40">
  Value <input type="text" id="txtRuleValue" runat="server" maxlength="255" size="8">
  <input type="button" id="btnUpdate" runat="server" value="Update &gt;&gt;" onclick="cmdSave();"></p>
</form>
</body>
</html>
