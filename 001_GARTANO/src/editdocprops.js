// Client script of editdocprops.aspx: the property controls call these functions; each fills
// the hidden task fields that editdocprops.MFCheckTask reads and submits the form.
// g_szResNewValue, g_szResFilter and g_iPropsID are set by the page.

function MFSubmitTask(szTask, szParam, szParam2, szParam3) {
	var oForm = document.forms['formi'];
	oForm.elements['task'].value = szTask;
	oForm.elements['taskparam'].value = (szParam == null) ? '' : szParam;
	oForm.elements['taskparam2'].value = (szParam2 == null) ? '' : szParam2;
	oForm.elements['taskparam3'].value = (szParam3 == null) ? '' : szParam3;
	oForm.submit();
}

function MFRefreshList(iPropDefID) {
	MFSubmitTask('refreshlist', iPropDefID);
}

function MFAddValueToValueList(iValueListID) {
	var szName = prompt(g_szResNewValue, '');
	if (szName == null || szName == '')
		return;
	MFSubmitTask('addvaluetovaluelist', iValueListID, szName);
}

function MFRemoveProperty(iPropDefID) {
	MFSubmitTask('removeproperty', iPropDefID);
}

function MFMoreFields(iPropDefID) {
	MFSubmitTask('morefields', iPropDefID);
}

function MFRemoveField(iPropDefID, iSlot) {
	MFSubmitTask('removefield', iPropDefID, iSlot);
}

function MFSetFilterString(iPropDefID, iSlot, szCurrentFilter) {
	var szFilter = prompt(g_szResFilter, szCurrentFilter);
	if (szFilter == null)
		return;
	MFSubmitTask('setfilterstring', iPropDefID, iSlot, szFilter);
}

// "More properties": the popup hands the chosen property back through MFAddProperty.
function MFShowMoreProperties() {
	window.open('moreproperties.aspx?propsid=' + g_iPropsID, 'moreproperties',
		'width=360,height=420,resizable=yes,scrollbars=yes');
}

function MFAddProperty(iPropDefID) {
	MFSubmitTask('addproperty', iPropDefID);
}

// Mono renders the indentation of the page ahead of a multi-line text box's text, and a disabled
// drop-down with its aspNetDisabled class only: take the tabs off and disable those lists.
function MFMendRendering() {
	var i, oList = document.getElementsByTagName('textarea');
	for (i = 0; i < oList.length; i++)
		oList[i].value = oList[i].value.replace(/^\t+/, '');
	oList = document.getElementsByTagName('select');
	for (i = 0; i < oList.length; i++)
		if (/\baspNetDisabled\b/.test(oList[i].className))
			oList[i].disabled = true;
}

if (window.addEventListener)
	window.addEventListener('load', MFMendRendering, false);
