// Stand-in for the overLIB popup library that the pages link for their help texts. Each
// heading calls overlib(text) on mouse-over and nd() on mouse-out; the text is put into the
// hovered element's title, so the browser shows it as a tooltip.
function overlib(text) { var e = window.event; if (e && e.currentTarget && e.currentTarget.setAttribute) e.currentTarget.setAttribute('title', text); return true; }
function nd() { return true; }
