<%@ Page Language="vb" AutoEventWireup="false" Codebehind="addusers.aspx.vb" Inherits="GARTANO.addusers" EnableViewState="false" %>
<!DOCTYPE html>
<html>
<head>
<title><%= Server.HtmlEncode(resDialogTitle) %></title>
<link rel="stylesheet" type="text/css" href="gartano.css">
<script type="text/javascript" src="gartano.js"></script>
<script type="text/javascript">
// Puts the chosen users into the opener's (objectmonitoring.aspx) list and closes.
function MFAdd() {
    var keys = [], names = [], opts = document.getElementById("<%= listboxUsers.ClientID %>").options;
    for (var i = 0; i < opts.length; i++) {
        if (opts[i].selected) { keys.push(opts[i].value); names.push(opts[i].text); }
    }
    var w = window.dialogArguments || window.opener;
    if (keys.length > 0 && w && w.MFAddUsers) w.MFAddUsers(keys, names);
    window.close();
}
</script>
</head>
<body>
<form id="formi" runat="server">
<asp:ListBox id="listboxUsers" runat="server" SelectionMode="Multiple" Rows="15" Width="280px" CssClass="MFEditDropDown" ondblclick="MFAdd()" />
<div style="margin-top:6px;text-align:right">
<asp:Button id="btnAdd" runat="server" CssClass="MFBtn" UseSubmitBehavior="false" OnClientClick="MFAdd(); return false;" />
<input type="button" class="MFBtn" value="<%= Server.HtmlEncode(resClose) %>" onclick="window.close()">
</div>
</form>
</body>
</html>
