// Stand-in for the Google Maps JavaScript API v2: the members that the web parts' scripts call. It draws
// plainly inside the map's div: the map type, centre and zoom, one label per marker (a click on it is a
// click on the marker) and the open info window's HTML. GDirections.load writes its query into its panel.
function GBrowserIsCompatible() { return true; }

var G_NORMAL_MAP = { name: 'Map' }, G_HYBRID_MAP = { name: 'Hybrid' }, G_SATELLITE_MAP = { name: 'Satellite' };

function GLargeMapControl() { this.name = 'large map control'; }
function GMapTypeControl() { this.name = 'map type control'; }

function GLatLng(lat, lng) { this.y = lat; this.x = lng; }
GLatLng.prototype.lat = function () { return this.y; };
GLatLng.prototype.lng = function () { return this.x; };
GLatLng.prototype.toString = function () { return '(' + this.y + ', ' + this.x + ')'; };

var GEvent = {
  addListener: function (source, event, handler) {
    var all = source.listeners || (source.listeners = {});
    (all[event] || (all[event] = [])).push(handler);
  },
  trigger: function (source, event) {
    var handlers = (source.listeners && source.listeners[event]) || [];
    for (var i = 0; i < handlers.length; i++) handlers[i].call(source);
  }
};

function GMap2(container) {
  if (!container) throw new Error('GMap2: the map has no container');
  this.container = container;
  this.controls = [];
  this.markers = [];
  container.innerHTML = '<div class="gmap-state"></div><ol class="gmap-markers"></ol><div class="gmap-info"></div>';
  this.state = container.childNodes[0];
  this.list = container.childNodes[1];
  this.info = container.childNodes[2];
}
GMap2.prototype.addControl = function (control) { this.controls.push(control.name); this.draw(); };
GMap2.prototype.setMapType = function (type) { this.type = type; this.draw(); };
GMap2.prototype.setCenter = function (point, zoom) { this.center = point; this.zoom = zoom; this.draw(); };
GMap2.prototype.checkResize = function () { this.draw(); };
GMap2.prototype.addOverlay = function (marker) {
  marker.map = this;
  this.markers.push(marker);
  var label = document.createElement('li');
  label.innerHTML = '<a href="#">Marker at ' + marker.point + '</a>';
  label.firstChild.onclick = function () { GEvent.trigger(marker, 'click'); return false; };
  this.list.appendChild(label);
};
GMap2.prototype.draw = function () {
  this.state.textContent = (this.type ? this.type.name : String(this.type)) + ' centred on ' + this.center +
    ' at zoom ' + this.zoom + '; controls: ' + this.controls.join(', ');
};

function GMarker(point) { this.point = point; }
GMarker.prototype.openInfoWindowHtml = function (html) {
  this.map.info.innerHTML = html;
  this.map.info.className = 'gmap-info open';
};

function GDirections(map, panel) { this.map = map; this.panel = panel; }
GDirections.prototype.load = function (query) { this.panel.textContent = 'Directions ' + query; };
