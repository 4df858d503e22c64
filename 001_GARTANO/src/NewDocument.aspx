<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="NewDocument.aspx.vb" Inherits="GARTANO.NewDocument" %>
<%@ Register TagPrefix="mf" TagName="FileUpload" Src="CFileUpload.ascx" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
	<title><%= Server.HtmlEncode(resTitle) %></title>
	<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	<link rel="stylesheet" type="text/css" href="gartano.css">
	<script type="text/javascript" src="gartano.js"></script>
	<script type="text/javascript">
		var g_szErr = '<%= HttpUtility.JavaScriptStringEncode(g_szErr) %>';
		if (g_szErr != '') alert(g_szErr);
		if (<%= g_iCloseWindow %> == 1) window.close();
	</script>
</head>
<body class="MFDialog">
	<form id="m_formUpload" runat="server" method="post" enctype="multipart/form-data">
		<p><asp:Label ID="m_lblIntroduction" runat="server" CssClass="MFText" /></p>
		<mf:FileUpload ID="m_FileUpload" runat="server" AddFileButtonVisible="true" />
	</form>
</body>
</html>
