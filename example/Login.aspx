<%@ Page Title="Sign in" Inherits="Example.LoginPage" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Sign in</title></head>
<body>
<form id="form1" runat="server">
    <asp:Login ID="Login1" runat="server" DisplayRememberMe="false" TitleText="Enterprise sign-in" OnLoggedIn="Login1_LoggedIn" />
</form>
</body>
</html>
