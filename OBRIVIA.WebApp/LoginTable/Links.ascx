<%@ Control Language="C#" Inherits="LoginTable.Links" %>
<p><a href="login.aspx">Sign in</a> | <a href="AzureAuth.aspx">Sign in with the Azure directory</a></p>
