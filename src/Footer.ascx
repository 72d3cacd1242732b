<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="Footer.ascx.vb" Inherits="ommobile.Footer" %>
<div data-role="footer">
    <h4>OM Mobile</h4>
</div>
