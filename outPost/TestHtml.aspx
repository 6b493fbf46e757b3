<%@ Page Language="C#" AutoEventWireup="false" Inherits="outPost.TestHtml" %>
<html>
<body>
<form id="Form1" runat="server">
<asp:Label ID="Label4" runat="server" Text="Test page" />
<input id="Text1" type="text" runat="server" />
<asp:TextBox ID="TextBox1" runat="server" />
<table id="TABLE2" runat="server"><tr><td><img id="IMG1" runat="server" src="FrmItm.aspx?ext=.htm" alt="icon" /></td></tr></table>
<asp:Panel ID="Panel1" runat="server">
<table id="Table1" runat="server">
<tr><td>File:</td><td><asp:Label ID="LabFileName" runat="server" /></td></tr>
<tr><td>Life time:</td><td><asp:Label ID="LabLifeTime" runat="server" /></td></tr>
<tr><td>Password:</td><td><asp:TextBox ID="TxtPass" runat="server" TextMode="Password" /> <asp:Button ID="BtnDown" runat="server" Text="Download" /></td></tr>
<tr><td>Comment:</td><td><textarea id="LabComment" runat="server"></textarea></td></tr>
</table>
<asp:LinkButton ID="LnkHowThisWork" runat="server" Text="How this works" />
</asp:Panel>
</form>
</body>
</html>
