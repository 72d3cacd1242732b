<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Login.aspx.vb" Inherits="ommobile.Login" %>
<%@ Register TagPrefix="om" TagName="Assets" Src="Assets.ascx" %>
<%@ Register TagPrefix="om" TagName="Header" Src="Header.ascx" %>
<%@ Register TagPrefix="om" TagName="Footer" Src="Footer.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>OM - Sign in</title>
    <om:Assets ID="assets" runat="server" />
</head>
<body>
    <div data-role="page" id="login">
        <om:Header ID="header" runat="server" />
        <div data-role="content">
            <form action="Login.aspx" method="post" data-ajax="false">
                <p class="error"><%= HttpUtility.HtmlEncode("" & Request("error")).Replace("&lt;br/&gt;", "<br/>") %></p>
                <label for="username">Username</label>
                <input type="text" name="username" id="username" value="<%= HttpUtility.HtmlAttributeEncode(_UserName) %>" />
                <label for="password">Password</label>
                <input type="password" name="password" id="password" value="<%= HttpUtility.HtmlAttributeEncode(_PassWord) %>" />
                <label><input type="checkbox" name="rememberme" value="on" <%= If(_IsRememberMe, "checked=""checked""", "") %> />Remember me</label>
                <input type="hidden" name="issubmit" value="true" />
                <input type="submit" value="Sign in" />
            </form>
        </div>
        <om:Footer ID="footer" runat="server" />
    </div>
</body>
</html>
