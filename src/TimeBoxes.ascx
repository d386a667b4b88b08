<%@ Control AutoEventWireup="false" Inherits="SyraBex.TimeBoxes" %>
<asp:TextBox id="txtHH" runat="server" Columns="2" MaxLength="2" />:<asp:TextBox id="txtMM" runat="server" Columns="2" MaxLength="2" />
<asp:DropDownList id="dropAP" runat="server"><asp:ListItem Value="AM">AM</asp:ListItem><asp:ListItem Value="PM">PM</asp:ListItem></asp:DropDownList>
<asp:RequiredFieldValidator id="rfvHH" runat="server" ControlToValidate="txtHH" ValidationGroup="Shift" Display="None" ErrorMessage="Enter the hour." />
<asp:RangeValidator id="rvalHours" runat="server" ControlToValidate="txtHH" ValidationGroup="Shift" Display="None" Type="Integer" MinimumValue="1" MaximumValue="12" ErrorMessage="The hour must be from 1 to 12." />
<asp:RequiredFieldValidator id="rfvMM" runat="server" ControlToValidate="txtMM" ValidationGroup="Shift" Display="None" ErrorMessage="Enter the minutes." />
<asp:RangeValidator id="rvalMinutes" runat="server" ControlToValidate="txtMM" ValidationGroup="Shift" Display="None" Type="Integer" MinimumValue="0" MaximumValue="59" ErrorMessage="The minutes must be from 0 to 59." />
