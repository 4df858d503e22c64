<%@ Page Language="vb" AutoEventWireup="false" Codebehind="changepassword.aspx.vb" Inherits="GARTANO.changepassword" %>
<!DOCTYPE html>
<html>
<head>
<title><%= Server.HtmlEncode(GARTANO.Helper.LoadResourceString(0, 27056, False)) %></title>
<link rel="stylesheet" type="text/css" href="gartano.css">
<script type="text/javascript" src="gartano.js"></script>
<script type="text/javascript">
function MFCheck() {
    if (document.getElementById("txtNewPassword1").value != document.getElementById("txtNewPassword2").value) {
        alert("<%= HttpUtility.JavaScriptStringEncode(resPasswordsDoesNotMatch) %>");
        return false;
    }
    return true;
}
if (<%= m_bCloseWindow.ToString().ToLower() %>) window.close();
</script>
</head>
<body>
<form id="formi" runat="server">
<table class="MFText">
<tr><td><%= Server.HtmlEncode(resOldPassword) %></td><td><asp:TextBox id="txtOldPassword" runat="server" TextMode="Password" CssClass="MFEditTextBox" /></td></tr>
<tr><td><%= Server.HtmlEncode(resNewPassword) %></td><td><asp:TextBox id="txtNewPassword1" runat="server" TextMode="Password" CssClass="MFEditTextBox" /></td></tr>
<tr><td><%= Server.HtmlEncode(resConfirmNewPassword) %></td><td><asp:TextBox id="txtNewPassword2" runat="server" TextMode="Password" CssClass="MFEditTextBox" /></td></tr>
</table>
<div id="errorMessage" class="MFText" style="color:#c00"><%= Server.HtmlEncode(m_szErrorMessage) %></div>
<div style="margin-top:6px;text-align:right">
<asp:Button id="btnOk" runat="server" CssClass="MFBtn" OnClientClick="return MFCheck();" />
<input type="button" class="MFBtn" value="<%= Server.HtmlEncode(resCancel) %>" onclick="window.close()">
</div>
</form>
</body>
</html>
