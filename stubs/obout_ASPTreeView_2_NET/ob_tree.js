/* Stand-in for the third-party tree view's client script: expands and
   collapses the nodes rendered by obout_ASPTreeView_2_NET.Tree and loads a node's children on
   demand by POSTing view, level, nodeid and tv<k> (read from the hid_<node>_* inputs of the node
   and its ancestors) to the node's sub-tree page, then inserts the returned fragment. */
function ob_t_hid(id, name) {
    var e = document.getElementsByName('hid_' + id + '_' + name);
    return e.length ? e[0].value : '';
}

function ob_t_body(id) {
    var pairs = ['view=' + ob_t_hid(id, 'view'), 'level=' + ob_t_hid(id, 'level'), 'nodeid=' + id];
    var seen = {};
    for (var n = id; n != '' && n != 'root' && n != 'vaultroot'; n = ob_t_hid(n, 'parent')) {
        var k = 'tv' + ob_t_hid(n, 'level'), tv = ob_t_hid(n, 'tv');
        if (tv != '' && tv != 'null' && !seen[k]) { seen[k] = 1; pairs.push(k + '=' + tv); }
    }
    return pairs.join('&');
}

function ob_t_toggle(a, id, page) {
    var c = document.getElementById('ob_' + id + '_c');
    if (c.style.display != 'none') { c.style.display = 'none'; a.innerHTML = '+'; return; }
    if (page == '' || c.getAttribute('data-loaded') == '1') { c.style.display = ''; a.innerHTML = '-'; return; }
    var x = new XMLHttpRequest();
    x.open('POST', page, true);
    x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    x.onreadystatechange = function () {
        if (x.readyState != 4) return;
        c.innerHTML = x.responseText;
        c.setAttribute('data-loaded', '1');
        c.style.display = ''; a.innerHTML = '-';
    };
    x.send(ob_t_body(id));
}
