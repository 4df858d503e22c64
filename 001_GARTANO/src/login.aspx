<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="login.aspx.vb" Inherits="GARTANO.login" %>
<!DOCTYPE html>
<html>
<head>
    <title><%= Server.HtmlEncode(CStr(Session("szTitle"))) %></title>
    <link rel="stylesheet" type="text/css" href="gartano.css">
</head>
<body class="MFDialog">
    <form id="Form1" method="post" runat="server">
        <table class="MFLoginBox">
            <tr><td colspan="2"><img src="<%= szLoginImage %>" alt=""></td></tr>
            <tr><td colspan="2" class="MFText"><%= resLoginText %></td></tr>
            <% If Not CBool(Session("bForceMFilesUserLogin")) Then %>
            <tr>
                <td class="MFText"><%= resAuthType %></td>
                <td class="MFText"><asp:CheckBox ID="chkWindowsUser" runat="server" AutoPostBack="true" /></td>
            </tr>
            <% End If %>
            <tr>
                <td class="MFText"><%= resUserName %></td>
                <td><asp:TextBox ID="txtUserName" runat="server" CssClass="MFEditTextBox" /></td>
            </tr>
            <tr>
                <td class="MFText"><%= resPassword %></td>
                <td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password" CssClass="MFEditTextBox" /></td>
            </tr>
            <% If txtDomain.Visible Then %>
            <tr>
                <td class="MFText"><%= resDomain %></td>
                <td><asp:TextBox ID="txtDomain" runat="server" CssClass="MFEditTextBox" /></td>
            </tr>
            <% End If %>
            <tr><td></td><td><asp:Button ID="btnLogIn" runat="server" CssClass="MFBtn" /></td></tr>
        </table>
    </form>
</body>
</html>
