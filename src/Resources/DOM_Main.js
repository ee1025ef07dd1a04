/* Page side of DOMBase in the main frame; CSDOMHost.ConnectHostToMain evaluates it with {id} replaced by the frame's id. */
/* Every statement ends with ';' and there are no line comments, since line breaks may be stripped. */
var DOM = window.DOM || {};
DOM.Ref = DOM.Ref || {};
DOM.Ref['win_{id}'] = window;
DOM.Ref['doc_{id}'] = document;

/* The DOMHost object (CSDOMHost) is bound once; each event waits for it, then goes to DOMBase.RaiseDOMEvent. */
DOM.Bound = CefSharp.BindObjectAsync('DOMHost');
DOM.Raise = function (name, data) {
    return DOM.Bound.then(function () {
        return DOMHost.raiseDOMEvent(name, data === undefined ? '' : data);
    });
};

if (document.readyState === 'loading') {
    document.addEventListener('DOMContentLoaded', function () { DOM.Raise('ContentLoaded', ''); });
} else {
    DOM.Raise('ContentLoaded', '');
}

/* The monitor raises Updated once the changes under the query have settled for timeout ms. It then waits for
   ResetMonitor, which drops the changes made meanwhile (those of the .NET handlers) and watches again. */
DOM.Monitor = null;
DOM.StartMonitor = function (query, timeout) {
    DOM.StopMonitor();
    var monitor = { timeout: timeout, timer: 0, waiting: false };
    monitor.observer = new MutationObserver(function () {
        if (monitor.waiting) return;
        clearTimeout(monitor.timer);
        monitor.timer = setTimeout(function () {
            monitor.waiting = true;
            DOM.Raise('Updated', '');
        }, monitor.timeout);
    });
    document.querySelectorAll(query).forEach(function (node) {
        monitor.observer.observe(node, { childList: true, subtree: true, attributes: true, characterData: true });
    });
    DOM.Monitor = monitor;
};
DOM.ResetMonitor = function () {
    if (DOM.Monitor) {
        DOM.Monitor.observer.takeRecords();
        clearTimeout(DOM.Monitor.timer);
        DOM.Monitor.waiting = false;
    }
};
DOM.StopMonitor = function () {
    if (DOM.Monitor) {
        DOM.Monitor.observer.disconnect();
        clearTimeout(DOM.Monitor.timer);
        DOM.Monitor = null;
    }
};

/* Raises Fetch with the response text, or with '' when the request fails. */
DOM.FetchText = function (url, init) {
    fetch(url, init).then(function (response) {
        return response.text();
    }).then(function (text) {
        DOM.Raise('Fetch', text);
    }, function () {
        DOM.Raise('Fetch', '');
    });
};

/* Bind or drop a .NET object registered under name (DOMBase.JavascriptObject). */
DOM.AddObject = function (name) {
    CefSharp.BindObjectAsync(name).then(function () {
        DOM.Raise('ObjectAdded', name);
    });
};
DOM.RemoveObject = function (name) {
    CefSharp.DeleteBoundObject(name);
    delete window[name];
    DOM.Raise('ObjectRemoved', name);
};

/* The evaluation ends once DOMHost is bound. */
DOM.Bound.then(function () { return true; });
