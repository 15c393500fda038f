// The control panel's functions: views through the page's callback, lists and saves through Handlers/adminhelper.ashx.
window.dhtmlHistory = window.dhtmlHistory || { create: function () { } };
var apView = { key: '', opts: '' };
function apFields(container) {
    var data = {}, i, el, els = document.getElementById(container).querySelectorAll('input,select,textarea');
    for (i = 0; i < els.length; i++) {
        el = els[i];
        if (!el.name || (el.type === 'radio' && !el.checked)) { continue; }
        data[el.name] = el.type === 'checkbox' && !el.checked ? 'false' : el.value;
    }
    return data;
}
function apCallback(view, opts, data, done) {
    var cb = document.querySelector('.apcallback');
    data = data || {};
    data.cbid = cb.value; data.cbparam0 = view; data.cbparam1 = opts || '';
    return apPost(window.location.href, data, done);
}
function LoadView(view, opts) {
    apView = { key: view, opts: opts || '' };
    return apCallback(view, opts, {}, function (html) {
        var target = document.getElementById('apCPView'), scripts, i;
        target.innerHTML = html;
        scripts = target.getElementsByTagName('script');
        for (i = 0; i < scripts.length; i++) { (0, eval)(scripts[i].text); }
    });
}
function apAdmin(action, data, done) {
    data.action = action;
    return apPost(apcfg.root + 'Handlers/adminhelper.ashx', data, function (t) { var r; try { r = JSON.parse(t); } catch (e) { r = t; } if (done) { done(r); } });
}
function apListLoad(list) {
    var search = document.getElementById('apSearch-' + list).value, action = { customers: 20, orders: 44, products: 14, discounts: 50 }[list];
    var view = { customers: 'admin_customers_view', orders: 'admin_orders_edit', products: 'admin_products_edit', discounts: 'admin_discounts_edit' }[list];
    var key = { customers: 'UserId', orders: 'OrderId', products: 'ProductId', discounts: 'DiscountId' }[list];
    var title = { customers: 'Username', orders: 'InvoiceNumber', products: 'ProductName', discounts: 'DiscountCode' }[list];
    return apAdmin(action, { Search: search }, function (rows) {
        var body = document.getElementById('apListBody-' + list), h = '', i;
        for (i = 0; rows && i < rows.length; i++) {
            h += '<tr><td><a href="#" onclick="return LoadView(\'' + view + '\', \'' + rows[i][key] + '\');">' + rows[i][title] + '</a></td></tr>';
        }
        body.innerHTML = h;
    });
}
function apSaveSettings() {
    var data = apFields('apSettings'), checks = document.querySelectorAll('#apSettings input[type=checkbox]'), opts = '', i;
    for (i = 0; i < checks.length; i++) { if (checks[i].checked) { opts += checks[i].value + ';'; } }
    data.PaymentOptions = opts;
    return apAdmin(51, data, function (r) { document.getElementById('apSettingsMsg').innerHTML = r.message || r.result; });
}
function apProductSave() {
    var data = apFields('apProductEdit'); data.action = 'save';
    return apCallback('admin_products_edit', apView.opts, data, function (t) {
        var r, msg = document.getElementById('apProductMsg');
        try { r = JSON.parse(t); } catch (e) { msg.innerHTML = t; return; }
        apAdmin(13, { ProductId: r.ProductId }, function (p) { msg.innerHTML = p.ProductSKU === r.ProductSKU && p.ProductName === r.ProductName ? 'Saved' : msg.getAttribute('data-refused'); });
    });
}
function apDiscountSave() {
    var data = apFields('apDiscountEdit'); data.action = 'save';
    return apCallback('admin_discounts_edit', apView.opts, data, function (t) {
        var r, k, h = '', msg = document.getElementById('apDiscountMsg');
        try { r = JSON.parse(t); } catch (e) { msg.innerHTML = t; return; }
        for (k in r) { if (k !== 'errors') { h += (h ? '<br />' : '') + r[k]; } }
        msg.innerHTML = r.errors ? h : 'Saved';
    });
}
function apRestrict(type) {
    var data = apFields('apDiscountEdit'); data.action = 'restrictsave'; data.restricttype = type;
    return apCallback('admin_discounts_edit', apView.opts, data, function () { LoadView('admin_discounts_edit', apView.opts); });
}
function apRestrictList(list) {
    var h = '', i;
    for (i = 0; i < list.length; i++) {
        h += '<li>' + list[i].objectname + (list[i].daterange ? ' (' + list[i].daterange + ')' : '') + ' <a href="#" onclick="return apRestrictDelete(\'' + list[i].rtype + '|' + list[i].objectid + '\');">Delete</a></li>';
    }
    document.getElementById('apRestrictions').innerHTML = h;
}
function apRestrictDelete(id) {
    var data = apFields('apDiscountEdit'); data.action = 'restrictdelete'; data.restrictid = id;
    return apCallback('admin_discounts_edit', apView.opts, data, function () { LoadView('admin_discounts_edit', apView.opts); });
}
function apOrderId() { return document.getElementById('apOrderEdit').getAttribute('data-order'); }
function apOrderLoad() {
    var names = ['OrderStatus', 'Source', 'SalesRepId'], i, j, list;
    for (i = 0; i < names.length; i++) {
        list = document.querySelector('#apOrderEdit [name=' + names[i] + ']');
        for (j = 0; j < list.options.length; j++) { if (list.options[j].value === String(order[names[i]])) { list.selectedIndex = j; } }
    }
    return apAdmin(17, { OrderId: apOrderId() }, function (items) {
        var h = '', k;
        for (k = 0; items && k < items.length; k++) {
            h += '<tr><td>' + items[k].ProductName + '</td><td>' + items[k].Qty + '</td><td>' + items[k].Price + '</td><td>' + items[k].SubTotal + '</td><td><a href="#" onclick="return apOrderRemoveItem(\'' + items[k].OrderDetailsId + '\');">Remove</a></td></tr>';
        }
        document.getElementById('apOrderItems').innerHTML = h;
    });
}
function apOrderRemoveItem(id) { return apAdmin(40, { oid: apOrderId(), oitemid: id }, function () { LoadView('admin_orders_edit', apOrderId()); }); }
function apOrderSave() { var d = apFields('apOrderEdit'); d.OrderId = apOrderId(); d.Misc = order.Misc; d.UserId = order.UserId; d.PurchaseDate = order.PurchaseDate; return apAdmin(43, d, function () { LoadView('admin_orders_edit', apOrderId()); }); }
function apOrderAddItem() { var d = apFields('apOrderEdit'); d.OrderId = apOrderId(); return apAdmin(36, d, function () { LoadView('admin_orders_edit', apOrderId()); }); }
function apOrderActions() { return apAdmin(35, { oid: apOrderId() }, function () { LoadView('admin_orders_edit', apOrderId()); }); }
function apOrderDelete() { return apAdmin(42, { OrderId: apOrderId() }, function () { LoadView('admin_orders_list'); }); }
