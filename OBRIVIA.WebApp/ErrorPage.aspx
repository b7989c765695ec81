<%@ Page Language="C#" AutoEventWireup="false" Inherits="OBRIVIA.ErrorPage" %>
<!DOCTYPE html>
<html>
<head><title>Error</title></head>
<body>
    <h1>Error</h1>
    <p><asp:Label ID="ErrorHandler" runat="server" /></p>
    <asp:Panel ID="DetailedErrorPanel" runat="server" Visible="false">
        <p><asp:Label ID="ErrorDetailedMsg" runat="server" /></p>
        <p><asp:Label ID="InnerMessage" runat="server" /></p>
        <pre><asp:Label ID="InnerTrace" runat="server" /></pre>
    </asp:Panel>
</body>
</html>
