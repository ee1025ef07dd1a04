' Stand-in for CefSharp: find in page (IBrowserHost.Find / StopFinding). A script run in the main frame walks its
' visible text, counts the matches (white space runs count as one space; a match does not cross block elements),
' selects and scrolls to the active one, and its result goes to FindHandler.OnFindResult on the browser's event thread.
Imports CefSharp.Internals

Namespace CefSharp.WinForms
    Partial Friend Class BrowserHost
        Private FindId As Integer

        ''' <summary>(text, forward, matchCase, findNext, stop, clearSelection) -> {count, ordinal, x, y, w, h}; state kept in window.__csFind.</summary>
        Private Const FindScript As String = "(function (text, forward, matchCase, findNext, stop, clear) {
  var st = window.__csFind;
  if (!st) { st = { text: null, ranges: [], index: -1 }; Object.defineProperty(window, '__csFind', { value: st, configurable: true }); }
  var sel = window.getSelection();
  if (stop) {
    if (clear && sel) sel.removeAllRanges();
    st.text = null; st.ranges = []; st.index = -1;
    return null;
  }
  var prev = st.index >= 0 ? st.ranges[st.index] : null;
  if (!findNext || text !== st.text || matchCase !== st.matchCase) {
    var skip = { SCRIPT: 1, STYLE: 1, NOSCRIPT: 1, TEMPLATE: 1, TEXTAREA: 1, SELECT: 1, OPTION: 1 };
    var blocks = new Map(), chars = [], nodes = [], offs = [], lastBlock = null;
    var blockOf = function (el) {
      for (var b = el; b && b !== document.body; b = b.parentElement) {
        var d = blocks.get(b);
        if (d === undefined) { d = !/^inline/.test(getComputedStyle(b).display); blocks.set(b, d); }
        if (d) return b;
      }
      return document.body;
    };
    var walker = document.createTreeWalker(document.body || document.documentElement, NodeFilter.SHOW_TEXT, {
      acceptNode: function (n) {
        var p = n.parentElement;
        if (!p || skip[p.tagName]) return NodeFilter.FILTER_REJECT;
        if (p.checkVisibility ? !p.checkVisibility({ visibilityProperty: true }) : p.getClientRects().length === 0) return NodeFilter.FILTER_REJECT;
        return NodeFilter.FILTER_ACCEPT;
      }
    });
    for (var n = walker.nextNode(); n; n = walker.nextNode()) {
      var b = blockOf(n.parentElement), v = n.nodeValue;
      if (b !== lastBlock) { chars.push('\n'); nodes.push(null); offs.push(0); lastBlock = b; }
      for (var j = 0; j < v.length; j++) {
        var c = v[j];
        if (/\s/.test(c)) { c = ' '; if (chars[chars.length - 1] === ' ' || chars[chars.length - 1] === '\n') continue; }
        else if (!matchCase) { var l = c.toLowerCase(); if (l.length === 1) c = l; }
        chars.push(c); nodes.push(n); offs.push(j);
      }
    }
    var needle = text.replace(/\s+/g, ' ');
    if (!matchCase) needle = needle.replace(/[^]/g, function (c) { var l = c.toLowerCase(); return l.length === 1 ? l : c; });
    var hay = chars.join(''), ranges = [];
    if (needle.length > 0) {
      for (var i = hay.indexOf(needle); i >= 0; i = hay.indexOf(needle, i + needle.length)) {
        var e = i + needle.length - 1, r = document.createRange();
        r.setStart(nodes[i], offs[i]); r.setEnd(nodes[e], offs[e] + 1); ranges.push(r);
      }
    }
    var start = -1;
    if (ranges.length) {
      var anchor = prev || (sel && sel.rangeCount ? sel.getRangeAt(0) : null);
      start = 0;
      if (anchor) {
        for (var k = 0; k < ranges.length; k++) {
          var cmp = ranges[k].compareBoundaryPoints(Range.START_TO_START, anchor);
          if (cmp > 0 || (cmp === 0 && !findNext)) { start = k; break; }
          if (k === ranges.length - 1) start = findNext && !forward ? ranges.length : 0;
        }
        if (findNext && !forward) start = (start - 1 + ranges.length) % ranges.length;
      }
    }
    st.text = text; st.matchCase = matchCase; st.ranges = ranges; st.index = start;
  } else if (st.ranges.length) {
    st.index = (st.index + (forward ? 1 : -1) + st.ranges.length) % st.ranges.length;
  }
  var res = { count: st.ranges.length, ordinal: st.index + 1, x: 0, y: 0, w: 0, h: 0 };
  if (st.index >= 0) {
    var rg = st.ranges[st.index], el = rg.startContainer.parentElement, rc = rg.getBoundingClientRect();
    if (el && (rc.top < 0 || rc.bottom > innerHeight || rc.left < 0 || rc.right > innerWidth)) el.scrollIntoView({ block: 'center', inline: 'nearest' });
    if (sel) { sel.removeAllRanges(); sel.addRange(rg); }
    rc = rg.getBoundingClientRect();
    res.x = Math.round(rc.left); res.y = Math.round(rc.top); res.w = Math.round(rc.width); res.h = Math.round(rc.height);
  } else if (sel && prev) sel.removeAllRanges();
  return res;
})"

        Public Sub Find(searchText As String, forward As Boolean, matchCase As Boolean, findNext As Boolean) Implements IBrowserHost.Find
            Dim id = If(findNext, FindId, Threading.Interlocked.Increment(FindId))
            Dim b = Owner
            RunFind(JsValues.ToJson(If(searchText, "")), forward, matchCase, findNext, False, False).ContinueWith(
                Sub(t)
                    Dim r = TryCast(Cdp.Val(TryCast(Cdp.Val(If(t.IsFaulted, Nothing, t.Result), "result"), Dictionary(Of String, Object)), "value"), Dictionary(Of String, Object))
                    If r Is Nothing Then
                        If t.IsFaulted Then Console.Error.WriteLine("Find: " & t.Exception.InnerException.Message)
                        Return
                    End If
                    b.Post(Sub()
                               Dim handler = b.FindHandler
                               If handler Is Nothing Then Return
                               ' Each search reports its result once, with finalUpdate always
                               ' True. CEF may call OnFindResult several times for one search,
                               ' passing finalUpdate False until the last call.
                               handler.OnFindResult(b, b.GetBrowser(), id, CInt(r("count")),
                                                    New Rect(CInt(r("x")), CInt(r("y")), CInt(r("w")), CInt(r("h"))), CInt(r("ordinal")), True)
                           End Sub)
                End Sub)
        End Sub

        Public Sub StopFinding(clearSelection As Boolean) Implements IBrowserHost.StopFinding
            RunFind("''", True, False, False, True, clearSelection)
        End Sub

        Private Function RunFind(textJson As String, forward As Boolean, matchCase As Boolean, findNext As Boolean, [stop] As Boolean, clear As Boolean) As Task(Of Dictionary(Of String, Object))
            Dim js = Function(v As Boolean) If(v, "true", "false")
            Dim expr = FindScript & "(" & textJson & "," & js(forward) & "," & js(matchCase) & "," & js(findNext) & "," & js([stop]) & "," & js(clear) & ")"
            Return Owner.Send("Runtime.evaluate", Cdp.Dict("expression", expr, "returnByValue", True))
        End Function
    End Class
End Namespace
