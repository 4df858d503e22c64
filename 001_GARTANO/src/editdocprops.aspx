<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="editdocprops.aspx.vb" Inherits="GARTANO.editdocprops" ValidateRequest="false" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
	<title><%= Server.HtmlEncode(resTitle) %></title>
	<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	<link rel="stylesheet" type="text/css" href="gartano.css">
	<script type="text/javascript" src="gartano.js"></script>
	<script type="text/javascript" src="editdocprops.js"></script>
	<script type="text/javascript">
		var g_iPropsID = <%= g_iPropsID %>;
		var g_szResNewValue = '<%= HttpUtility.JavaScriptStringEncode(resNewValue) %>';
		var g_szResFilter = '<%= HttpUtility.JavaScriptStringEncode(GARTANO.Helper.LoadResourceString(0, 26988, False)) %>';
		var g_szErr = '<%= HttpUtility.JavaScriptStringEncode(g_szErr) %>';
		if (g_szErr != '') alert(g_szErr);
		if (<%= g_iRefreshListingAndCloseWindow %> == 1 || <%= g_iCloseWindow %> == 1) {
			MFRefreshListing();
			window.close();
		}
	</script>
</head>
<body class="MFDialog">
	<form id="formi" runat="server" method="post">
		<input type="hidden" name="task" value="">
		<input type="hidden" name="taskparam" value="">
		<input type="hidden" name="taskparam2" value="">
		<input type="hidden" name="taskparam3" value="">
		<asp:Literal ID="literal_hidden_properties_id" runat="server" />
		<div class="MFDialogTitle"><%= Server.HtmlEncode(resTitle) %></div>
		<table cellpadding="1" cellspacing="1">
			<tr>
				<td class="MFEditText" width="130"><asp:Literal ID="literal_doc_class" runat="server" /></td>
				<td><asp:DropDownList ID="prop_100" runat="server" AutoPostBack="true" CssClass="MFEditDropDown" /></td>
			</tr>
			<tr>
				<td></td>
				<td><asp:RadioButtonList ID="prop_22" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" RepeatLayout="Flow" CssClass="MFText" /></td>
			</tr>
			<tr>
				<td class="MFEditText"><asp:Literal ID="literal_file_ext" runat="server" /></td>
				<td><asp:TextBox ID="txt_file_extension" runat="server" /></td>
			</tr>
		</table>
		<asp:PlaceHolder ID="m_phSourceFiles" runat="server" Visible="false" />
		<asp:PlaceHolder ID="MFPlaceholderForProps" runat="server" />
		<p><input type="button" class="MFBtn" value="<%= Server.HtmlEncode(resMoreProperties) %>" onclick="MFShowMoreProperties()" <%= disabledMoreProperties %>></p>
		<table cellpadding="1" cellspacing="1">
			<tr>
				<td class="MFEditText" width="130"><asp:Literal ID="literal_permissions" runat="server" /></td>
				<td><asp:DropDownList ID="dd_named_acl" runat="server" AutoPostBack="true" CssClass="MFEditDropDown" /></td>
			</tr>
			<tr>
				<td class="MFEditText"><asp:Literal ID="literal_workflow" runat="server" /></td>
				<td><asp:DropDownList ID="dd_workflow" runat="server" CssClass="MFEditDropDown" /></td>
			</tr>
		</table>
		<p><asp:CheckBox ID="m_cboxCheckinImmediately" runat="server" CssClass="MFText" /></p>
		<p>
			<asp:Button ID="button_ok" runat="server" CssClass="MFBtn" />
			<asp:Button ID="button_cancel" runat="server" CssClass="MFBtn" />
		</p>
	</form>
</body>
</html>
