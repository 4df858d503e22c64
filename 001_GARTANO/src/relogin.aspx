<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="relogin.aspx.vb" Inherits="GARTANO.relogin" %>
<!DOCTYPE html>
<html>
<head>
    <title><%= resLoginRequired %></title>
    <link rel="stylesheet" type="text/css" href="gartano.css">
</head>
<body>
    <form id="Form1" method="post" runat="server">
        <p class="MFText"><%= resLoginRequired %></p>
    </form>
    <script type="text/javascript">
        if (bAlert.valueOf()) alert(<%= HttpUtility.JavaScriptStringEncode(resLoginRequired, True) %>);
        top.location.href = <%= szLink %>;
    </script>
</body>
</html>
