/* Stand-in for the Google Maps JavaScript API (served at /maps/api/js for host maps.google.com).
   It is not the real API: it keeps what the page gives it and draws it as plain DOM into the map's
   element (a coloured view, markers at their places in the current view, open info windows), so that
   the DOM or a screenshot shows what the page built. Only the members that BingMap's Google branch
   writes are here. */
var google = google || {};
google.maps = (function () {
  var G = {};
  function extend(target, source) { for (var k in source) { if (source.hasOwnProperty(k)) target[k] = source[k]; } return target; }
  function names(list) { var o = {}; for (var i = 0; i < list.length; i++) o[list[i]] = list[i]; return o; }

  G.MapTypeId = { ROADMAP: 'roadmap', SATELLITE: 'satellite', HYBRID: 'hybrid', TERRAIN: 'terrain' };
  G.MapTypeControlStyle = names(['DEFAULT', 'DROPDOWN_MENU', 'HORIZONTAL_BAR']);
  G.NavigationControlStyle = names(['DEFAULT', 'SMALL', 'ANDROID', 'ZOOM_PAN']);
  G.ControlPosition = names(['BOTTOM', 'BOTTOM_LEFT', 'BOTTOM_RIGHT', 'LEFT', 'RIGHT', 'TOP', 'TOP_LEFT', 'TOP_RIGHT']);

  G.LatLng = function (lat, lng) { this._lat = lat; this._lng = lng; };
  G.LatLng.prototype.lat = function () { return this._lat; };
  G.LatLng.prototype.lng = function () { return this._lng; };
  G.LatLng.prototype.toString = function () { return '(' + this._lat + ', ' + this._lng + ')'; };

  /* Takes any number of points and keeps the box around them. */
  G.LatLngBounds = function () {
    this._south = 90; this._north = -90; this._west = 180; this._east = -180;
    for (var i = 0; i < arguments.length; i++) this.extend(arguments[i]);
  };
  G.LatLngBounds.prototype.extend = function (p) {
    this._south = Math.min(this._south, p.lat()); this._north = Math.max(this._north, p.lat());
    this._west = Math.min(this._west, p.lng()); this._east = Math.max(this._east, p.lng());
    return this;
  };
  G.LatLngBounds.prototype.getCenter = function () { return new G.LatLng((this._south + this._north) / 2, (this._west + this._east) / 2); };

  G.event = {
    addListener: function (target, name, handler) {
      target._handlers = target._handlers || {};
      (target._handlers[name] = target._handlers[name] || []).push(handler);
      if (target._map) target._map._draw();
      return { remove: function () { } };
    },
    trigger: function (target, name) {
      var list = (target._handlers && target._handlers[name]) || [];
      for (var i = 0; i < list.length; i++) list[i].apply(target, Array.prototype.slice.call(arguments, 2));
    }
  };

  function world(p, zoom) {
    var size = 256 * Math.pow(2, zoom), s = Math.sin(p.lat() * Math.PI / 180);
    return { x: (p.lng() + 180) / 360 * size, y: (0.5 - Math.log((1 + s) / (1 - s)) / (4 * Math.PI)) * size };
  }

  G.Map = function (element, options) {
    this._element = element;
    this._options = extend({ zoom: 1, center: new G.LatLng(0, 0), mapTypeId: G.MapTypeId.ROADMAP }, options || {});
    this._markers = []; this._windows = [];
    element.innerHTML = '';
    element.style.overflow = 'hidden';
    this._view = document.createElement('div');
    this._view.className = 'gm-view';
    this._view.style.cssText = 'position:absolute;left:0;top:0;width:100%;height:100%;';
    element.appendChild(this._view);
    this._draw();
  };
  G.Map.prototype.getZoom = function () { return this._options.zoom; };
  G.Map.prototype.getCenter = function () { return this._options.center; };
  G.Map.prototype.setOptions = function (options) { extend(this._options, options || {}); this._draw(); };
  G.Map.prototype.setCenter = function (center) { this._options.center = center; this._draw(); };
  G.Map.prototype.fitBounds = function (bounds) {
    var zoom = 19, w = this._element.clientWidth, h = this._element.clientHeight;
    while (zoom > 1) {
      var ne = world(new G.LatLng(bounds._north, bounds._east), zoom), sw = world(new G.LatLng(bounds._south, bounds._west), zoom);
      if (ne.x - sw.x <= w && sw.y - ne.y <= h) break;
      zoom--;
    }
    this._options.zoom = zoom;
    this._options.center = bounds.getCenter();
    this._draw();
  };
  G.Map.prototype._pixel = function (p) {
    var c = world(this._options.center, this._options.zoom), q = world(p, this._options.zoom);
    return { x: q.x - c.x + this._element.clientWidth / 2, y: q.y - c.y + this._element.clientHeight / 2 };
  };
  G.Map.prototype._draw = function () {
    var view = this._view, o = this._options, i;
    view.innerHTML = '';
    view.setAttribute('data-maptype', o.mapTypeId);
    view.setAttribute('data-zoom', o.zoom);
    view.setAttribute('data-center', o.center.lat().toFixed(5) + ',' + o.center.lng().toFixed(5));
    view.style.background = o.mapTypeId === G.MapTypeId.ROADMAP || o.mapTypeId === G.MapTypeId.TERRAIN ? '#f2efe9' : '#3b5d3a';
    for (i = 0; i < this._markers.length; i++) this._drawMarker(this._markers[i]);
    for (i = 0; i < this._windows.length; i++) this._drawWindow(this._windows[i]);
  };
  G.Map.prototype._drawMarker = function (marker) {
    var o = marker._options, p = this._pixel(o.position), el = document.createElement('div'), img = document.createElement('img');
    el.className = 'gm-marker';
    el.setAttribute('data-entity', 'marker');
    el.setAttribute('data-events', Object.keys(marker._handlers || {}).join(' '));
    if (o.title) el.title = o.title;
    el.style.cssText = 'position:absolute;cursor:pointer;left:' + (p.x - 11) + 'px;top:' + (p.y - 40) + 'px;width:22px;height:40px;';
    img.src = o.icon || 'data:image/svg+xml,' + encodeURIComponent('<svg xmlns="http://www.w3.org/2000/svg" width="22" height="40"><path d="M11 39 L1 14 A10 10 0 1 1 21 14 Z" fill="#ea4335"/></svg>');
    img.style.cssText = 'width:100%;height:100%;';
    el.appendChild(img);
    el.addEventListener('click', function () { G.event.trigger(marker, 'click'); });
    this._view.appendChild(el);
  };
  G.Map.prototype._drawWindow = function (win) {
    var anchor = win._anchor ? win._anchor._options.position : win._options.position;
    if (!anchor) return;
    var p = this._pixel(anchor), el = document.createElement('div');
    el.className = 'gm-infowindow';
    el.setAttribute('data-entity', 'infowindow');
    el.style.cssText = 'position:absolute;background:#fff;border:1px solid #888;padding:4px;left:' + (p.x - 20) + 'px;top:' + (p.y - 120) + 'px;min-width:120px;z-index:1000;';
    el.innerHTML = win._options.content || '';
    this._view.appendChild(el);
  };

  G.Marker = function (options) {
    this._options = extend({}, options || {});
    if (this._options.map) this.setMap(this._options.map);
  };
  G.Marker.prototype.setMap = function (map) {
    this._map = map;
    if (map) { map._markers.push(this); map._draw(); }
  };

  G.InfoWindow = function (options) { this._options = extend({}, options || {}); };
  G.InfoWindow.prototype.setContent = function (content) { this._options.content = content; if (this._map) this._map._draw(); };
  G.InfoWindow.prototype.open = function (map, anchor) {
    this._map = map; this._anchor = anchor;
    if (map._windows.indexOf(this) < 0) map._windows.push(this);
    map._draw();
  };
  return G;
})();
