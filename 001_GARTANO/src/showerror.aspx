<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="showerror.aspx.vb" Inherits="GARTANO.showerror" %>
<!DOCTYPE html>
<html>
<head>
    <title><%= Server.HtmlEncode(CStr(Session("szTitle"))) %></title>
    <link rel="stylesheet" type="text/css" href="gartano.css">
</head>
<body class="MFDialog">
    <form id="Form1" method="post" runat="server">
        <p class="MFErrorText"><asp:Literal ID="literalShort" runat="server" /></p>
        <p class="MFText"><a href="#" onclick="document.getElementById('details').style.display = ''; this.style.display = 'none'; return false;"><%= resShowDetails %></a></p>
        <div id="details" style="display:none" class="MFText">
            <p><b><%= resDetailedErrorDescription %></b><br><asp:Literal ID="literalLong" runat="server" /></p>
            <p><b><%= resErrorStack %></b><br><asp:Literal ID="literalStack" runat="server" /></p>
        </div>
    </form>
</body>
</html>
