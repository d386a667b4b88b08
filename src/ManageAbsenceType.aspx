<%@ Page AutoEventWireup="false" Inherits="SyraBex.ManageAbsenceType" %>
<html>
<head><title>Absence Types</title>
<link rel="stylesheet" type="text/css" href="styles.css">
<script type="text/javascript">
function el(strID) { return document.getElementById(strID); }
function cmdSave() {
    if (!el('txtAbsenceType').value) { alert('Enter the absence type.'); return; }
    document.forms[0].submit();
}
function cmdDelete(intID) {
    if (el('btnUpdate').disabled || !confirm('Delete this absence type?')) return;
    el('hdnAbsenceID').value = intID;
    el('hdnDelete').value = 1;
    document.forms[0].submit();
}
</script>
</head>
<body class="style1">
<form id="frmAbsenceType" method="post" runat="server">
  <input type="hidden" id="hdnAbsenceID" runat="server">
  <input type="hidden" id="hdnDelete" runat="server">
  <p class="heading3">Absence Types</p>
  <asp:DataGrid id="dgAbsenceTypes" runat="server" AutoGenerateColumns="false" Width="100%" CellPadding="2" HeaderStyle-CssClass="bold1">
    <Columns>
      <asp:TemplateColumn HeaderText="Absence type"><ItemTemplate><a href="ManageAbsenceType.aspx?AbsenceID=<%# Eval("pkAbsenceTypeID") %>"><%# Server.HtmlEncode(Eval("AbsenceType").ToString()) %></a></ItemTemplate></asp:TemplateColumn>
      <asp:TemplateColumn><ItemTemplate><a href="javascript:cmdDelete(<%# Eval("pkAbsenceTypeID") %>);">Delete</a></ItemTemplate></asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <p>Absence type <input type="text" id="txtAbsenceType" runat="server" maxlength="255">
  <input type="button" id="btnUpdate" runat="server" onclick="cmdSave();">
  <a href="ManageAbsenceType.aspx">New</a></p>
</form>
</body>
</html>
