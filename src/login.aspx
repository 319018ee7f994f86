<%@ Page AutoEventWireup="false" Inherits="Login" %>
<%-- Stand-in for the back office's sign-in: one user kept in Web.config. --%>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
<form id="LoginForm" runat="server">
    <asp:TextBox ID="UserName" runat="server" />
    <asp:TextBox ID="Password" runat="server" TextMode="Password" />
    <asp:Button ID="SignIn" runat="server" Text="Sign in" />
    <asp:Label ID="Message" runat="server" ForeColor="Red" />
</form>
</body>
</html>
