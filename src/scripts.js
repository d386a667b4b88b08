// Page script the pages share.

// Shows or hides the custom button bar.
function cmdToggle() {
    var el = document.getElementById('tblButtons');
    if (el) el.style.display = (el.style.display == 'none') ? '' : 'none';
}
