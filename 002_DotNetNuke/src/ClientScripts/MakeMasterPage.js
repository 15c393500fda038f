// Makes the current page the master page of an orphaned shared HTML module (HtmlTextPro/MakeMaster).
window.dorvator = window.dorvator || {};
window.dorvator.htmlPro = window.dorvator.htmlPro || {};
window.dorvator.htmlPro.makeMasterPage = function (moduleId, tabId) {
    var token = (document.cookie.match(/(?:^|; )__RequestVerificationToken=([^;]*)/) || [])[1] || '';
    var xhr = new XMLHttpRequest();
    xhr.open('POST', (window.dnnApplicationPath || '/') + 'DesktopModules/HtmlPro/API/HtmlTextPro/MakeMaster');
    xhr.setRequestHeader('ModuleId', moduleId);
    xhr.setRequestHeader('TabId', tabId);
    xhr.setRequestHeader('RequestVerificationToken', decodeURIComponent(token));
    xhr.onload = function () { if (xhr.status === 200) { window.location.reload(); } };
    xhr.send();
    return false;
};
