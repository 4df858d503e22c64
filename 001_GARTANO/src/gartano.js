// Client functions shared by the panes and dialogs of the main window (webaccess.aspx).

// The frameset window: from a pane its top, from a dialog (or a dialog's dialog) its opener's top.
function MFMainWindow() {
    var w = window;
    try {
        while (!w.top.frames['listing'] && w.opener) w = w.opener;
    } catch (e) { }
    return w.top;
}

// Reloads the listing pane after an operation done in a dialog.
function MFRefreshListing() {
    try { MFMainWindow().frames['listing'].MFRefresh(); } catch (e) { }
}

function MFOpenDialog(url) {
    var w = window.open(url, 'MFDialog', 'width=640,height=560,resizable=yes,scrollbars=yes');
    if (w) w.focus();
}
