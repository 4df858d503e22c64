<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="searchpane.aspx.vb" Inherits="GARTANO.searchpane" %>
<!DOCTYPE html>
<html>
<head>
    <title></title>
    <link rel="stylesheet" type="text/css" href="gartano.css">
</head>
<body class="MFSearchPane" style="background-image: url('<%= szSearchPaneBackgroundImage %>');">
    <form id="MFSearchForm" method="post" action="doclisting.aspx" target="listing">
        <table>
            <tr>
                <td class="MFText"><input type="text" name="quicksearch" class="MFEditTextBox" title="<%= resQuickSearchHelpText %>" value="<%= Server.HtmlEncode(CStr(Session("szSearchString"))) %>">
                    <input type="submit" class="MFBtn" value="<%= resSearch %>"></td>
                <td class="MFText">
                    <label><input type="radio" name="searchin" value="metadata" checked><%= resSearchInMetaData %></label>
                    <label><input type="radio" name="searchin" value="filecontents"><%= resSearchInFileContents %></label>
                    <label><input type="radio" name="searchin" value="both"><%= resSearchInMetaDataAndFileContents %></label>
                    <br><label><input type="checkbox" name="withinfolder" value="1"><%= resSearchWithinThisFolder %></label>
                </td>
                <% If CBool(Session("bAllowViewModeChange")) Then %>
                <td class="MFText">
                    <a href="doclisting.aspx?viewmode=2" target="listing"><%= resViewModeThumbNails %></a><br>
                    <a href="doclisting.aspx?viewmode=1" target="listing"><%= resViewModeDetails %></a>
                </td>
                <% End If %>
            </tr>
        </table>
    </form>
</body>
</html>
