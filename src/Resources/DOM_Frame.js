/* Page side of DOMBase in a child frame; CSDOMHost.ConnectHostToFrame evaluates it with {id} replaced by the frame's id. */
/* The frame's window and document go into the main frame's DOM.Ref, where every wrapper evaluates. */
(function (main) {
    main.DOM = main.DOM || {};
    main.DOM.Ref = main.DOM.Ref || {};
    main.DOM.Ref['win_{id}'] = window;
    main.DOM.Ref['doc_{id}'] = document;
})(window.top);
true;
