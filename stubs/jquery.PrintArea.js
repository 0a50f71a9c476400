/* Stand-in for the outside jQuery plugin jquery.PrintArea.js (not to be had here), served as
   /libs/jquery.PrintArea.js. Only what the engine's print button calls: $(sel).printArea({mode, popClose})
   prints the selected elements with the page's styles, in a hidden iframe or, with mode 'popup', a new window. */
(function ($) {
  $.fn.printArea = function (options) {
    var settings = $.extend({ mode: 'iframe', popClose: false }, options);
    var head = $('head').html();
    var body = this.map(function () { return this.outerHTML; }).get().join('');
    var html = '<html><head>' + head + '</head><body>' + body + '</body></html>';
    var win, frame;
    if (settings.mode === 'popup') {
      win = window.open('', '_blank');
    } else {
      frame = $('<iframe style="position:absolute;width:0;height:0;border:0;left:-600px;top:-600px"></iframe>').appendTo('body')[0];
      win = frame.contentWindow;
    }
    win.document.open();
    win.document.write(html);
    win.document.close();
    win.focus();
    win.print();
    if (frame) { setTimeout(function () { $(frame).remove(); }, 1000); }
    if (settings.popClose && !frame) { win.close(); }
    return this;
  };
})(jQuery);
