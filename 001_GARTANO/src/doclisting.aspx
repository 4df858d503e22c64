<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="doclisting.aspx.vb" Inherits="GARTANO.doclisting" %>
<!DOCTYPE html>
<html>
<head>
<link rel="stylesheet" type="text/css" href="gartano.css">
<script type="text/javascript">
var g_iSelectedRow = -1;
var g_oSelectedElem = null;
var g_bConfirmOpen = <%= CBool(Session("bConfirmBeforeOpenFileIfCheckedOutToOtherUser")).ToString().ToLower() %>;
var g_szBrowserExtensions = "<%= JSString(Session("szBrowserExtensions") & "") %>";
var g_szResOpenWarning = "<%= JSString(resOpenWhenCheckedOutWarning) %>";
var g_szResConfirmUndoCheckOut = "<%= JSString(resConfirmUndoCheckOut) %>";
var g_szResConfirmDeletion = "<%= JSString(resConfirmDeletion) %>";

function MFUpdateTaskPane() {
    try { top.frames['taskpane'].MFUpdateTaskPane(); } catch (e) {}
}
function MFItemClicked(elem, row) {
    if (g_oSelectedElem) g_oSelectedElem.style.backgroundColor = '';
    g_oSelectedElem = elem;
    g_iSelectedRow = row;
    if (elem) elem.style.backgroundColor = '#c8d8f0';
    try { top.frames['properties'].location = 'docprops.aspx?objver=' + arrObjVers[row]; } catch (e) {}
    MFUpdateTaskPane();
}
function MFShowListing(listing, row) {
    location.href = 'doclisting.aspx?listing=' + listing + '&objver=' + arrObjVers[row] + '&latest=' + arrIsLatest[row];
}
function MFItemDoubleClicked(row) {
    if (arrIsFile[row] == 1) {
        if (g_bConfirmOpen && arrIsCheckedOutToOther[row] == 1 && !confirm(g_szResOpenWarning)) return;
        var szUrl = 'openfile.aspx?objver=' + arrObjVers[row] + '&fileid=' + arrFileIDs[row];
        var szExt = arrFileNames[row].substring(arrFileNames[row].lastIndexOf('.') + 1).toLowerCase();
        if ((g_szBrowserExtensions + '.').indexOf('.' + szExt + '.') >= 0) szUrl += '&showopendialog=0';
        window.open(szUrl, '_blank');
    } else if (arrObjTypes[row] == 9) {
        MFShowListing('members', row);
    } else if (arrObjTypes[row] == 0) {
        MFShowListing('files', row);
    }
}
function MFShowRelationships(row) {
    MFShowListing('relationships', row);
}
function MFShowHideRows(img, row, fileCount) {
    for (var i = row + 1; i <= row + fileCount; i++) {
        var tr = document.getElementById('tr_' + i);
        if (tr) tr.style.display = (tr.style.display == 'none') ? '' : 'none';
    }
}
function MFResumeToPreviousListing() {
    location.href = 'doclisting.aspx?back=1';
}
function MFRefresh() {
    location.href = 'doclisting.aspx';
}
function MFTaskPaneOperation(op) {
    var r = g_iSelectedRow;
    if (op == 'refresh') return MFRefresh();
    if (r == null || r < 0) return;
    if (op == 'history' || op == 'members' || op == 'subobjects') return MFShowListing(op, r);
    var f = document.forms['MFOperationForm'];
    if (op == 'undocheckout' && !confirm(g_szResConfirmUndoCheckOut)) return;
    if ((op == 'delete' || op == 'deletefile') && !confirm(g_szResConfirmDeletion)) return;
    if (op == 'renamefile') {
        var szName = prompt(szResPromptFileName, arrFileNames[r]);
        if (!szName) return;
        f.filename.value = szName;
    }
    f.operation.value = op;
    f.objver.value = arrObjVers[r];
    f.fileid.value = (arrFileIDs[r] == null) ? '' : arrFileIDs[r];
    f.filever.value = (arrFileVers[r] == null) ? '' : arrFileVers[r];
    f.submit();
}
</script>
</head>
<body>
<%= m_szListing %>
<% If m_bMoreResults Then %><div class="MFText"><%= Server.HtmlEncode(resMoreResultsAvailable) %></div><% End If %>
<% If m_bNoResults Then %><div class="MFText"><i><%= Server.HtmlEncode(resNoResultsToDisplay) %></i></div><% End If %>
<form name="MFOperationForm" method="post" action="doclisting.aspx">
<input type="hidden" name="operation"><input type="hidden" name="objver"><input type="hidden" name="fileid"><input type="hidden" name="filever"><input type="hidden" name="filename">
</form>
<script type="text/javascript">
<% If m_iSelectedRow >= 0 Then %>MFItemClicked(document.getElementById(<%= m_szSelectedItemId %>), <%= m_iSelectedRow %>);<% End If %>
<% If m_bClearProperties Then %>try { top.frames['properties'].location = 'docprops.aspx'; } catch (e) {}<% End If %>
MFUpdateTaskPane();
</script>
</body>
</html>
