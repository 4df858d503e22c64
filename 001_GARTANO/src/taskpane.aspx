<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="taskpane.aspx.vb" Inherits="GARTANO.taskpane" %>
<!DOCTYPE html>
<html>
<head>
    <title></title>
    <link rel="stylesheet" type="text/css" href="gartano.css">
    <script type="text/javascript" src="gartano.js"></script>
    <script type="text/javascript">
        // Which item fits the selected row r of the listing frame l.
        function MFIsObj(l, r) { return l.arrIsFile[r] == 0 || l.arrIsSFD[r] == 1; }
        function MFIsFileRow(l, r) { return l.arrFileIDs[r] != null; }
        function MFMine(l, r) { return l.arrIsCheckedOutToMe[r] == 1; }
        // The number of file rows that follow the object row r of a multi-file document.
        function MFFileCount(l, r) { var n = 0; while (l.arrObjVers[r + n + 1] == l.arrObjVers[r] && l.arrIsFile[r + n + 1] == 1) n++; return n; }
        var g_rules = {
            open: function (l, r) { return MFIsFileRow(l, r); },
            editproperties: MFIsObj, comment: MFIsObj, workflow: MFIsObj, history: MFIsObj,
            members: function (l, r) { return l.arrObjTypes[r] == 9; },
            subobjects: function (l, r) { return l.arrHasSubtypes[r] == 1; },
            gethyperlink: function (l, r) { return MFIsFileRow(l, r); },
            checkout: function (l, r) { return MFIsObj(l, r) && l.arrIsLatest[r] == 1 && !MFMine(l, r) && l.arrIsCheckedOutToOther[r] == 0; },
            checkin: MFMine, undocheckout: MFMine,
            replacewithfile: function (l, r) { return MFIsFileRow(l, r) && MFMine(l, r); },
            renamefile: function (l, r) { return MFIsFileRow(l, r) && MFMine(l, r); },
            deletefile: function (l, r) { return l.arrIsFile[r] == 1 && l.arrIsSFD[r] == 0 && MFMine(l, r); },
            addfile: function (l, r) { return MFIsObj(l, r) && l.arrCanHaveFiles[r] == 1 && MFMine(l, r); },
            modifyfiles: function (l, r) { return MFIsObj(l, r) && l.arrCanHaveFiles[r] == 1 && MFMine(l, r); },
            convertsfd: function (l, r) { return l.arrIsFile[r] == 0 && l.arrCanHaveFiles[r] == 1 && l.arrIsSFD[r] == 0 && MFMine(l, r) && MFFileCount(l, r) == 1; },
            convertmfd: function (l, r) { return l.arrIsSFD[r] == 1 && MFMine(l, r); },
            'delete': function (l, r) { return MFIsObj(l, r) && l.arrIsLatest[r] == 1 && l.arrIsCheckedOutToOther[r] == 0; }
        };
        function MFListing() {
            try { var l = top.frames['listing']; return (l && l.arrObjVers) ? l : null; } catch (e) { return null; }
        }
        function MFSelectedRow(l) {
            return (l && l.g_iSelectedRow != null && l.g_iSelectedRow >= 0 && l.arrObjVers[l.g_iSelectedRow] != null) ? l.g_iSelectedRow : -1;
        }
        // Called by the listing frame whenever its selection changes.
        function MFUpdateTaskPane() {
            var l = MFListing(), r = MFSelectedRow(l);
            for (var op in g_rules) {
                var a = document.getElementById('mi_' + op);
                if (a) a.className = (r >= 0 && g_rules[op](l, r)) ? '' : 'MFDisabled';
            }
        }
        function MFTask(op) {
            var l = MFListing(), r = MFSelectedRow(l);
            if (r < 0 || !g_rules[op](l, r)) return false;
            var ov = l.arrObjVers[r];
            switch (op) {
                case 'open': l.MFItemDoubleClicked(r); break;
                case 'editproperties': MFOpenDialog('editdocprops.aspx?objver=' + ov); break;
                case 'comment': MFOpenDialog('objectcomments.aspx?objver=' + ov); break;
                case 'workflow': MFOpenDialog('objectworkflow.aspx?objver=' + ov); break;
                case 'checkin': MFOpenDialog('checkin.aspx?objver=' + ov); break;
                case 'addfile': case 'modifyfiles': MFOpenDialog('ModifyFiles.aspx?objver=' + ov); break;
                case 'replacewithfile': MFOpenDialog('uploadfile.aspx?objver=' + ov + '&fileid=' + l.arrFileIDs[r] + '&filever=' + l.arrFileVers[r]); break;
                case 'gethyperlink':
                    prompt(l.szResPromptLink, location.href.replace(/[^\/]*$/, '') + 'login.aspx?vaultid=' + l.iVaultID + '&docid=' + l.arrObjIDs[r] + '&fileid=' + l.arrFileIDs[r]);
                    break;
                default: l.MFTaskPaneOperation(op);
            }
            return false;
        }
        function MFNewObject(objTypeID, canHaveFiles) {
            MFOpenDialog((canHaveFiles == 1 ? 'NewDocument.aspx' : 'editdocprops.aspx') + '?objecttypeid=' + objTypeID);
        }
    </script>
</head>
<body class="MFTaskPane" style="background-image: url('<%= szTaskPaneBackgroundImage %>');" onload="MFUpdateTaskPane();">
    <img src="<%= szLogoImage %>" alt="">
    <% If m_szNewObjectRows <> "" Then %>
    <div class="MFTaskPaneTitle" style="background-image: url('<%= szTaskPaneBackgroundImageTop %>');"><%= resMenuTitleNew %></div>
    <table class="MFTaskPaneNew"><%= m_szNewObjectRows %></table>
    <% End If %>
    <div class="MFTaskPaneTitle" style="background-image: url('<%= szTaskPaneBackgroundImageTop %>');"><%= resMenuTitleViewAndModify %></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_open" href="#" onclick="return MFTask('open');"><%= resMenuOpen %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_editproperties" href="#" onclick="return MFTask('editproperties');"><%= resMenuEditProperties %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_comment" href="#" onclick="return MFTask('comment');"><%= resMenuComment %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_workflow" href="#" onclick="return MFTask('workflow');"><%= resMenuWorkflow %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_history" href="#" onclick="return MFTask('history');"><%= resMenuShowHistory %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_members" href="#" onclick="return MFTask('members');"><%= resMenuShowMembers %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_subobjects" href="#" onclick="return MFTask('subobjects');"><%= resMenuShowSubObjects %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_gethyperlink" href="#" onclick="return MFTask('gethyperlink');"><%= resMenuGetHyperLink %></a></div>
    <div class="MFTaskPaneTitle" style="background-image: url('<%= szTaskPaneBackgroundImageTop %>');"><%= resMenuTitleOperations %></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_checkout" href="#" onclick="return MFTask('checkout');"><%= resMenuCheckOut %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_checkin" href="#" onclick="return MFTask('checkin');"><%= resMenuCheckIn %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_undocheckout" href="#" onclick="return MFTask('undocheckout');"><%= resMenuUndoCheckout %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_replacewithfile" href="#" onclick="return MFTask('replacewithfile');"><%= resMenuReplaceWithFile %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_addfile" href="#" onclick="return MFTask('addfile');"><%= resMenuAddFile %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_modifyfiles" href="#" onclick="return MFTask('modifyfiles');"><%= resMenuModifyFiles %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_renamefile" href="#" onclick="return MFTask('renamefile');"><%= resMenuRenameFile %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_deletefile" href="#" onclick="return MFTask('deletefile');"><%= resMenuDeleteFile %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_convertsfd" href="#" onclick="return MFTask('convertsfd');"><%= resMenuConvertToSFD %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_convertmfd" href="#" onclick="return MFTask('convertmfd');"><%= resMenuConvertToMFD %></a></div>
    <div class="MFTaskPaneMenuItem"><a id="mi_delete" href="#" onclick="return MFTask('delete');"><%= resMenuDeleteDocument %></a></div>
    <% If GARTANO.Helper.IsChangingPasswordAllowed(Session) Then %>
    <div class="MFTaskPaneMenuItem"><a id="mi_changepassword" href="#" onclick="MFOpenDialog('changepassword.aspx'); return false;"><%= resMenuChangePassword %></a></div>
    <% End If %>
    <div class="MFTaskPaneMenuItem"><a id="mi_logout" href="login.aspx" target="_top"><%= resMenuLogOut %></a></div>
</body>
</html>
