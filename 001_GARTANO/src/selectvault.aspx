<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="selectvault.aspx.vb" Inherits="GARTANO.selectvault" %>
<!DOCTYPE html>
<html>
<head>
    <title><%= Server.HtmlEncode(CStr(Session("szTitle"))) %></title>
    <link rel="stylesheet" type="text/css" href="gartano.css">
</head>
<body class="MFDialog">
    <form id="Form1" method="post" runat="server">
        <table class="MFLoginBox">
            <tr><td><img src="<%= szSelectVaultImage %>" alt=""></td></tr>
            <tr><td class="MFText"><%= resSelectVault %></td></tr>
            <tr><td class="MFText"><asp:RadioButtonList ID="rb" runat="server" /></td></tr>
            <tr><td><asp:Button ID="btnLogIn" runat="server" CssClass="MFBtn" /></td></tr>
        </table>
    </form>
</body>
</html>
