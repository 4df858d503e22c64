<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="docprops.aspx.vb" Inherits="GARTANO.docprops" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
	<title>docprops</title>
	<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	<link rel="stylesheet" type="text/css" href="gartano.css">
</head>
<body class="MFPropPane" style="margin:4px; background-image:url('<%= szPropPaneBackgroundImage %>')">
<%= m_szPropsTable %>
</body>
</html>
