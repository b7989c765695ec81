<%@ Page Language="C#" AutoEventWireup="false" Inherits="OBRIVIA.AzureAuth" %>
<%@ Register TagPrefix="uc" TagName="Links" Src="~/LoginTable/Links.ascx" %>
<!DOCTYPE html>
<html>
<head><title>Azure directory sign-in</title></head>
<body>
    <uc:Links ID="Links" runat="server" />
    <form id="form1" runat="server">
        <asp:Label ID="lblText" runat="server" />
        <asp:LinkButton ID="MainButton" runat="server" Text="Sign in with the Azure directory" />
    </form>
</body>
</html>
