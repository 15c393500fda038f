// Stand-in for the Anthem callback library's client script: posts the form with a callback marker and applies the answer.
function Anthem_Form() { return document.forms[0]; }

function Anthem_CallBack(fields, clientCallBack, context) {
    var form = Anthem_Form();
    var data = [];
    for (var i = 0; i < form.elements.length; i++) {
        var el = form.elements[i];
        if (!el.name || el.disabled) continue;
        var type = (el.type || '').toLowerCase();
        if (type == 'file' || type == 'submit' || type == 'image' || type == 'button' || type == 'reset') continue;
        if ((type == 'checkbox' || type == 'radio') && !el.checked) continue;
        if (el.name == '__EVENTTARGET' || el.name == '__EVENTARGUMENT') continue;
        if (type == 'select-multiple') {
            for (var j = 0; j < el.options.length; j++) if (el.options[j].selected) data.push(encodeURIComponent(el.name) + '=' + encodeURIComponent(el.options[j].value));
            continue;
        }
        data.push(encodeURIComponent(el.name) + '=' + encodeURIComponent(el.value));
    }
    fields['Anthem_CallBack'] = 'true';
    for (var key in fields) data.push(encodeURIComponent(key) + '=' + encodeURIComponent(fields[key] == null ? 'null' : fields[key]));
    var url = form.getAttribute('action') || window.location.href;
    url += (url.indexOf('?') < 0 ? '?' : '&') + 'Anthem_CallBack=true';
    var xhr = new XMLHttpRequest();
    xhr.open('POST', url, true);
    xhr.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    xhr.onreadystatechange = function () {
        if (xhr.readyState != 4) return;
        var result;
        try { result = JSON.parse(xhr.responseText); } catch (e) {
            // The server redirected the callback (Response.Redirect): the browser goes there.
            if (xhr.responseURL && xhr.responseURL.indexOf('Anthem_CallBack=true') < 0) { window.location.href = xhr.responseURL; return; }
            result = { value: null, error: 'BADRESPONSE', controls: {}, script: [] };
        }
        Anthem_Apply(result);
        if (typeof clientCallBack == 'function') clientCallBack({ value: result.value, error: result.error, context: context });
    };
    xhr.send(data.join('&'));
}

function Anthem_Apply(result) {
    var form = Anthem_Form();
    Anthem_SetHidden(form, '__VIEWSTATE', result.viewState);
    Anthem_SetHidden(form, '__EVENTVALIDATION', result.eventValidation);
    for (var id in (result.controls || {})) {
        var el = document.getElementById('Anthem_' + id + '__');
        if (el) el.outerHTML = result.controls[id];
    }
    var scripts = result.script || [];
    for (var i = 0; i < scripts.length; i++) {
        try { (window.execScript || window.eval)(scripts[i]); } catch (e) { if (window.console) console.log(e); }
    }
}

function Anthem_SetHidden(form, name, value) {
    if (value == null) return;
    if (!form[name]) {
        var input = document.createElement('input');
        input.type = 'hidden';
        input.name = input.id = name;
        form.appendChild(input);
    }
    form[name].value = value;
}

function Anthem_InvokeControlMethod(id, method, args, clientCallBack, context) {
    var fields = { 'Anthem_CallBackType': id, 'Anthem_CallBackMethod': method };
    for (var i = 0; args && i < args.length; i++) fields['Anthem_CallBackArgument' + i] = args[i];
    Anthem_CallBack(fields, clientCallBack, context);
}

function Anthem_FireCallBackEvent(control, e, eventTarget, eventArgument) {
    Anthem_CallBack({ '__EVENTTARGET': eventTarget, '__EVENTARGUMENT': eventArgument || '' }, null, null);
}

function Anthem_InContainer(el) {
    for (; el; el = el.parentNode) if (el.id && /^Anthem_.*__$/.test(el.id)) return true;
    return false;
}

(function () {
    var original = window.__doPostBack;
    window.__doPostBack = function (eventTarget, eventArgument) {
        if (Anthem_InContainer(document.getElementById(eventTarget.replace(/\$/g, '_')))) {
            Anthem_FireCallBackEvent(null, null, eventTarget, eventArgument);
        } else if (original) {
            original(eventTarget, eventArgument);
        }
    };
    document.addEventListener('click', function (e) {
        var el = e.target;
        var type = el && el.type ? el.type.toLowerCase() : '';
        if ((type == 'image' || type == 'submit') && el.name && Anthem_InContainer(el)) {
            e.preventDefault();
            Anthem_FireCallBackEvent(el, e, el.name, '');
        }
    }, false);
})();
