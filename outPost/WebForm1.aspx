<%@ Page Language="C#" AutoEventWireup="false" Inherits="outPost.WebForm1" %>
<html>
<body>
<form runat="server"><asp:Label ID="Label1" runat="server" Text="Label" /></form>
</body>
</html>
