<%@ Page Language="vb" AutoEventWireup="false" %><% GARTANO.Helper.VerifyLoggedOn(Response, Session) %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN" "http://www.w3.org/TR/html4/frameset.dtd">
<html>
<head>
    <title><%= Server.HtmlEncode(CStr(Session("szTitle"))) %></title>
</head>
<frameset rows="<%= Session("iSearchPaneHeightInPixels") %>,*">
    <frame name="search" src="searchpane.aspx" scrolling="no">
    <frameset cols="<%= Session("iExplorePaneWidthInPixels") %>,*,<%= Session("iTaskPaneWidthInPixels") %>">
        <frame name="explore" src="explore.aspx">
        <frameset rows="<%= Session("iListingPaneHeightInPercentages") %>%,*">
            <frame name="listing" src="doclisting.aspx">
            <frame name="properties" src="docprops.aspx">
        </frameset>
        <frame name="taskpane" src="taskpane.aspx">
    </frameset>
</frameset>
</html>
