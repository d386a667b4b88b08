// Page script the pages share.

// Shows or hides the custom button bar.
function cmdToggle() {
    var el = document.getElementById('tblButtons');
    if (el) el.style.display = (el.style.display == 'none') ? '' : 'none';
}

// Drop-down menus of main.aspx: a click opens or closes the menu under the button,
// moving over another button while a menu is open moves the menu there.
var activeMenu = null;
function buttonClick(el, menuId) {
    var menu = document.getElementById(menuId);
    if (activeMenu == menu) { menu.style.display = 'none'; activeMenu = null; return false; }
    if (activeMenu) activeMenu.style.display = 'none';
    menu.style.display = 'block';
    activeMenu = menu;
    return false;
}
function buttonMouseover(el, menuId) {
    if (activeMenu && activeMenu != document.getElementById(menuId)) buttonClick(el, menuId);
}

// The site folder (where this script lives), so that pages in any folder open the shared pages.
function strSiteBase() {
    return document.querySelector('script[src$="scripts.js"]').src.replace(/scripts\.js$/, '');
}
// Date picker: opens ModalCal.aspx for the input whose id is strField; intMode 1 picks a date,
// 0 (the default) a date and a time. The picked value is written back into the field.
function cmdOpenCalendar(strField, intMode) {
    window.open(strSiteBase() + 'ModalCal.aspx?currdate=' + encodeURIComponent(document.getElementById(strField).value) +
        '&field=' + encodeURIComponent(strField) + '&calmode=' + (intMode || 0), 'ModalCal', 'width=280,height=320,resizable=yes');
}
// Events: opens one event; marks the clicked row of a list.
function CmdViewEvent(intEventID) {
    window.open(strSiteBase() + 'EventsView.aspx?EventID=' + intEventID, 'EventsView', 'width=460,height=520,resizable=yes,scrollbars=yes');
}
var objEventRow = null;
function CmdRecordClick(objRow) {
    if (objEventRow) objEventRow.className = '';
    objRow.className = 'comp1';
    objEventRow = objRow;
}
// Pagers: moves intDir pages (0 = to the page typed in txtPageNum) and posts the page back.
function CmdPage(intDir) {
    document.getElementById('hdnDir').value = intDir;
    document.forms[0].submit();
}
