(function (L) {
    if (window.DOM) return;
    var DOM = window.DOM = { Ref: {}, els: {}, n: 0, p: 0, ls: {}, k: Math.random() }, mon, timer, fired, R = DOM.Ref;
    try { R = top.DOM.Ref; } catch (x) { }
    function raise(name, data) { if (window.DOMHost) return DOMHost.pageEvent(name, data === undefined ? null : data); }
    DOM.ref = function (el) { if (!el) return ''; if (!el[DOM.k]) DOM.els[el[DOM.k] = ++DOM.n] = el; return el[DOM.k] + ',' + el.tagName; };
    DOM.el = function (id) { return id < 0 ? document : DOM.els[id]; };
    function get(url, o, read) { fetch(url, o).then(read).then(function (v) { raise('Fetch', v); }, function () { raise('Fetch', ''); }); }
    DOM.FetchText = function (url, o) { get(url, o, function (r) { return r.ok ? r.text() : ''; }); };
    DOM.FetchData = function (url, o) {
        get(url, o, function (r) { return r.ok ? r.blob().then(function (b) { return new Promise(function (ok) { var f = new FileReader(); f.onload = function () { ok(f.result); }; f.readAsDataURL(b); }); }) : ''; });
    };
    DOM.AddObject = function (name) { CefSharp.BindObjectAsync(name).then(function () { raise('ObjectAdded', name); }); };
    DOM.RemoveObject = function (name) { delete window[name]; raise('ObjectRemoved', name); };
    DOM.StartMonitor = function (q, ms) {
        DOM.StopMonitor(); fired = false;
        mon = new MutationObserver(function () { clearTimeout(timer); timer = setTimeout(function () { if (!fired) { fired = true; raise('Updated'); } }, ms); });
        mon.observe(document.querySelector(q), { subtree: true, childList: true, attributes: true, characterData: true });
    };
    DOM.StopMonitor = function () { if (mon) mon.disconnect(); clearTimeout(timer); };
    DOM.ResetMonitor = function () { fired = false; };
    DOM.Message = function (m) { return raise('Message', m); };
    DOM.Listen = function (id, type, key, on) {
        var el = DOM.el(id), k = key + type;
        if (!on) return el.removeEventListener(type, DOM.ls[k]);
        el.addEventListener(type, DOM.ls[k] = function (e) { var r = 'e' + (++DOM.n); DOM.Ref[r] = e; DOMHost.listenerEvent(key, e.type, r).then(done, done); DOM.p++; });
    };
    // A form sent while the host handles listener events waits for them.
    function done() { var f = DOM.f; if (!--DOM.p && f) DOM.f = 0, f[0].requestSubmit(f[1]); }
    document.addEventListener('submit', function (e) { if (DOM.p) e.preventDefault(), e.stopImmediatePropagation(), DOM.f = [e.target, e.submitter]; }, true);
    if (window === top) {
        window.addEventListener('mousedown', function (e) { if (e.isTrusted) raise('HideMenu'); }, true);
        [['mousedown', L.Down], ['mouseup', L.Up], ['click', L.Click]].forEach(function (t) {
            if (!t[1]) return;
            window.addEventListener(t[0], function (e) {
                if (!e.isTrusted || !window.DOMHost) return;
                e.preventDefault(); e.stopImmediatePropagation();
                DOM.Ref.mouse_event = e; raise(t[0]);
            }, true);
            window.addEventListener(t[0], function (e) { if (!e.isTrusted && DOM.Ref.mouse_event && e.target === DOM.Ref.mouse_event.target) raise(t[0] + '_after'); });
        });
        window.addEventListener('focus', function () { raise('Activated'); });
        window.addEventListener('blur', function () { raise('Deactivated'); });
    }
    [['input', L.Input], ['change', L.Change]].forEach(function (t) {
        if (t[1]) document.addEventListener(t[0], function (e) { R.change_event = e; raise(t[0]); }, true);
    });
    document.addEventListener('contextmenu', function (e) { R.menu_event = e; }, true);
    CefSharp.BindObjectAsync('DOMHost').then(function () {
        DOMHost.connect(window === top);
        if (window !== top) return;
        if (document.readyState === 'loading') document.addEventListener('DOMContentLoaded', function () { raise('ContentLoaded'); });
        else raise('ContentLoaded');
    });
})
