<%@ Page AutoEventWireup="false" Inherits="SyraBex.Custom_Button_Bar" %>
<html>
<head><title>Custom Buttons</title><link rel="stylesheet" type="text/css" href="styles.css"><script type="text/javascript" src="scripts.js"></script>
<script type="text/javascript">
function cmdCB1() { <asp:Literal id="ltCBCommand1" runat="server" />; }
function cmdCB2() { <asp:Literal id="ltCBCommand2" runat="server" />; }
function cmdCB3() { <asp:Literal id="ltCBCommand3" runat="server" />; }
function cmdCB4() { <asp:Literal id="ltCBCommand4" runat="server" />; }
function cmdCB5() { <asp:Literal id="ltCBCommand5" runat="server" />; }
function cmdCB6() { <asp:Literal id="ltCBCommand6" runat="server" />; }
function cmdCB7() { <asp:Literal id="ltCBCommand7" runat="server" />; }
</script></head>
<body id="pgBody" runat="server" class="style1">
<a href="javascript:cmdToggle();" class="smtext1">Buttons</a>
<table id="tblButtons" cellspacing="2" cellpadding="2"><tr>
<td><a href="javascript:cmdCB1();" class="menuButton"><asp:Image id="imgCB1" runat="server" border="0" /><asp:Literal id="ltCB1" runat="server" /></a></td>
<td><a href="javascript:cmdCB2();" class="menuButton"><asp:Image id="imgCB2" runat="server" border="0" /><asp:Literal id="ltCB2" runat="server" /></a></td>
<td><a href="javascript:cmdCB3();" class="menuButton"><asp:Image id="imgCB3" runat="server" border="0" /><asp:Literal id="ltCB3" runat="server" /></a></td>
<td><a href="javascript:cmdCB4();" class="menuButton"><asp:Image id="imgCB4" runat="server" border="0" /><asp:Literal id="ltCB4" runat="server" /></a></td>
<td><a href="javascript:cmdCB5();" class="menuButton"><asp:Image id="imgCB5" runat="server" border="0" /><asp:Literal id="ltCB5" runat="server" /></a></td>
<td><a href="javascript:cmdCB6();" class="menuButton"><asp:Image id="imgCB6" runat="server" border="0" /><asp:Literal id="ltCB6" runat="server" /></a></td>
<td><a href="javascript:cmdCB7();" class="menuButton"><asp:Image id="imgCB7" runat="server" border="0" /><asp:Literal id="ltCB7" runat="server" /></a></td>
</tr></table>
</body>
</html>
