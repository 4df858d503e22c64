<%@ Page Language="vb" AutoEventWireup="false" Codebehind="objectmonitoring.aspx.vb" Inherits="GARTANO.objectmonitoring" %>
<!DOCTYPE html>
<html>
<head>
<title><%= Server.HtmlEncode(resDialogTitle) %></title>
<link rel="stylesheet" type="text/css" href="gartano.css">
<script type="text/javascript" src="gartano.js"></script>
<script type="text/javascript">
function MFList() { return document.getElementById("lstMonitoring"); }
function MFGetKeys() {
    var arr = [], opts = MFList().options;
    for (var i = 0; i < opts.length; i++) arr.push(opts[i].value);
    return arr;
}
// Opens the user picker; it leaves out the users already listed and calls MFAddUsers.
function MFAdd() {
    window.open("addusers.aspx?filter=" + encodeURIComponent(MFGetKeys().join(":")), "MFAddUsers",
        "width=320,height=420,resizable=yes,scrollbars=yes");
}
function MFAddUsers(arrKeys, arrNames) {
    var lst = MFList(), keys = MFGetKeys();
    for (var i = 0; i < arrKeys.length; i++) {
        if (keys.indexOf(String(arrKeys[i])) >= 0) continue;
        var opt = document.createElement("option");
        opt.value = arrKeys[i];
        opt.text = arrNames[i];
        lst.appendChild(opt);
    }
}
function MFRemove() {
    var opts = MFList().options;
    for (var i = opts.length - 1; i >= 0; i--) if (opts[i].selected) MFList().removeChild(opts[i]);
}
// Hands the listed user keys back to the opener ("k1:k2") and closes.
function MFOK() {
    window.returnValue = MFGetKeys().join(":");
    MFClose();
}
function MFClose() {
    window.close();
}
</script>
</head>
<body>
<form id="formi" runat="server">
<div class="MFText"><%= Server.HtmlEncode(resHelpText) %></div>
<div class="MFText" style="margin-top:6px"><%= Server.HtmlEncode(resMonitoredBy) %></div>
<table><tr>
<td><select id="lstMonitoring" multiple="multiple" size="10" style="width:220px" class="MFEditDropDown"><%= m_szMonitoring %></select></td>
<td valign="top">
<input type="button" id="btnAdd" class="MFBtn" value="<%= Server.HtmlEncode(resAdd) %>" onclick="MFAdd()"<%= IIf(m_bReadOnly, " disabled", "") %>><br>
<input type="button" id="btnRemove" class="MFBtn" value="<%= Server.HtmlEncode(resRemove) %>" onclick="MFRemove()"<%= IIf(m_bReadOnly, " disabled", "") %>>
</td></tr></table>
<div style="margin-top:6px;text-align:right">
<asp:Button id="btnOK" runat="server" CssClass="MFBtn" UseSubmitBehavior="false" OnClientClick="MFOK(); return false;" />
<asp:Button id="btnCancel" runat="server" CssClass="MFBtn" UseSubmitBehavior="false" OnClientClick="MFClose(); return false;" />
</div>
</form>
</body>
</html>
