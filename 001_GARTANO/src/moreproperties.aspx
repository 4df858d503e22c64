<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="moreproperties.aspx.vb" Inherits="GARTANO.moreproperties" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
	<title><%= Server.HtmlEncode(resTitle) %></title>
	<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	<link rel="stylesheet" type="text/css" href="gartano.css">
	<script type="text/javascript">
		// Hands the chosen property back to the property editor (task "addproperty") and closes.
		function MFAddSelectedProperty() {
			var oList = document.getElementById('listbox_properties');
			if (oList.selectedIndex < 0)
				return false;
			if (window.opener && !window.opener.closed)
				window.opener.MFAddProperty(oList.options[oList.selectedIndex].value);
			window.close();
			return false;
		}
	</script>
</head>
<body class="MFDialog">
	<form id="formi" runat="server" method="post">
		<div class="MFDialogTitle"><%= Server.HtmlEncode(resTitle) %></div>
		<p class="MFText"><%= Server.HtmlEncode(resAvailableProps) %></p>
		<asp:ListBox ID="listbox_properties" runat="server" Rows="15" SelectionMode="Single" Width="300px" CssClass="MFEditDropDown" ondblclick="MFAddSelectedProperty()" />
		<p>
			<asp:Button ID="buttonadd" runat="server" CssClass="MFBtn" OnClientClick="return MFAddSelectedProperty();" />
			<input type="button" class="MFBtn" value="<%= Server.HtmlEncode(resClose) %>" onclick="window.close()">
		</p>
	</form>
</body>
</html>
