// Cookie and pop-up window helpers of the document library's client script.
function createCookie(name, value, days) {
    var expires = '';
    if (days) { var date = new Date(); date.setTime(date.getTime() + (days * 24 * 60 * 60 * 1000)); expires = '; expires=' + date.toGMTString(); }
    document.cookie = name + '=' + value + expires + '; path=/';
}

function readCookie(name) {
    var nameEQ = name + '=';
    var ca = document.cookie.split(';');
    for (var i = 0; i < ca.length; i++) {
        var c = ca[i];
        while (c.charAt(0) == ' ') c = c.substring(1, c.length);
        if (c.indexOf(nameEQ) == 0) return c.substring(nameEQ.length, c.length);
    }
    return null;
}

function eraseCookie(name) { createCookie(name, '', -1); }

function popUp(sUrl, sTitle) {
    var oWin = window.open(sUrl, sTitle, 'toolbar=0,scrollbars=1,location=0,statusbar=0,menubar=0,resizable=1,width=400,height=200,left=100,top=100');
    if (oWin) oWin.focus();
}

function popUp2(sUrl, sTitle) {
    var oWin = window.open(sUrl, sTitle, 'toolbar=0,scrollbars=1,location=0,statusbar=0,menubar=0,resizable=1,width=340,height=390,left=50,top=50');
    if (oWin) oWin.focus();
}

function popUp3(sUrl, sTitle) {
    var oWin = window.open(sUrl, sTitle, 'toolbar=0,scrollbars=1,location=0,statusbar=0,menubar=0,resizable=1,width=600,height=500,left=50,top=50');
    if (oWin) oWin.focus();
}
