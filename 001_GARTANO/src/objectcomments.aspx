<%@ Page Language="vb" AutoEventWireup="false" Codebehind="objectcomments.aspx.vb" Inherits="GARTANO.objectcomments" %>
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
<div class="MFText"><b><%= Server.HtmlEncode(resCommentHistory) %></b></div>
<div id="commentHistory" class="MFText" style="height:150px;overflow:auto;border:1px solid #999;padding:3px;margin-bottom:6px"><%= m_szCommentHistory %></div>
<div class="MFText"><b><%= Server.HtmlEncode(resComment) %></b></div>
<asp:TextBox id="txtNewComment" runat="server" TextMode="MultiLine" Rows="5" Width="99%" CssClass="MFEditTextBox" />
<div style="margin-top:6px;text-align:right">
<asp:Button id="btnSubmit" runat="server" CssClass="MFBtn" />
<asp:Button id="btnCancel" runat="server" CssClass="MFBtn" UseSubmitBehavior="false" OnClientClick="MFCloseDialog(false); return false;" />
</div>
</form>
</body>
</html>
