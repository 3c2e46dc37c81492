<%@ Page Language="C#" Inherits="StopPage" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Stopped</title></head>
<body>
    <p id="StopMessage"><asp:Label ID="lblMessage" runat="server" /></p>
    <a href="../Login.aspx">Sign in</a>
</body>
</html>
