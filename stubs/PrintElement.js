/* Stand-in for the jQuery printElement plugin, which no package registry serves: $.fn.printElement
   copies each selected element, with the page's style sheets, into a hidden frame (kept in the page,
   its copy in srcdoc) and prints that frame. */
(function ($) {
    $.fn.printElement = function () {
        var styles = $('link[rel=stylesheet], style').map(function () { return this.outerHTML; }).get().join('');
        return this.each(function () {
            var frame = document.createElement('iframe');
            frame.className = 'printElement';
            frame.style.cssText = 'position:absolute;width:0;height:0;border:0;';
            frame.onload = function () { frame.contentWindow.focus(); frame.contentWindow.print(); };
            frame.srcdoc = '<html><head>' + styles + '</head><body>' + this.outerHTML + '</body></html>';
            document.body.appendChild(frame);
        });
    };
})(jQuery);
