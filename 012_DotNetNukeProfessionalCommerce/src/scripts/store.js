// The store's functions: cart actions through Handlers/ServiceHandler.ashx.
var formdefs = window.formdefs || {};
function apPost(url, data, done) {
    var body = [], k, x = new XMLHttpRequest(), key = document.getElementsByName('amapck');
    data.ModuleId = apcfg.moduleId;
    if (key.length > 0) { data.amapck = key[0].value; }
    for (k in data) { body.push(encodeURIComponent(k) + '=' + encodeURIComponent(data[k])); }
    x.open('POST', url, true);
    x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    x.onreadystatechange = function () { if (x.readyState === 4 && done) { done(x.responseText); } };
    x.send(body.join('&'));
    return false;
}
function apService(data, done) { return apPost(apcfg.root + 'Handlers/ServiceHandler.ashx', data, function (t) { var r; try { r = JSON.parse(t); } catch (e) { r = t; } if (done) { done(r); } }); }
function apUrl(view) { var u = window.location.href.replace(/([?&])(apv|p|prodadd|action|apqty)=[^&]*/g, '$1').replace(/[?&]+$/, ''); return u + (u.indexOf('?') < 0 ? '?' : '&') + view; }
function addItem(sku, qty) {
    return apService({ action: 'add', sku: sku, qty: qty || 1 }, function (r) {
        if (r && r.result === true) { window.location.href = r.hasProperties ? apUrl('action=additem&prodadd=' + encodeURIComponent(sku) + '&apqty=' + (qty || 1)) : apUrl('apv=cart'); }
    });
}
function cartRow(el) { while (el && !el.getAttribute('data-item')) { el = el.parentNode; } return el; }
function cartRefresh() {
    return apService({ action: 'cart' }, function (r) {
        var t = document.getElementById('apTotals'), h = '';
        if (!t || !r || !r.items) { return; }
        h += '<div>Sub-total: <span class="apSubTotal">' + r.SubTotal + '</span></div>';
        if (r.Tax) { h += '<div>Tax: <span class="apTax">' + r.Tax + '</span></div>'; }
        if (r.Shipping) { h += '<div>Shipping: <span class="apShipping">' + r.Shipping + '</span></div>'; }
        h += '<div>Discount: <span class="apDisc">' + r.Discount + '</span></div>';
        h += '<div>Total: <span class="apGrandTotal">' + r.GrandTotal + '</span></div>';
        t.innerHTML = h;
    });
}
function cartQty(el, count) {
    var row = cartRow(el);
    return apService({ action: 'qty', cartitem: row.getAttribute('data-item'), prod: row.getAttribute('data-sku'), qty: row.getElementsByTagName('span')[0].innerHTML, count: count }, function () { window.location.reload(); });
}
function cartDelete(el) {
    return apService({ action: 'del', cartitem: cartRow(el).getAttribute('data-item') }, function () { window.location.reload(); });
}
function cartDiscount() {
    return apService({ action: 'disc', code: document.getElementById('apdisc').value }, function (r) {
        var msg = document.getElementById('apdiscmsg');
        if (r && r.success) { window.location.reload(); } else { msg.innerHTML = typeof r === 'string' ? r : msg.getAttribute('data-invalid'); }
    });
}
function paySelect(method) {
    var cards = ['VISA', 'MASTERCARD', 'AMERICAN EXPRESS', 'DISCOVER'];
    if (cards.indexOf(method) >= 0) { method = 'CC'; } else if (method === 'PAYPAL') { method = 'PP'; }
    document.getElementById('appay').value = method;
    var i, panels = document.querySelectorAll('[data-paypanel]');
    for (i = 0; i < panels.length; i++) { panels[i].style.display = panels[i].getAttribute('data-paypanel') === method ? '' : 'none'; }
}
