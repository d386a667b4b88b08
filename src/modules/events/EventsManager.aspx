<%@ Page AutoEventWireup="false" Inherits="SyraBex.EventsManager" %>
<html>
<head><title>Event</title>
<link rel="stylesheet" type="text/css" href="../../styles.css">
<script type="text/javascript" src="../../scripts.js"></script>
<script type="text/javascript">
function cmdMove(strFrom, strTo) {
    var objFrom = document.getElementById(strFrom), objTo = document.getElementById(strTo);
    for (var i = objFrom.options.length - 1; i >= 0; i--)
        if (objFrom.options[i].selected) objTo.appendChild(objFrom.options[i]);
}
function cmdSave() {
    var arrSites = [], objSites = document.getElementById('selPSites').options;
    for (var i = 0; i < objSites.length; i++) arrSites.push(objSites[i].value);
    document.getElementById('hdnSiteID').value = arrSites.join(',');
    document.forms[0].submit();
}
function cmdOpenImage(strEventID) { window.open('../../get_EventImage.aspx?EventID=' + strEventID, 'EventImage'); }
function cmdDeleteImage(strEventID, intMode) {
    if (confirm('Delete the image?')) location.href = 'EventsManager.aspx?EventID=' + strEventID + '&strAction=Delete';
}
</script>
</head>
<body class="style1">
<form id="frmEvent" method="post" enctype="multipart/form-data" runat="server">
  <input type="hidden" id="hdnEventID" runat="server"><input type="hidden" id="hdnSiteID" runat="server"><input type="hidden" id="hdnVMode" runat="server">
  <input type="hidden" id="hdnNewsID" runat="server"><input type="hidden" id="hdnCheckSites" runat="server">
  <p class="heading3">Event <asp:Label id="lblReadonly" runat="server" /></p>
  <table>
    <tr><td class="bold1">Event ID</td><td><input type="text" id="txtEventID" runat="server" readonly size="8"></td>
        <td class="bold1">Category</td><td><select id="selCategory" runat="server"></select></td></tr>
    <tr><td class="bold1">Title</td><td colspan="3"><input type="text" id="txtEventTitle" runat="server" size="60"></td></tr>
    <tr><td class="bold1">Entered</td><td><input type="text" id="txtEnteredDate" runat="server" readonly size="12"></td>
        <td class="bold1">Last edit</td><td><input type="text" id="txtReviewDate" runat="server" readonly size="12"></td></tr>
    <tr><td class="bold1">Start date</td><td><input type="text" id="txtSDate" runat="server" size="12"> <input type="button" value="..." onclick="cmdOpenCalendar('txtSDate', 1);"></td>
        <td class="bold1">End date</td><td><input type="text" id="txtEDate" runat="server" size="12"> <input type="button" value="..." onclick="cmdOpenCalendar('txtEDate', 1);"></td></tr>
    <tr><td class="bold1">Time</td><td><asp:TextBox id="txtEventTime" runat="server" /></td>
        <td class="bold1">Cost</td><td><asp:TextBox id="txtEventCost" runat="server" /></td></tr>
    <tr><td class="bold1">Location</td><td colspan="3"><input type="text" id="txtLocation" runat="server" size="60"></td></tr>
    <tr><td class="bold1">Link</td><td><input type="text" id="txtEventLink" runat="server"></td>
        <td class="bold1">E-mail</td><td><input type="text" id="txtEventEmail" runat="server"></td></tr>
    <tr><td class="bold1">Summary</td><td colspan="3"><asp:TextBox id="txtSummary" runat="server" Columns="60" /></td></tr>
    <tr><td class="bold1">Details</td><td colspan="3"><asp:TextBox id="txtEventDetails" runat="server" TextMode="MultiLine" Columns="60" Rows="4" /></td></tr>
    <tr><td class="bold1">Contacts</td><td colspan="3"><asp:TextBox id="txtContacts" runat="server" TextMode="MultiLine" Columns="60" Rows="2" /></td></tr>
    <tr><td class="bold1">Image</td><td colspan="3"><input type="file" id="File1" runat="server"> <asp:Literal id="ltrImage" runat="server" /></td></tr>
    <tr><td class="bold1">Image text</td><td colspan="3"><input type="text" id="txtAltTag" runat="server" size="60"></td></tr>
    <tr><td></td><td colspan="3"><input type="checkbox" id="chkPublish" runat="server"> Published
        <input type="checkbox" id="chkNonWorking" runat="server"> Non-working day</td></tr>
    <tr><td class="bold1">Sites</td><td colspan="3"><table><tr>
      <td>Available<br><select id="selASites" runat="server" multiple size="6" style="width:180px"></select></td>
      <td><input type="button" id="btnAdd" runat="server" value="&gt;&gt;" onclick="cmdMove('selASites', 'selPSites');"><br>
          <input type="button" id="btnRemove" runat="server" value="&lt;&lt;" onclick="cmdMove('selPSites', 'selASites');"></td>
      <td>Published to<br><select id="selPSites" runat="server" multiple size="6" style="width:180px"></select></td></tr></table></td></tr>
  </table>
  <input type="button" value="Save" onclick="cmdSave();"> <a href="events.aspx">Back to the list</a>
</form>
</body>
</html>
