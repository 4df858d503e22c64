<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="uploadfile.aspx.vb" Inherits="GARTANO.uploadfile" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
	<title><%= Server.HtmlEncode(resUpdateDocument) %></title>
	<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	<link rel="stylesheet" type="text/css" href="gartano.css">
	<script type="text/javascript" src="gartano.js"></script>
	<script type="text/javascript">
		if (<%= m_bCloseWindowError.ToString().ToLower() %>) alert('<%= HttpUtility.JavaScriptStringEncode(resFileSizeZero) %>');
		if (<%= m_bCloseWindow.ToString().ToLower() %>) {
			MFRefreshListing();
			window.close();
		}
	</script>
</head>
<body class="MFDialog">
	<form id="Form1" runat="server" method="post" enctype="multipart/form-data">
		<div class="MFDialogTitle"><%= Server.HtmlEncode(resUpdateDocument) %></div>
		<p class="MFText"><%= Server.HtmlEncode(resUpdateDocumentHelpText) %></p>
		<p><input type="file" id="fileupload" runat="server" class="MFFileUpload"></p>
		<p>
			<asp:Button ID="btnUpdate" runat="server" CssClass="MFBtn" />
			<input type="button" class="MFBtn" value="<%= Server.HtmlEncode(resCancel) %>" onclick="window.close()">
		</p>
	</form>
</body>
</html>
