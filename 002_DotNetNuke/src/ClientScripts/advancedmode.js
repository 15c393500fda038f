// Inline editing of the HTML module: saves the edited block through HtmlTextPro/Save.
window.dorvator = window.dorvator || {};
window.dorvator.htmlPro = window.dorvator.htmlPro || {};
window.dorvator.htmlPro.save = function (moduleId, tabId, html, done) {
    var token = (document.cookie.match(/(?:^|; )__RequestVerificationToken=([^;]*)/) || [])[1] || '';
    var xhr = new XMLHttpRequest();
    xhr.open('POST', (window.dnnApplicationPath || '/') + 'DesktopModules/HtmlPro/API/HtmlTextPro/Save');
    xhr.setRequestHeader('Content-Type', 'application/json');
    xhr.setRequestHeader('ModuleId', moduleId);
    xhr.setRequestHeader('TabId', tabId);
    xhr.setRequestHeader('RequestVerificationToken', decodeURIComponent(token));
    xhr.onload = function () { if (done) { done(xhr.status === 200 && JSON.parse(xhr.responseText).success); } };
    xhr.send(JSON.stringify({ HtmlText: html }));
};
