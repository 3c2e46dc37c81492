<%@ Page Language="C#" Inherits="SignIn" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Sign in</title></head>
<body>
    <form id="SignInForm" runat="server">
        <h1>Sign in</h1>
        <p><asp:Label ID="lblError" runat="server" CssClass="error" EnableViewState="false" /></p>
        <p>User name: <asp:TextBox ID="txtUserName" runat="server" /></p>
        <p>Password: <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></p>
        <asp:Button ID="btnSignIn" runat="server" Text="Sign in" OnClick="btnSignIn_Click" />
    </form>
</body>
</html>
