<%@ Page AutoEventWireup="false" Inherits="Logout" %>
<%-- Stand-in for the back office's sign-in, which is not part of this project: signs out, then signs in against the credentials in Web.config. --%>
<!DOCTYPE html>
<html>
<head runat="server"><title>Sign in</title></head>
<body>
    <form id="form1" runat="server">
        <p>User <asp:TextBox ID="txtUser" runat="server" /></p>
        <p>Password <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></p>
        <asp:Button ID="btnSignIn" runat="server" Text="Sign in" />
        <asp:Label ID="msgResponse" runat="server" />
    </form>
</body>
</html>
