<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="Header.ascx.vb" Inherits="ommobile.Header" %>
<div data-role="header">
    <h1><%= HttpUtility.HtmlEncode(Title) %><asp:Literal ID="litName" runat="server" /></h1>
    <asp:Literal ID="litLogout" runat="server" />
</div>
