<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="explore.aspx.vb" Inherits="GARTANO.explore" %><% If m_bVaultRootTreeAsked Then %><!DOCTYPE html>
<html>
<head>
    <title></title>
    <link rel="stylesheet" type="text/css" href="gartano.css">
    <script type="text/javascript">
        function MFHid(n, k) {
            var e = document.getElementsByName('hid_' + n + '_' + k);
            return e.length ? e[0].value : '';
        }
        // Shows the contents of node n<id> in the listing frame: view, level and the hidtv<level>
        // values of the node and its ancestors.
        function MFDocListing(id) {
            var f = document.getElementById('MFListingForm'), n = 'n' + id, seen = {};
            f.innerHTML = '';
            function add(name, value) {
                var i = document.createElement('input');
                i.type = 'hidden'; i.name = name; i.value = value; f.appendChild(i);
            }
            add('view', MFHid(n, 'view'));
            add('level', MFHid(n, 'level'));
            for (; n != '' && n != 'root' && n != 'vaultroot'; n = MFHid(n, 'parent')) {
                var k = 'hidtv' + MFHid(n, 'level'), tv = MFHid(n, 'tv');
                if (tv != '' && tv != 'null' && !seen[k]) { seen[k] = 1; add(k, tv); }
            }
            f.submit();
            try { top.frames['properties'].location.href = 'docprops.aspx'; } catch (e) { }
        }
    </script>
</head>
<body class="MFExplore">
    <form id="MFListingForm" method="post" action="doclisting.aspx" target="listing"></form>
    <%= m_szTree %>
</body>
</html><% Else %><%= m_szTree %><% End If %>
