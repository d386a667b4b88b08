<%@ Control AutoEventWireup="false" Inherits="SyraBex.StartEndTimeBox" %>
<%@ Register TagPrefix="uc" TagName="TimeBoxes" Src="TimeBoxes.ascx" %>
<table class="style1" cellpadding="2" cellspacing="0">
  <tr id="trLabelsTop" runat="server"><td class="bold1">Start time</td><td class="bold1">End time</td></tr>
  <tr><td><asp:Label id="lblHStart" runat="server" CssClass="bold1" Text="Start time " /><uc:TimeBoxes id="tBoxStartTime" runat="server" /></td>
      <td><asp:Label id="lblHEnd" runat="server" CssClass="bold1" Text="End time " /><uc:TimeBoxes id="tBoxEndTime" runat="server" /></td></tr>
</table>
