<%@ Page Language="C#" Inherits="OBRIVIA.login1" %>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
    <form id="form1" runat="server">
        <asp:TextBox ID="UserName" runat="server" placeholder="User name" />
        <asp:TextBox ID="Password" runat="server" TextMode="Password" placeholder="Password" />
        <asp:Button ID="LoginButton" runat="server" Text="Sign in" />
        <asp:Label ID="Message" runat="server" />
    </form>
</body>
</html>
