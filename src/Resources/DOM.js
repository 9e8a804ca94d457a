(function (L) {
    if (window.DOM) return;
    var DOM = window.DOM = { Ref: {}, Listeners: L };
    function raise(name, data) { return DOMHost.pageEvent(name, data === undefined ? null : data); }
    CefSharp.BindObjectAsync('DOMHost').then(function () {
        DOMHost.connect(window === top);
        if (document.readyState === 'loading') document.addEventListener('DOMContentLoaded', function () { raise('ContentLoaded'); });
        else raise('ContentLoaded');
    });
})
