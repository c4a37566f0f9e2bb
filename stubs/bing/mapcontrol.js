/* Stand-in for the Bing Maps AJAX control v7 (served at /mapcontrol/mapcontrol.ashx for host
   ecn.dev.virtualearth.net). It is not the real control: it keeps what the page gives it and draws
   it as plain DOM into the map's element (a coloured view, pins at their places in the current view,
   lines and areas in an SVG layer, visible info boxes), so that the DOM or a screenshot shows what
   the page built. Only the members that the generated scripts and BingMaps.js call are here. */
var Microsoft = Microsoft || {};
Microsoft.Maps = (function () {
  var M = {};
  var SVG = 'http://www.w3.org/2000/svg';

  function extend(target, source) { for (var k in source) { if (source.hasOwnProperty(k)) target[k] = source[k]; } return target; }

  function fire(target, name, e) {
    var list = (target._handlers && target._handlers[name]) || [];
    for (var i = 0; i < list.length; i++) list[i](e || { targetType: target._type, target: target });
  }

  M.Events = {
    addHandler: function (target, name, handler) {
      if (typeof handler !== 'function') throw new TypeError('Microsoft.Maps.Events.addHandler: the handler is not a function');
      target._handlers = target._handlers || {};
      (target._handlers[name] = target._handlers[name] || []).push(handler);
      if (target._changed) target._changed();
      return { target: target, name: name, handler: handler };
    }
  };

  M.Location = function (latitude, longitude) { this.latitude = latitude; this.longitude = longitude; };
  M.Point = function (x, y) { this.x = x; this.y = y; };
  M.Color = function (a, r, g, b) { this.a = a; this.r = r; this.g = g; this.b = b; };
  M.Color.prototype.toString = function () { return 'rgba(' + this.r + ',' + this.g + ',' + this.b + ',' + (this.a / 255) + ')'; };
  M.LocationRect = function (north, west, south, east) { this.north = north; this.west = west; this.south = south; this.east = east; };
  M.LocationRect.fromLocations = function () {
    var locs = arguments.length === 1 && arguments[0] instanceof Array ? arguments[0] : Array.prototype.slice.call(arguments);
    var r = new M.LocationRect(-90, 180, 90, -180);
    for (var i = 0; i < locs.length; i++) {
      r.north = Math.max(r.north, locs[i].latitude); r.south = Math.min(r.south, locs[i].latitude);
      r.east = Math.max(r.east, locs[i].longitude); r.west = Math.min(r.west, locs[i].longitude);
    }
    return r;
  };
  M.MapTypeId = { auto: 'auto', aerial: 'aerial', birdseye: 'birdseye', road: 'road', hybrid: 'hybrid' };
  M.LabelOverlay = { hidden: 'hidden', visible: 'visible' };

  /* Every entity keeps its options; setOptions merges them and asks its map to draw again. */
  function Entity(type, options) { this._type = type; this._options = extend({ visible: true }, options || {}); }
  Entity.prototype.setOptions = function (options) { extend(this._options, options || {}); if (this._changed) this._changed(); };
  Entity.prototype.getVisible = function () { return this._options.visible !== false; };

  M.Pushpin = function (location, options) { Entity.call(this, 'pushpin', options); this._location = location; };
  M.Pushpin.prototype = new Entity('pushpin');
  M.Pushpin.prototype.getHeight = function () { return this._options.height || 39; };

  M.Polyline = function (locations, options) { Entity.call(this, 'polyline', options); this._locations = locations; };
  M.Polyline.prototype = new Entity('polyline');
  M.Polygon = function (locations, options) { Entity.call(this, 'polygon', options); this._locations = locations; };
  M.Polygon.prototype = new Entity('polygon');
  M.Infobox = function (location, options) { Entity.call(this, 'infobox', options); this._location = location; };
  M.Infobox.prototype = new Entity('infobox');

  M.EntityCollection = function (options) { Entity.call(this, 'entitycollection', options); this._items = []; };
  M.EntityCollection.prototype = new Entity('entitycollection');
  M.EntityCollection.prototype._setOwner = function (owner) {
    this._changed = owner;
    for (var i = 0; i < this._items.length; i++) setOwner(this._items[i], owner);
  };
  function setOwner(entity, owner) {
    if (entity._setOwner) entity._setOwner(owner); else entity._changed = owner;
  }
  M.EntityCollection.prototype.push = function (entity) {
    this._items.push(entity);
    if (this._changed) { setOwner(entity, this._changed); this._changed(); }
  };
  M.EntityCollection.prototype.get = function (index) { return this._items[index]; };
  M.EntityCollection.prototype.indexOf = function (entity) { return this._items.indexOf(entity); };
  M.EntityCollection.prototype.removeAt = function (index) {
    var removed = this._items.splice(index, 1)[0];
    if (this._changed) this._changed();
    return removed;
  };

  /* Web Mercator: world pixels at a zoom level, 256 pixels a tile. */
  function toWorld(loc, zoom) {
    var size = 256 * Math.pow(2, zoom), s = Math.sin(loc.latitude * Math.PI / 180);
    return { x: (loc.longitude + 180) / 360 * size, y: (0.5 - Math.log((1 + s) / (1 - s)) / (4 * Math.PI)) * size };
  }
  function fromWorld(x, y, zoom) {
    var size = 256 * Math.pow(2, zoom), n = Math.PI - 2 * Math.PI * y / size;
    return new M.Location(180 / Math.PI * Math.atan(0.5 * (Math.exp(n) - Math.exp(-n))), x / size * 360 - 180);
  }

  M.Map = function (element, options) {
    var map = this;
    this._type = 'map';
    this._element = element;
    this._options = extend({ zoom: 1, center: new M.Location(0, 0), mapTypeId: 'road' }, options || {});
    this.entities = new M.EntityCollection();
    this.entities._setOwner(function () { map._draw(); });
    element.innerHTML = '';
    element.className = (element.className + ' MicrosoftMap').replace(/^ /, '');
    element.style.overflow = 'hidden';
    this._view = document.createElement('div');
    this._view.className = 'MapView';
    this._view.style.cssText = 'position:absolute;left:0;top:0;width:100%;height:100%;';
    element.appendChild(this._view);
    element.addEventListener('click', function (ev) {
      if (ev.target !== map._view && ev.target !== map._svg) return;
      var box = element.getBoundingClientRect(), x = ev.clientX - box.left, y = ev.clientY - box.top;
      fire(map, 'click', { targetType: 'map', target: map, getX: function () { return x; }, getY: function () { return y; } });
    });
    this._draw();
  };
  M.Map.prototype.getCenter = function () { return this._options.center; };
  M.Map.prototype.getZoom = function () { return this._options.zoom; };
  M.Map.prototype.getWidth = function () { return this._element.clientWidth; };
  M.Map.prototype.getHeight = function () { return this._element.clientHeight; };
  M.Map.prototype.setOptions = function (options) { extend(this._options, options || {}); this._viewChanged(); };
  M.Map.prototype.setCenter = function (center) { this._options.center = center; this._viewChanged(); };
  M.Map.prototype.setView = function (view) {
    view = view || {};
    if (view.bounds) {
      var b = view.bounds, zoom = 19;
      this._options.center = new M.Location((b.north + b.south) / 2, (b.east + b.west) / 2);
      while (zoom > 1) {
        var ne = toWorld(new M.Location(b.north, b.east), zoom), sw = toWorld(new M.Location(b.south, b.west), zoom);
        if (ne.x - sw.x <= this.getWidth() && sw.y - ne.y <= this.getHeight()) break;
        zoom--;
      }
      this._options.zoom = zoom;
    }
    if (view.center) this._options.center = view.center;
    if (view.zoom !== undefined) this._options.zoom = view.zoom;
    if (view.mapTypeId) this._options.mapTypeId = view.mapTypeId;
    this._viewChanged();
  };
  M.Map.prototype._viewChanged = function () {
    this._draw();
    fire(this, 'viewchange');
    fire(this, 'viewchangeend');
  };
  M.Map.prototype.tryLocationToPixel = function (loc) {
    var c = toWorld(this._options.center, this._options.zoom), p = toWorld(loc, this._options.zoom);
    return new M.Point(p.x - c.x + this.getWidth() / 2, p.y - c.y + this.getHeight() / 2);
  };
  M.Map.prototype.tryPixelToLocation = function (point) {
    var c = toWorld(this._options.center, this._options.zoom);
    return fromWorld(point.x - this.getWidth() / 2 + c.x, point.y - this.getHeight() / 2 + c.y, this._options.zoom);
  };

  /* Draws the view again: the background by map type, then every visible entity. Each entity keeps
     its own element from one drawing to the next, as on the real map, so what page scripts set on
     those elements stays. */
  M.Map.prototype._draw = function () {
    var map = this, view = this._view, o = this._options, used = [];
    view.setAttribute('data-maptype', o.mapTypeId);
    view.setAttribute('data-zoom', o.zoom);
    view.setAttribute('data-center', o.center.latitude.toFixed(5) + ',' + o.center.longitude.toFixed(5));
    view.style.background = { aerial: '#3b5d3a', birdseye: '#4a5d3a', hybrid: '#46603f' }[o.mapTypeId] || '#f2efe9';
    if (o.theme) view.setAttribute('data-theme', 'BingTheme');
    if (o.credentials !== undefined) view.setAttribute('data-credentials', o.credentials);
    if (!this._svg) {
      this._svg = document.createElementNS(SVG, 'svg');
      this._svg.setAttribute('width', '100%'); this._svg.setAttribute('height', '100%');
      this._svg.style.cssText = 'position:absolute;left:0;top:0;';
      view.appendChild(this._svg);
    }
    var walk = function (collection) {
      if (!collection.getVisible()) return;
      for (var i = 0; i < collection._items.length; i++) {
        var e = collection._items[i];
        if (e._items) walk(e);
        else if (e.getVisible()) {
          var el = e._el || (e._el = map['_create_' + e._type](e));
          map['_draw_' + e._type](e, el);
          var parent = el.namespaceURI === SVG ? map._svg : view;
          if (el.parentNode !== parent) parent.appendChild(el);
          used.push(el);
        }
      }
    };
    walk(this.entities);
    var old = Array.prototype.slice.call(view.childNodes).concat(Array.prototype.slice.call(this._svg.childNodes));
    for (var i = 0; i < old.length; i++) {
      if (old[i] !== this._svg && used.indexOf(old[i]) < 0) old[i].parentNode.removeChild(old[i]);
    }
  };
  M.Map.prototype._points = function (locations) {
    var out = [];
    for (var i = 0; i < locations.length; i++) { var p = this.tryLocationToPixel(locations[i]); out.push(p.x.toFixed(1) + ',' + p.y.toFixed(1)); }
    return out.join(' ');
  };
  M.Map.prototype._create_polyline = function () { return document.createElementNS(SVG, 'polyline'); };
  M.Map.prototype._draw_polyline = function (line, el) {
    var o = line._options;
    el.setAttribute('class', 'MapPolyline');
    el.setAttribute('points', this._points(line._locations));
    el.setAttribute('fill', 'none');
    el.setAttribute('stroke', String(o.strokeColor || 'blue'));
    el.setAttribute('stroke-width', o.strokeThickness || 1);
    if (o.strokeDashArray) el.setAttribute('stroke-dasharray', o.strokeDashArray);
  };
  M.Map.prototype._create_polygon = function () { return document.createElementNS(SVG, 'polygon'); };
  M.Map.prototype._draw_polygon = function (area, el) {
    var o = area._options;
    el.setAttribute('class', 'MapPolygon');
    el.setAttribute('points', this._points(area._locations));
    el.setAttribute('fill', String(o.fillColor || 'rgba(0,0,255,0.5)'));
    el.setAttribute('stroke', String(o.strokeColor || 'blue'));
    el.setAttribute('stroke-width', o.strokeThickness === undefined ? 1 : o.strokeThickness);
    if (o.strokeDashArray) el.setAttribute('stroke-dasharray', o.strokeDashArray);
  };
  function listen(el, entity, names) {
    for (var i = 0; i < names.length; i++) (function (name) {
      el.addEventListener(name, function (ev) { ev.stopPropagation(); fire(entity, name); });
    })(names[i]);
  }
  function attached(el, entity) {
    var handlers = entity._handlers || {}, names = [];
    for (var name in handlers) { if (handlers[name].length) names.push(name); }
    el.setAttribute('data-events', names.join(' '));
  }
  M.Map.prototype._create_pushpin = function (pin) {
    var el = document.createElement('div'), img = document.createElement('img'), o = pin._options;
    el.setAttribute('data-entity', 'pushpin');
    img.src = o.icon || 'data:image/svg+xml,' + encodeURIComponent('<svg xmlns="' + SVG + '" width="25" height="39"><path d="M12 38 L2 14 A11 11 0 1 1 23 14 Z" fill="#e0402a"/></svg>');
    img.style.cssText = 'width:100%;height:100%;';
    el.appendChild(img);
    if (o.hoverIcon) {
      el.addEventListener('mouseover', function () { img.src = o.hoverIcon; });
      el.addEventListener('mouseout', function () { img.src = o.icon; });
    }
    if (o.text) {
      var label = document.createElement('span'), offset = o.textOffset || new M.Point(0, 5);
      label.textContent = o.text;
      label.style.cssText = 'position:absolute;white-space:nowrap;left:' + offset.x + 'px;top:' + offset.y + 'px;';
      el.appendChild(label);
    }
    if (o.htmlContent) el.innerHTML = o.htmlContent;
    listen(el, pin, ['click', 'mouseover', 'mouseout']);
    return el;
  };
  M.Map.prototype._draw_pushpin = function (pin, el) {
    var o = pin._options, p = this.tryLocationToPixel(pin._location), anchor = o.anchor || new M.Point(12, 39);
    el.className = o.typeName || 'MapPushpinBase';
    el.style.cssText = 'position:absolute;cursor:pointer;left:' + (p.x - anchor.x) + 'px;top:' + (p.y - anchor.y) + 'px;width:' + (o.width || 25) + 'px;height:' + (o.height || 39) + 'px;';
    attached(el, pin);
  };
  M.Map.prototype._create_infobox = function () {
    var el = document.createElement('div');
    el.className = 'Infobox';
    el.setAttribute('data-entity', 'infobox');
    return el;
  };
  M.Map.prototype._draw_infobox = function (box, el) {
    var o = box._options, p = this.tryLocationToPixel(box._location), offset = o.offset || new M.Point(0, 0);
    el.style.cssText = 'position:absolute;background:#fff;border:1px solid #888;padding:4px;overflow:hidden;left:' + (p.x + offset.x) +
      'px;top:' + (p.y - offset.y - (o.height || 126)) + 'px;width:' + (o.width || 256) + 'px;height:' + (o.height || 126) + 'px;z-index:' + (1000 + (o.zIndex || 0)) + ';';
    if (o.htmlContent) { el.innerHTML = o.htmlContent; return; }
    el.innerHTML = (o.title ? '<div class="infobox-title"></div>' : '') + '<div class="infobox-body"></div>';
    if (o.title) el.firstChild.textContent = o.title;
    el.lastChild.textContent = o.description || '';
  };

  /* Modules: loadModule makes the module's members and then calls back, as the real one does
     once the module's script has arrived. Here no module's script arrives on its own, so the
     signal that such a script gives, moduleLoaded, has nothing to do. */
  var modules = {
    'Microsoft.Maps.Themes.BingTheme': function () { M.Themes = { BingTheme: function () { this.name = 'BingTheme'; } }; },
    'Microsoft.Maps.Traffic': function () {
      M.Traffic = { TrafficLayer: function (map) { this.show = function () { map._view.setAttribute('data-traffic', 'shown'); }; this.hide = function () { map._view.removeAttribute('data-traffic'); }; } };
    }
  };
  M.moduleLoaded = function (name) { };
  M.loadModule = function (name, options) {
    if (modules[name]) modules[name]();
    if (options && options.callback) setTimeout(options.callback, 0);
  };

  M.GeoLocationProvider = function (map) { this._map = map; };
  M.GeoLocationProvider.prototype.getCurrentPosition = function (options) {
    var map = this._map;
    map._view.setAttribute('data-geolocation', 'requested');
    if (!navigator.geolocation) return;
    navigator.geolocation.getCurrentPosition(function (pos) {
      var loc = new M.Location(pos.coords.latitude, pos.coords.longitude);
      map.setView({ center: loc });
      if (options && options.successCallback) options.successCallback({ center: loc, position: pos });
    }, function (err) { if (options && options.errorCallback) options.errorCallback(err); });
  };
  return M;
})();
