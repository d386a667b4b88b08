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
