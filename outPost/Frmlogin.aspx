<%@ Page Language="C#" AutoEventWireup="false" Inherits="outPost.Frmlogin" %>
<html>
<head><title>outPost</title></head>
<body>
<form id="Form1" runat="server">
<asp:Panel ID="Panel1" runat="server">
<table>
<tr><td id="TD1" runat="server"><asp:Label ID="labelLoginTitle" runat="server" /></td></tr>
<tr><td id="TD2" runat="server">
<asp:Panel ID="PanelLogin" runat="server">
<asp:Label ID="LabelName" runat="server" /> <asp:TextBox ID="TxtUserName" runat="server" /><br />
<asp:Label ID="LabelPass" runat="server" /> <asp:TextBox ID="TxtPassword" runat="server" TextMode="Password" /><br />
<asp:Button ID="BtnLogin" runat="server" Text="OK" />
</asp:Panel>
</td></tr>
</table>
</asp:Panel>
<asp:Panel ID="Panel2" runat="server" />
</form>
</body>
</html>
