// Pop-up window helpers of the document library's client script.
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
