// Client script of MultiColumnComboBox, embedded in the assembly and loaded by the control.
// hiddenIds names the elements to hide while the list is open, joined by "-" (empty for none).

function mccbShowControls(hiddenIds, show) {
    if (!hiddenIds) return;
    var ids = hiddenIds.split('-');
    for (var i = 0; i < ids.length; i++) {
        var element = document.getElementById(ids[i]);
        if (element) element.style.visibility = show ? '' : 'hidden';
    }
}

function mccbOpen(divId, hiddenIds) {
    document.getElementById(divId).style.display = 'block';
    mccbShowControls(hiddenIds, false);
}

// Closes the list; returns false so that a row click does not post back.
function onLostFocus(divId, hiddenIds) {
    document.getElementById(divId).style.display = 'none';
    mccbShowControls(hiddenIds, true);
    return false;
}

function onDownArrowBtnClick(divId, hiddenIds) {
    if (document.getElementById(divId).style.display == 'none') mccbOpen(divId, hiddenIds);
    else onLostFocus(divId, hiddenIds);
}

// Opens the list with only the rows whose key cell begins with the typed text, ignoring case.
function showIntellisense(divId, textBoxId, gridId, hiddenIds, keyIndex) {
    var text = document.getElementById(textBoxId).value.toLowerCase();
    var rows = document.getElementById(gridId).rows;
    for (var i = 1; i < rows.length; i++) {
        var cell = rows[i].cells[keyIndex];
        var key = (cell.textContent || cell.innerText || '').toLowerCase();
        rows[i].style.display = key.indexOf(text) == 0 ? '' : 'none';
    }
    mccbOpen(divId, hiddenIds);
}

function setData(textBoxId, text) {
    document.getElementById(textBoxId).value = text;
}
