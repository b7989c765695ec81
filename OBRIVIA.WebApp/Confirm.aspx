<%@ Page Language="C#" AutoEventWireup="false" Inherits="OBRIVIA.Confirm" %>
<%@ Register TagPrefix="uc" TagName="Links" Src="~/LoginTable/Links.ascx" %>
<!DOCTYPE html>
<html>
<head><title>Confirm account</title></head>
<body>
    <uc:Links ID="Links" runat="server" />
    <form id="form1" runat="server">
        <asp:PlaceHolder ID="PassPanel" runat="server">
            <asp:TextBox ID="Password" runat="server" TextMode="Password" placeholder="Password" />
            <asp:RequiredFieldValidator ID="PasswordRequired" runat="server" ControlToValidate="Password" ErrorMessage="Enter a password." />
            <asp:TextBox ID="ConfirmPassword" runat="server" TextMode="Password" placeholder="Confirm the password" />
            <asp:RequiredFieldValidator ID="ConfirmPasswordRequired" runat="server" ControlToValidate="ConfirmPassword" ErrorMessage="Confirm the password." />
            <asp:CompareValidator ID="ValidatorPassword" runat="server" ControlToValidate="ConfirmPassword" ControlToCompare="Password" ErrorMessage="The passwords differ." />
            <asp:LinkButton ID="MainButton" runat="server" Text="Confirm account" />
            <asp:HyperLink ID="GotoLogin" runat="server" NavigateUrl="~/login.aspx" Text="Sign in" />
        </asp:PlaceHolder>
        <asp:PlaceHolder ID="successPanel" runat="server" Visible="false">
            <asp:Label ID="ThanksMessage" runat="server" Text="Your account is confirmed." />
            <asp:HyperLink ID="loginBtn" runat="server" NavigateUrl="~/login.aspx" Text="Sign in" />
        </asp:PlaceHolder>
        <asp:PlaceHolder ID="errorPanel" runat="server" Visible="false"><p>The account could not be confirmed.</p></asp:PlaceHolder>
    </form>
</body>
</html>
