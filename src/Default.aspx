<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="ommobile._Default" %>
<%@ Register TagPrefix="om" TagName="Assets" Src="Assets.ascx" %>
<%@ Register TagPrefix="om" TagName="Header" Src="Header.ascx" %>
<%@ Register TagPrefix="om" TagName="Footer" Src="Footer.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>OM</title>
    <om:Assets ID="assets" runat="server" />
</head>
<body>
    <div data-role="page" id="OM">
        <om:Header ID="header" runat="server" />
        <div data-role="content">
            <p>Signed in as <strong id="userkey"></strong></p>
            <ul data-role="listview">
                <asp:Literal ID="litUsers" runat="server" />
            </ul>
        </div>
        <om:Footer ID="footer" runat="server" />
        <asp:Literal ID="litScript" runat="server" />
    </div>
</body>
</html>
