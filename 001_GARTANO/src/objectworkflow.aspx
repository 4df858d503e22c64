<%@ Page Language="vb" AutoEventWireup="false" Codebehind="objectworkflow.aspx.vb" Inherits="GARTANO.objectworkflow" %>
<!DOCTYPE html>
<html>
<head>
<title><%= Server.HtmlEncode(resDialogTitle) %></title>
<link rel="stylesheet" type="text/css" href="gartano.css">
<script type="text/javascript" src="gartano.js"></script>
<script type="text/javascript">
function MFCloseDialog(bRefresh) {
    if (bRefresh) MFRefreshListing();
    window.close();
}
if (<%= m_bCloseWindow.ToString().ToLower() %>) MFCloseDialog(true);
</script>
</head>
<body>
<form id="formi" runat="server">
<table class="MFText">
<tr><td><%= Server.HtmlEncode(resWorkflow) %></td><td><asp:DropDownList id="ddWorkflow" runat="server" AutoPostBack="true" CssClass="MFEditDropDown" /></td></tr>
<tr><td><%= Server.HtmlEncode(resState) %></td><td><asp:DropDownList id="ddState" runat="server" CssClass="MFEditDropDown" /></td></tr>
<tr><td valign="top"><%= Server.HtmlEncode(resComment) %></td><td><asp:TextBox id="txtComment" runat="server" TextMode="MultiLine" Rows="5" CssClass="MFEditTextBox" /></td></tr>
</table>
<div style="margin-top:6px;text-align:right">
<asp:Button id="btnSubmit" runat="server" CssClass="MFBtn" />
<asp:Button id="btnCancel" runat="server" CssClass="MFBtn" UseSubmitBehavior="false" OnClientClick="MFCloseDialog(false); return false;" />
</div>
</form>
<script type="text/javascript">
// Mono renders a disabled list with the class only, so the read-only state is applied here.
document.querySelectorAll("select.aspNetDisabled").forEach(function (s) { s.disabled = true; });
</script>
</body>
</html>
