<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="Assets.ascx.vb" Inherits="ommobile.Assets" %>
<meta name="viewport" content="width=device-width, initial-scale=1" />
<link rel="stylesheet" href="node_modules/jquery-mobile/dist/jquery.mobile.min.css" />
<script src="node_modules/jquery/tmp/jquery.js"></script>
<script src="node_modules/jquery-mobile/dist/jquery.mobile.min.js"></script>
<script src="js/ommobile.js"></script>
